Imports versatility
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class GotoHazard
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

    <WebMethod()> Public Function CheckHazard(ByVal intHazardID As Integer, ByVal intUserID As Integer, ByVal intFMode As Integer) As XmlDocument

        'Variable Declarations:

        Dim intSecurity As Integer                      'Store the security return value.
        Dim xmlDocOutput As New XmlDocument()           'XmlDocument for outputting the link Generation result.
        Dim strOutput As String                         'String for writing out the data as XML.
        Dim strRecordValid As String = "False"           'String to store if the hazard ID is valid or not.
        Dim strUserValid As String = "False"            'String to store if the user has access to this record.
        Dim strSysMessage As String                     'String to store the system message.
        Dim dtrHazard As SqlClient.SqlDataReader        'SQL Data Reader for extracting information.
        Dim strSQL As String                            'String for storing any SQL Queries.
        Dim intHazardLocked As Integer = 0              'Stores the RecNum from tbl_Hazards.HazardLocked.
        Dim strLockedBy As String = "Unknown"           'Stores the persons name which has the hazard locked.

        'Check the hazard number is a valid one:

        strSQL = "SELECT HazardLocked, " _
                    & "(Select (FirstName + ' ' + Surname) From tbl_Contacts Where RecNum = HazardLocked) AS LockedBy " _
                    & "FROM tbl_Hazards " _
                    & "WHERE HazardID = " & intHazardID.ToString
        dtrHazard = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If dtrHazard.Read Then

            strRecordValid = "True"

            If Not IsDBNull(dtrHazard("HazardLocked")) Then
                intHazardLocked = dtrHazard("HazardLocked")
            Else
                intHazardLocked = 0
            End If


            If Not IsDBNull(dtrHazard("LockedBy")) Then
                strLockedBy = dtrHazard("LockedBy")
            End If

        Else
            strRecordValid = "False"
        End If

        dtrHazard.Close()

        'Now check the security:

        If strRecordValid = "True" Then

            Dim securityChecker As New SecurityCheck
            securityChecker.UserID = intUserID
            intSecurity = securityChecker.CheckHazard(intHazardID, intUserID)
            If intSecurity <> 0 Then
                strUserValid = "True"
            Else
                strUserValid = "False"
            End If
            strSysMessage = "System Message: " & intSecurity.ToString
            securityChecker = Nothing

        End If

        dtrHazard = Nothing

        'Output the XmlDocument.
        strOutput = "<checkhazard><hazarddata><hazardid>" _
                                        & intHazardID.ToString _
                                        & "</hazardid><hazardvalid>" _
                                        & strRecordValid.ToLower _
                                        & "</hazardvalid><uservalid>" _
                                        & strUserValid.ToLower _
                                        & "</uservalid><fmode>" _
                                        & intFMode.ToString _
                                        & "</fmode><hazardlocked>" _
                                        & intHazardLocked.ToString _
                                        & "</hazardlocked><lockedby>" _
                                        & System.Security.SecurityElement.Escape(strLockedBy) _
                                        & "</lockedby><sysmessage>" _
                                        & strSysMessage _
                                        & "</sysmessage></hazarddata></checkhazard>"

        xmlDocOutput.LoadXml(strOutput)
        Return xmlDocOutput

    End Function

End Class
