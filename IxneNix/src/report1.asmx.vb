Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml


<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class Report1
    Inherits System.Web.Services.WebService



#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Wraps the details of the given report id in SystemReport and ReportDetails. Name and Description
    ''' are XML-escaped.
    ''' </summary>
    <WebMethod()> Public Function GetReportByID(ByVal intReportID As Integer) As XmlDocument
		Dim oReportDetails As New ReportDetails
		Dim xmlDoc As New XmlDocument
		Dim bSuccess As Boolean = False
		Dim strXML As String
		
		oReportDetails.ID = intReportID
		oReportDetails.GetReportDetails()
		' Escape XML's special characters in name and description: '&' => '&amp;', '<' => '&lt;' and so on
		oReportDetails.Name = System.Security.SecurityElement.Escape(oReportDetails.Name)
		oReportDetails.Description = System.Security.SecurityElement.Escape(oReportDetails.Description)		
		
		strXML = "<ReportDetails><ReportID>" & oReportDetails.ID.ToString() & _
				"</ReportID><ReportName>" & oReportDetails.Name & _
				"</ReportName><Description>" & oReportDetails.Description & _
				"</Description><Report><![CDATA[" & Replace(oReportDetails.Report, "]]>", "]]]]><![CDATA[>") & _
				"]]></Report></ReportDetails>"
		

		strXML = "<SystemReport>" & strXML & "</SystemReport>"
		xmlDoc.LoadXml(strXML)
		Return xmlDoc
    End Function

End Class
