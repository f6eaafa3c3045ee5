Option Strict Off
Option Explicit On 

Imports System.Configuration
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class LicenseCheck

    '**********************************
    '** Module: LicenseCheck         **\
    '\*******************************//
    Private strLicenseKey As String 'as string
    Private strLicenseMode As String 'as string
    Private strLicenseType As String 'as string
    Private intMaxUsers As Int32 'as integer
    Private strSQL As String 'as string
    Private objDataSet As New System.Data.DataSet
    Private strConnect As String = ConfigurationSettings.AppSettings("DSN")

    Public Property MaxUsers() As Int32 'as integer
        Get    'Read code
            MaxUsers = intMaxUsers 'return value
        End Get 'end read code
        Set(ByVal Value As Int32)   'write code
            intMaxUsers = Value    'get value
        End Set 'end write coded
    End Property 'end property "MaxUsers"

    Public Property LicenseKey() As String  'as string
        Get    'Read code
            LicenseKey = strLicenseKey 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            strLicenseKey = Value    'get value
        End Set 'end write coded
    End Property 'end property "LicenseKey"
    '******
    Public Property LicenseMode() As String  'as string
        Get    'Read code
            LicenseMode = strLicenseMode 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            strLicenseMode = Value    'get value
        End Set 'end write coded
    End Property 'end property "LicenseMode"
    '******
    Public Property LicenseType() As String  'as string
        Get    'Read code
            LicenseType = strLicenseType 'return value
        End Get 'end read code
        Set(ByVal Value As String)   'write code
            strLicenseType = Value    'get value
        End Set 'end write coded
    End Property 'end property "LicenseType"

    Public Function CheckLicenseKey() As Boolean

        ' Sets the properties of the LicenseKey if it is valid

        Dim returnValue As Boolean = False
        Dim intMultiplier As Integer = 15
        Dim objUtils1 As New IxneNix.utils1()
        Dim strEnteredCheckSum As String
        Dim intCalculatedCheckSum As Integer
        Dim strLicenseInfo As String
        Dim strLicenseSection As String

        ' Decrypt License Key
        Dim strDecryptedLicenseKey As String = objUtils1.SimpleEncryptDecrypt(strLicenseKey, intMultiplier, 2)

        ' Reset Defaults
        strLicenseMode = ""
        strLicenseType = ""
        intMaxUsers = 0

        If Not strDecryptedLicenseKey = Nothing Then
            If strDecryptedLicenseKey.Length = 25 Then
                ' Get License Type
                strLicenseSection = Mid(strDecryptedLicenseKey, 5, 6)
                ' Enterered Check Sum
                strEnteredCheckSum = Mid(strDecryptedLicenseKey, 16, 6)
                ' License Information
                strLicenseInfo = Mid(strDecryptedLicenseKey, 11, 5)

                ' Set Properties
                strLicenseMode = Mid(strLicenseInfo, 1, 1).ToUpper
                Dim strMaxUsers As String = Mid(strLicenseInfo, 2, 3)

                If IsNumeric(strMaxUsers) Then
                    intMaxUsers = CInt(strMaxUsers)
                Else
                    intMaxUsers = 0
                End If
                strLicenseType = Mid(strLicenseInfo, 5, 1).ToUpper

                ' Validate Checksum
                strEnteredCheckSum = Mid(strDecryptedLicenseKey, 22, 4)
                ' Calculate Checksum based on entered string (last 4 chars excluded)
                intCalculatedCheckSum = objUtils1.CalcCheckSum(Mid(strDecryptedLicenseKey, 1, Len(strDecryptedLicenseKey) - 4))
                If IsNumeric(strEnteredCheckSum) Then
                    If CInt(strEnteredCheckSum) <> intCalculatedCheckSum Then
                        ' Checksums not the same
                        intMaxUsers = 0
                        returnValue = False
                    Else
                        ' License key is verified
                        returnValue = True
                    End If
                End If
            End If
        End If

        Return returnValue

    End Function

    Public Function Get_UserCount() As Integer

        Dim intReturnValue As Integer = 0

        Try

            strSQL = "SELECT COUNT(UserID) AS NumRec FROM tbl_Users WHERE Archived = 0 OR Archived IS NULL"

            Dim objReader As SqlDataReader
            objReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
            If objReader.Read() Then
                intReturnValue = CInt(objReader("NumRec"))
            End If
            objReader.Close()
            objReader = Nothing

        Catch ex As Exception

            ' Error returns -1
            intReturnValue = -1

        End Try

        Return intReturnValue

    End Function

End Class
