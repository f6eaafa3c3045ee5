Imports System.Reflection

Public Class about
    Inherits System.Web.UI.Page
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

	Public ReadOnly Property AsmName() As String
		Get
			' Simple name only, without version, culture or public key token; AsmFQName below
			' returns the full display form.
			AsmName = Assembly.GetExecutingAssembly().GetName.Name.ToString()
		End Get
	End Property
	Public ReadOnly Property AsmFQName() As String
		Get
			AsmFQName = Assembly.GetExecutingAssembly().GetName.FullName.ToString()
		End Get
	End Property
	Public ReadOnly Property CodeBase() As String
		Get
			' Location the assembly was loaded from, in URI form.
			CodeBase = Assembly.GetExecutingAssembly().CodeBase
		End Get
	End Property
	Public ReadOnly Property Copyright() As String
		Get
			Dim CopyrighttAttr As AssemblyCopyrightAttribute
			' Requires the assembly to declare AssemblyCopyrightAttribute, because the next line
			' takes element 0 of this array without a length check. Company, Description, Product
			' and Title follow the same pattern.
			Dim CopyrightttrArray() As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyCopyrightAttribute), False)
			CopyrighttAttr = CType(CopyrightttrArray(0), AssemblyCopyrightAttribute)
			Copyright = CopyrighttAttr.Copyright
		End Get
	End Property
	Public ReadOnly Property Company() As String
		Get
			Dim CompanyAttr As AssemblyCompanyAttribute
			Dim CompanyAttrArray() As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyCompanyAttribute), False)
			CompanyAttr = CType(CompanyAttrArray(0), AssemblyCompanyAttribute)
			Company = CompanyAttr.Company
		End Get
	End Property
	Public ReadOnly Property Description() As String
		Get
			Dim DescriptionAttr As AssemblyDescriptionAttribute
			Dim DescriptionAttrArray() As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False)
			DescriptionAttr = CType(DescriptionAttrArray(0), AssemblyDescriptionAttribute)
			Description = DescriptionAttr.Description
		End Get
	End Property
	Public ReadOnly Property Product() As String
		Get
			Dim ProductAttr As AssemblyProductAttribute
			Dim ProductAttrArray() As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyProductAttribute), False)
			ProductAttr = CType(ProductAttrArray(0), AssemblyProductAttribute)
			Product = ProductAttr.Product
		End Get
	End Property
	Public ReadOnly Property Title() As String
		Get
			Dim TitleAttr As AssemblyTitleAttribute
			Dim TitleAttrArray() As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyTitleAttribute), False)
			TitleAttr = CType(TitleAttrArray(0), AssemblyTitleAttribute)
			Title = TitleAttr.Title
		End Get
	End Property
	Public ReadOnly Property Version() As String
		Get
			' Four-part version as major.minor.build.revision, for example 1.2.3.4.
			Version = Assembly.GetExecutingAssembly().GetName.Version.ToString()
		End Get
	End Property
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Runs on postbacks too, so every value is read again on each request.
		Page.DataBind()
	End Sub
End Class
