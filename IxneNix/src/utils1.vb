Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class utils1
    Dim strKey As String = "ENCRYPTION_KEY_PLACEHOLDER"


    Public Function SimpleEncryptDecrypt(ByVal strSourceString As String, ByVal intShift As Integer, ByVal intMode As Integer) As String
        'This function is used both to encrypt and to decrypt a string with the same ShiftChars variable value.
        'Calling this function with the encrypted string and the same shift value should output the decrypted clear text string
        'This function will automatically resift to keep the same string length.
        Dim strAlphaNumeric(36) As String
        Dim intLoopCounter As Integer
        Dim strTempArray As String
        Dim intFromChar As Integer

        'Set up array of alphanumeric characters to allow letters as well.
        strAlphaNumeric(1) = "0"
        strAlphaNumeric(2) = "1"
        strAlphaNumeric(3) = "2"
        strAlphaNumeric(4) = "3"
        strAlphaNumeric(5) = "4"
        strAlphaNumeric(6) = "5"
        strAlphaNumeric(7) = "6"
        strAlphaNumeric(8) = "7"
        strAlphaNumeric(9) = "8"
        strAlphaNumeric(10) = "9"
        strAlphaNumeric(11) = "A"
        strAlphaNumeric(12) = "B"
        strAlphaNumeric(13) = "C"
        strAlphaNumeric(14) = "D"
        strAlphaNumeric(15) = "E"
        strAlphaNumeric(16) = "F"
        strAlphaNumeric(17) = "G"
        strAlphaNumeric(18) = "H"
        strAlphaNumeric(19) = "I"
        strAlphaNumeric(20) = "J"
        strAlphaNumeric(21) = "K"
        strAlphaNumeric(22) = "L"
        strAlphaNumeric(23) = "M"
        strAlphaNumeric(24) = "N"
        strAlphaNumeric(25) = "O"
        strAlphaNumeric(26) = "P"
        strAlphaNumeric(27) = "Q"
        strAlphaNumeric(28) = "R"
        strAlphaNumeric(29) = "S"
        strAlphaNumeric(30) = "T"
        strAlphaNumeric(31) = "U"
        strAlphaNumeric(32) = "V"
        strAlphaNumeric(33) = "W"
        strAlphaNumeric(34) = "X"
        strAlphaNumeric(35) = "Y"
        strAlphaNumeric(36) = "Z"

        'Set all characters to uppercase.
        strSourceString = strSourceString.ToUpper()
        'Strip out all Dashes as well.
        strSourceString = Replace(strSourceString, "-", "")

        If strSourceString <> Nothing Then

            If intMode = 1 Then
                'Encrypt...
                For intLoopCounter = 1 To Len(strSourceString)
                    intFromChar = Asc(Mid(strSourceString, intLoopCounter, 1))

                    If intFromChar >= Asc("A") Then
                        intFromChar = intFromChar - (Asc("A") - 11)
                        intFromChar = intFromChar + intShift
                    Else
                        intFromChar = intFromChar - (Asc("0") - 1)
                        intFromChar = intFromChar + intShift
                    End If

                    If intFromChar > 36 Then
                        intFromChar = intFromChar - 36
                    End If
                    SimpleEncryptDecrypt = SimpleEncryptDecrypt & strAlphaNumeric(intFromChar)

                Next
            Else
                'Decrypt...
                For intLoopCounter = 1 To Len(strSourceString)
                    intFromChar = Asc(Mid(strSourceString, intLoopCounter, 1))

                    If intFromChar >= Asc("A") Then
                        intFromChar = intFromChar - (Asc("A") - 11)
                        intFromChar = intFromChar - intShift
                    Else
                        intFromChar = intFromChar - (Asc("0") - 1)
                        intFromChar = intFromChar - intShift
                    End If

                    If intFromChar < 1 Then
                        intFromChar = intFromChar + 36
                    End If
                    SimpleEncryptDecrypt = SimpleEncryptDecrypt & strAlphaNumeric(intFromChar)

                Next
            End If
        End If

    End Function
    'Call this function with a string to be checked for HTML code.
    Function HTMLCheck(ByVal _strInString) As Boolean
        Dim intLoopCounter As Integer
        Dim strTempChar As String
        Dim blnFirstBrokenBracketMet As Boolean
        Dim blnSecondBrokenBracketMet As Boolean
        Dim strCodeBetweenBrokenBrackets As String
        Dim blnTagAllowed As Boolean

        blnTagAllowed = False

        strCodeBetweenBrokenBrackets = ""
        strTempChar = ""
        blnFirstBrokenBracketMet = False
        blnSecondBrokenBracketMet = False



        For intLoopCounter = 1 To Len(_strInString)
            strTempChar = Mid(_strInString, intLoopCounter, 1)
            If strTempChar = "<" Then
                blnFirstBrokenBracketMet = True
                strCodeBetweenBrokenBrackets = strTempChar
            End If
            If strTempChar = ">" Then
                If blnFirstBrokenBracketMet = True Then
                    blnSecondBrokenBracketMet = True
                    strCodeBetweenBrokenBrackets = strCodeBetweenBrokenBrackets & strTempChar

                End If
            End If
            If strTempChar <> "<" And strTempChar <> ">" Then
                If blnFirstBrokenBracketMet = True Then
                    strCodeBetweenBrokenBrackets = strCodeBetweenBrokenBrackets & strTempChar
                End If
            End If
            If blnFirstBrokenBracketMet = True And blnSecondBrokenBracketMet = True Then
                blnTagAllowed = True

                strCodeBetweenBrokenBrackets = ""
                blnFirstBrokenBracketMet = False
                blnSecondBrokenBracketMet = False
            End If

        Next

        HTMLCheck = blnTagAllowed


    End Function

    'Call this function to remove all HTML tags from a string.
    Function HTMLToPlainText(ByVal _strInString As String) As String
        Dim intLoopCounter As Integer
        Dim strTempChar As String
        Dim blnFirstBrokenBracketMet As Boolean
        Dim blnSecondBrokenBracketMet As Boolean
        Dim strCodeBetweenBrokenBrackets As String
        Dim strPlainText As String
        strPlainText = ""

        strCodeBetweenBrokenBrackets = ""
        strTempChar = ""
        blnFirstBrokenBracketMet = False
        blnSecondBrokenBracketMet = False


        For intLoopCounter = 1 To Len(_strInString)
            strTempChar = Mid(_strInString, intLoopCounter, 1)
            If strTempChar = "<" Then
                If blnFirstBrokenBracketMet = True Then
                    strPlainText = strPlainText & strCodeBetweenBrokenBrackets
                    strCodeBetweenBrokenBrackets = strTempChar
                Else
                    blnFirstBrokenBracketMet = True
                    If blnSecondBrokenBracketMet = False Then
                        strCodeBetweenBrokenBrackets = strCodeBetweenBrokenBrackets & strTempChar
                    End If
                End If
            ElseIf strTempChar <> ">" And blnFirstBrokenBracketMet = True Then
                strCodeBetweenBrokenBrackets = strCodeBetweenBrokenBrackets & strTempChar
            End If
            If strTempChar = ">" Then
                blnSecondBrokenBracketMet = True
                If blnFirstBrokenBracketMet = False Then
                    blnFirstBrokenBracketMet = False
                    blnSecondBrokenBracketMet = False
                End If
            End If

            If blnFirstBrokenBracketMet = False And blnSecondBrokenBracketMet = False Then
                strPlainText = strPlainText & strTempChar
            End If

            If blnFirstBrokenBracketMet = True And blnSecondBrokenBracketMet = True Then
                blnFirstBrokenBracketMet = False
                blnSecondBrokenBracketMet = False
                strCodeBetweenBrokenBrackets = ""

            End If
        Next
        If blnFirstBrokenBracketMet = True Then
            strPlainText = strPlainText & strCodeBetweenBrokenBrackets
        End If

        HTMLToPlainText = strPlainText


    End Function
    Function ConvertToSpecialChars(ByVal _strInString As String) As String

        _strInString = Replace(_strInString, "&", "&amp;")
        _strInString = Replace(_strInString, """", "&quot;")
        _strInString = Replace(_strInString, ">", "&gt;")
        _strInString = Replace(_strInString, "<", "&lt;")
        ConvertToSpecialChars = _strInString

    End Function


    Function GUIDGen()

        Dim strConnectionString As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
        Dim strNewGuid As String
        Dim strSQL As String = "sp_guidgen1"
        Dim prmNewGuid As New SqlParameter

        prmNewGuid.DbType = DbType.Guid
        prmNewGuid.ParameterName = "@myid"
        prmNewGuid.Direction = ParameterDirection.Output

        SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.StoredProcedure, strSQL, prmNewGuid)

        strNewGuid = prmNewGuid.Value.ToString
        Return strNewGuid
    End Function
    Function ConvertQuotes(ByVal strIn As String)
        strIn = Replace(strIn, "'", """")
        Return strIn
    End Function

    Function QSKeyGen(ByVal intKeyLength)
        Dim intRunningCount As Integer
        Dim intLowChar As Integer
        Dim intHighChar As Integer
        Dim intRandomChar As Integer
        intLowChar = 39
        intHighChar = 126
        Dim rngKey As New System.Security.Cryptography.RNGCryptoServiceProvider
        Dim bytRandom(3) As Byte
        Dim strHolder As String = ""
        'intKeyLength represents the length of the key you would like to create
        For intRunningCount = 1 To intKeyLength
            rngKey.GetBytes(bytRandom)
            intRandomChar = ((BitConverter.ToInt32(bytRandom, 0) And &H7FFFFFFF) Mod (intHighChar - intLowChar + 1)) + intLowChar
            strHolder = strHolder & Chr(intRandomChar) & ""
        Next
        Return strHolder
    End Function

    Function EncryptString(ByVal strSourceString As String) As String
        'This function crudely encrypts a string passed in (strSourceString). 
        'It uses the strKey variable that MUST be set ABOVE to the same value as in the decryptstring function.

        Dim intLoopCounter As Integer
        Dim intKeyValue As Integer
        Dim intConvertedValue As Integer
        Dim intKeyCharCounter As Integer
        Dim intOutputValue As Integer
        Dim strFinalOutput As String
        Dim intSourceValue As Integer

        strFinalOutput = ""

        If strSourceString <> "" And strKey <> "" Then
            'Replace "&" with a '*' since they screw up querystrings.
            strSourceString = Replace(strSourceString, "&", "*")

            'Start at 1 and loop to the length of the strSourceString.
            'Convert each character in strSourceString to ascii. Add the value of the same character in strKey to that number.
            intConvertedValue = 0
            For intLoopCounter = 1 To Len(strSourceString)

                'This section of code allows for better encryption. It will loop back through the strKey variable
                'and ensure that the key character always corresponds to the value of the same place in the source string. 
                'Note that the variable intKeyCharCounter is never more than the length of the actual strKey variable itself.
                intOutputValue = intConvertedValue * Len(strKey)
                If (intLoopCounter - intOutputValue) > Len(strKey) Then
                    intConvertedValue = intConvertedValue + 1
                    intKeyCharCounter = 1
                Else
                    intKeyCharCounter = intLoopCounter - intOutputValue
                End If
                'end of modification to allow better encryption.

                'Characters outside 39 to 126 are passed through as they are, since the cipher covers that range only.
                If AscW(Mid(strSourceString, intLoopCounter, 1)) < 39 Or AscW(Mid(strSourceString, intLoopCounter, 1)) > 126 Then
                    strFinalOutput = strFinalOutput & Mid(strSourceString, intLoopCounter, 1)
                    Continue For
                End If

                'Get the Ascii code for the "key" character.
                intKeyValue = Asc(Mid(strKey, intKeyCharCounter, 1)) - 39

                'Get the Ascii code for the sourcestring character.
                intSourceValue = Asc(Mid(strSourceString, intLoopCounter, 1)) - 39

                'Now get an ascii value which is the result of the two values added together.
                intOutputValue = intSourceValue + intKeyValue
                If intOutputValue > 87 Then
                    intOutputValue = intOutputValue - 88
                End If
                intOutputValue = intOutputValue + 39

                'Now find the character that corresponds to this ascii value and build it into the final output.
                strFinalOutput = strFinalOutput & Chr(intOutputValue)

            Next
        End If

        Return strFinalOutput


    End Function

    Function DecryptString(ByVal strSourceString As String) As String
        'This function decrypts a string passed in (strSourceString). 
        'It uses the strKey variable that MUST be set ABOVE to the same value as in the encryptstring function.

        Dim intLoopCounter As Integer
        Dim intKeyValue As Integer, intConvertedValue As Integer, intOutputValue As Integer, strFinalOutput As String
        Dim intSourceValue As Integer, intKeyCharCounter As Integer
        strFinalOutput = ""

        If strSourceString <> "" And strKey <> "" Then

            'Start at 1 and loop to the length of the strSourceString.
            'Convert each character in strSourceString to ascii. Subtract the value of the same character in strKey from that number.

            intConvertedValue = 0
            For intLoopCounter = 1 To Len(strSourceString)

                'This section of code allows for better encryption. It will loop back through the strKey variable
                'and ensure that the key character always corresponds to the value of the same place in the source string. 
                'Note that the variable intKeyCharCounter is never more than the length of the actual strKey variable itself.
                intOutputValue = intConvertedValue * Len(strKey)
                If (intLoopCounter - intOutputValue) > Len(strKey) Then
                    intConvertedValue = intConvertedValue + 1
                    intKeyCharCounter = 1
                Else
                    intKeyCharCounter = intLoopCounter - intOutputValue
                End If
                'end of modification to allow better encryption.

                'Characters outside 39 to 126 are passed through as they are, since the cipher covers that range only.
                If AscW(Mid(strSourceString, intLoopCounter, 1)) < 39 Or AscW(Mid(strSourceString, intLoopCounter, 1)) > 126 Then
                    strFinalOutput = strFinalOutput & Mid(strSourceString, intLoopCounter, 1)
                    Continue For
                End If

                'Get the Ascii code for the "key" character.
                intKeyValue = Asc(Mid(strKey, intKeyCharCounter, 1)) - 39

                'Get the Ascii code for the sourcestring character.
                intSourceValue = Asc(Mid(strSourceString, intLoopCounter, 1)) - 39

                'Now get an ascii value which is the result of the two values subtracted from one another.
                intOutputValue = intSourceValue - intKeyValue
                If intOutputValue < 0 Then
                    intOutputValue = intOutputValue + 88
                End If
                intOutputValue = intOutputValue + 39

                'Now find the character that corresponds to this ascii value and build it into the final output.
                strFinalOutput = strFinalOutput & Chr(intOutputValue)
            Next
            strFinalOutput = Replace(strFinalOutput, "*", "&")
        End If

        Return strFinalOutput
    End Function

    Function ValidateQSCheckSum(ByVal strSourceString As String)
        'This function takes an encrypted string (likely coming from the querystring) and loops through, decrypting it. 
        'Then it compares the checksum in the string with the newly calculated cheksum to validate that it was not altered.
        'NOTE that a key MUST exist in the strKey variable for this and the EncryptString and DecryptString functions to work.
        'NOTE that this function expects a querystring to be checksummed and ENCRYPTED.

        Dim intChecksumFromQueryString, intNewCheckSum As Integer
        Dim strTestString As String
        Dim strChecksumFromQueryString As String
        strTestString = DecryptString(strSourceString)

        strChecksumFromQueryString = RequestDString("checksum", strTestString)

        'Need to validate thta intChecksumFromQueryString contains a number. If it does not, set it to 0.
        If IsNumeric(strChecksumFromQueryString) = False Then
            intChecksumFromQueryString = 0
        Else
            intChecksumFromQueryString = CInt(strChecksumFromQueryString)
        End If

        'Need to remove "CHECKSUM=xxxxx" from the strTestString
        strTestString = Replace(strTestString, "&CHECKSUM=" & intChecksumFromQueryString, "")

        'Now, go and calculate the CHECKSUM for the querystring minus the checksum key=value pair.
        intNewCheckSum = CalcCheckSum(strTestString)

        If Int(intChecksumFromQueryString) = Int(intNewCheckSum) Then
            ValidateQSCheckSum = True
        Else
            ValidateQSCheckSum = False
        End If

    End Function

    Function CalcCheckSum(ByVal strSourceString As String) As Integer
        'This function calculates checksum for strsourcestring passed in and then returns it. It is used for queries like the GetSecurityRecord
        'function as well as the SubmitSecurityAccess function.
        Dim intChecksum, intLoopCounter As Integer
        intChecksum = 0
        If strSourceString <> "" Then
            For intLoopCounter = 1 To Len(strSourceString)
                intChecksum = intChecksum + Asc(Mid(strSourceString, intLoopCounter, 1))
            Next
        End If
        Return intChecksum
    End Function
    Function RequestDString(ByVal strFieldName As String, ByVal strSourceString As String) As String
        'strFieldName = key (left part)
        'strsourcestring = querystring
        'This function looks in a passed querystring for the data value of the fieldname passed in.
        'It searches through the querystring and grabs the data up to the ampersand "&".
        Dim strResult As String
        Dim intTempCount As Integer
        Dim strTempChar As String
        Dim blnNoMoreData As Boolean
        strResult = ""
        blnNoMoreData = False


        ' Find the location of the fieldname substring in the querystring (= instr)..
        intTempCount = InStr(UCase("&" & Replace(strSourceString, "?", "&")), UCase("&" & strFieldName & "="))

        If intTempCount <> 0 Then
            ' add the position where the fieldname was found + length of fieldname + 1 for the "=" character.
            intTempCount = intTempCount + Len(strFieldName) + 1

            ' Now look for the querystring data and return it.
            Do
                If intTempCount > Len(strSourceString) Then
                    blnNoMoreData = True
                Else
                    strTempChar = Mid(strSourceString, intTempCount, 1)
                    If strTempChar <> "&" Then
                        strResult = strResult & strTempChar
                        intTempCount = intTempCount + 1
                    Else
                        blnNoMoreData = True
                    End If
                End If
            Loop Until blnNoMoreData = True
        End If

        Return strResult

    End Function

End Class
