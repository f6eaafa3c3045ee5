' Checks who the signed-in user is and what they may reach. It inherits Page so it can read
' Session. RunCheck takes the user ID from the "OHS_USER" session object. IsAdministrator and
' IsQueueMember look up that stored ID in the database. CheckHazard and CheckIncident grade a
' user's access to one record by trying owner, ACL entry, contact and administrator in that order.
' Each of those two sets the stored user ID before IsAdministrator reads it, so the check applies
' to the same user.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Math
Imports Microsoft.ApplicationBlocks.Data

Public Class SecurityCheck

    Inherits Page

    ''' <summary>
    ''' Shared by IsAdministrator and IsQueueMember. It is set by the UserID property, by RunCheck,
    ''' or by CheckHazard or CheckIncident.
    ''' </summary>
    Private _intUserID As Integer
    ''' <summary>
    ''' Set to 0 at the start of each IsAdministrator call, and to 1 when the contact is an
    ''' administrator.
    ''' </summary>
    Private _intUserType As Integer

    Public Property UserID() As Integer

        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set

    End Property

    Public Property UserType() As Integer

        Get
            Return _intUserType
        End Get
        Set(ByVal Value As Integer)
            _intUserType = Value
        End Set

    End Property

    ''' <summary>
    ''' Returns True only when the session holds an "OHS_USER" object whose UserID is numeric. In
    ''' that case it also stores that ID for the database checks.
    ''' </summary>
    Public Function RunCheck() As Boolean


        Dim blnCheckPassed As Boolean = False

        If Not IsNothing(Session("OHS_USER")) Then

            ' UserID is reached through late binding on an Object, which works only because Option
            ' Strict is Off.
            If IsNumeric(Session("OHS_USER").UserID) Then

                _intUserID = Session("OHS_USER").UserID
                blnCheckPassed = True
            End If

        End If

        Return blnCheckPassed

        End Function

    ''' <summary>
    ''' Turns a request path into a path relative to the application. With APPHOST "app",
    ''' "/app/default.aspx" becomes "/default.aspx", because only the first "/app" is removed. With
    ''' no APPHOST, "/default.aspx" becomes "default.aspx".
    ''' </summary>
    Public Function GetScriptName(ByVal strScriptName As String) As String

        Dim strAppPath As String
        Dim strReplace As String

        strAppPath = ConfigurationSettings.AppSettings("APPHOST")

        If Not strAppPath = "" Then

            strReplace = "/" & strAppPath
            strScriptName = Replace(strScriptName, strReplace, "", , 1)

        Else

            ' An empty path fails this test and is returned unchanged.
            If Mid(strScriptName, 1, 1) = "/" Then

                strScriptName = Mid(strScriptName, 2, Len(strScriptName) - 1)

            End If

        End If

        Return strScriptName

    End Function


    ''' <summary>
    ''' Looks up _intUserID in tbl_Contacts and returns True only when the IsAdministrator column is
    ''' non-NULL and True. A missing contact or a NULL value counts as not an administrator.
    ''' </summary>
    Public Function IsAdministrator() As Boolean

        Dim strDSN As String
        Dim strSQL As String
        Dim rdrData As SqlDataReader

        Dim blnIsAdmin As Boolean = False

        strDSN = ConfigurationSettings.AppSettings("DSN")

        strSQL = "SELECT IsAdministrator FROM tbl_Contacts WHERE RecNum = " & _intUserID.ToString()
        rdrData = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strSQL)

        _intUserType = 0

        If (rdrData.Read()) Then

            If Not (IsDBNull(rdrData("IsAdministrator"))) Then

                If (rdrData("IsAdministrator") = True) Then

                    _intUserType = 1
                    blnIsAdmin = True

                End If

            End If

        End If

        rdrData.Close()
        rdrData = Nothing

        Return blnIsAdmin

    End Function


    ''' <summary>
    ''' Returns True when tbl_QueueUsers has at least one row pairing the stored user with the
    ''' queue. The reader's Read result is the answer.
    ''' </summary>
    Public Function IsQueueMember(ByVal intQueueID As Integer) As Boolean

        Dim strDSN As String
        Dim strSQL As String
        Dim rdrData As SqlDataReader

        Dim blnIsMember As Boolean = False

        strDSN = ConfigurationSettings.AppSettings("DSN")

        ' A queue's members are its rows in tbl_QueueUsers; UserID must be set first.
        strSQL = "SELECT QueueID FROM tbl_QueueUsers WHERE UserID = @UserID AND QueueID = @QueueID"
        rdrData = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strSQL, New SqlParameter("@UserID", _intUserID), New SqlParameter("@QueueID", intQueueID))
        blnIsMember = rdrData.Read()
        rdrData.Close()

        Return blnIsMember

    End Function


    '****************************************************************************************************************
    '
    'CheckHazard        :  Method of class SecurityCheck
    '
    'Purpose            :  Check to see if the user has access to the specified hazard
    '
    '****************************************************************************************************************
    Public Function CheckHazard(ByVal intHazardID As Integer, ByVal intUserID As Integer) As Integer

        ' Return values: -1 means the hazard does not exist, 0 means no access, 1 means the user
        ' logged it, 2 means they are on its ACL, 3 means they are one of its contacts, and 4
        ' means they are an administrator. The first test that matches sets the level, so a user
        ' who both logged the hazard and is an administrator gets 1.
        Dim objHazardDetails As IxneNix.HazardDetails
        Dim objHazardACLDetails As IxneNix.HazardDetails.HazardACLDetails
        Dim objHazardContactDetails As IxneNix.HazardDetails.HazardContactDetails

        Dim strDSN As String
        Dim strSQL As String
        Dim rdrData As SqlDataReader
        Dim lngCount As Integer

        Dim intAccessLevel As Integer

        'Set access to deined as default
        intAccessLevel = 0

        ' Stored so that IsAdministrator below checks this user and not one set earlier.
        _intUserID = intUserID

        strDSN = ConfigurationSettings.AppSettings("DSN")

        objHazardDetails = New IxneNix.HazardDetails
        objHazardACLDetails = New IxneNix.HazardDetails.HazardACLDetails
        objHazardContactDetails = New IxneNix.HazardDetails.HazardContactDetails

        objHazardDetails.ConnectionString = strDSN
        objHazardDetails.HazardID = intHazardID

        ' When the hazard cannot be loaded, the method returns -1 and runs no other test.
        If objHazardDetails.GetHazardDetails Then

            If objHazardDetails.LoggedByID = intUserID Then

                intAccessLevel = 1

            End If

            If intAccessLevel = 0 Then
                Dim colACL As Collection
                Dim i As Integer

                colACL = New Collection

                ' The empty Collection made above is replaced at once by the one HazardACL
                ' returns.
                colACL = objHazardDetails.HazardACL()

                ' VB Collection indexes start at 1. An empty collection makes Count 0, so the loop
                ' body never runs.
                For i = 1 To colACL.Count()

                    objHazardACLDetails = CType(colACL.Item(i), IxneNix.HazardDetails.HazardACLDetails)

                    If objHazardACLDetails.ContactID = intUserID Then

                        intAccessLevel = 2
                        Exit For

                    End If

                Next

            End If

            If intAccessLevel = 0 Then
                Dim colContacts As Collection
                Dim i As Integer

                colContacts = New Collection

                colContacts = objHazardDetails.HazardContacts()

                For i = 1 To colContacts.Count()

                    objHazardContactDetails = CType(colContacts.Item(i), IxneNix.HazardDetails.HazardContactDetails)

                    If objHazardContactDetails.ContactID = intUserID Then

                        intAccessLevel = 3
                        Exit For

                    End If

                Next

            End If

            ' The administrator query runs last and only when every record-level test has failed.
            If intAccessLevel = 0 Then

                If IsAdministrator() Then

                    intAccessLevel = 4

                End If

            End If

        Else

            intAccessLevel = -1

        End If

        objHazardACLDetails = Nothing
        objHazardDetails = Nothing

        Return intAccessLevel

    End Function


    '****************************************************************************************************************
    '
    'CheckIncident      :  Method of class SecurityCheck
    '
    'Purpose            :  Check to see if the user has access to the specified incident
    '
    '****************************************************************************************************************
    Public Function CheckIncident(ByVal intIncidentID As Integer, ByVal intUserID As Integer) As Integer

        ' Works the same way as CheckHazard for incidents, with the same levels: -1 not found, 0
        ' none, 1 logged by the user, 2 ACL entry, 3 contact, 4 administrator. Example: a user on
        ' an incident's ACL who is also an administrator gets 2.
        Dim objIncidentDetails As IxneNix.IncidentDetails
        Dim objIncidentACLDetails As IxneNix.IncidentDetails.IncidentACLDetails
        Dim objIncidentContactDetails As IxneNix.IncidentDetails.IncidentContactDetails

        Dim lngCount As Integer
        Dim strDSN As String
        Dim intAccessLevel As Integer

        'Set access to deined as default
        intAccessLevel = 0

        ' Stored so that IsAdministrator checks this user.
        _intUserID = intUserID

        strDSN = ConfigurationSettings.AppSettings("DSN")

        objIncidentDetails = New IxneNix.IncidentDetails
        objIncidentACLDetails = New IxneNix.IncidentDetails.IncidentACLDetails
        objIncidentContactDetails = New IxneNix.IncidentDetails.IncidentContactDetails

        objIncidentDetails.ConnectionString = strDSN
        objIncidentDetails.IncidentID = intIncidentID

        ' When the incident cannot be loaded, the method returns -1 at once.
        If objIncidentDetails.GetIncidentDetails Then

            If objIncidentDetails.LoggedByID = intUserID Then

                intAccessLevel = 1

            End If

            If intAccessLevel = 0 Then
                Dim colACL As Collection
                Dim i As Integer

                colACL = New Collection

                colACL = objIncidentDetails.IncidentACL()

                ' Stops at the first ACL entry whose ContactID equals the user.
                For i = 1 To colACL.Count()

                    objIncidentACLDetails = CType(colACL.Item(i), IxneNix.IncidentDetails.IncidentACLDetails)
                    If objIncidentACLDetails.ContactID = intUserID Then

                        intAccessLevel = 2
                        Exit For

                    End If

                Next

            End If

            If intAccessLevel = 0 Then
                Dim colContacts As Collection
                Dim i As Integer

                colContacts = New Collection

                colContacts = objIncidentDetails.IncidentContacts()

                For i = 1 To colContacts.Count()

                    objIncidentContactDetails = CType(colContacts.Item(i), IxneNix.IncidentDetails.IncidentContactDetails)

                    If objIncidentContactDetails.ContactID = intUserID Then

                        intAccessLevel = 3
                        Exit For

                    End If

                Next

            End If

            ' The administrator query runs last and only when every record-level test has failed.
            If intAccessLevel = 0 Then

                If IsAdministrator() Then

                    intAccessLevel = 4

                End If

            End If

        Else

            intAccessLevel = -1

        End If

        objIncidentACLDetails = Nothing
        objIncidentDetails = Nothing

        Return intAccessLevel

    End Function

End Class
