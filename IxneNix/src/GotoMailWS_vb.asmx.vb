Imports versatility
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class GotoMail
    Inherits System.Web.Services.WebService
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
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

    <WebMethod(EnableSession:=True)> Public Function CheckMail(ByVal intMailID As Integer, ByVal intUserID As Integer, ByVal intFMode As Integer) As XmlDocument

        'Variable Declarations:

        Dim xmlDocOutput As New XmlDocument()           'XmlDocument for outputting the link Generation result.
        Dim strOutput As String                         'String for writing out the data as XML.
        Dim strRecordValid As String = "False"           'String to store if the mail ID is valid or not.
        Dim strUserValid As String = "False"            'String to store if the user has access to this record.
        Dim strSysMessage As String                     'String to store the system message.
        Dim dtrHazard As SqlClient.SqlDataReader        'SQL Data Reader for extracting information.
        Dim strSQL As String                            'String for storing any SQL Queries.

        'Check the mail number is a valid one:

        strSQL = "SELECT MailID FROM tbl_Mailbox WHERE MailID = " & intMailID.ToString
        dtrHazard = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If dtrHazard.Read Then
            strRecordValid = "True"
        Else
            strRecordValid = "False"
        End If

        dtrHazard.Close()
        dtrHazard = Nothing

        'Now check the user: a mail is open to the user signed on in this session, as in email_details.
        Dim oSecurityCheck As New SecurityCheck
        If oSecurityCheck.RunCheck() AndAlso oSecurityCheck.UserID = intUserID Then strUserValid = "True"

        'Output the XmlDocument.
        strOutput = "<checkmail><maildata><mailid>" _
                            & intMailID.ToString _
                            & "</mailid><mailvalid>" _
                            & strRecordValid.ToLower _
                            & "</mailvalid><uservalid>" _
                            & strUserValid.ToLower _
                            & "</uservalid><fmode>" _
                            & intFMode.ToString _
                            & "</fmode><sysmessage>" _
                            & strSysMessage _
                            & "</sysmessage></maildata></checkmail>"

        xmlDocOutput.LoadXml(strOutput)
        Return xmlDocOutput

    End Function
End Class
