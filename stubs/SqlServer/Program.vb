' Stand-in for SQL Server: a TDS listener on 127.0.0.1 that keeps each database in a SQLite file
' and creates a missing one by running the project's schema script through itself.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

Public Module Settings
    Public Port As Integer = 1433, DataDir As String, Schema As String, Dmy As Boolean, DefaultDb As String = "IxneNix", ResetDb As Boolean, Trace As Boolean

    Sub Load(args As String())
        Dim root = RepoRoot()
        DataDir = If(Environment.GetEnvironmentVariable("SQLSERVER_DATA"), Path.Combine(root, "stubs", "SqlServer", "data"))
        Schema = If(Environment.GetEnvironmentVariable("SQLSERVER_SCHEMA"), Path.Combine(root, "IxneNix", "sql", "schema.sql"))
        Dim p = Environment.GetEnvironmentVariable("SQLSERVER_PORT")
        If p IsNot Nothing Then Port = CInt(p)
        Dim df = Environment.GetEnvironmentVariable("SQLSERVER_DATEFORMAT")
        For i = 0 To args.Length - 1
            Dim nextArg = Function() If(i + 1 < args.Length, args(i + 1), "")
            Select Case args(i).ToLowerInvariant()
                Case "--port" : Port = CInt(nextArg()) : i += 1
                Case "--data" : DataDir = nextArg() : i += 1
                Case "--schema" : Schema = nextArg() : i += 1
                Case "--dateformat" : df = nextArg() : i += 1
                Case "--database" : DefaultDb = nextArg() : i += 1
                Case "--reset" : ResetDb = True
                Case "--trace" : Trace = True
                Case Else : Throw New ArgumentException("unknown setting " & args(i) & " (use --port, --data, --schema, --dateformat mdy|dmy, --database, --reset, --trace)")
            End Select
        Next
        Dmy = If(df, "mdy").Trim().ToLowerInvariant() = "dmy"
        DataDir = Path.GetFullPath(DataDir) : Schema = Path.GetFullPath(Schema)
    End Sub

    ' The folder holding IxneNix, above the working directory or the program
    Function RepoRoot() As String
        For Each start In {Directory.GetCurrentDirectory(), AppContext.BaseDirectory}
            Dim d = New DirectoryInfo(start)
            While d IsNot Nothing
                If Directory.Exists(Path.Combine(d.FullName, "IxneNix")) Then Return d.FullName
                d = d.Parent
            End While
        Next
        Return Directory.GetCurrentDirectory()
    End Function
End Module

Public Module Databases
    ReadOnly Locks As New ConcurrentDictionary(Of String, Object)

    Class LogOut
        Implements IOut
        Public Sub Rows(cols As List(Of OC), data As List(Of Object())) Implements IOut.Rows
        End Sub
        Public Sub Done(cmd As Integer, count As Long, hasCount As Boolean, inProc As Boolean) Implements IOut.Done
        End Sub
        Public Sub Info(msg As String) Implements IOut.Info
            Console.WriteLine(msg)
        End Sub
    End Class

    ' The SQLite file of a database, created from the schema script when it is missing
    Public Function PathFor(db As String) As String
        Dim name = Text.RegularExpressions.Regex.Replace(db, "[^A-Za-z0-9_]", "_")
        Dim file = Path.Combine(DataDir, name & ".db")
        SyncLock Locks.GetOrAdd(file.ToLowerInvariant(), Function(k) New Object())
            ' A database is created from the schema script the first time it is named, unlike SQL
            ' Server, which refuses a connection to a database that does not exist.
            If Not IO.File.Exists(file) Then Create(file, db)
        End SyncLock
        Return file
    End Function

    Sub Create(file As String, db As String)
        Directory.CreateDirectory(DataDir)
        Dim tmp = file & ".new"
        For Each f In {tmp, tmp & "-wal", tmp & "-shm"}
            IO.File.Delete(f)
        Next
        Dim errors = 0
        Using s As New Session(tmp, db) With {.Out = New LogOut()}
            If IO.File.Exists(Schema) Then
                For Each b In Session.Parse(IO.File.ReadAllText(Schema)).Batches
                    Try
                        s.ExecList(b.Statements, New Scope())
                    Catch ex As Exception
                        errors += 1
                        Console.Error.WriteLine("schema batch at line " & b.StartLine & ": " & Session.ToError(ex).Message)
                    End Try
                Next
            Else
                Console.Error.WriteLine("no schema script at " & Schema & "; database " & db & " starts empty")
            End If
            s.Run("PRAGMA journal_mode=DELETE")
        End Using
        IO.File.Move(tmp, file)
        Console.WriteLine("created database " & db & " in " & file & " from " & Schema & If(errors > 0, " with " & errors & " failed batch(es)", ""))
    End Sub
End Module

Module Program
    Function Main(args As String()) As Integer
        Try
            Settings.Load(args)
        Catch ex As ArgumentException
            Console.Error.WriteLine(ex.Message) : Return 2
        End Try
        Directory.CreateDirectory(DataDir)
        If ResetDb Then
            For Each f In {".db", ".db-wal", ".db-shm"}
                IO.File.Delete(Path.Combine(DataDir, DefaultDb & f))
            Next
        End If
        Databases.PathFor(DefaultDb)
        ' Only the loopback address is served, so clients must run on the same machine, unlike SQL
        ' Server, which can accept connections on other network addresses.
        Dim l As New TcpListener(IPAddress.Loopback, Port)
        l.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Port & ", databases in " & DataDir)
        Do
            Dim s = l.AcceptSocket()
            Dim t As New Threading.Thread(Sub() Call New TdsConn(s).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module
