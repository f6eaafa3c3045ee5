Imports System
Imports System.Data.SqlClient

''' <summary>
''' Region 2 gives day-first output. Region 1 and any other value give month-first.
''' </summary>
Public Class DateFormat
    Dim _intRegionID As Integer

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal Value As Integer)
            _intRegionID = Value
        End Set
    End Property


    Public Function DisplayFormat(ByVal datFormDate As Date) As String
        Dim strDisplayDate As String

        Select Case _intRegionID
            Case 1
                strDisplayDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
            Case 2
                strDisplayDate = Format(datFormDate, "dd/MM/yyyy h:mm:ss tt")
            Case Else
                strDisplayDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
        End Select

        DisplayFormat = strDisplayDate

    End Function


    Public Function DisplayShortFormat(ByVal datFormDate As Date) As String
        Dim strDisplayDate As String

        Select Case _intRegionID
            Case 1
                strDisplayDate = Format(datFormDate, "MM/dd/yyyy")
            Case 2
                strDisplayDate = Format(datFormDate, "dd/MM/yyyy")
            Case Else
                strDisplayDate = Format(datFormDate, "MM/dd/yyyy")
        End Select

        DisplayShortFormat = strDisplayDate

    End Function


    Public Function CorrectFormat(ByVal strFormDate As String) As String

        '  CorrectFormat accepts either a uk, us or iso dated string  and
        '  converts it to default database format - YYYY-MM-DD

        Dim strParts(3) As String
        ' Parts are numbered 1 to 3, and element 0 is not used.
        Dim intPart As Integer = 1
        strParts(1) = "" : strParts(2) = "" : strParts(3) = ""
        Dim strTest As String = "" : Dim strAdd As String = ""
        Dim strContinued As String = ""

        '   Breakdown the string into its component parts
        Dim intPos As Integer : For intPos = 1 To Len(strFormDate)
            strTest = Mid(strFormDate, intPos, 1)
            ' Digits build up the current part. Each non-digit moves on to the next part, so two
            ' separators in a row leave a part empty.
            If IsNumeric(strTest) = True And intPart < 4 Then
                strParts(intPart) = strParts(intPart) & strTest
            Else
                ' The separator after the third part and every later character go to strAdd. With
                ' dd/mm/yyyy hh:mm, strAdd becomes " hh:mm".
                If intPart >= 3 Then strAdd = strAdd & strTest
                intPart = intPart + 1
            End If
        Next

        '   strParts(1) contains month, day or year of uk or us
        '   strParts(2) contains month, day or year of uk or us
        '   strParts(3) contains Year (hopefully)
        '   strAdd contains the remainder of the date

        Select Case _intRegionID
            Case 1      '   US   m/d/y
                strTest = strParts(3) & "-" & strParts(1) & "-" & strParts(2)
            Case 2      '   UK   d/m/y
                strTest = strParts(3) & "-" & strParts(2) & "-" & strParts(1)
            Case Else   '   m/d/y
                strTest = strParts(3) & "-" & strParts(1) & "-" & strParts(2)
        End Select

        strContinued = Trim(strTest & strAdd)
        ' If the reassembled text is not a valid date, an empty string is returned instead.
        If IsDate(strContinued) = False Then strContinued = ""

        '   return the updated date
        CorrectFormat = strContinued

    End Function

End Class
