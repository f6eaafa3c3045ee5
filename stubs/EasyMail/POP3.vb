' Stand-in for the commercial Quiksoft.EasyMail POP3 component: only the members that
' MelleRio (MailIn.vb) calls. MailKit's Pop3Client does the work.
Imports MailKit.Net.Pop3

Namespace POP3

    ''' <summary>Holds the key callers set; nothing checks it.</summary>
    Public NotInheritable Class License
        Public Shared Property Key As String
    End Class

    ''' <summary>Callers pass 2; the stand-in logs in with the mechanism the server offers, whatever the mode.</summary>
    Public Enum AuthMode
        Auto = 2
    End Enum

    ''' <summary>Message numbers are 1-based, as the callers use them.</summary>
    Public Class POP3
        Private client As Pop3Client

        ''' <summary>server is "host" or "host:port" (port 110 by default).</summary>
        Public Sub Connect(ByVal server As String)
            Disconnect()
            client = New Pop3Client
            Dim hp() As String = server.Split(":"c)
            client.Connect(hp(0), If(hp.Length > 1, CInt(hp(1)), 110), MailKit.Security.SecureSocketOptions.None)
        End Sub

        Public Sub Login(ByVal user As String, ByVal password As String, ByVal mode As AuthMode)
            client.Authenticate(user, password)
        End Sub

        Public Function GetMessageCount() As Integer
            Return client.GetMessageCount()
        End Function

        Public Function GetMessageID(ByVal index As Integer) As String
            Return client.GetMessageUid(index - 1)
        End Function

        ''' <summary>Writes the raw message into target, leaving it open at its end.</summary>
        Public Sub DownloadMessage(ByVal index As Integer, ByVal target As Stream)
            Using s As Stream = client.GetStream(index - 1)
                s.CopyTo(target)
            End Using
        End Sub

        ''' <summary>Marks the message; the server removes it when Disconnect ends the session.</summary>
        Public Sub DeleteMessage(ByVal index As Integer)
            client.DeleteMessage(index - 1)
        End Sub

        Public Sub Disconnect()
            If client Is Nothing Then Exit Sub
            If client.IsConnected Then client.Disconnect(True)
            client.Dispose()
            client = Nothing
        End Sub
    End Class

End Namespace
