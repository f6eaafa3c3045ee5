Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The same MailOut instance serves OnStart, OnStop and every timer tick.
    ''' </summary>
    Dim oMailOut As New MailOut

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.  
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process  
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add  
        ' another service to this process, change the following line to  
        ' create a second service object.  
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer  
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a pool thread. A tick that starts while the previous
    ''' CheckForProcessing is still running skips its pass.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer
    ' NOTE: The following procedure is required by the Component Designer  
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.  
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 5000
        '
        'Service1
        '
        Me.ServiceName = "ValreRa"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CanStop = True

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)

        Dim timer As Integer

        timer = oMailOut.Initialize

        ' Initialize must return a positive number of milliseconds, because Timer.Interval rejects
        ' zero or less. This value replaces the 5000 set in InitializeComponent.
        Timer1.Interval = timer

        Me.Timer1.Enabled = True

    End Sub

    Protected Overrides Sub OnStop()

        oMailOut.Shutdown()

        Me.Timer1.Enabled = False

    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        If System.Threading.Monitor.TryEnter(oMailOut) Then
            Try
                oMailOut.CheckForProcessing()
            Finally
                System.Threading.Monitor.Exit(oMailOut)
            End Try
        End If
    End Sub
End Class
