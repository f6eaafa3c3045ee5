' Stand-in for the commercial Quiksoft.EasyMail SMTP component: only the members that
' ValreRa (mailout.vb, utils1.vb) calls. MailKit's SmtpClient does the sending.
Imports MailKit.Net.Smtp

Namespace SMTP

    ''' <summary>Holds the key callers set; nothing checks it.</summary>
    Public NotInheritable Class License
        Public Shared Property Key As String
    End Class

    Public Enum RecipientType
        [To]
        Cc
        Bcc
    End Enum

    Public Enum BodyPartFormat
        HTML
    End Enum

    Public Class Recipient
        Public Property Email As String = ""
        Public Property Name As String = ""
        Public Property Type As RecipientType
    End Class

    Public Class RecipientCollection
        Inherits ObjectModel.Collection(Of Recipient)
        Public Overloads Sub Add(ByVal email As String, ByVal name As String, ByVal type As RecipientType)
            Add(New Recipient With {.Email = email, .Name = name, .Type = type})
        End Sub
    End Class

    ''' <summary>HTML body texts, sent one after the other in one text/html part.</summary>
    Public Class BodyPartCollection
        Inherits ObjectModel.Collection(Of String)
        Public Overloads Sub Add(ByVal text As String, ByVal format As BodyPartFormat)
            Add(text)
        End Sub
    End Class

    Public Class EmailMessage
        Public Property Subject As String = ""
        Public Property From As New Recipient
        Public Property CharsetEncoding As Text.Encoding
        Public ReadOnly Property Recipients As New RecipientCollection
        Public ReadOnly Property BodyParts As New BodyPartCollection
        ''' <summary>Paths of files on disk, read when the message is sent.</summary>
        Public ReadOnly Property Attachments As New List(Of String)

        ''' <summary>Clears the headers (subject, sender, charset); the lists have their own Clear.</summary>
        Public Sub Reset()
            Subject = ""
            From = New Recipient
            CharsetEncoding = Nothing
        End Sub

        Friend Function ToMime() As MimeMessage
            Dim m As New MimeMessage
            m.From.Add(New MailboxAddress(From.Name, From.Email))
            For Each r As Recipient In Recipients
                Dim list As InternetAddressList = If(r.Type = RecipientType.To, m.To, If(r.Type = RecipientType.Cc, m.Cc, m.Bcc))
                list.Add(New MailboxAddress(r.Name, r.Email))
            Next
            Dim enc As Text.Encoding = If(CharsetEncoding, Text.Encoding.UTF8)
            m.Headers.Replace(HeaderId.Subject, enc, Subject)
            Dim html As String = String.Concat(BodyParts)
            Dim bb As New BodyBuilder With {.HtmlBody = html}
            For Each f As String In Attachments
                ' named by the file's own name, also where the caller joined a Windows path (folder\name)
                bb.Attachments.Add(f.Substring(f.LastIndexOfAny({"/"c, "\"c}) + 1), File.ReadAllBytes(f))
            Next
            m.Body = bb.ToMessageBody()
            For Each p As TextPart In m.BodyParts.OfType(Of TextPart)()
                If Not p.IsAttachment Then p.SetText(enc, html)
            Next
            Return m
        End Function
    End Class

    ''' <summary>Caught by callers; the stand-in checks no key, so never throws it.</summary>
    Public Class LicenseException
        Inherits Exception
    End Class

    Public Class FileIOException
        Inherits Exception
        Public Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Public Class SMTPAuthenticationException
        Inherits Exception
        Public Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Public Class SMTPConnectionException
        Inherits Exception
        Public Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Public Class SMTPProtocolException
        Inherits Exception
        Public Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Public Class SMTP
        Private client As SmtpClient
        ''' <summary>Server names, "host" or "host:port" (port 25 by default); Connect uses the first.</summary>
        Public ReadOnly Property SMTPServers As New List(Of String)
        ''' <summary>When set, the SMTP conversation is appended to this file.</summary>
        Public Property LogFile As String = ""

        Public Sub Connect()
            client = If(LogFile <> "", New SmtpClient(New MailKit.ProtocolLogger(LogFile, True)), New SmtpClient())
            Dim hp() As String = SMTPServers(0).Split(":"c)
            Try
                client.Connect(hp(0), If(hp.Length > 1, CInt(hp(1)), 25), MailKit.Security.SecureSocketOptions.None)
            Catch ex As Exception
                Throw New SMTPConnectionException(ex)
            End Try
        End Sub

        Public Sub Send(ByVal message As EmailMessage)
            Dim m As MimeMessage
            Try
                m = message.ToMime()
            Catch ex As IOException
                Throw New FileIOException(ex)
            Catch ex As UnauthorizedAccessException
                Throw New FileIOException(ex)
            Catch ex As ParseException
                Throw New SMTPProtocolException(ex)
            End Try
            Try
                client.Send(m)
            Catch ex As MailKit.Security.AuthenticationException
                Throw New SMTPAuthenticationException(ex)
            Catch ex As SmtpCommandException
                Throw New SMTPProtocolException(ex)
            Catch ex As SmtpProtocolException
                Throw New SMTPProtocolException(ex)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Net.Sockets.SocketException OrElse TypeOf ex Is MailKit.ServiceNotConnectedException
                Throw New SMTPConnectionException(ex)
            End Try
        End Sub

        Public Sub Disconnect()
            If client Is Nothing Then Exit Sub
            If client.IsConnected Then client.Disconnect(True)
            client.Dispose()
            client = Nothing
        End Sub
    End Class

End Namespace
