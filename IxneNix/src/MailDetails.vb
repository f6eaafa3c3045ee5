Option Strict Off
Option Explicit On 

Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient

Public Class MailDetails

    '**********************************
    '** Module: MailDetails          **\
    '\*******************************//
    Private _strConnectionString As String
    Private _intRegionID As Integer
    Private _intLoggedByID As Integer
    Private _intUpdatedByID As Integer
    Private _strLoggedByFirstName As String 'as string
    Private _strLoggedByLastName As String 'as string
    Private _intSiteID As Integer
    Private _intIsUnread As Integer
    Private _intMailID As Integer

    Private _strDateEntered As String
    Private _strLastUpdated As String
    Private _strMailFrom As String
    Private _strMailTo As String
    Private _strMailCc As String
    Private _strMailBcc As String
    Private _strHeaders As String
    Private _strSubject As String
    Private _strBody As String

    Private _datDateEntered As Date
    Private _datLastUpdated As Date

    ' Class Properties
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

    Public Property UpdatedByID() As Integer
        Get
            Return _intUpdatedByID
        End Get
        Set(ByVal Value As Integer)
            _intUpdatedByID = Value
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

    Public Property LoggedByFirstName() As String 'as string
        Get    'Read code
            LoggedByFirstName = _strLoggedByFirstName 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strLoggedByFirstName = Value    'get value
        End Set 'end write coded
    End Property 'end property "LoggedByFirstName"
    '******
    Public Property LoggedByLastName() As String  'as string
        Get    'Read code
            LoggedByLastName = _strLoggedByLastName 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strLoggedByLastName = Value    'get value
        End Set 'end write coded
    End Property 'end property "LoggedByLastName"
    '******
    Public Property SiteID() As Integer  'as integer
        Get    'Read code
            SiteID = _intSiteID 'return value
        End Get 'end read code
        Set(ByVal Value As Integer)   'write code
            _intSiteID = Value    'get value
        End Set 'end write coded
    End Property 'end property "SiteID"
    '******
    Public Property MailID() As Integer  'as integer
        Get    'Read code
            MailID = _intMailID 'return value
        End Get 'end read code
        Set(ByVal Value As Integer)   'write code
            _intMailID = Value    'get value
        End Set 'end write coded
    End Property 'end property "MailID"

    Public Property IsUnread() As Integer  'as integer
        Get    'Read code
            IsUnread = _intIsUnread 'return value
        End Get 'end read code
        Set(ByVal Value As Integer)   'write code
            _intIsUnread = Value    'get value
        End Set 'end write coded
    End Property 'end property "IsUnread"

    Public Property DateEntered() As Date  'as date
        Get    'Read code
            DateEntered = _datDateEntered 'return value
        End Get 'end read code
        Set(ByVal Value As Date)   'write code
            _datDateEntered = Value    'get value
        End Set 'end write coded
    End Property 'end property "DateEntered"

    Public Property LastUpdated() As Date  'as date
        Get    'Read code
            LastUpdated = _datLastUpdated 'return value
        End Get 'end read code
        Set(ByVal Value As Date)   'write code
            _datLastUpdated = Value    'get value
        End Set 'end write coded
    End Property 'end property "LastUpdated"

    Public Property DisplayDateEntered() As String  'as string
        Get    'Read code
            DisplayDateEntered = _strDateEntered 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strDateEntered = Value    'get value
        End Set 'end write coded
    End Property 'end property "DisplayDateEntered"

    Public Property DisplayLastUpdated() As String  'as string
        Get    'Read code
            DisplayLastUpdated = _strLastUpdated 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strLastUpdated = Value    'get value
        End Set 'end write coded
    End Property 'end property "DisplayLastUpdated"
    '*******
    Public Property Headers() As String  'as string
        Get    'Read code
            Headers = _strHeaders 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strHeaders = Value    'get value
        End Set 'end write coded
    End Property 'end property "Headers"
    '******
    Public Property MailFrom() As String  'as string
        Get    'Read code
            MailFrom = _strMailFrom 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strMailFrom = Value    'get value
        End Set 'end write coded
    End Property 'end property "MailFrom"
    '******
    Public Property MailTo() As String  'as string
        Get    'Read code
            MailTo = _strMailTo 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strMailTo = Value    'get value
        End Set 'end write coded
    End Property 'end property "MailTo"
    '******
    Public Property MailCc() As String  'as string
        Get    'Read code
            MailCc = _strMailCc 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strMailCc = Value    'get value
        End Set 'end write coded
    End Property 'end property "MailCc"
    '******
    Public Property MailBcc() As String  'as string
        Get    'Read code
            MailBcc = _strMailBcc 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strMailBcc = Value    'get value
        End Set 'end write coded
    End Property 'end property "MailBcc"
    '******
    Public Property Subject() As String  'as string
        Get    'Read code
            Subject = _strSubject 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strSubject = Value    'get value
        End Set 'end write coded
    End Property 'end property "Subject"
    '******
    Public Property Body() As String  'as string
        Get    'Read code
            Body = _strBody 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            _strBody = Value    'get value
        End Set 'end write coded
    End Property 'end property "Body"

    Public Function MarkAsRead(ByVal intMailID As Integer, _
            Byval intSiteID As Integer) As Boolean

        ' Returns true if MailID variable is marked

        Dim returnValue As Boolean = False
        Dim intSysReplication As Integer = 2 ^ intSiteID

        ' Mark the email as read
        Dim strSQL As String = "UPDATE tbl_Mailbox SET IsUnRead = 0, " & _
            "SysReplication = " & intSysReplication.ToString & _
            " WHERE MailID = " & intMailID.ToString

        Dim intRecordsAffected As Integer
        Try
            intRecordsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, _
                CommandType.Text, _
                strSQL)

            If intRecordsAffected > 0 Then returnValue = True

        Catch ex As Exception
            ' Something went wrong and the update failed
        End Try

        Return returnValue

    End Function

    Public Function Get_Details(ByVal intMailID As Integer) As Boolean

        ' Get the information about the email

        Dim returnValue As Boolean = False
        Dim objReader As SqlDataReader
        Dim objDateFormat As New IxneNix.DateFormat()

        objDateFormat.Region = _intRegionID

        _intMailID = intMailID

        Dim strSQL As String = "SELECT tbl_Mailbox.SiteID, tbl_Mailbox.DateEntered, tbl_Mailbox.LastUpdated, tbl_Mailbox.LoggedByID, tbl_Mailbox.UpdatedByID, " & _
            "tbl_Mailbox.MailFrom, tbl_Mailbox.MailTo, tbl_Mailbox.MailCc, tbl_Mailbox.MailBcc, tbl_Mailbox.Headers, " & _
            "tbl_Mailbox.Subject, tbl_Mailbox.Body, tbl_Mailbox.IsUnRead, tbl_Contacts.FirstName, tbl_Contacts.Surname " & _
            "FROM tbl_Mailbox LEFT OUTER JOIN tbl_Contacts On tbl_Mailbox.LoggedByID = tbl_Contacts.RecNum " & _
            "WHERE MailID = " & intMailID.ToString

        objReader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If objReader.Read() Then
            returnValue = True

            If Not IsDBNull(objReader("SiteID")) Then
                _intSiteID = CInt(objReader("SiteID"))
            Else
                _intSiteID = 0
            End If
            If Not IsDBNull(objReader("LoggedByID")) Then
                _intLoggedByID = CInt(objReader("LoggedByID"))
            Else
                _intLoggedByID = 0
            End If
            If Not IsDBNull(objReader("UpdatedByID")) Then
                _intUpdatedByID = CInt(objReader("UpdatedByID"))
            Else
                _intUpdatedByID = 0
            End If

            If Not IsDBNull(objReader("DateEntered")) Then
                _datDateEntered = CDate(objReader("DateEntered"))
                _strDateEntered = objDateFormat.DisplayFormat(CDate(objReader("DateEntered")))
            End If

            If Not IsDBNull(objReader("LastUpdated")) Then
                _datLastUpdated = CDate(objReader("LastUpdated"))
                _strLastUpdated = objDateFormat.DisplayFormat(CDate(objReader("LastUpdated")))
            End If

            _strLoggedByFirstName = "" & objReader("FirstName")
            _strLoggedByLastName = "" & objReader("Surname")

            _strHeaders = "" & objReader("Headers")
            _strSubject = "" & objReader("Subject")
            _strBody = "" & objReader("Body")
            _strMailFrom = "" & objReader("MailFrom")
            _strMailTo = "" & objReader("MailTo")
            _strMailCc = "" & objReader("MailCc")
            _strMailBcc = "" & objReader("MailBcc")
            If Not IsDBNull(objReader("IsUnRead")) Then
                If objReader("IsUnRead") = True Then
                    _intIsUnread = 1
                Else
                    _intIsUnread = 0
                End If
            Else
                _intIsUnread = 0
            End If

        End If
        objReader.Close()
        objReader = Nothing

        Return returnValue

    End Function

    Public Function Set_Details() As Boolean

        ' Updates/inserts the details in the database

        Dim returnValue As Boolean = False
        Dim blnDoInsert As Boolean = True
        Dim intSysReplication As Integer = 2 ^ Me._intSiteID

        ' Perform check if email already exists
        Dim strSQL As String = "SELECT COUNT(MailID) AS NumRec FROM tbl_Mailbox " & _
            "WHERE MailID = " & Me._intMailID.ToString

        Dim objReader As SqlDataReader = SqlHelper.ExecuteReader(Me._strConnectionString, _
            CommandType.Text, _
            strSQL)

        Dim intNumRec As Integer = 0
        If objReader.Read() Then
            intNumRec = CInt(objReader("NumRec"))
        End If
        If intNumRec <> 0 Then blnDoInsert = False
        objReader.Close()
        objReader = Nothing

        Dim arParms As SqlParameter() = New SqlParameter() { _
            New SqlParameter("@MailFrom", "" & Me._strMailFrom), _
            New SqlParameter("@MailTo", "" & Me._strMailTo), _
            New SqlParameter("@MailCc", "" & Me._strMailCc), _
            New SqlParameter("@MailBcc", "" & Me._strMailBcc), _
            New SqlParameter("@Headers", "" & Me._strHeaders), _
            New SqlParameter("@Subject", "" & Me._strSubject), _
            New SqlParameter("@Body", "" & Me._strBody)}

        If blnDoInsert Then

            Dim strInsField As String
            Dim strInsValue As String

            strInsField = "(MailID, SiteID, SysReplication, DateEntered, LastUpdated, LoggedByID, UpdatedByID, " & _
                "MailFrom, MailTo, MailCc, MailBcc, Headers, Subject, Body, IsUnread)"

            strInsValue = "(" & _
                Me._intMailID.ToString & ", " & _
                Me._intSiteID.ToString & ", " & _
                intSysReplication.ToString & ", '" & _
                Now.ToString("yyyy/MM/dd hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', '" & _
                Now.ToString("yyyy/MM/dd hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                Me._intLoggedByID.ToString & ", " & _
                Me._intUpdatedByID.ToString & ", " & _
                "@MailFrom, @MailTo, @MailCc, @MailBcc, @Headers, @Subject, @Body, " & _
                Me._intIsUnread.ToString & ")"

            strSQL = "INSERT INTO tbl_Mailbox " & strInsField & " VALUES " & strInsValue
        Else
            strSQL = "UPDATE tbl_Mailbox SET " & _
                "SiteID = " & Me._intSiteID.ToString & ", " & _
                "SysReplication = " & intSysReplication.ToString & ", " & _
                "LastUpdated = '" & Now.ToString("yyyy/MM/dd hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                "UpdatedByID = " & Me._intUpdatedByID.ToString & ", " & _
                "MailFrom = @MailFrom, MailTo = @MailTo, MailCc = @MailCc, MailBcc = @MailBcc, " & _
                "Headers = @Headers, Subject = @Subject, Body = @Body, " & _
                "IsUnread = " & Me._intIsUnread.ToString & _
                " WHERE MailID = " & Me._intMailID.ToString
        End If

        ' Initialise Records Effected
        Dim intRecEffected As Integer = 0

        If Not strSQL = "" Then
            ' Execute Statement
            intRecEffected = SqlHelper.ExecuteNonQuery(Me._strConnectionString, _
                CommandType.Text, _
                strSQL, _
                arParms)
        End If

        If intRecEffected > 0 Then returnValue = True

        Return returnValue

    End Function

End Class
