' Integration tests that call the project's data classes against the database named by the DSN app
' setting, and reach its tables directly through SqlHelper to set up and remove rows. They check
' that SystemTools' ID calls step by one on each call, that GUIDGen differs from call to call,
' that Get_UserCount leaves out archived users, and that an audit row written by Update_AuditLog
' reads back by the number it returns.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports IxneNix

' The project's data classes against the database (the SQL Server stand-in and the schema).
Public Class DatabaseTests

    ''' <summary>
    ''' Read once from the configuration and shared by every test in the class.
    ''' </summary>
    Private Shared ReadOnly strDSN As String = System.Configuration.ConfigurationManager.AppSettings("DSN")

    <Fact>
    Public Sub IdProceduresHandOutConsecutiveIds()
        Dim oSystemTools As New SystemTools With {.ConnectionString = strDSN}
        Dim intFirst As Integer = oSystemTools.Get_NewHazard()
        Assert.True(intFirst > 0)
        ' Two calls in a row must differ by exactly one, so any other caller taking an ID between
        ' them would break this check.
        Assert.Equal(intFirst + 1, oSystemTools.Get_NewHazard())
        ' temporary attachment numbers are handed out negated
        Dim intTemp As Integer = oSystemTools.Get_TempAttachmnetCount()
        Assert.True(intTemp < 0)
        ' Each call goes one further below zero, so -3 is followed by -4.
        Assert.Equal(intTemp - 1, oSystemTools.Get_TempAttachmnetCount())
    End Sub

    <Fact>
    Public Sub GuidGenReturnsANewGuid()
        Dim oUtils As New utils1
        Dim strGuid As String = oUtils.GUIDGen()
        Assert.True(Guid.TryParse(strGuid, Nothing))
        Assert.NotEqual(strGuid, oUtils.GUIDGen())
    End Sub

    <Fact>
    Public Sub UserCountLeavesOutArchivedUsers()
        Dim oLicense As New LicenseCheck
        Dim intBefore As Integer = oLicense.Get_UserCount()
        Assert.True(intBefore >= 0)
        ' The next free ID is the maximum plus one, or 1 on an empty table; the two inserts take
        ' this ID and the one after it.
        Dim intUserID As Integer = CInt(SqlHelper.ExecuteDataset(strDSN, CommandType.Text, "SELECT ISNULL(MAX(UserID), 0) + 1 FROM tbl_Users").Tables(0).Rows(0)(0))
        Try
            SqlHelper.ExecuteNonQuery(strDSN, CommandType.Text, "INSERT INTO tbl_Users (UserID, Archived) VALUES (@ID, 0)", New SqlParameter("@ID", intUserID))
            SqlHelper.ExecuteNonQuery(strDSN, CommandType.Text, "INSERT INTO tbl_Users (UserID, Archived) VALUES (@ID, 1)", New SqlParameter("@ID", intUserID + 1))
            ' Only the non-archived user is counted, so the count rises by one and not by two.
            Assert.Equal(intBefore + 1, oLicense.Get_UserCount())
        Finally
            ' The Finally block removes both rows even when an assert fails, and >= covers both
            ' IDs.
            SqlHelper.ExecuteNonQuery(strDSN, CommandType.Text, "DELETE FROM tbl_Users WHERE UserID >= @ID", New SqlParameter("@ID", intUserID))
        End Try
    End Sub

    <Fact>
    Public Sub AuditLogRowIsReadBack()
        Dim oAuditLog As New AuditLog With {.ConnectionString = strDSN}
        Dim strSubject As String = "Audit " & Guid.NewGuid().ToString("N")
        ' The returned action count is the key for Get_AuditLogDetails, and the unique subject
        ' shows that the row read back is this one.
        Dim intActionCount As Integer = oAuditLog.Update_AuditLog(1, 1, 0, 1, 78, 1, "Hazard created", "", "to@localhost", "", "", strSubject, "Body", "", 0, 0, 0, 1)
        Dim oRead As New AuditLog With {.ConnectionString = strDSN}
        Assert.True(oRead.Get_AuditLogDetails(intActionCount))
        Assert.Equal(strSubject, oRead.Subject)
        Assert.Equal("to@localhost", oRead.MailTo)
    End Sub

End Class
