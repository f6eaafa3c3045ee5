' Renders a printable view of one event. Page_Load opens a page-wide OleDb connection, loads the
' event named by the eventid query string and formats its four dates for the configured region. It
' shows the event only if the signed-in user belongs to at least one queue the event is published
' to. Get_UserQueues and Get_EventQueues both read through that shared connection, so they must
' run while it is open. A failed check calls Deny, which closes the connection before
' transferring; otherwise the Finally block closes it.
Option Strict Off
Imports System.Data.OleDb

Public Class printevent
    Inherits System.Web.UI.Page

    Protected WithEvents imgCorporateLogo1 As System.Web.UI.WebControls.Image


    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' With Option Strict Off the AppSettings string is converted to Integer implicitly, so a
    ''' non-numeric setting throws when the page object is created.
    ''' </summary>
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim strCorporateLogo1 As String = System.Configuration.ConfigurationSettings.AppSettings("CorporateLogo1")
    Dim objConnect As New OleDbConnection

    Dim strDateEntered As String
    Dim strLastUpdated As String
    Dim strStartDate As String
    Dim strEndDate As String

    Dim oSecurityCheck As New SecurityCheck
    Public oDateFormat As New DateFormat
    Public oEventDetails As New EventDetails


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Dim i, m As Integer
        Dim intEventID As Integer = 0
        Dim nQueueID, nUserQueueID As Integer
        Dim oUserQueues, oEventQueues As DataSet
        Dim bIsQueueAssociated As Boolean = False
        '------------------------------------------------------------------------

        'Open connection to the database
        objConnect.ConnectionString = strConnect
        objConnect.Open()
        Try


        If Not Page.IsPostBack Then

            'MODE: w/ Event ID --> event print page
            If IsNumeric(Request.QueryString("eventid")) Then
                intEventID = CInt(Request.QueryString("eventid"))
                ' An eventid of 0 skips loading and every access check, so the page binds with
                ' empty date fields.
                If intEventID <> 0 Then

                    'fills objects with event data
                    oEventDetails.EventID = intEventID

                    ' An event that cannot be loaded is handled the same way as a failed access
                    ' check.
                    If oEventDetails.GetEvent = True Then


                        ' Region is set before the four DisplayFormat calls so each date is
                        ' rendered in the configured regional format.
                        oDateFormat.Region = intRegion

                        Me.strDateEntered = oDateFormat.DisplayFormat(oEventDetails.DateEntered)
                        Me.strLastUpdated = oDateFormat.DisplayFormat(oEventDetails.LastUpdated)
                        Me.strStartDate = oDateFormat.DisplayFormat(oEventDetails.EventStartDate)
                        Me.strEndDate = oDateFormat.DisplayFormat(oEventDetails.EventEndDate)




                        If oSecurityCheck.RunCheck Then

                            oUserQueues = Me.Get_UserQueues(oSecurityCheck.UserID)
                            oEventQueues = Me.Get_EventQueues(intEventID)
                            ' Looks for any queue shared by the event and the user, skipping rows
                            ' with a null QueueID. For example, with event queues 3 and 7 and user
                            ' queues 1 and 7, queue 3 finds no match. Queue 7 matches the user's
                            ' second row, so the inner loop exits and the flag then breaks the
                            ' outer loop.
                            For m = 0 To oEventQueues.Tables(0).Rows.Count - 1
                                If Not IsDBNull(oEventQueues.Tables(0).Rows(m).Item("QueueID")) Then
                                    nQueueID = CInt(oEventQueues.Tables(0).Rows(m).Item("QueueID"))
                                    For i = 0 To oUserQueues.Tables(0).Rows.Count - 1
                                        If Not IsDBNull(oUserQueues.Tables(0).Rows(i).Item("QueueID")) Then
                                            nUserQueueID = CInt(oUserQueues.Tables(0).Rows(i).Item("QueueID"))
                                            If nQueueID = nUserQueueID Then
                                                bIsQueueAssociated = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                If bIsQueueAssociated Then
                                    Exit For
                                End If
                            Next
                        Else
                            Deny()
                        End If

                        ' An event published to no queues leaves the flag False, so it is denied
                        ' as well.
                        If Not bIsQueueAssociated Then
                            Deny()
                        End If

                    Else
                        Deny()
                    End If

                End If
            End If

        End If

        Page.DataBind()

        Finally
            ' Deny sets objConnect to Nothing before transferring, so this check keeps the Finally
            ' block from closing the connection a second time.
            If Not objConnect Is Nothing Then
                objConnect.Close()
                objConnect = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Server.Transfer ends this page's execution, so the shared connection is closed and released
    ''' first.
    ''' </summary>
    Function Deny()
        objConnect.Close()
        objConnect = Nothing
        Server.Transfer("../../denied.aspx")
    End Function


    ''' <summary>
    ''' Returns the user's queue IDs, sorted, in table 0 of a new DataSet. It queries through
    ''' objConnect, which Page_Load has already opened. Errors are rethrown to the caller, whose
    ''' Finally block closes the connection.
    ''' </summary>
    Function Get_UserQueues(ByVal intHDUserID As Integer) As DataSet

        Dim oData As New DataSet
        Dim oAdapt As OleDbDataAdapter
        Dim strSQL As String

        'Initialize SQL string
        strSQL = "SELECT QueueID FROM tbl_QueueUsers WHERE UserID = " & intHDUserID.ToString & " ORDER BY QueueID"


        Try

            ' Create Data Adapter for the user's queues
            oAdapt = New OleDbDataAdapter(strSQL, objConnect)

            'Fill DataSet with data
            oAdapt.Fill(oData, "UserQueues")
            oAdapt = Nothing

        Catch

            Throw

        End Try

        Return oData

    End Function

    ''' <summary>
    ''' Follows the same pattern as Get_UserQueues, but reads the queues the event is published to.
    ''' </summary>
    Function Get_EventQueues(ByVal intEventID As Integer) As DataSet

        Dim oData As New DataSet
        Dim oAdapt As OleDbDataAdapter
        Dim strSQL As String

        'Initialize SQL string
        strSQL = "SELECT QueueID FROM tbl_EventQueuePublishing WHERE EventID = " & intEventID.ToString & " ORDER BY QueueID"


        Try

            ' Create Data Adapter for the event's queues
            oAdapt = New OleDbDataAdapter(strSQL, objConnect)

            'Fill DataSet with data
            oAdapt.Fill(oData, "EventQueues")
            oAdapt = Nothing

        Catch

            Throw

        End Try

        Return oData

    End Function


    ''' <summary>
    ''' These four properties expose the formatted dates to the page's binding expressions; they
    ''' stay Nothing unless an event was loaded.
    ''' </summary>
    Public Property DateEntered() As String
        Get
            Return Me.strDateEntered
        End Get
        Set(ByVal Value As String)
            Me.strDateEntered = Value
        End Set
    End Property


    Public Property LastUpdated() As String
        Get
            Return Me.strLastUpdated
        End Get
        Set(ByVal Value As String)
            Me.strLastUpdated = Value
        End Set
    End Property


    Public Property StartDate() As String
        Get
            Return Me.strStartDate
        End Get
        Set(ByVal Value As String)
            Me.strStartDate = Value
        End Set
    End Property

    Public Property EndDate() As String
        Get
            Return Me.strEndDate
        End Get
        Set(ByVal Value As String)
            Me.strEndDate = Value
        End Set
    End Property

End Class
