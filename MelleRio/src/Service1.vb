''' <summary>
''' Runs MailIn as a service: Initialize on start gives the timer interval, each tick runs one
''' CheckForProcessing cycle, and Shutdown is called on stop.
''' </summary>
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Dim oMailIn As New MailIn

    Friend WithEvents Timer1 As New System.Timers.Timer

    Public Sub New()
        MyBase.New()
        Me.ServiceName = "MelleRio"
        Me.CanStop = True
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New Service1})
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Timer1.Interval = oMailIn.Initialize
        Me.Timer1.Enabled = True
    End Sub

    Protected Overrides Sub OnStop()
        oMailIn.Shutdown()
        Me.Timer1.Enabled = False
    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        If System.Threading.Monitor.TryEnter(oMailIn) Then
            Try
                oMailIn.CheckForProcessing()
            Finally
                System.Threading.Monitor.Exit(oMailIn)
            End Try
        End If
    End Sub
End Class
