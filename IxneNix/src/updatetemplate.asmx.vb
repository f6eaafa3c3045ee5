Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml


<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class updatetemplate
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
	''' Loads the template through the DSN connection string and wraps it in UpdateTemplate and
	''' TemplateData. TemplateName, Subject, MailTo, MailCc and MailBcc are
	''' XML-escaped.
	''' </summary>
	<WebMethod()> Public Function UpdateTemplate(ByVal intTemplateID As Integer) As XmlDocument
		Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
		Dim oRUTemplateDetails As New RecordUpdateTemplateDetails
		Dim xmlDoc As New XmlDocument
		Dim bSuccess As Boolean = False
		Dim strXML As String
		
		' The connection string and id are set before GetUpdateTemplateDetails is called.
		oRUTemplateDetails.ConnectionString = strConnect
		oRUTemplateDetails.TemplateID = intTemplateID
		oRUTemplateDetails.GetUpdateTemplateDetails()
		' Escape XML's special characters in name and subject: '&' => '&amp;', '<' => '&lt;' and so on
		oRUTemplateDetails.TemplateName = System.Security.SecurityElement.Escape(oRUTemplateDetails.TemplateName)
		oRUTemplateDetails.Subject = System.Security.SecurityElement.Escape(oRUTemplateDetails.Subject)		
		
		strXML = "<TemplateData><TemplateName>" & oRUTemplateDetails.TemplateName & _
				"</TemplateName><UpdateTypeID>" & oRUTemplateDetails.UpdateTypeID.ToString() & _
				"</UpdateTypeID><MailTo>" & System.Security.SecurityElement.Escape(oRUTemplateDetails.MailTo) & _
				"</MailTo><MailCc>" & System.Security.SecurityElement.Escape(oRUTemplateDetails.MailCc) & _
				"</MailCc><MailBcc>" & System.Security.SecurityElement.Escape(oRUTemplateDetails.MailBcc) & _
				"</MailBcc><Subject>" & oRUTemplateDetails.Subject & _
				"</Subject><Body><![CDATA[" & Replace(oRUTemplateDetails.Body, "]]>", "]]]]><![CDATA[>") & _
				"]]></Body><SignatureID>" & oRUTemplateDetails.SignatureID.ToString() & "</SignatureID></TemplateData>"

		strXML = "<UpdateTemplate>" & strXML & "</UpdateTemplate>"
		xmlDoc.LoadXml(strXML)
		Return xmlDoc

	End Function

End Class
