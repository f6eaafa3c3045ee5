Imports versatility
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class LevelOfRisk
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

    <WebMethod()> Public Function GetLevelOfRiskData(ByVal intRecordTypeID As Integer, ByVal intConsequenceID As Integer, ByVal intLikelihoodID As Integer) As XmlDocument

        'Variable Declarations:

        Dim xmlDocOutput As New XmlDocument()           'XML Document to hold the XML data.
        Dim intRiskID As Integer = 0                    'record ID to load for the selected fields.
        Dim strOutput As String                         'string to hold the XML data.
        Dim dtrRows As SqlClient.SqlDataReader          'Data Reader for the SQL query.
        Dim strSQL As String                            'SQL Query.
        Dim strShortDesc As String = ""                 'String to hold the short description.
        Dim strDesc As String = ""                      'String to hold the full description.

        'Notifications - Booleans:

        Dim intI As Integer                             'iterator.
        Dim intJ As Integer                             'Slot ID.
        Dim dsData As DataSet                           'Data set to hold the return values.
        Dim blnContactSignOff() As Boolean              'Array to hold the ContactSignOff field.
        Dim blnContactOpen() As Boolean                 'Array to hold the ContactOpen field.
        Dim blnContactClosed() As Boolean               'Array to hold the ContactClosed field.

        ReDim blnContactSignOff(10)
        ReDim blnContactOpen(10)
        ReDim blnContactClosed(10)

        'Extract the details of the RiskID from the other fields in the table data.

        'Extract the data from the Risk Analysis Matrix table to obtain the RiskID:

        strSQL = "SELECT tbl_LevelOfRisk.ShortDescription, tbl_LevelOfRisk.Description, " _
                & "tbl_RiskAnalysisMatrix.RiskID FROM tbl_RiskAnalysisMatrix LEFT OUTER JOIN tbl_LevelOfRisk ON " _
                & "tbl_RiskAnalysisMatrix.RiskID = tbl_LevelOfRisk.RiskID WHERE tbl_RiskAnalysisMatrix.ConsequenceID = " _
                & intConsequenceID.ToString & " AND " _
                & "tbl_RiskAnalysisMatrix.LikelihoodID = " & intLikelihoodID.ToString
        dtrRows = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If dtrRows.Read Then
            If Not IsDBNull(dtrRows("RiskID")) Then
                intRiskID = dtrRows("RiskID")
            End If
            If Not IsDBNull(dtrRows("ShortDescription")) Then
                strShortDesc = dtrRows("ShortDescription")
            End If
            If Not IsDBNull(dtrRows("Description")) Then
                strDesc = dtrRows("Description")
            End If
        End If
        dtrRows.Close()
        dtrRows = Nothing

        'Now build up the notifications.

        If intRiskID <> 0 Then
            Dim systemTools As New SystemTools             'Admin object.
            systemTools.ConnectionString = strConnect       'Pass the connection string to the admin object.
            dsData = New DataSet
            'Obtain the notification details based upon the record type:
            Select Case intRecordTypeID
                Case RecordTypeEnum.hazard
                    dsData = systemTools.GetHazardContactSignOffRequirements(intRiskID, 0)
                Case RecordTypeEnum.incident
                    dsData = systemTools.GetIncidentContactSignOffRequirements(intConsequenceID, 0)
            End Select
            'Write the values to the arrays:
            For intI = 0 To dsData.Tables(0).Rows.Count - 1
                If Not IsDBNull(dsData.Tables(0).Rows(intI).Item("ContactSlotID")) Then
                    intJ = dsData.Tables(0).Rows(intI).Item("ContactSlotID")

                    If Not IsDBNull(dsData.Tables(0).Rows(intI).Item("SignOff")) Then
                        blnContactSignOff(intJ) = dsData.Tables(0).Rows(intI).Item("SignOff")
                    Else
                        blnContactSignOff(intJ) = False
                    End If

                    If Not IsDBNull(dsData.Tables(0).Rows(intI).Item("Notification1")) Then
                        blnContactOpen(intJ) = dsData.Tables(0).Rows(intI).Item("Notification1")
                    Else
                        blnContactOpen(intJ) = False
                    End If

                    If Not IsDBNull(dsData.Tables(0).Rows(intI).Item("Notification2")) Then
                        blnContactClosed(intJ) = dsData.Tables(0).Rows(intI).Item("Notification2")
                    Else
                        blnContactClosed(intJ) = False
                    End If
                End If
            Next
            dsData.Dispose()
            dsData = Nothing
            systemTools = Nothing
        End If

        strShortDesc = Replace(Replace(strShortDesc, "&", "&amp;"), "<", "&lt;")
        strDesc = Replace(Replace(strDesc, "&", "&amp;"), "<", "&lt;")

        strOutput = "<levelofrisk><riskdata><riskid>" & intRiskID.ToString _
                        & "</riskid><shortdescription>" & strShortDesc _
                        & "</shortdescription><description>" & strDesc _
                        & "</description><contactsignoff1>" & blnContactSignOff(1).ToString.ToLower _
                        & "</contactsignoff1><contactopen1>" & blnContactOpen(1).ToString.ToLower _
                        & "</contactopen1><contactclosed1>" & blnContactClosed(1).ToString.ToLower _
                        & "</contactclosed1><contactsignoff2>" & blnContactSignOff(2).ToString.ToLower _
                        & "</contactsignoff2><contactopen2>" & blnContactOpen(2).ToString.ToLower _
                        & "</contactopen2><contactclosed2>" & blnContactClosed(2).ToString.ToLower _
                        & "</contactclosed2><contactsignoff3>" & blnContactSignOff(3).ToString.ToLower _
                        & "</contactsignoff3><contactopen3>" & blnContactOpen(3).ToString.ToLower _
                        & "</contactopen3><contactclosed3>" & blnContactClosed(3).ToString.ToLower _
                        & "</contactclosed3><contactsignoff4>" & blnContactSignOff(4).ToString.ToLower _
                        & "</contactsignoff4><contactopen4>" & blnContactOpen(4).ToString.ToLower _
                        & "</contactopen4><contactclosed4>" & blnContactClosed(4).ToString.ToLower _
                        & "</contactclosed4><contactsignoff5>" & blnContactSignOff(5).ToString.ToLower _
                        & "</contactsignoff5><contactopen5>" & blnContactOpen(5).ToString.ToLower _
                        & "</contactopen5><contactclosed5>" & blnContactClosed(5).ToString.ToLower _
                        & "</contactclosed5><contactsignoff6>" & blnContactSignOff(6).ToString.ToLower _
                        & "</contactsignoff6><contactopen6>" & blnContactOpen(6).ToString.ToLower _
                        & "</contactopen6><contactclosed6>" & blnContactClosed(6).ToString.ToLower _
                        & "</contactclosed6><contactsignoff7>" & blnContactSignOff(7).ToString.ToLower _
                        & "</contactsignoff7><contactopen7>" & blnContactOpen(7).ToString.ToLower _
                        & "</contactopen7><contactclosed7>" & blnContactClosed(7).ToString.ToLower _
                        & "</contactclosed7><contactsignoff8>" & blnContactSignOff(8).ToString.ToLower _
                        & "</contactsignoff8><contactopen8>" & blnContactOpen(8).ToString.ToLower _
                        & "</contactopen8><contactclosed8>" & blnContactClosed(8).ToString.ToLower _
                        & "</contactclosed8><contactsignoff9>" & blnContactSignOff(9).ToString.ToLower _
                        & "</contactsignoff9><contactopen9>" & blnContactOpen(9).ToString.ToLower _
                        & "</contactopen9><contactclosed9>" & blnContactClosed(9).ToString.ToLower _
                        & "</contactclosed9><contactsignoff10>" & blnContactSignOff(10).ToString.ToLower _
                        & "</contactsignoff10><contactopen10>" & blnContactOpen(10).ToString.ToLower _
                        & "</contactopen10><contactclosed10>" & blnContactClosed(10).ToString.ToLower _
                        & "</contactclosed10></riskdata></levelofrisk>"

        'Finally, Output the String:
        xmlDocOutput.LoadXml(strOutput)
        Return xmlDocOutput

    End Function

End Class
