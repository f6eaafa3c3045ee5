' Reads and writes one row of tbl_Reports: name, description, report text, a security number and a
' status flag. The connection string comes from the "DSN" application setting on each call, so no
' property has to be set for it. GetReportDetails loads the row whose ID is in the ID property.
' SetReportDetails first checks whether that row exists, then updates it or inserts a new row.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data

Public Class ReportDetails

    ''' <summary>
    ''' The ReportID used to find the row by both methods. An insert does not change this field.
    ''' </summary>
    Private intID As Integer
    Private intSecurity As Integer
    Private strName As String
    Private strDescription As String
    Private strReport As String
    ''' <summary>
    ''' Written to the database as the literal 1 or 0.
    ''' </summary>
    Private blnStatus As Boolean
    Private datDateEntered As Date
    Private datLastUpdated As Date


    Property ID() As Integer

        Get
            Return intID
        End Get
        Set(ByVal Value As Integer)
            intID = Value
        End Set

    End Property

    Property Security() As Integer

        Get
            Return intSecurity
        End Get
        Set(ByVal Value As Integer)
            intSecurity = Value
        End Set

    End Property


    Property Name() As String

        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set

    End Property

    Property Description() As String

        Get
            Return strDescription
        End Get
        Set(ByVal Value As String)
            strDescription = Value
        End Set

    End Property

    Property Report() As String

        Get
            Return strReport
        End Get
        Set(ByVal Value As String)
            strReport = Value
        End Set

    End Property


    Property Status() As Boolean

        Get
            Return blnStatus
        End Get
        Set(ByVal Value As Boolean)
            blnStatus = Value
        End Set

    End Property

    Property DateEntered() As DateTime

        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As DateTime)
            datDateEntered = Value
        End Set

    End Property

    Property LastUpdated() As DateTime

        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As DateTime)
            datLastUpdated = Value
        End Set

    End Property


    ''' <summary>
    ''' Fills every field except ID from the row matching intID. It returns False, with the fields
    ''' unchanged, when no row matches.
    ''' </summary>
    Public Function GetReportDetails() As Boolean


        Dim blnFound As Boolean
        Dim rdrData As SqlDataReader
        Dim strSQL As String
        
        Dim strDSN As String

        strDSN = ConfigurationSettings.AppSettings("DSN")

        blnFound = False

        strSQL = "SELECT ReportID, DateEntered, LastUpdated, ReportName, Description, Report, Security, Status FROM tbl_Reports WHERE ReportID = " & intID.ToString()

        rdrData = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strSQL)

        If rdrData.Read() Then

            blnFound = True

            If Not (IsDBNull(rdrData("DateEntered"))) Then

                datDateEntered = rdrData("DateEntered")

            Else

                datDateEntered = Nothing

            End If


            If Not (IsDBNull(rdrData("LastUpdated"))) Then

                datLastUpdated = rdrData("LastUpdated")

            Else

                datLastUpdated = Nothing

            End If

            If Not (IsDBNull(rdrData("ReportName"))) Then

                strName = rdrData("ReportName")

            Else

                strName = ""

            End If

            If Not (IsDBNull(rdrData("Description"))) Then

                strDescription = rdrData("Description")

            Else

                strDescription = ""

            End If

            If Not (IsDBNull(rdrData("Report"))) Then

                strReport = rdrData("Report")

            Else

                strReport = ""

            End If

            ' NULL columns map to 0, False, an empty string or the default Date, so callers never
            ' see DBNull.
            If Not (IsDBNull(rdrData("Security"))) Then

                intSecurity = rdrData("Security")

            Else

                intSecurity = 0

            End If


            If Not (IsDBNull(rdrData("Status"))) Then

                blnStatus = rdrData("Status")

            Else

                blnStatus = False

            End If


        End If

        rdrData.Close()
        rdrData = Nothing

        Return blnFound

    End Function

    ''' <summary>
    ''' Saves the fields and returns True if a row with this ID already existed (so it was updated),
    ''' and False if a new row was inserted. Example: ID 12 with a stored row runs UPDATE … WHERE
    ''' ReportID = 12 and returns True. ID 0 with no row runs INSERT and returns False.
    ''' </summary>
    Public Function SetReportDetails() As Boolean

        Dim strFields As String
        Dim strValues As String
        Dim intRecordID As Integer
        Dim strSQL As String
        Dim strSQL1 As String
        Dim rdrData As SqlDataReader


        Dim strDSN As String

        strDSN = ConfigurationSettings.AppSettings("DSN")

        Dim blnFound As Boolean = False


        ' An existence check in its own query, so the insert-or-update choice rests on the
        ' database and not on whether ID is zero.
        strSQL1 = "SELECT ReportID FROM tbl_Reports WHERE ReportID = " & intID.ToString()
        rdrData = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strSQL1)
        If rdrData.Read() Then

            blnFound = True

        End If

        rdrData.Close()
        rdrData = Nothing

        If Not blnFound Then

            ' ReportID is not in the column list, so the new row's ID is chosen by the table and
            ' is not read back into intID.
            strFields = "(ReportName, DateEntered, LastUpdated, Description, Report, Security, Status)"
            ' Both timestamps are the server's current time as 24-hour text.
            ' DateEntered is written only here, on insert.
            strValues = "(@ReportName, '" & Format(Now, "yyyy/MM/dd HH:mm:ss")
            strValues = strValues & "', '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', @Description"
            strValues = strValues & ", @Report, " & intSecurity.ToString() & ", "

            ' Status goes into the SQL as the digit 1 or 0, since Boolean.ToString would give the
            ' text "True" or "False".
            If blnStatus = True Then

                strValues = strValues & "1"
            Else

                strValues = strValues & "0"
            End If

            strValues = strValues & ")"

            strSQL1 = "INSERT INTO tbl_Reports " & strFields & " VALUES " & strValues

        Else

            ' An update rewrites every field except DateEntered.
            strSQL1 = "UPDATE tbl_Reports Set ReportName = @ReportName, LastUpdated = '" & Format(Now, "yyyy/MM/dd HH:mm:ss")
            strSQL1 = strSQL1 & "', Description = @Description, Report = @Report, Security = " & intSecurity.ToString() & ", "

            If blnStatus = True Then

                strSQL1 = strSQL1 & "Status = 1"
            Else

                strSQL1 = strSQL1 & "Status = 0"
            End If


            strSQL1 = strSQL1 & " WHERE ReportID = " & intID.ToString()

        End If

        ' ExecuteNonQuery returns the number of affected rows. That count is kept in intRecordID
        ' and not returned; the method returns the existence flag instead.
        intRecordID = SqlHelper.ExecuteNonQuery(strDSN, CommandType.Text, strSQL1, _
            New SqlParameter("@ReportName", strName & ""), _
            New SqlParameter("@Description", strDescription & ""), _
            New SqlParameter("@Report", strReport & ""))

        Return blnFound

    End Function


End Class
