' Stand-in for the commercial Quiksoft.EasyMail Parse component: only the members that
' MelleRio (MailIn.vb) calls. MimeKit parses the message.

Namespace Parse

    ''' <summary>Holds the key callers set; nothing checks it.</summary>
    Public NotInheritable Class License
        Public Shared Property Key As String
    End Class

    Public Enum BodyPartFormat
        Text
        Html
        Enriched
        Rtf
        XML
        Unknown
    End Enum

    Public Class Address
        Public Property EmailAddress As String
        Public Property Name As String
    End Class

    Public Class BodyPart
        Public Property Format As BodyPartFormat
        ''' <summary>The decoded text of the part, lines ending in CRLF.</summary>
        Public Property BodyText As String
    End Class

    Public Class BodyPartCollection
        Inherits List(Of BodyPart)
        ''' <summary>The first part of that format, or Nothing.</summary>
        Public Function GetBodyPart(ByVal format As BodyPartFormat) As BodyPart
            Return Find(Function(p) p.Format = format)
        End Function
    End Class

    Public Class Attachment
        Private ReadOnly entity As MimeEntity
        Friend Sub New(ByVal entity As MimeEntity)
            Me.entity = entity
        End Sub

        ''' <summary>The name the message suggests, or "".</summary>
        Public ReadOnly Property Filename As String
            Get
                Return If(If(entity.ContentDisposition?.FileName, entity.ContentType.Name), "")
            End Get
        End Property

        ''' <summary>Writes the part to path: decoded, or as it travels in the message.</summary>
        Public Sub Save(ByVal path As String, ByVal overwrite As Boolean, ByVal decode As Boolean)
            Using fs As New FileStream(path, If(overwrite, FileMode.Create, FileMode.CreateNew))
                If TypeOf entity Is MessagePart Then
                    DirectCast(entity, MessagePart).Message.WriteTo(fs)
                ElseIf decode Then
                    DirectCast(entity, MimePart).Content.DecodeTo(fs)
                Else
                    DirectCast(entity, MimePart).Content.WriteTo(fs)
                End If
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A parsed message. Its text parts that are not attachments are the body parts; every other
    ''' leaf part (files, images, attached messages) is an attachment.
    ''' </summary>
    Public Class EmailMessage
        Public ReadOnly Property Subject As String
        Public ReadOnly Property From As List(Of Address)
        Public ReadOnly Property [To] As List(Of Address)
        Public ReadOnly Property Cc As List(Of Address)
        Public ReadOnly Property Bcc As List(Of Address)
        Public ReadOnly Property BodyParts As New BodyPartCollection
        Public ReadOnly Property Attachments As New List(Of Attachment)

        ''' <summary>Parses the message from the stream's current position; the stream stays open.</summary>
        Public Sub New(ByVal stream As Stream)
            Dim m As MimeMessage = MimeMessage.Load(stream)
            Subject = If(m.Subject, "")
            From = Addresses(m.From)
            [To] = Addresses(m.To)
            Cc = Addresses(m.Cc)
            Bcc = Addresses(m.Bcc)
            For Each e As MimeEntity In m.BodyParts
                Dim t As TextPart = TryCast(e, TextPart)
                If t Is Nothing OrElse t.IsAttachment Then
                    Attachments.Add(New Attachment(e))
                Else
                    ' MimeKit hands back the platform's line ends; the text keeps the message's CRLF.
                    BodyParts.Add(New BodyPart With {.Format = FormatOf(t), .BodyText = t.Text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)})
                End If
            Next
        End Sub

        Private Shared Function Addresses(ByVal list As InternetAddressList) As List(Of Address)
            Return list.Mailboxes.Select(Function(a) New Address With {.EmailAddress = a.Address, .Name = If(a.Name, "")}).ToList()
        End Function

        Private Shared Function FormatOf(ByVal t As TextPart) As BodyPartFormat
            If t.IsHtml Then Return BodyPartFormat.Html
            If t.IsPlain Then Return BodyPartFormat.Text
            If t.IsEnriched Then Return BodyPartFormat.Enriched
            If t.IsRichText Then Return BodyPartFormat.Rtf
            If t.ContentType.MediaSubtype.ToLowerInvariant() = "xml" Then Return BodyPartFormat.XML
            Return BodyPartFormat.Unknown
        End Function
    End Class

End Namespace
