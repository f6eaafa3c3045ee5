' Reads and writes the application's configuration and workflow data through SqlHelper, always
' against the connection string held in ConnectionString, which must be set before any method
' runs. The label methods turn reader rows into Hashtables. The Get_New methods take a number from
' a stored procedure's single output parameter. The list methods bind a query's first result table
' to a web list control. The sign-off requirement methods pick one lettered column group from a
' contact settings table by risk or consequence level and join in one record's contact and
' sign-off, while the lock methods update one record's lock flag.
Option Strict On
Option Explicit On 

Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class SystemTools

#Region " Member Variables "

    ''' <summary>
    ''' Every method passes this straight to SqlHelper without checking it, so it has to be assigned
    ''' through ConnectionString before the first call.
    ''' </summary>
    Private _strConnectionString As String

#End Region

#Region " Public Properties "

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Builds a map from each SystemLabel to its CustomLabel, skipping rows where either column is
    ''' null. Any exception is caught by the outer Try, including the one Hashtable.Add raises for a
    ''' repeated SystemLabel. The caller then gets the entries added before the failure instead of
    ''' an error, or an empty table if the query itself fails.
    ''' </summary>
    Public Function LoadSystemLabels() As Hashtable
        Dim oLabels As New Hashtable

        Dim strSQL As String = "SELECT SystemLabel, CustomLabel FROM tbl_SystemLabels"

        Try
            Dim dtrLabels As SqlDataReader

            dtrLabels = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            ' The inner Try/Finally closes the reader even when reading or adding throws, before
            ' control reaches the outer Catch.
            Try
            Do While dtrLabels.Read()
                If Not IsDBNull(dtrLabels("SystemLabel")) Then
                    If Not IsDBNull(dtrLabels("CustomLabel")) Then
                        oLabels.Add(dtrLabels("SystemLabel"), dtrLabels("CustomLabel"))
                    End If
                End If
            Loop

            Finally
                dtrLabels.Close()
            End Try
            dtrLabels = Nothing

        Catch ex As Exception

        End Try

        Return oLabels
    End Function

    Public Function Get_NewHazard() As Integer
        Dim intRowsAffected As Integer
        Dim intNewHazard As Integer = -99

        Dim prmNewHazard As New SqlParameter
        prmNewHazard.DbType = DbType.Int32
        prmNewHazard.ParameterName = "@HazardID"
        ' Output-only, so no value is sent in; the number is read back only after ExecuteNonQuery
        ' has returned.
        prmNewHazard.Direction = ParameterDirection.Output

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.StoredProcedure, "sp_GetNextHazardID", prmNewHazard)
        ' This assignment always replaces the -99 start value with whatever the procedure put in
        ' the output parameter.
        intNewHazard = CType(prmNewHazard.Value, Integer)

        Return intNewHazard
    End Function

    Public Function Get_NewMail() As Integer
        Dim intRowsAffected As Integer
        Dim intNewMail As Integer = -99

        Dim prmNewMail As New SqlParameter
        prmNewMail.DbType = DbType.Int32
        prmNewMail.ParameterName = "@MailID"
        prmNewMail.Direction = ParameterDirection.Output

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.StoredProcedure, "sp_GetNextMailID", prmNewMail)
        intNewMail = CType(prmNewMail.Value, Integer)

        Return intNewMail
    End Function

    Public Function Get_NewIncident() As Integer
        Dim intRowsAffected As Integer
        Dim intNewIncident As Integer = -99

        Dim prmNewIncident As New SqlParameter
        prmNewIncident.DbType = DbType.Int32
        prmNewIncident.ParameterName = "@IncidentID"
        prmNewIncident.Direction = ParameterDirection.Output

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.StoredProcedure, "sp_GetNextIncidentID", prmNewIncident)
        intNewIncident = CType(prmNewIncident.Value, Integer)

        Return intNewIncident
    End Function

    Public Function Get_NewIncidentType() As Integer
        Dim intRowsAffected As Integer
        Dim intNewIncidentType As Integer = -99

        Dim prmNewIncidentType As New SqlParameter
        prmNewIncidentType.DbType = DbType.Int32
        prmNewIncidentType.ParameterName = "@IncidentTypeID"
        prmNewIncidentType.Direction = ParameterDirection.Output

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.StoredProcedure, "sp_GetNextIncidentTypeID", prmNewIncidentType)
        intNewIncidentType = CType(prmNewIncidentType.Value, Integer)

        Return intNewIncidentType
    End Function

    Public Function Get_NewRecordAction() As Integer
        Dim intRowsAffected As Integer
        Dim intNewRecordAction As Integer = -99

        Dim prmNewRecordAction As New SqlParameter
        prmNewRecordAction.DbType = DbType.Int32
        prmNewRecordAction.ParameterName = "@RecordActionID"
        prmNewRecordAction.Direction = ParameterDirection.Output

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.StoredProcedure, "sp_GetNextRecordActionID", prmNewRecordAction)
        intNewRecordAction = CType(prmNewRecordAction.Value, Integer)

        Return intNewRecordAction
    End Function

    ''' <summary>
    ''' Runs sp_GetTempAttachmentCount and returns the negated output value, so a count of 3 comes
    ''' back as -3 and a count of 0 stays 0.
    ''' </summary>
    Public Function Get_TempAttachmnetCount() As Integer
        Dim intRowsAffected As Integer
        Dim intTempAttachmentCount As Integer = 0

        Dim prmTempAttachmnetCount As New SqlParameter
        prmTempAttachmnetCount.DbType = DbType.Int32
        prmTempAttachmnetCount.ParameterName = "@TempAttachmentCount"
        prmTempAttachmnetCount.Direction = ParameterDirection.Output

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.StoredProcedure, "sp_GetTempAttachmentCount", prmTempAttachmnetCount)
        intTempAttachmentCount = CType(prmTempAttachmnetCount.Value, Integer)

        Return (intTempAttachmentCount * -1)
    End Function

    ''' <summary>
    ''' Fills a server ListBox from strQuery. The first result table is bound with the given value
    ''' and text fields, an optional "{ Select Below }" item with value "0" is put at the top, and
    ''' the item whose value matches intListValue is selected. It always returns True; a failing
    ''' query raises its exception to the caller.
    ''' </summary>
    Public Function Set_ListBox(ByVal oListControl As ListBox, ByVal strQuery As String, ByVal strValueField As String, ByVal strTextField As String, ByVal blnSelectBelow As Boolean, ByVal intListValue As Integer) As Boolean
        Dim dsListValues As DataSet = New DataSet
        Dim i As Integer

        dsListValues = SqlHelper.ExecuteDataset(_strConnectionString, CommandType.Text, strQuery)
        oListControl.DataSource = dsListValues.Tables(0).DefaultView
        oListControl.DataValueField = strValueField
        oListControl.DataTextField = strTextField
        ' The placeholder is inserted only after DataBind, because binding rebuilds the item list
        ' by default and would drop an item added before it.
        oListControl.DataBind()
        If blnSelectBelow = True Then
            oListControl.Items.Insert(0, New ListItem("{ Select Below }", "0"))
        End If
        ' Zero means no preselection, which also matches the placeholder's value "0". For
        ' intListValue 7, FindByValue("7") locates the item; when no item has that value it
        ' returns Nothing, IndexOf gives -1 and the current selection is kept.
        If intListValue <> 0 Then
            i = oListControl.Items.IndexOf(oListControl.Items.FindByValue(intListValue.ToString))
            If i <> -1 Then
                oListControl.SelectedIndex = i
            End If
        End If
        dsListValues = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Same steps as Set_ListBox, applied to an HtmlSelect, so the placeholder, preselection and
    ''' return rules are identical.
    ''' </summary>
    Public Function Set_HTMLListBox(ByVal oListControl As HtmlControls.HtmlSelect, ByVal strQuery As String, ByVal strValueField As String, ByVal strTextField As String, ByVal blnSelectBelow As Boolean, ByVal intListValue As Integer) As Boolean
        Dim dsListValues As DataSet = New DataSet
        Dim i As Integer

        dsListValues = SqlHelper.ExecuteDataset(_strConnectionString, CommandType.Text, strQuery)
        oListControl.DataSource = dsListValues.Tables(0).DefaultView
        oListControl.DataValueField = strValueField
        oListControl.DataTextField = strTextField
        oListControl.DataBind()
        If blnSelectBelow = True Then
            oListControl.Items.Insert(0, New ListItem("{ Select Below }", "0"))
        End If
        If intListValue <> 0 Then
            i = oListControl.Items.IndexOf(oListControl.Items.FindByValue(intListValue.ToString))
            If i <> -1 Then
                oListControl.SelectedIndex = i
            End If
        End If
        dsListValues = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Maps each ContactSlotID, as a string key such as "3", to its SystemLabel, reading in slot
    ''' order and leaving out slots whose label is null. An exception, for instance from a repeated
    ''' slot ID on Add, ends the loop, and the entries gathered so far are returned.
    ''' </summary>
    Public Function GetHazardContactLabels() As Hashtable
        Dim oLabels As New Hashtable

        Dim strSQL As String = "SELECT ContactSlotID, SystemLabel FROM tbl_HazardContactSettings ORDER BY ContactSlotID"

        Try
            Dim intContactSlot As Integer
            Dim dtrLabels As SqlDataReader

            dtrLabels = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            intContactSlot = 0
            Do While dtrLabels.Read()
                If Not IsDBNull(dtrLabels("SystemLabel")) Then
                    intContactSlot = CType(dtrLabels("ContactSlotID"), Integer)
                    oLabels.Add(intContactSlot.ToString, dtrLabels("SystemLabel"))
                End If
            Loop

            dtrLabels.Close()
            dtrLabels = Nothing

        Catch ex As Exception

        End Try

        Return oLabels
    End Function

    ''' <summary>
    ''' Returns every hazard contact slot's full settings ordered by slot, including the five
    ''' lettered groups A to E, each with a sign-off column and two notification columns.
    ''' </summary>
    Public Function GetHazardContactSettings() As DataSet
        Dim strSQL As String = "SELECT ContactSlotID, SiteID, SystemLabel, RecNum, ASignOff, ANotification1, ANotification2, BSignOff, BNotification1, BNotification2, CSignOff, CNotification1, CNotification2, DSignOff, DNotification1, DNotification2, ESignOff, ENotification1, ENotification2, SysReplication FROM tbl_HazardContactSettings ORDER BY ContactSlotID"
        Dim dsHazardContacts As DataSet

        dsHazardContacts = SqlHelper.ExecuteDataset(_strConnectionString, CommandType.Text, strSQL)

        Return dsHazardContacts
    End Function

    ''' <summary>
    ''' Same columns and order as GetHazardContactSettings, read from the incident settings table.
    ''' </summary>
    Public Function GetIncidentContactSettings() As DataSet
        Dim strSQL As String = "SELECT ContactSlotID, SiteID, SystemLabel, RecNum, ASignOff, ANotification1, ANotification2, BSignOff, BNotification1, BNotification2, CSignOff, CNotification1, CNotification2, DSignOff, DNotification1, DNotification2, ESignOff, ENotification1, ENotification2, SysReplication FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"
        Dim dsIncidentContacts As DataSet

        dsIncidentContacts = SqlHelper.ExecuteDataset(_strConnectionString, CommandType.Text, strSQL)

        Return dsIncidentContacts
    End Function

    ''' <summary>
    ''' Returns one row per hazard contact slot with the SignOff, Notification1 and Notification2
    ''' settings of the group chosen by intRiskID, plus ContactID and CurrentSignOff for
    ''' intHazardID. Those last two come from correlated subqueries on the same slot, so either is
    ''' null when the hazard has no matching row for that slot.
    ''' </summary>
    Public Function GetHazardContactSignOffRequirements(ByVal intRiskID As Integer, ByVal intHazardID As Integer) As DataSet
        Dim strSQL As String
        Dim dsContacts As DataSet

        ' Risk 1 reads the A columns, 2 the B columns, 3 the C columns and 4 the D columns; the E
        ' group is not used here, and only these four values assign strSQL.
        Select Case intRiskID
            Case 1
                strSQL = "SELECT tbl_HazardContactSettings.ContactSlotID, tbl_HazardContactSettings.ASignOff AS SignOff, tbl_HazardContactSettings.ANotification1 AS Notification1, tbl_HazardContactSettings.ANotification2 AS Notification2, (select RecNum from tbl_HazardContacts where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_HazardSignOff where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_HazardContactSettings ORDER BY ContactSlotID"
            Case 2
                strSQL = "SELECT tbl_HazardContactSettings.ContactSlotID, tbl_HazardContactSettings.BSignOff AS SignOff, tbl_HazardContactSettings.BNotification1 AS Notification1, tbl_HazardContactSettings.BNotification2 AS Notification2, (select RecNum from tbl_HazardContacts where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_HazardSignOff where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_HazardContactSettings ORDER BY ContactSlotID"
            Case 3
                strSQL = "SELECT tbl_HazardContactSettings.ContactSlotID, tbl_HazardContactSettings.CSignOff AS SignOff, tbl_HazardContactSettings.CNotification1 AS Notification1, tbl_HazardContactSettings.CNotification2 AS Notification2, (select RecNum from tbl_HazardContacts where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_HazardSignOff where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_HazardContactSettings ORDER BY ContactSlotID"
            Case 4
                strSQL = "SELECT tbl_HazardContactSettings.ContactSlotID, tbl_HazardContactSettings.DSignOff AS SignOff, tbl_HazardContactSettings.DNotification1 AS Notification1, tbl_HazardContactSettings.DNotification2 AS Notification2, (select RecNum from tbl_HazardContacts where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_HazardSignOff where HazardID = " & intHazardID.ToString & " and ContactSlotID = tbl_HazardContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_HazardContactSettings ORDER BY ContactSlotID"
        End Select

        ' Because each query aliases its group to SignOff, Notification1 and Notification2,
        ' callers read the result the same way whichever level was chosen.
        dsContacts = SqlHelper.ExecuteDataset(_strConnectionString, CommandType.Text, strSQL)

        Return dsContacts
    End Function

    ''' <summary>
    ''' Incident counterpart of GetHazardContactSignOffRequirements, with the same result columns
    ''' and the same null rules for ContactID and CurrentSignOff.
    ''' </summary>
    Public Function GetIncidentContactSignOffRequirements(ByVal intConsequenceID As Integer, ByVal intIncidentID As Integer) As DataSet
        Dim strSQL As String
        Dim dsContacts As DataSet

        ' The letters run in reverse here: consequence 1 reads the E columns, 2 D, 3 C, 4 B and 5
        ' A, so consequence 5 uses the same group as hazard risk 1.
        Select Case intConsequenceID
            Case 1
                strSQL = "SELECT tbl_IncidentContactSettings.ContactSlotID, tbl_IncidentContactSettings.ESignOff AS SignOff, tbl_IncidentContactSettings.ENotification1 AS Notification1, tbl_IncidentContactSettings.ENotification2 AS Notification2, (select RecNum from tbl_IncidentContacts where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_IncidentSignOff where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"
            Case 2
                strSQL = "SELECT tbl_IncidentContactSettings.ContactSlotID, tbl_IncidentContactSettings.DSignOff AS SignOff, tbl_IncidentContactSettings.DNotification1 AS Notification1, tbl_IncidentContactSettings.DNotification2 AS Notification2, (select RecNum from tbl_IncidentContacts where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_IncidentSignOff where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"
            Case 3
                strSQL = "SELECT tbl_IncidentContactSettings.ContactSlotID, tbl_IncidentContactSettings.CSignOff AS SignOff, tbl_IncidentContactSettings.CNotification1 AS Notification1, tbl_IncidentContactSettings.CNotification2 AS Notification2, (select RecNum from tbl_IncidentContacts where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_IncidentSignOff where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"
            Case 4
                strSQL = "SELECT tbl_IncidentContactSettings.ContactSlotID, tbl_IncidentContactSettings.BSignOff AS SignOff, tbl_IncidentContactSettings.BNotification1 AS Notification1, tbl_IncidentContactSettings.BNotification2 AS Notification2, (select RecNum from tbl_IncidentContacts where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_IncidentSignOff where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"
            Case 5
                strSQL = "SELECT tbl_IncidentContactSettings.ContactSlotID, tbl_IncidentContactSettings.ASignOff AS SignOff, tbl_IncidentContactSettings.ANotification1 AS Notification1, tbl_IncidentContactSettings.ANotification2 AS Notification2, (select RecNum from tbl_IncidentContacts where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS ContactID, (select SignOff from tbl_IncidentSignOff where IncidentID = " & intIncidentID.ToString & " and ContactSlotID = tbl_IncidentContactSettings.ContactSlotID) AS CurrentSignOff FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"
        End Select

        dsContacts = SqlHelper.ExecuteDataset(_strConnectionString, CommandType.Text, strSQL)

        Return dsContacts
    End Function

    ''' <summary>
    ''' Writes intStatus into HazardLocked for one hazard and returns True when at least one row
    ''' changed, or False when no hazard has that ID. The value is written as given; nothing here
    ''' limits it to particular values.
    ''' </summary>
    Public Function Lock_Unlock_Hazard(ByVal intHazardID As Integer, ByVal intStatus As Integer) As Boolean
        Dim blnResult As Boolean = False
        Dim intRows As Integer
        Dim strSQL As String

        strSQL = "UPDATE tbl_Hazards SET HazardLocked = " & intStatus.ToString & " WHERE HazardID = " & intHazardID.ToString
        intRows = CInt(SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL))
        If intRows <> 0 Then
            blnResult = True
        End If

        Return blnResult

    End Function

    ''' <summary>
    ''' Same as GetHazardContactLabels, over the incident settings table, with the same keys,
    ''' ordering and exception behaviour.
    ''' </summary>
    Public Function GetIncidentContactLabels() As Hashtable
        Dim oLabels As New Hashtable

        Dim strSQL As String = "SELECT ContactSlotID, SystemLabel FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"

        Try
            Dim intContactSlot As Integer
            Dim dtrLabels As SqlDataReader

            dtrLabels = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            intContactSlot = 0
            Do While dtrLabels.Read()
                If Not IsDBNull(dtrLabels("SystemLabel")) Then
                    intContactSlot = CType(dtrLabels("ContactSlotID"), Integer)
                    oLabels.Add(intContactSlot.ToString, dtrLabels("SystemLabel"))
                End If
            Loop

            dtrLabels.Close()
            dtrLabels = Nothing

        Catch ex As Exception

        End Try

        Return oLabels
    End Function

    ''' <summary>
    ''' Incident counterpart of Lock_Unlock_Hazard: sets IncidentLocked for one incident and returns
    ''' True only when a row was updated.
    ''' </summary>
    Public Function Lock_Unlock_Incident(ByVal intIncidentID As Integer, ByVal intStatus As Integer) As Boolean
        Dim blnResult As Boolean = False
        Dim intRows As Integer
        Dim strSQL As String

        strSQL = "UPDATE tbl_Incidents SET IncidentLocked = " & intStatus.ToString & " WHERE IncidentID = " & intIncidentID.ToString
        intRows = CInt(SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL))
        If intRows <> 0 Then
            blnResult = True
        End If

        Return blnResult

    End Function

#End Region

End Class
