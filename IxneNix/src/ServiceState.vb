' Loads the MelleRio and ValreRa dates from the single row of tbl_ServiceState whose RecID is 1.
' ConnectionString must be set before GetServiceState is called, and the values are then read back
' through the two properties.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Math
Imports Microsoft.ApplicationBlocks.Data

Public Class ServiceState

    Private strConnectionString As String

    Private datMelleRio As Date
    Private datValreRa As Date

    Property ConnectionString() As String

        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set

    End Property

    Property MelleRio() As DateTime

        Get
            Return datMelleRio
        End Get
        Set(ByVal Value As DateTime)
            datMelleRio = Value
        End Set

    End Property

    Property ValreRa() As DateTime

        Get
            Return datValreRa
        End Get
        Set(ByVal Value As DateTime)
            datValreRa = Value
        End Set

    End Property

    ''' <summary>
    ''' Reads row RecID 1. When that row is missing, both date fields keep their earlier values.
    ''' </summary>
    Public Function GetServiceState()

        Dim rdrData As SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT ValreRa, MelleRio FROM tbl_ServiceState WHERE RecID = 1"
        rdrData = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        If (rdrData.Read()) Then

            If Not (IsDBNull(rdrData("MelleRio"))) Then

                datMelleRio = rdrData("MelleRio")

            Else

                ' A NULL column becomes the default Date value, which is also what an unloaded
                ' object holds.
                datMelleRio = Nothing

            End If

            If Not (IsDBNull(rdrData("ValreRa"))) Then

                datValreRa = rdrData("ValreRa")

            Else

                datValreRa = Nothing

            End If

        End If

        rdrData.Close()
        rdrData = Nothing

    End Function

End Class
