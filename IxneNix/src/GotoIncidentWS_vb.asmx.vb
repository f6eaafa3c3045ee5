Imports versatility
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class GotoIncident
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

    <WebMethod()> Public Function CheckIncident(ByVal intIncidentID As Integer, ByVal intUserID As Integer, ByVal intFMode As Integer) As XmlDocument

        'Variable Declarations:

        Dim intSecurity As Integer                      'Store the security return value.
        Dim xmlDocOutput As New XmlDocument()           'XmlDocument for outputting the link Generation result.
        Dim strOutput As String                         'String for writing out the data as XML.
        Dim strRecordValid As String = "False"           'String to store if the incident ID is valid or not.
        Dim strUserValid As String = "False"            'String to store if the user has access to this record.
        Dim strSysMessage As String                     'String to store the system message.
        Dim dtrIncident As SqlClient.SqlDataReader      'SQL Data Reader for extracting information.
        Dim strSQL As String                            'String for storing any SQL Queries.
        Dim intIncidentLocked As Integer = 0            'Stores the RecNum from tbl_Incidents.IncidentLocked.
        Dim strLockedBy As String = "Unknown"           'Stores the persons name which has the incident locked.

        'Check the incident number is a valid one:

        strSQL = "SELECT IncidentLocked, " _
                    & "(Select (FirstName + ' ' + Surname) From tbl_Contacts Where RecNum = IncidentLocked) AS LockedBy " _
                    & "FROM tbl_Incidents " _
                    & "WHERE IncidentID = " & intIncidentID.ToString
        dtrIncident = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If dtrIncident.Read Then

            strRecordValid = "True"
            If Not IsDBNull(dtrIncident("IncidentLocked")) Then
                intIncidentLocked = dtrIncident("IncidentLocked")
            Else
                intIncidentLocked = 0
            End If


            If Not IsDBNull(dtrIncident("LockedBy")) Then
                strLockedBy = dtrIncident("LockedBy")
            End If

        Else
            strRecordValid = "False"
        End If

        dtrIncident.Close()

        'Now check the security:

        If strRecordValid = "True" Then

            Dim securityChecker As New SecurityCheck
            securityChecker.UserID = intUserID
            intSecurity = securityChecker.CheckIncident(intIncidentID, intUserID)
            If intSecurity <> 0 Then
                strUserValid = "True"
            Else
                strUserValid = "False"
            End If
            strSysMessage = "System Message: " & intSecurity.ToString
            securityChecker = Nothing

        End If

        dtrIncident = Nothing

        'Output the XmlDocument.
        strOutput = "<checkincident><incidentdata><incidentid>" _
                            & intIncidentID.ToString _
                            & "</incidentid><incidentvalid>" _
                            & strRecordValid.ToLower _
                            & "</incidentvalid><uservalid>" _
                            & strUserValid.ToLower _
                            & "</uservalid><fmode>" _
                            & intFMode.ToString _
                            & "</fmode><incidentlocked>" _
                            & intIncidentLocked.ToString _
                            & "</incidentlocked><lockedby>" _
                            & System.Security.SecurityElement.Escape(strLockedBy) _
                            & "</lockedby><sysmessage>" _
                            & strSysMessage _
                            & "</sysmessage></incidentdata></checkincident>"

        xmlDocOutput.LoadXml(strOutput)
        Return xmlDocOutput

    End Function

End Class
