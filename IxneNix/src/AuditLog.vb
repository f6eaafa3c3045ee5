' Reads and writes audit entries in tbl_RecordAudit, each entry recording one action taken on a
' parent record. Update_AuditLog inserts a row under a fresh action count obtained from
' SystemTools and returns that count. The caller then passes the count to CommitAttachments to
' attach pending attachment rows, or to MarkAsRead and Get_AuditLogDetails to find the same entry
' again. Get_AuditLogDetails copies one joined row into the private fields, which the properties
' then expose. ConnectionString must be set before any method runs, and Region before
' Get_AuditLogDetails so dates come out in the wanted layout.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data


Public Class AuditLog

    ''' <summary>
    ''' Every method opens its own command with this string, and Update_AuditLog also passes it on
    ''' to SystemTools.
    ''' </summary>
    Dim _strConnectionString As String
    ''' <summary>
    ''' Read only by Get_AuditLogDetails, which hands it to DateFormat to choose the date layout.
    ''' </summary>
    Dim _intRegionID As Integer

    ''' <summary>
    ''' The fields from here to _strMessage are filled by Get_AuditLogDetails; Update_AuditLog takes
    ''' everything from its arguments and reads none of them.
    ''' </summary>
    Dim _intLoggedByID As Integer
    Dim _strLoggedByFirstName As String
    Dim _strLoggedByLastName As String

    Dim _intParentID As Integer
    Dim _intParentTypeID As Integer
    Dim _intLinkID As Integer
    Dim _intSiteID As Integer

    ''' <summary>
    ''' Set to 1 when the loaded row's IsUnRead is true, and to 0 when it is false or null.
    ''' </summary>
    Dim _intIsUnread As Integer
    Dim _intActionID As Integer
    Dim _strActionName As String
    ''' <summary>
    ''' This field and _strPerformedOn hold display text produced by DateFormat.DisplayFormat, not
    ''' the stored date values.
    ''' </summary>
    Dim _strActionDate As String
    Dim _strPerformedOn As String
    ''' <summary>
    ''' Worked time as hh:mm:ss text with a suffix, or "(not applicable)" when the TimeWorked column
    ''' is null.
    ''' </summary>
    Dim _strActionTime As String
    Dim _strDescription As String

    Dim _strMailFrom As String
    Dim _strMailTo As String
    Dim _strMailCc As String
    Dim _strMailBcc As String
    Dim _strSubject As String
    ''' <summary>
    ''' Filled from the Notes column of the audit row.
    ''' </summary>
    Dim _strMessage As String

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property LoggedByID() As Integer
        Get
            Return _intLoggedByID
        End Get
        Set(ByVal Value As Integer)
            _intLoggedByID = Value
        End Set
    End Property

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal Value As Integer)
            _intRegionID = Value
        End Set
    End Property

    Public Property LoggedByFirstName() As String
        Get
            Return _strLoggedByFirstName
        End Get
        Set(ByVal Value As String)
            _strLoggedByFirstName = Value
        End Set
    End Property

    Public Property LoggedByLastName() As String
        Get
            Return _strLoggedByLastName
        End Get
        Set(ByVal Value As String)
            _strLoggedByLastName = Value
        End Set
    End Property

    Public Property ParentID() As Integer
        Get
            Return _intParentID
        End Get
        Set(ByVal Value As Integer)
            _intParentID = Value
        End Set
    End Property

    Public Property ParentTypeID() As Integer
        Get
            Return _intParentTypeID
        End Get
        Set(ByVal Value As Integer)
            _intParentTypeID = Value
        End Set
    End Property

    Public Property LinkID() As Integer
        Get
            Return _intLinkID
        End Get
        Set(ByVal Value As Integer)
            _intLinkID = Value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            Return _intSiteID
        End Get
        Set(ByVal Value As Integer)
            _intSiteID = Value
        End Set
    End Property

    Public Property ActionID() As Integer
        Get
            Return _intActionID
        End Get
        Set(ByVal Value As Integer)
            _intActionID = Value
        End Set
    End Property

    Public Property IsUnread() As Integer
        Get
            Return _intIsUnread
        End Get
        Set(ByVal Value As Integer)
            _intIsUnread = Value
        End Set
    End Property

    Public Property ActionName() As String
        Get
            Return _strActionName
        End Get
        Set(ByVal Value As String)
            _strActionName = Value
        End Set
    End Property

    Public Property ActionDate() As String
        Get
            Return _strActionDate
        End Get
        Set(ByVal Value As String)
            _strActionDate = Value
        End Set
    End Property

    Public Property PerformedOn() As String
        Get
            Return _strPerformedOn
        End Get
        Set(ByVal Value As String)
            _strPerformedOn = Value
        End Set
    End Property

    Public Property ActionTime() As String
        Get
            Return _strActionTime
        End Get
        Set(ByVal Value As String)
            _strActionTime = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set(ByVal Value As String)
            _strDescription = Value
        End Set
    End Property

    Public Property MailFrom() As String
        Get
            Return _strMailFrom
        End Get
        Set(ByVal Value As String)
            _strMailFrom = Value
        End Set
    End Property

    Public Property MailTo() As String
        Get
            Return _strMailTo
        End Get
        Set(ByVal Value As String)
            _strMailTo = Value
        End Set
    End Property

    Public Property MailCc() As String
        Get
            Return _strMailCc
        End Get
        Set(ByVal Value As String)
            _strMailCc = Value
        End Set
    End Property

    Public Property MailBcc() As String
        Get
            Return _strMailBcc
        End Get
        Set(ByVal Value As String)
            _strMailBcc = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _strSubject
        End Get
        Set(ByVal Value As String)
            _strSubject = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _strMessage
        End Get
        Set(ByVal Value As String)
            _strMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears the unread flag on the entry with this action count and sets SysReplication to the
    ''' given site's bit alone, replacing the value the column held before. Returns True only when
    ''' at least one row changed; any exception from the command is swallowed and the result stays
    ''' False.
    ''' </summary>
    Public Function MarkAsRead(ByVal intActionCount As Integer, ByVal intSiteID As Integer) As Boolean

        MarkAsRead = False
        ' Each site gets one bit, so site 3 gives 2^3 = 8. The power is computed as a Double and
        ' then converted to Integer, so site 31 or higher overflows and throws; this line sits
        ' before the Try, so that exception reaches the caller.
        Dim intReplication As Integer = 2 ^ intSiteID
        Dim intCount As Integer
        Dim strSQL As String = "UPDATE tbl_RecordAudit SET IsUnRead = 0, SysReplication = " & intReplication.ToString() _
        & " WHERE ActionCount = " & intActionCount.ToString()

        Try

            intCount = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)

            If intCount > 0 Then
                MarkAsRead = True
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Inserts one audit row and returns the action count it was stored under, whether or not the
    ''' insert reported any rows. Unlike MarkAsRead, this method does not catch database errors, so
    ''' they reach the caller.
    ''' </summary>
    Public Function Update_AuditLog(ByVal intParentID As Integer, ByVal intParentTypeID As Integer, ByVal intLinkID As Integer, ByVal intSiteID As Integer, _
    ByVal intActionID As Integer, ByVal intLoggedByID As Integer, ByVal strActionDesc As String, ByVal strMailFrom As String, _
    ByVal strMailTo As String, ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strSubject As String, ByVal strBodyText As String, _
    ByVal strPerformedOn As String, ByVal intTotalSecs As Integer, ByVal intResolvedByID As Integer, ByVal intSendMail As Integer, _
    ByVal intIsUnRead As Integer) As Integer

        Dim intCount As Integer
        Dim oSystemTools As SystemTools
        oSystemTools = New SystemTools()
        ' SystemTools reads the same database, so it needs this object's connection string before
        ' Get_NewRecordAction is called.
        oSystemTools.ConnectionString = _strConnectionString

        ' The action count is fetched before the insert so the same number can be stored in the
        ' row and returned to the caller.
        Dim intNewActionCount As Integer = oSystemTools.Get_NewRecordAction()
        Dim intReplication As Integer = 2 ^ intSiteID

        ' A missing or unparseable value falls back to the current time. For example, Nothing or
        ' "yesterday" becomes now in the form yyyy/MM/dd HH:mm:ss.
        If IsDate(strPerformedOn) = False Then
            ' The time is 24-hour, so 2:05 pm is written as 14:05:00.
            strPerformedOn = Format(Now(), "yyyy/MM/dd HH:mm:ss")
        End If

        ' Columns are matched to the VALUES list by position, so both lists must keep the same
        ' order.
        Dim strInsertCols As String = "(ActionCount, ParentID, ParentTypeID, LinkID, SiteID, ActionID, ActionDate, LoggedByID, Description, " _
        & "MailFrom, MailTo, MailCc, MailBcc, Subject, Notes, PerformedOn, TimeWorked, ResUserID, SendMail, IsUnread, SysReplication)"

        Dim strInsertValues As String = "(@ActionCount, @ParentID, @ParentTypeID, @LinkID, @SiteID, @ActionID, @ActionDate, @LoggedByID, @Description, " _
        & "@MailFrom, @MailTo, @MailCc, @MailBcc, @Subject, @Notes, @PerformedOn, @TimeWorked, @ResUserID, @SendMail, @IsUnread, @SysReplication)"

        Dim strSql As String = "INSERT INTO tbl_RecordAudit " & strInsertCols & " VALUES " & strInsertValues

        ' Concatenating with "" turns a Nothing argument into an empty string, so each text
        ' parameter carries a value. ActionDate is always the current time, whatever
        ' strPerformedOn says.
        Dim arrParams() As SqlParameter = { _
            New SqlParameter("@ActionCount", intNewActionCount), _
            New SqlParameter("@ParentID", intParentID), _
            New SqlParameter("@ParentTypeID", intParentTypeID), _
            New SqlParameter("@LinkID", intLinkID), _
            New SqlParameter("@SiteID", intSiteID), _
            New SqlParameter("@ActionID", intActionID), _
            New SqlParameter("@ActionDate", Format(Now(), "yyyy/MM/dd HH:mm:ss")), _
            New SqlParameter("@LoggedByID", intLoggedByID), _
            New SqlParameter("@Description", "" & strActionDesc), _
            New SqlParameter("@MailFrom", "" & strMailFrom), _
            New SqlParameter("@MailTo", "" & strMailTo), _
            New SqlParameter("@MailCc", "" & strMailCc), _
            New SqlParameter("@MailBcc", "" & strMailBcc), _
            New SqlParameter("@Subject", "" & strSubject), _
            New SqlParameter("@Notes", "" & strBodyText), _
            New SqlParameter("@PerformedOn", "" & strPerformedOn), _
            New SqlParameter("@TimeWorked", intTotalSecs), _
            New SqlParameter("@ResUserID", intResolvedByID), _
            New SqlParameter("@SendMail", intSendMail), _
            New SqlParameter("@IsUnread", intIsUnRead), _
            New SqlParameter("@SysReplication", intReplication)}

        intCount = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSql, arrParams)

        Update_AuditLog = intNewActionCount

    End Function

    ''' <summary>
    ''' Points every attachment row saved under strUpdateGUID at the given audit entry, and returns
    ''' how many rows changed, which is 0 when no row carries that GUID. Pass the count returned by
    ''' Update_AuditLog so the attachments belong to that entry.
    ''' </summary>
    Public Function CommitAttachments(ByVal strUpdateGUID As String, ByVal intActionCount As Integer) As Integer

        CommitAttachments = 0
        Dim strSQL As String = "UPDATE tbl_RecordAuditAttach SET ActionCount = @ActionCount WHERE UpdateGUID = @UpdateGUID"
        Dim intCount As Integer

        intCount = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, _
            New SqlParameter("@ActionCount", intActionCount), _
            New SqlParameter("@UpdateGUID", "" & strUpdateGUID))

        Return intCount

    End Function

    ''' <summary>
    ''' Loads the entry with this action count into the fields and returns True. When no row
    ''' matches, it returns False and leaves every field as it was. Because of the inner joins, an
    ''' entry whose LoggedByID has no contact, or whose ActionID has no action, also returns False.
    ''' </summary>
    Public Function Get_AuditLogDetails(ByVal intActionCount As Integer) As Boolean

        Get_AuditLogDetails = False

        Dim objReader As SqlDataReader
        ' With Region 2, dates render as dd/MM/yyyy h:mm:ss tt; any other value gives MM/dd/yyyy
        ' h:mm:ss tt.
        Dim objDateTime As New DateFormat()
        objDateTime.Region = _intRegionID

        Dim strSQL As String = "SELECT tbl_RecordAudit.ParentID, tbl_RecordAudit.ParentTypeID, tbl_RecordAudit.LinkID, tbl_RecordAudit.SiteID, " _
        & "tbl_RecordAudit.ActionID, tbl_RecordAudit.ActionDate, " _
        & "tbl_RecordAudit.PerformedOn, tbl_RecordAudit.TimeWorked, tbl_RecordAudit.LoggedByID, tbl_RecordAudit.Description, " _
        & "tbl_RecordAudit.Subject, tbl_RecordAudit.Notes, tbl_RecordAudit.MailFrom, tbl_RecordAudit.MailTo, " _
        & "tbl_RecordAudit.MailCc, tbl_RecordAudit.MailBcc, " _
        & "tbl_Contacts.FirstName, tbl_Contacts.Surname, tbl_RecordActions.ActionName, IsUnRead " _
        & "FROM tbl_RecordAudit INNER JOIN tbl_Contacts On tbl_RecordAudit.LoggedByID = tbl_Contacts.RecNum " _
        & "INNER JOIN tbl_RecordActions On tbl_RecordAudit.ActionID = tbl_RecordActions.ActionID " _
        & "WHERE ActionCount = " & intActionCount.ToString

        Dim intHours As Integer
        Dim intMinutes As Integer
        Dim intSeconds As Integer

        Dim strHours As String
        Dim strMins As String
        Dim strSecs As String

        objReader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

        ' Only the first returned row is copied into the fields.
        If objReader.Read Then

            Get_AuditLogDetails = True
            _intParentID = objReader.Item("ParentID")
            _intParentTypeID = objReader.Item("ParentTypeID")

            ' Nullable ID columns fall back to 0, so a stale value from an earlier load never
            ' survives here.
            If IsDBNull(objReader.Item("LinkID")) = False Then
                _intLinkID = objReader.Item("LinkID")
            Else
                _intLinkID = 0
            End If

            If IsDBNull(objReader.Item("SiteID")) = False Then
                _intSiteID = objReader.Item("SiteID")
            Else
                _intSiteID = 0
            End If

            _intActionID = objReader.Item("ActionID")

            ' Null dates are skipped, so _strActionDate and _strPerformedOn keep whatever an
            ' earlier load or a setter put there.
            If IsDBNull(objReader.Item("ActionDate")) = False Then
                _strActionDate = objDateTime.DisplayFormat(objReader.Item("ActionDate"))
            End If

            If IsDBNull(objReader.Item("PerformedOn")) = False Then
                _strPerformedOn = objDateTime.DisplayFormat(objReader.Item("PerformedOn"))
            End If

            If IsDBNull(objReader.Item("TimeWorked")) = True Then
                intSeconds = 0
                _strActionTime = "(not applicable)"

            Else

                intSeconds = objReader.Item("TimeWorked")
                ' Splits the seconds into hours, minutes and seconds. For 3725: 3725/3600
                ' truncates to 1 hour, leaving 125; that gives 2 minutes, leaving 5. The result
                ' shows as 01:02:05 (hh:mm:ss). The "00" format pads to two digits but does not
                ' cap, so 100 hours prints as 100.
                intHours = Int(intSeconds / (60 * 60)) : intSeconds = intSeconds - (intHours * 60 * 60)
                intMinutes = Int(intSeconds / 60) : intSeconds = intSeconds - (intMinutes * 60)

                strHours = intHours.ToString("00")
                strMins = intMinutes.ToString("00")
                strSecs = intSeconds.ToString("00")

                _strActionTime = strHours & ":" & strMins & ":" & strSecs & " (hh:mm:ss)"

            End If

            _intLoggedByID = objReader.Item("LoggedByID")
            ' Concatenating with "" turns a DBNull column into an empty string, so these text
            ' fields hold a string even when the database value is null.
            _strLoggedByFirstName = "" & objReader.Item("FirstName")
            _strLoggedByLastName = "" & objReader.Item("Surname")
            _strActionName = objReader.Item("ActionName")

            _strDescription = "" & objReader.Item("Description")
            _strSubject = "" & objReader.Item("Subject")
            _strMessage = "" & objReader.Item("Notes")
            _strMailFrom = "" & objReader.Item("MailFrom")
            _strMailTo = "" & objReader.Item("MailTo")
            _strMailCc = "" & objReader.Item("MailCc")
            _strMailBcc = "" & objReader.Item("MailBcc")

            ' IsUnRead comes back as a Boolean: true maps to 1, while false or null maps to 0, the
            ' same 0/1 integers that Update_AuditLog writes.
            If IsDBNull(objReader.Item("IsUnRead")) = False Then
                If objReader.Item("IsUnRead") = True Then
                    _intIsUnread = 1
                Else
                    _intIsUnread = 0
                End If
            Else
                _intIsUnread = 0
            End If


        End If

        ' Closing the reader also releases the connection that SqlHelper opened for it.
        objReader.Close()
        objReader = Nothing

    End Function

End Class

Public Enum AuditLogChangeType
    ActionNotification = 74
End Enum
