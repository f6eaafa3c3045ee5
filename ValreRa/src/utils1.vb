' Provides text and mail helpers: it detects and strips HTML tags, escapes quote and angle
' characters, removes NUL characters, splits semicolon-separated recipient lists into Quiksoft
' EasyMail messages, and sends a message through one SMTP server. AddRecipients calls
' DecodeEmailAddress twice for each entry, once for the address and once for the display name.
' RemoveNulls, DecodeEmailAddress and SendEmailObject pass the path held in LogFile to
' WriteToLogFile together with a timestamped message, so LogFile should be set before they run.
' SendEmailObject reports failure through its Boolean result and leaves the reason in
' SendMailErrorMessage.
Option Explicit On 

Imports Quiksoft.EasyMail.SMTP
Imports ValreRa.AlreRen.Logging
Imports System.IO
Imports System.Data.SqlClient

Public Class utils1

#Region ".NET"

    ''' <summary>
    ''' Path handed to WriteToLogFile by every method here that logs; it stays Nothing until LogFile
    ''' is assigned.
    ''' </summary>
    Private strLogFile As String
    Public Property LogFile() As String
        Get
            Return strLogFile
        End Get
        Set(ByVal Value As String)
            strLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' SendEmailObject sets this to empty at the start of each call and fills it with a prefixed
    ''' reason when the connection or one of the caught send exceptions fails, so after a successful
    ''' send it is empty.
    ''' </summary>
    Private strSendMailErrorMessage As String
    Public Property SendMailErrorMessage() As String
        Get
            Return strSendMailErrorMessage
        End Get
        Set(ByVal Value As String)
            strSendMailErrorMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Scans one character at a time and returns True once any '&lt;' is later followed by a
    ''' '&gt;'. A '&lt;' opens a tag and restarts the collected text, and a '&gt;' only counts while
    ''' a tag is open. The flags reset after each completed tag, so a later tag is checked the same
    ''' way. Example: "a &lt; b &gt; c" returns True, while "a &gt; b" and "a &lt; b" return False.
    ''' Empty input skips the loop and returns False.
    ''' </summary>
    Public Function HTMLCheck(ByVal _strInString As String) As Boolean

        'This function checks to see if an incoming string has any HTML tags in it

        Dim vbolRet As Boolean = False
        Dim vbolTagOpen As Boolean
        Dim vbolTagClose As Boolean
        Dim vintCounter As Integer
        Dim vstrChar As String
        Dim vstrTagContents As String = ""

        vstrChar = ""
        vbolTagOpen = False
        vbolTagClose = False

        For vintCounter = 1 To Len(_strInString)
            vstrChar = Mid(_strInString, vintCounter, 1)

            'check whether we are dealing with an open tag

            If vstrChar = "<" Then
                vbolTagOpen = True
                vstrTagContents = vstrChar
            End If
            If vstrChar = ">" Then
                If vbolTagOpen = True Then
                    vbolTagClose = True
                    vstrTagContents = vstrTagContents & vstrChar
                End If
            End If

            'if we are dealing with other characters, then we want to catch them and put them in

            If vstrChar <> "<" And vstrChar <> ">" Then
                If vbolTagOpen = True Then
                    vstrTagContents = vstrTagContents & vstrChar
                End If
            End If

            'After each time through the loop, check if we have completed a tag
            'i.e. have both, vbolTagOpen and vbolTagClose been set to TRUE

            If vbolTagOpen = True And vbolTagClose = True Then
                vbolRet = True
                vstrTagContents = ""
                vbolTagOpen = False
                vbolTagClose = False
            End If

        Next vintCounter
        HTMLCheck = vbolRet
    End Function

    ''' <summary>
    ''' Copies characters outside tags to the result and drops each '&lt;'...'&gt;' span. Example:
    ''' "a&lt;b&gt;c" gives "ac". The 'a' is copied, '&lt;' opens a tag with "&lt;" in the buffer,
    ''' and 'b' is added to the buffer. The '&gt;' sets the close flag, so nothing is copied and
    ''' both flags reset. Then 'c' is copied.
    ''' </summary>
    Public Function HTMLToPlainText(ByVal _strInString As String) As String

        'This function takes an incoming string and strips out any HTML tags

        Dim vintCounter As Integer
        Dim vstrChar As String
        Dim vstrRetString As String = ""
        Dim vstrTagContents As String = ""
        Dim vbolTagOpen As Boolean = False
        Dim vbolTagClose As Boolean = False

        vstrChar = ""

        For vintCounter = 1 To Len(_strInString)
            vstrChar = Mid(_strInString, vintCounter, 1)

            'check whether we are dealing with an open tag

            If vstrChar = "<" Then
                ' A second '<' before any '>' treats the text gathered so far as plain text: it is
                ' appended to the result and the buffer restarts at this '<'. Example: "a<b<c>d"
                ' gives "a<bd".
                If vbolTagOpen = True Then
                    vstrRetString = vstrRetString & vstrTagContents
                    vstrTagContents = vstrChar
                Else
                    vbolTagOpen = True
                    If vbolTagClose = True Then
                    Else
                        vstrTagContents = vstrTagContents & vstrChar
                    End If
                End If
            ElseIf vstrChar <> ">" And vbolTagOpen = True Then
                vstrTagContents = vstrTagContents & vstrChar
            End If

            'check for a close tag

            If vstrChar = ">" Then
                vbolTagClose = True
                ' A '>' with no open tag clears both flags in this same pass, so the check below
                ' copies it as ordinary text. For example, "a>b" stays "a>b".
                If vbolTagOpen = True Then
                Else
                    vbolTagOpen = False
                    vbolTagClose = False
                End If
            End If

            'if we are dealing with other characters, then we want to catch them and put them in

            If vbolTagOpen = False And vbolTagClose = False Then
                ' Characters reach the result only while no tag is open; inside a tag they go to
                ' the buffer instead.
                vstrRetString = vstrRetString & vstrChar
            End If

            ' When a '>' closes an open tag, the buffered tag text is thrown away, which is how
            ' the tag disappears from the output.
            If vbolTagOpen = True And vbolTagClose = True Then
                vbolTagOpen = False
                vbolTagClose = False
                vstrTagContents = ""
            End If

        Next vintCounter

        ' Text after a "<" that is never closed is kept. For example, "a<b" stays "a<b".
        If vbolTagOpen = True Then
            vstrRetString = vstrRetString & vstrTagContents
        End If
        HTMLToPlainText = vstrRetString

    End Function

    ''' <summary>
    ''' Replaces double quotes, '&gt;' and '&lt;' with their HTML entities. None of the replacements
    ''' adds one of these characters, so their order does not change the result. Example: "x" &lt; y
    ''' becomes &amp;quot;x&amp;quot; &amp;lt; y.
    ''' </summary>
    Public Function ConvertToSpecialChars(ByVal _strInString As String) As String
        _strInString = Replace(_strInString, Chr(34), "&quot;")
        _strInString = Replace(_strInString, Chr(62), "&gt;")
        _strInString = Replace(_strInString, Chr(60), "&lt;")
        ConvertToSpecialChars = _strInString
    End Function

    ''' <summary>
    ''' Turns every single quote into a double quote. With no declared return type, the String
    ''' result comes back typed as Object.
    ''' </summary>
    Public Function ConvertQuotes(ByVal strIn As String)
        strIn = Replace(strIn, "'", Chr(34))
        ConvertQuotes = strIn
    End Function

    ''' <summary>
    ''' Finds the first NUL with InStr, splices it out and logs one line per removal, until InStr
    ''' returns 0. Starting the counter at -1 makes the loop run at least once. Example: "a", NUL,
    ''' "b", NUL gives "ab" after two removals and two log lines. The result is returned typed as
    ''' Object.
    ''' </summary>
    Public Function RemoveNulls(ByVal strIn As String)
        Dim vintCounter As Integer = -1
        Do Until vintCounter = 0
            vintCounter = InStr(strIn, vbNullChar, CompareMethod.Text)
            If vintCounter > 0 Then
                ' Mid with a length of Len(strIn) simply takes the rest of the string after the
                ' removed character, because Mid allows a length that runs past the end.
                strIn = Mid(strIn, 1, vintCounter - 1) & Mid(strIn, vintCounter + 1, Len(strIn))
                WriteToLogFile(strLogFile, Now & ">>>> " & "Removed ASCII NULL from String")
            End If
        Loop
        RemoveNulls = strIn
    End Function

    ''' <summary>
    ''' Splits the To, Cc and Bcc lists on ';' and adds one recipient per entry to objMsg. The three
    ''' blocks differ only in the list they read and the RecipientType they pass. An empty list adds
    ''' nothing. Example: a To list of a@x;"Bo" &lt;b@y&gt; adds a@x with an empty name, then b@y
    ''' named Bo. There is no Return, so callers get Nothing.
    ''' </summary>
    Public Function AddRecipients(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage, ByVal strToList As String, ByVal strCCList As String, ByVal strBCCList As String)
        Dim vstrString As String = ""
        Dim vintPos As Integer = -1
        Dim vintLoop As Integer = 1

        vstrString = strToList

        If Not IsDBNull(vstrString) And vstrString <> "" Then
            ' vintPos starts at -1 so the body runs at least once. Each pass either adds the last
            ' entry and finds no ';' (InStr gives 0), or ends the loop on a trailing ';', or
            ' removes one entry and loops again.
            Do Until vintPos = 0
                vintPos = InStr(vstrString, ";", CompareMethod.Text)
                If vintPos = 0 Then
                    'No more separators, leaving last recipient in the string
                    objMsg.Recipients.Add(DecodeEmailAddress(vstrString, False), DecodeEmailAddress(vstrString, True), RecipientType.To)
                ElseIf vintPos = Len(vstrString) Then
                    'Last character is a separator stopping the loop
                    objMsg.Recipients.Add(DecodeEmailAddress(Left(vstrString, vintPos - 1), False), DecodeEmailAddress(Left(vstrString, vintPos - 1), True), RecipientType.To)
                    ' Ending here on a trailing ';' means "a@x;" yields one recipient and no extra
                    ' empty one.
                    vintPos = 0
                Else
                    'Remove the next recipient from the string
                    objMsg.Recipients.Add(DecodeEmailAddress(Left(vstrString, vintPos - 1), False), DecodeEmailAddress(Left(vstrString, vintPos - 1), True), RecipientType.To)
                    ' Drops the entry and its ';', so "a@x;b@y" becomes "b@y" for the next pass.
                    vstrString = Mid(vstrString, vintPos + 1, Len(vstrString))
                End If
                vintLoop = vintLoop + 1
            Loop
        End If

        vstrString = strCCList
        ' The Cc pass reuses the loop variables. Without setting vintPos back to -1, the loop
        ' would exit at once, because the To pass left it at 0.
        vintPos = -1
        vintLoop = 1

        If Not IsDBNull(vstrString) And vstrString <> "" Then
            Do Until vintPos = 0
                vintPos = InStr(vstrString, ";", CompareMethod.Text)
                If vintPos = 0 Then
                    'No more separators, leaving last recipient in the string
                    objMsg.Recipients.Add(DecodeEmailAddress(vstrString, False), DecodeEmailAddress(vstrString, True), RecipientType.Cc)
                ElseIf vintPos = Len(vstrString) Then
                    'Last character is a separator stopping the loop
                    objMsg.Recipients.Add(DecodeEmailAddress(Left(vstrString, vintPos - 1), False), DecodeEmailAddress(Left(vstrString, vintPos - 1), True), RecipientType.Cc)
                    vintPos = 0
                Else
                    'Remove the next recipient from the string
                    objMsg.Recipients.Add(DecodeEmailAddress(Left(vstrString, vintPos - 1), False), DecodeEmailAddress(Left(vstrString, vintPos - 1), True), RecipientType.Cc)
                    vstrString = Mid(vstrString, vintPos + 1, Len(vstrString))
                End If
                vintLoop = vintLoop + 1
            Loop
        End If

        vstrString = strBCCList
        ' Same reset for the Bcc pass, for the same reason.
        vintPos = -1
        vintLoop = 1

        If Not IsDBNull(vstrString) And vstrString <> "" Then
            Do Until vintPos = 0
                vintPos = InStr(vstrString, ";", CompareMethod.Text)
                If vintPos = 0 Then
                    'No more separators, leaving last recipient in the string
                    objMsg.Recipients.Add(DecodeEmailAddress(vstrString, False), DecodeEmailAddress(vstrString, True), RecipientType.Bcc)
                ElseIf vintPos = Len(vstrString) Then
                    'Last character is a separator stopping the loop
                    objMsg.Recipients.Add(DecodeEmailAddress(Left(vstrString, vintPos - 1), False), DecodeEmailAddress(Left(vstrString, vintPos - 1), True), RecipientType.Bcc)
                    vintPos = 0
                Else
                    'Remove the next recipient from the string
                    objMsg.Recipients.Add(DecodeEmailAddress(Left(vstrString, vintPos - 1), False), DecodeEmailAddress(Left(vstrString, vintPos - 1), True), RecipientType.Bcc)
                    vstrString = Mid(vstrString, vintPos + 1, Len(vstrString))
                End If
                vintLoop = vintLoop + 1
            Loop
        End If

    End Function

    Public Function DecodeEmailAddress(ByVal strIn As String, ByVal blnDisplayName As Boolean) As String

        Dim intAngleBracketPos As Integer
        Dim intClosingAngleBracketPos As Integer
        Dim vstrRetDisplayName As String = ""
        Dim vstrAddress As String

        vstrAddress = strIn
        intAngleBracketPos = -1
        intClosingAngleBracketPos = -1

        'Trim white space
        strIn = Trim(strIn)

        'Look for opening < and extract email address
        intAngleBracketPos = InStr(strIn, "<", CompareMethod.Binary)
        intClosingAngleBracketPos = InStr(strIn, ">", CompareMethod.Binary)

        If intAngleBracketPos <> 0 And intClosingAngleBracketPos <> 0 Then
            ' Turns the '>' position into a length for Mid. Example: for "<ab>" the positions are
            ' 1 and 4, so the length is 4-(1+1)=2, and Mid from position 2 gives "ab".
            intClosingAngleBracketPos = intClosingAngleBracketPos - (intAngleBracketPos + 1)
            vstrAddress = Trim(Mid(strIn, intAngleBracketPos + 1, intClosingAngleBracketPos))
        End If

        'Look for first " quote to extract display name

        intAngleBracketPos = InStr(strIn, Chr(34), CompareMethod.Binary)
        If intAngleBracketPos <> 0 Then
            ' From here on strIn no longer holds the whole entry. It is cut to the text after the
            ' first quote, then to the text before the next quote, so the ';' test below looks
            ' only at that part. Without quotes, it still tests the whole trimmed entry.
            strIn = Trim(Mid(strIn, intAngleBracketPos + 1, Len(strIn)))
            intAngleBracketPos = InStr(strIn, Chr(34), CompareMethod.Binary)
            If intAngleBracketPos <> 0 Then
                strIn = Trim(Mid(strIn, 1, intAngleBracketPos - 1))
            End If
            vstrRetDisplayName = strIn
        Else
            vstrRetDisplayName = ""
        End If

        ' When a ';' is left in strIn, the call logs a message and returns the address without the
        ' final trim, even when the display name was asked for.
        If InStr(strIn, ";", CompareMethod.Binary) <> 0 Then
            WriteToLogFile(strLogFile, Now & ">> " & "Invalid string passed to 'DecodeEmailAddress' - Returning address only")
            Return vstrAddress
        Else
            If blnDisplayName = True Then
                Return Trim(vstrRetDisplayName)
            Else
                Return Trim(vstrAddress)
            End If
        End If

    End Function

    ''' <summary>
    ''' Connects to the server held at index 1 of strSMTPServers and logs the From line, one line
    ''' per recipient and the subject. It then sends objMsg as ISO-8859-1 and returns True only if
    ''' Send completes. A connect failure returns False at once, before the Try whose Finally
    ''' disconnects. Once connected, the Finally disconnects even when an uncaught exception escapes
    ''' to the caller.
    ''' </summary>
    Public Function SendEmailObject(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage, ByVal strSMTPServers As System.Array, _
        ByVal blnSMTPLog As Boolean, ByVal strSMTPLogFileName As String, ByVal blnResetMsgObj As Boolean) As Boolean

        Dim vbolRet As Boolean = False 'Return value
        Dim vintCounter As Integer 'Loop counter
        Dim vobjSMTP As Quiksoft.EasyMail.SMTP.SMTP 'SMTP server connection
        Dim strMsgString As String = ""

        vintCounter = 0

        vobjSMTP = New Quiksoft.EasyMail.SMTP.SMTP

        'Populate SMTP server list
        vobjSMTP.SMTPServers.Add(strSMTPServers(1))

        'Set up SMTP Logging
        strSendMailErrorMessage = ""
        ' Library-level SMTP logging is switched on only when it is requested and a file name is
        ' given.
        If blnSMTPLog = True And strSMTPLogFileName <> "" Then
            vobjSMTP.LogFile = strSMTPLogFileName
        End If

        'Try to open the session
        'Evaluates to FALSE on first failure

        Try
            vobjSMTP.Connect()
            WriteToLogFile(strLogFile, Now & ">> " & "Connected to SMTP server")
        Catch ex As Exception
            strSendMailErrorMessage = "Failed to connect to SMTP server"
            WriteToLogFile(strLogFile, Now & ">> " & strSendMailErrorMessage)
            Return vbolRet
        End Try

        Try
        strMsgString = "From: " & objMsg.From.Name & " <" & objMsg.From.Email & ">" & vbCrLf

        For vintCounter = 0 To objMsg.Recipients.Count - 1 Step 1
            ' Each recipient line starts with the name of its RecipientType, for example "To: Bo
            ' <b@y>".
            strMsgString = strMsgString & objMsg.Recipients.Item(vintCounter).Type.ToString & _
                ": " & objMsg.Recipients.Item(vintCounter).Name & " <" & objMsg.Recipients.Item(vintCounter).Email & ">" & vbCrLf
        Next

        strMsgString = strMsgString & "Subject: " & objMsg.Subject

        WriteToLogFile(strLogFile, Now & ">> " & "Message to be sent: " & vbCrLf & strMsgString)

        'Try to send the email object
        'Catch error, report it if we have one
        Try
            objMsg.CharsetEncoding = Text.Encoding.GetEncoding("iso-8859-1")
            vobjSMTP.Send(objMsg)
            vbolRet = True 'Message succesfully sent
            WriteToLogFile(strLogFile, Now & ">> " & "Mail Queued OK for delivery by host " & strSMTPServers(1))
        Catch vobjLicenseException As Quiksoft.EasyMail.SMTP.LicenseException
            strSendMailErrorMessage = "IxvadorSRS License key error: " & vobjLicenseException.Message
            WriteToLogFile(strLogFile, Now & ">> " & strSendMailErrorMessage)
            vbolRet = False
            Exit Try
        Catch vobjFileIOException As Quiksoft.EasyMail.SMTP.FileIOException
            strSendMailErrorMessage = "File IO error: " & vobjFileIOException.Message
            WriteToLogFile(strLogFile, Now & ">> " & strSendMailErrorMessage)
            vbolRet = False
            Exit Try
        Catch vobjSMTPAuthenticationException As Quiksoft.EasyMail.SMTP.SMTPAuthenticationException
            strSendMailErrorMessage = "SMTP Authentication error: " & vobjSMTPAuthenticationException.Message
            WriteToLogFile(strLogFile, Now & ">> " & strSendMailErrorMessage)
            vbolRet = False
            Exit Try
        Catch vobjSMTPConnectionException As Quiksoft.EasyMail.SMTP.SMTPConnectionException
            strSendMailErrorMessage = "Connection error: " & vobjSMTPConnectionException.Message
            WriteToLogFile(strLogFile, Now & ">> " & strSendMailErrorMessage)
            vbolRet = False
            Exit Try
        Catch vobjSMTPProtocolException As Quiksoft.EasyMail.SMTP.SMTPProtocolException
            strSendMailErrorMessage = "SMTP protocol error: " & vobjSMTPProtocolException.Message
            WriteToLogFile(strLogFile, Now & ">> " & strSendMailErrorMessage)
            vbolRet = False
            Exit Try
        End Try

        ' The reset runs whether the send succeeded or failed, but not when an uncaught exception
        ' has left the outer Try. It empties the recipients and body parts so the same message
        ' object can be reused.
        If blnResetMsgObj Then

            'Perform quick reset of message object
            objMsg.Reset()

            'Clear Recipients list
            objMsg.Recipients.Clear()

            'Clear attachment list items
            objMsg.BodyParts.Clear()

        End If

        Finally
            'Close the session
            vobjSMTP.Disconnect()
        End Try

        'Kill the SMTP object
        vobjSMTP = Nothing

        ' True only when Send returned without throwing.
        Return vbolRet

    End Function

#End Region

End Class
