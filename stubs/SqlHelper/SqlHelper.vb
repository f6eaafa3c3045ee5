' Stand-in for Microsoft.ApplicationBlocks.Data.SqlHelper (the Data Access Application Block),
' which no package registry serves. Only the overloads the project calls: a connection string,
' a CommandType, the command text and optional parameters, run through System.Data.SqlClient.
Public NotInheritable Class SqlHelper

    Private Sub New()
    End Sub

    Private Shared Function CreateCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, _
            ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
        Dim command As New SqlCommand(commandText, connection)
        command.CommandType = commandType
        If Not commandParameters Is Nothing Then
            For Each parameter As SqlParameter In commandParameters
                If Not parameter Is Nothing Then
                    If parameter.Direction = ParameterDirection.Input AndAlso parameter.Value Is Nothing Then parameter.Value = DBNull.Value
                    command.Parameters.Add(parameter)
                End If
            Next
        End If
        Return command
    End Function

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, _
            ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Dim command As SqlCommand = CreateCommand(connection, commandType, commandText, commandParameters)
            Dim result As Integer = command.ExecuteNonQuery()
            command.Parameters.Clear()
            Return result
        End Using
    End Function

    Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, _
            ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Dim command As SqlCommand = CreateCommand(connection, commandType, commandText, commandParameters)
            Dim dataSet As New DataSet
            Dim adapter As New SqlDataAdapter(command)
            adapter.Fill(dataSet)
            command.Parameters.Clear()
            Return dataSet
        End Using
    End Function

    ' The reader owns its connection: closing the reader closes the connection. OUTPUT parameters
    ' are filled in once the reader is closed, as SqlClient does.
    Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, _
            ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
        Dim connection As New SqlConnection(connectionString)
        Try
            connection.Open()
            Dim command As SqlCommand = CreateCommand(connection, commandType, commandText, commandParameters)
            Return command.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            connection.Close()
            Throw
        End Try
    End Function

End Class
