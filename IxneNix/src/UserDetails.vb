' Holds one contact's account and profile fields and fills them from tbl_Contacts by record
' number. A caller sets UserID first, then calls SetUserDetails, which reads that contact's row.
' It connects with the DSN app setting rather than any connection string passed in, and the
' remaining properties then expose the loaded values.
Option Strict Off
Option Explicit On 

Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class UserDetails

#Region " Member Variables "

    ''' <summary>
    ''' Matched against RecNum in tbl_Contacts; SetUserDetails reads it but never changes it.
    ''' </summary>
    Private _intUserID As Integer
    Private _strUserFirstName As String
    Private _strUserLastName As String
    Private _strUsername As String
    Private _strPassword As String
    Private _strTitle As String
    Private _strJobTitle As String
    Private _strOrganisation As String
    Private _strEmail As String
    Private _blnLogonStatus As Boolean
    Private _blnCanRunReports As Boolean
    Private _blnCanRunAdminReports As Boolean
    ''' <summary>
    ''' SetUserDetails does not load this flag, so it keeps whatever a caller assigns through
    ''' TerminalServices.
    ''' </summary>
    Private _blnTerminalServices As Boolean

#End Region

#Region " Properties "

    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    Public Property UserFirstName() As String
        Get
            Return _strUserFirstName
        End Get
        Set(ByVal Value As String)
            _strUserFirstName = Value
        End Set
    End Property

    Public Property UserLastName() As String
        Get
            Return _strUserLastName
        End Get
        Set(ByVal Value As String)
            _strUserLastName = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _strUsername
        End Get
        Set(ByVal Value As String)
            _strUsername = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _strPassword
        End Get
        Set(ByVal Value As String)
            _strPassword = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _strTitle
        End Get
        Set(ByVal Value As String)
            _strTitle = Value
        End Set
    End Property

    Public Property JobTitle() As String
        Get
            Return _strJobTitle
        End Get
        Set(ByVal Value As String)
            _strJobTitle = Value
        End Set
    End Property

    Public Property Organisation() As String
        Get
            Return _strOrganisation
        End Get
        Set(ByVal Value As String)
            _strOrganisation = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _strEmail
        End Get
        Set(ByVal Value As String)
            _strEmail = Value
        End Set
    End Property


    Public Property LogonStatus() As Boolean
        Get
            Return _blnLogonStatus
        End Get
        Set(ByVal Value As Boolean)
            _blnLogonStatus = Value
        End Set
    End Property

    Public Property CanRunReports() As Boolean
        Get
            Return _blnCanRunReports
        End Get
        Set(ByVal Value As Boolean)
            _blnCanRunReports = Value
        End Set
    End Property

    Public Property CanRunAdminReports() As Boolean
        Get
            Return _blnCanRunAdminReports
        End Get
        Set(ByVal Value As Boolean)
            _blnCanRunAdminReports = Value
        End Set
    End Property

    Public Property TerminalServices() As Boolean
        Get
            Return _blnTerminalServices
        End Get
        Set(ByVal Value As Boolean)
            _blnTerminalServices = Value
        End Set
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Loads the contact whose RecNum equals UserID and returns True when such a row exists. With
    ''' no matching row it returns False and leaves every field as it was. Only the first row read
    ''' is used, and the reader is closed before returning in both cases.
    ''' </summary>
    Public Function SetUserDetails() As Boolean
        Dim blnResult As Boolean
        Dim dtrUser As SqlDataReader
        Dim strConnection As String = ConfigurationSettings.AppSettings("DSN")
        blnResult = False

        Dim sqlText2 As String = "SELECT * From tbl_Contacts WHERE RecNum = " & _intUserID.ToString
        dtrUser = SqlHelper.ExecuteReader(strConnection, CommandType.Text, sqlText2)
        If dtrUser.Read Then
            blnResult = True
            ' Concatenating with "" turns a null column into an empty string, so these fields are
            ' not Nothing after a successful read; Option Strict Off permits this late-bound
            ' concatenation of object values.
            _strUsername = "" & dtrUser("Username")
            _strPassword = "" & dtrUser("Password")
            _strTitle = "" & dtrUser("Title")
            _strUserFirstName = "" & dtrUser("FirstName")
            _strUserLastName = "" & dtrUser("Surname")
            _strJobTitle = "" & dtrUser("JobTitle")
            _strOrganisation = "" & dtrUser("Company")
            _strEmail = "" & dtrUser("BEmail")
            ' A null flag becomes False; any other value goes through CBool, so a nonzero bit or
            ' integer gives True.
            If Not IsDBNull(dtrUser("LogonStatus")) Then
                _blnLogonStatus = CBool(dtrUser("LogonStatus"))
            Else
                _blnLogonStatus = False
            End If
            If Not IsDBNull(dtrUser("CanRunReports")) Then
                _blnCanRunReports = CBool(dtrUser("CanRunReports"))
            Else
                _blnCanRunReports = False
            End If
            If Not IsDBNull(dtrUser("CanRunAdminReports")) Then
                _blnCanRunAdminReports = CBool(dtrUser("CanRunAdminReports"))
            Else
                _blnCanRunAdminReports = False
            End If
        End If

        dtrUser.Close()
        dtrUser = Nothing

        Return blnResult
    End Function

#End Region

End Class
