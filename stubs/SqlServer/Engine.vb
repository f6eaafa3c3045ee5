' Stand-in for SQL Server: one client session. It runs T-SQL batches, stored procedures and
' sp_executesql on the database's SQLite file, interpreting the control flow (variables, IF,
' WHILE, RETURN, EXEC, TRY/CATCH) itself and handing each statement to SQLite through SqlGen.
Imports System.Collections.Concurrent

Public Class Var
    Public Type As String, Value As Object
    Public Sub New(type As String, value As Object)
        Me.Type = type : Me.Value = value
    End Sub
End Class

Public Class Scope
    Public ReadOnly Vars As New Dictionary(Of String, Var)
    Public ReadOnly TableVars As New Dictionary(Of String, String)
    Public Ret As Object, ErrMsg As Object = DBNull.Value, ErrNum As Object = 0L
End Class

' An argument of a procedure call: by name or position, OUTPUT or not; Tag keeps the client's type.
Public Class Arg
    Public Name As String, Value As Object, Type As String, IsOut As Boolean, Tag As Object, Key As String
End Class

Public Interface IOut
    Sub Rows(cols As List(Of OC), data As List(Of Object()))
    Sub Done(cmd As Integer, count As Long, hasCount As Boolean, inProc As Boolean)
    Sub Info(msg As String)
End Interface

' Collects the rows of INSERT ... EXEC
Class Capture
    Implements IOut
    Public ReadOnly Data As New List(Of Object())
    Public Sub Rows(cols As List(Of OC), data As List(Of Object())) Implements IOut.Rows
        Me.Data.AddRange(data)
    End Sub
    Public Sub Done(cmd As Integer, count As Long, hasCount As Boolean, inProc As Boolean) Implements IOut.Done
    End Sub
    Public Sub Info(msg As String) Implements IOut.Info
    End Sub
End Class

Public Enum Flow
    Normal
    Break
    Continue_
    Ret
End Enum

Public Class Session
    Implements IDisposable
    Public ReadOnly Conn As SqliteConnection, Db As String
    Public Out As IOut
    Public Dmy As Boolean = Settings.Dmy, NoCount As Boolean, Identity As Object = DBNull.Value, RowCount As Long, Depth As Integer, Trans As Integer
    ReadOnly cache As New Dictionary(Of String, List(Of OC))(StringComparer.OrdinalIgnoreCase)
    Dim cacheVersion As Integer
    Shared DdlVersion As Integer, TempCounter As Integer
    Shared ReadOnly Parsed As New ConcurrentDictionary(Of String, TSqlScript)

    Public Sub New(path As String, db As String)
        Me.Db = db
        Conn = New SqliteConnection("Data Source=" & path & ";Pooling=False;Default Timeout=60")
        Conn.Open()
        Register(Conn, Function() Dmy)
        Run("PRAGMA journal_mode=WAL; PRAGMA busy_timeout=60000; CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

    ' sp_reset_connection: back to a fresh login's state
    Public Sub Reset()
        If Trans > 0 Then Run("ROLLBACK") : Trans = 0
        Dim temps = Strings("SELECT name FROM sqlite_temp_master WHERE type = 'table'")
        For Each t In temps
            Run("DROP TABLE temp." & Qt(t))
        Next
        If temps.Count > 0 Then Invalidate()
        Dmy = Settings.Dmy : NoCount = False : Identity = DBNull.Value : RowCount = 0
    End Sub

    Sub Run(sql As String)
        Using c = Conn.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    Function Strings(sql As String, ParamArray ps() As Object) As List(Of String)
        Dim r As New List(Of String)
        Using c = Conn.CreateCommand()
            c.CommandText = sql
            For i = 0 To ps.Length - 1
                c.Parameters.AddWithValue("@p" & i, ps(i))
            Next
            Using rd = c.ExecuteReader()
                While rd.Read()
                    r.Add(If(rd.IsDBNull(0), Nothing, Convert.ToString(rd.GetValue(0), Inv)))
                End While
            End Using
        End Using
        Return r
    End Function

    Sub Invalidate()
        Threading.Interlocked.Increment(DdlVersion)
    End Sub

    ' Columns of a table or view with their declared types; the IDENTITY column is marked.
    Public Function TableCols(name As String) As List(Of OC)
        If cacheVersion <> DdlVersion Then cache.Clear() : cacheVersion = DdlVersion
        Dim r As List(Of OC) = Nothing
        If cache.TryGetValue(name, r) Then Return r
        Dim auto = Strings("SELECT sql FROM sqlite_temp_master WHERE name = @p0 COLLATE NOCASE UNION ALL SELECT sql FROM sqlite_master WHERE name = @p0 COLLATE NOCASE", name).FirstOrDefault()
        If auto Is Nothing Then Return Nothing
        r = New List(Of OC)
        Using c = Conn.CreateCommand()
            c.CommandText = "PRAGMA table_xinfo(" & Lit(name) & ")"
            Using rd = c.ExecuteReader()
                While rd.Read()
                    Dim t = rd.GetString(2)
                    Dim mark As String = Nothing
                    If rd.GetInt64(5) = 1 AndAlso t.ToUpperInvariant() = "INTEGER" AndAlso auto.Contains("AUTOINCREMENT") Then mark = "id"
                    If rd.GetInt64(6) > 1 Then mark = "gen"
                    r.Add(New OC(rd.GetString(1), If(t = "", Nothing, If(mark = "id", "int", t)), mark))
                End While
            End Using
        End Using
        cache(name) = r
        Return r
    End Function

    Public Shared Function Parse(sql As String) As TSqlScript
        If Parsed.Count > 5000 Then Parsed.Clear()
        Return Parsed.GetOrAdd(sql, Function(k)
                                        Dim errs As IList(Of ParseError) = Nothing
                                        Dim f = New TSql160Parser(True).Parse(New StringReader(k), errs)
                                        ' Every parse error is reported as number 102 with only
                                        ' the parser's first message. SQL Server uses other
                                        ' numbers for some syntax errors, such as 156 near a
                                        ' keyword, and can list several.
                                        If errs.Count > 0 Then Throw New TSqlError(102, errs(0).Message, 15)
                                        Return DirectCast(f, TSqlScript)
                                    End Function)
    End Function

    ' ---- entry points ----
    Public Sub RunText(sql As String, sc As Scope)
        Dim first = True
        For Each b In Parse(sql).Batches
            Dim s = If(first, sc, New Scope())
            first = False
            Try
                If ExecList(b.Statements, s) = Flow.Ret Then Exit For
            Finally
                DropTableVars(s)
            End Try
        Next
    End Sub

    Public Function CallProc(name As String, args As List(Of Arg)) As Integer
        Dim body = Strings("SELECT body FROM __procs WHERE name = @p0", name).FirstOrDefault()
        If body Is Nothing Then Throw New TSqlError(2812, "Could not find stored procedure '" & name & "'.")
        Dim def = DirectCast(Parse(body).Batches(0).Statements(0), ProcedureStatementBody)
        Dim sc = BindParams(def.Parameters, args, name)
        Dim saved = NoCount
        Depth += 1
        Try
            If def.StatementList IsNot Nothing Then ExecList(def.StatementList.Statements, sc)
        Finally
            NoCount = saved : Depth -= 1
            DropTableVars(sc)
        End Try
        ReturnOutputs(sc, args)
        Return If(IsNull(sc.Ret), 0, CInt(ToLong(sc.Ret)))
    End Function

    Public Sub ExecSql(sql As String, decl As String, args As List(Of Arg))
        Dim ps As IList(Of ProcedureParameter) = New List(Of ProcedureParameter)
        If Not String.IsNullOrWhiteSpace(decl) Then ps = DirectCast(Parse("CREATE PROCEDURE __p " & decl & " AS RETURN").Batches(0).Statements(0), ProcedureStatementBody).Parameters
        Dim sc = BindParams(ps, args, "sp_executesql"), saved = NoCount
        Depth += 1
        Try
            RunText(sql, sc)
        Finally
            NoCount = saved : Depth -= 1
        End Try
        ReturnOutputs(sc, args)
    End Sub

    Function BindParams(ps As IList(Of ProcedureParameter), args As List(Of Arg), name As String) As Scope
        Dim sc As New Scope
        For i = 0 To ps.Count - 1
            Dim p = ps(i), k = VKey(p.VariableName.Value), t = TypeStr(p.DataType)
            Dim a = args.Find(Function(x) x.Name IsNot Nothing AndAlso VKey(x.Name) = k)
            If a Is Nothing AndAlso i < args.Count AndAlso args(i).Name Is Nothing Then a = args(i)
            Dim v As Object = Nothing
            If a IsNot Nothing Then
                v = a.Value : a.Key = k
            ElseIf p.Value IsNot Nothing Then
                v = Eval(p.Value, sc).V
            Else
                Throw New TSqlError(201, "Procedure or function '" & name & "' expects parameter '" & p.VariableName.Value & "', which was not supplied.")
            End If
            sc.Vars(k) = New Var(t, Coerce(v, t))
        Next
        ' sp_executesql without a declaration list: the arguments keep the client's types
        If ps.Count = 0 Then
            For Each a In args.Where(Function(x) x.Name IsNot Nothing)
                a.Key = VKey(a.Name)
                sc.Vars(a.Key) = New Var(a.Type, Coerce(a.Value, a.Type))
            Next
        End If
        Return sc
    End Function

    Sub ReturnOutputs(sc As Scope, args As List(Of Arg))
        For i = 0 To args.Count - 1
            Dim a = args(i)
            If Not a.IsOut Then Continue For
            Dim v As Var = Nothing
            If a.Key IsNot Nothing AndAlso sc.Vars.TryGetValue(a.Key, v) Then a.Value = v.Value : a.Type = v.Type
        Next
    End Sub

    Sub DropTableVars(sc As Scope)
        For Each t In sc.TableVars.Values
            Run("DROP TABLE IF EXISTS temp." & Qt(t))
        Next
        sc.TableVars.Clear()
    End Sub

    ' ---- evaluation ----
    Function Cmd(sql As String, g As SqlGen, sc As Scope) As SqliteCommand
        Dim c = Conn.CreateCommand()
        c.CommandText = sql
        If Settings.Trace Then Console.WriteLine("sqlite: " & sql)
        For Each k In g.Used
            Dim v As Object
            Select Case k
                Case "@__identity" : v = Identity
                Case "@__rowcount" : v = RowCount
                Case "@__errmsg" : v = sc.ErrMsg
                Case "@__errnum" : v = sc.ErrNum
                Case Else : v = sc.Vars(k).Value
            End Select
            c.Parameters.AddWithValue(k, If(v, DBNull.Value))
        Next
        Return c
    End Function

    Function Eval(e As ScalarExpression, sc As Scope) As (V As Object, T As String)
        Dim g As New SqlGen(Me, sc)
        Dim r = g.Ex(e)
        If TypeOf e Is VariableReference Then Return (sc.Vars(r.S).Value, r.T)
        Using c = Cmd("SELECT " & r.S, g, sc)
            Return (c.ExecuteScalar(), r.T)
        End Using
    End Function

    Function EvalBool(b As BooleanExpression, sc As Scope) As Boolean
        Dim g As New SqlGen(Me, sc)
        Using c = Cmd("SELECT CASE WHEN " & g.Bool(b) & " THEN 1 ELSE 0 END", g, sc)
            Return CLng(c.ExecuteScalar()) = 1
        End Using
    End Function

    ' The value a variable of type t holds
    Public Function Coerce(v As Object, t As String) As Object
        If IsNull(v) Then Return DBNull.Value
        If TypeOf v Is Boolean Then v = If(CBool(v), 1L, 0L)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then v = CLng(v)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then v = CDbl(v)
        If TypeOf v Is Guid Then v = v.ToString().ToUpperInvariant()
        If TypeOf v Is DateTime Then v = ToCanon(v)
        If t Is Nothing Then Return v
        Select Case Cat(t)
            Case "i" : Return ToLong(v)
            Case "b" : Return ToBit(v)
            Case "f" : Return ToDbl(v)
            Case "m"
                Dim a = TypeArgs(t)
                Return If(a.Length > 1, Math.Round(CDbl(ToDbl(v)), a(1), MidpointRounding.AwayFromZero), ToDbl(v))
            Case "d" : Return DateText(v, Dmy)
            Case "g" : Return ToGuid(v)
            Case "x" : Return If(TypeOf v Is String, Encoding.Unicode.GetBytes(CStr(v)), v)
        End Select
        Dim s = If(TypeOf v Is Byte(), Encoding.Unicode.GetString(DirectCast(v, Byte())), Funcs.Str(v))
        Dim ta = TypeArgs(t)
        If ta.Length > 0 AndAlso ta(0) > 0 AndAlso s.Length > ta(0) Then s = s.Substring(0, ta(0))
        Return s
    End Function

    ' ---- statements ----
    Function ExecList(list As IList(Of TSqlStatement), sc As Scope) As Flow
        For Each st In list
            Dim f = ExecStmt(st, sc)
            If f <> Flow.Normal Then Return f
        Next
        Return Flow.Normal
    End Function

    Sub Done(cmd As Integer, n As Long)
        RowCount = n
        If Not NoCount Then Out.Done(cmd, n, True, Depth > 0)
    End Sub

    Function NonQuery(sql As String, g As SqlGen, sc As Scope) As Long
        Using c = Cmd(sql, g, sc)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    Function ExecStmt(st As TSqlStatement, sc As Scope) As Flow
        Dim g As New SqlGen(Me, sc)
        Select Case True
            Case TypeOf st Is SelectStatement : DoSelect(st, g, sc)
            Case TypeOf st Is InsertStatement
                Dim ins = DirectCast(st, InsertStatement)
                Dim table As String = Nothing, n As Long
                If TypeOf ins.InsertSpecification.InsertSource Is ExecuteInsertSource Then
                    n = InsertExec(ins.InsertSpecification, g, sc, table)
                Else
                    n = NonQuery(g.WithClause(ins.WithCtesAndXmlNamespaces) & g.Insert(ins.InsertSpecification, table), g, sc)
                End If
                If n > 0 Then Identity = If(TableCols(table).Any(Function(c) c.Var = "id"), CObj(CLng(Strings("SELECT last_insert_rowid()")(0))), DBNull.Value)
                Done(&HC3, n)
            Case TypeOf st Is UpdateStatement
                Dim u = DirectCast(st, UpdateStatement), table As String = Nothing
                Done(&HC5, NonQuery(g.WithClause(u.WithCtesAndXmlNamespaces) & g.Update(u.UpdateSpecification, table), g, sc))
            Case TypeOf st Is DeleteStatement
                Dim d = DirectCast(st, DeleteStatement), table As String = Nothing
                Done(&HC4, NonQuery(g.WithClause(d.WithCtesAndXmlNamespaces) & g.Delete(d.DeleteSpecification, table), g, sc))
            Case TypeOf st Is DeclareVariableStatement
                For Each d In DirectCast(st, DeclareVariableStatement).Declarations
                    Dim t = TypeStr(d.DataType)
                    If BaseType(If(t, "")) = "cursor" Then Throw g.Fail("cursors")
                    sc.Vars(VKey(d.VariableName.Value)) = New Var(t, Coerce(If(d.Value Is Nothing, Nothing, Eval(d.Value, sc).V), t))
                Next
            Case TypeOf st Is DeclareTableVariableStatement
                Dim b = DirectCast(st, DeclareTableVariableStatement).Body, seed As Long
                Dim name = "@tv" & Threading.Interlocked.Increment(TempCounter)
                Run(g.CreateTable(name, b.Definition, True, seed))
                sc.TableVars(VKey(b.VariableName.Value)) = name
                Invalidate()
            Case TypeOf st Is SetVariableStatement
                Dim s = DirectCast(st, SetVariableStatement)
                If s.Expression Is Nothing Then Throw g.Fail("this SET statement")
                Dim k = VKey(s.Variable.Name)
                If Not sc.Vars.ContainsKey(k) Then Throw New TSqlError(137, "Must declare the scalar variable """ & s.Variable.Name & """.", 15)
                sc.Vars(k).Value = Coerce(Eval(SqlGen.Compound(s.Variable, s.AssignmentKind, s.Expression), sc).V, sc.Vars(k).Type)
            Case TypeOf st Is IfStatement
                Dim i = DirectCast(st, IfStatement)
                If EvalBool(i.Predicate, sc) Then Return ExecStmt(i.ThenStatement, sc)
                If i.ElseStatement IsNot Nothing Then Return ExecStmt(i.ElseStatement, sc)
            Case TypeOf st Is WhileStatement
                Dim w = DirectCast(st, WhileStatement)
                While EvalBool(w.Predicate, sc)
                    Dim f = ExecStmt(w.Statement, sc)
                    If f = Flow.Break Then Exit While
                    If f = Flow.Ret Then Return f
                End While
            Case TypeOf st Is BeginEndBlockStatement : Return ExecList(DirectCast(st, BeginEndBlockStatement).StatementList.Statements, sc)
            Case TypeOf st Is BreakStatement : Return Flow.Break
            Case TypeOf st Is ContinueStatement : Return Flow.Continue_
            Case TypeOf st Is ReturnStatement
                Dim r = DirectCast(st, ReturnStatement)
                sc.Ret = If(r.Expression Is Nothing, 0L, Eval(r.Expression, sc).V)
                Return Flow.Ret
            Case TypeOf st Is ExecuteStatement : DoExec(DirectCast(st, ExecuteStatement).ExecuteSpecification, sc, g)
            Case TypeOf st Is PredicateSetStatement
                Dim p = DirectCast(st, PredicateSetStatement)
                ' Of the ON/OFF options, only NOCOUNT takes effect here. SET XACT_ABORT,
                ' ANSI_NULLS and the rest are accepted without effect, unlike in SQL Server.
                If p.Options.HasFlag(SetOptions.NoCount) Then NoCount = p.IsOn
            Case TypeOf st Is SetCommandStatement
                For Each c In DirectCast(st, SetCommandStatement).Commands
                    Dim gc = TryCast(c, GeneralSetCommand)
                    ' Only dmy is told apart: SET DATEFORMAT ymd, ydm, myd or dym all behave as
                    ' mdy here, whereas SQL Server honours each of the six orders.
                    If gc IsNot Nothing AndAlso gc.CommandType = GeneralSetCommandType.DateFormat Then Dmy = FragText(gc.Parameter).Trim("'"c, " "c).ToLowerInvariant() = "dmy"
                Next
            Case TypeOf st Is CreateTableStatement
                Dim c = DirectCast(st, CreateTableStatement), seed As Long
                Dim name = c.SchemaObjectName.BaseIdentifier.Value
                If c.Definition Is Nothing Then Throw g.Fail("CREATE TABLE AS SELECT")
                ' A # or ## table goes to this session's temp schema and stays there until it is
                ' dropped, Reset runs or the connection closes. SQL Server drops a local temporary
                ' table created in a procedure when that procedure ends, and shares ## tables
                ' across sessions.
                Run(g.CreateTable(name, c.Definition, name.StartsWith("#"), seed))
                If seed <> 1 Then Run("INSERT INTO " & If(name.StartsWith("#"), "temp", "main") & ".sqlite_sequence (name, seq) VALUES (" & Lit(name) & ", " & (seed - 1) & ")")
                Invalidate()
            Case TypeOf st Is ViewStatementBody
                Dim v = DirectCast(st, ViewStatementBody), cc As List(Of OC) = Nothing
                Dim name = v.SchemaObjectName.BaseIdentifier.Value
                Dim sql = g.WithClause(v.SelectStatement.WithCtesAndXmlNamespaces) & g.Query(v.SelectStatement.QueryExpression, cc)
                ' ALTER VIEW on a view that doesn't exist creates it here, where SQL Server fails.
                If TypeOf st Is AlterViewStatement OrElse TypeOf st Is CreateOrAlterViewStatement Then Run("DROP VIEW IF EXISTS " & Qt(name))
                Run("CREATE VIEW " & Qt(name) & If(v.Columns.Count > 0, " (" & String.Join(", ", v.Columns.Select(Function(x) Qt(x.Value))) & ")", "") & " AS " & sql)
                Invalidate()
            Case TypeOf st Is ProcedureStatementBody
                Dim p = DirectCast(st, ProcedureStatementBody)
                Using c = Conn.CreateCommand()
                    ' Because of INSERT OR REPLACE, CREATE PROCEDURE over an existing name
                    ' replaces it silently, and ALTER PROCEDURE on a missing one creates it. SQL
                    ' Server fails in both cases.
                    c.CommandText = "INSERT OR REPLACE INTO __procs (name, body) VALUES (@n, @b)"
                    c.Parameters.AddWithValue("@n", p.ProcedureReference.Name.BaseIdentifier.Value)
                    c.Parameters.AddWithValue("@b", FragText(p))
                    c.ExecuteNonQuery()
                End Using
            Case TypeOf st Is DropObjectsStatement
                Dim d = DirectCast(st, DropObjectsStatement)
                For Each o In d.Objects
                    Dim name = o.BaseIdentifier.Value
                    Select Case True
                        ' DROP PROCEDURE of a missing name does nothing here, with or without IF
                        ' EXISTS. SQL Server reports an error unless IF EXISTS is given.
                        Case TypeOf st Is DropProcedureStatement : Run("DELETE FROM __procs WHERE name = " & Lit(name))
                        Case TypeOf st Is DropTableStatement : Run("DROP TABLE " & If(d.IsIfExists, "IF EXISTS ", "") & Qt(name))
                        Case TypeOf st Is DropViewStatement : Run("DROP VIEW " & If(d.IsIfExists, "IF EXISTS ", "") & Qt(name))
                        Case Else : Throw g.Fail(st)
                    End Select
                Next
                Invalidate()
            Case TypeOf st Is CreateIndexStatement
                Dim c = DirectCast(st, CreateIndexStatement), table = c.OnName.BaseIdentifier.Value
                ' Because of IF NOT EXISTS, a repeated CREATE INDEX succeeds silently, where SQL
                ' Server fails. Only UNIQUE, the column list and DESC are applied, so INCLUDE
                ' columns, a WHERE filter and CLUSTERED are ignored.
                Run("CREATE " & If(c.Unique, "UNIQUE ", "") & "INDEX IF NOT EXISTS " & Qt(table & "_" & c.Name.Value) & " ON " & Qt(table) & " (" &
                    String.Join(", ", c.Columns.Select(Function(x) Qt(x.Column.MultiPartIdentifier.Identifiers.Last().Value) & If(x.SortOrder = SortOrder.Descending, " DESC", ""))) & ")")
            Case TypeOf st Is AlterTableAddTableElementStatement
                Dim a = DirectCast(st, AlterTableAddTableElementStatement)
                Dim table = a.SchemaObjectName.BaseIdentifier.Value, known = If(TableCols(table), New List(Of OC))
                For Each cd In a.Definition.ColumnDefinitions
                    Run("ALTER TABLE " & Qt(table) & " ADD COLUMN " & g.ColumnDef(cd, False, known))
                Next
                Invalidate()
            Case TypeOf st Is TruncateTableStatement
                Dim name = DirectCast(st, TruncateTableStatement).TableName.BaseIdentifier.Value
                Run("DELETE FROM " & Qt(name))
                If Strings("SELECT name FROM sqlite_master WHERE name = 'sqlite_sequence'").Count > 0 Then Run("DELETE FROM sqlite_sequence WHERE name = " & Lit(name))
            Case TypeOf st Is BeginTransactionStatement
                If Trans = 0 Then Run("BEGIN")
                Trans += 1
            Case TypeOf st Is CommitTransactionStatement
                ' COMMIT with no open transaction is ignored here, whereas SQL Server raises error
                ' 3902.
                If Trans = 1 Then Run("COMMIT")
                Trans = Math.Max(0, Trans - 1)
            Case TypeOf st Is RollbackTransactionStatement
                If Trans > 0 Then Run("ROLLBACK")
                Trans = 0
            Case TypeOf st Is PrintStatement : Out.Info(Funcs.Str(Eval(DirectCast(st, PrintStatement).Expression, sc).V))
            Case TypeOf st Is RaiseErrorStatement
                Dim r = DirectCast(st, RaiseErrorStatement)
                Dim msg = Funcs.Str(Eval(r.FirstParameter, sc).V), level = CInt(ToLong(Eval(r.SecondParameter, sc).V))
                For Each p In r.OptionalParameters
                    ' Each optional argument fills the next %s, %d, %i or %u in turn, with flags
                    ' and width dropped. Other specifiers such as %x or %o, and the %% escape,
                    ' stay as written, unlike in SQL Server.
                    Dim m = Text.RegularExpressions.Regex.Match(msg, "%[-+ 0#]*\d*[sdiu]")
                    If m.Success Then msg = msg.Substring(0, m.Index) & Funcs.Str(Eval(p, sc).V) & msg.Substring(m.Index + m.Length)
                Next
                ' The first argument is always used as message text, so a numeric message id shows
                ' as its number instead of being looked up in sys.messages as SQL Server does. The
                ' state and WITH options are ignored.
                If level > 10 Then Throw New TSqlError(50000, msg, level)
                Out.Info(msg)
            Case TypeOf st Is ThrowStatement
                Dim t = DirectCast(st, ThrowStatement)
                ' SQL Server accepts THROW without arguments only inside a CATCH block. Here it
                ' raises the number and message last stored in this scope, with number 0 when no
                ' CATCH has run.
                If t.Message Is Nothing Then Throw New TSqlError(CInt(ToLong(sc.ErrNum)), Funcs.Str(sc.ErrMsg))
                Throw New TSqlError(CInt(ToLong(Eval(t.ErrorNumber, sc).V)), Funcs.Str(Eval(t.Message, sc).V))
            Case TypeOf st Is TryCatchStatement
                Dim t = DirectCast(st, TryCatchStatement)
                Try
                    Return ExecList(t.TryStatements.Statements, sc)
                Catch ex As Exception
                    Dim e = ToError(ex)
                    sc.ErrMsg = e.Message : sc.ErrNum = CLng(e.Number)
                    Return ExecList(t.CatchStatements.Statements, sc)
                End Try
            ' USE leaves the session on its own file, and SET statements not handled above, such
            ' as SET ROWCOUNT, change nothing here, unlike in SQL Server.
            Case TypeOf st Is UseStatement, st.GetType().Name.StartsWith("Set")
            Case Else : Throw g.Fail(st)
        End Select
        Return Flow.Normal
    End Function

    Sub DoSelect(s As SelectStatement, g As SqlGen, sc As Scope)
        Dim cols As List(Of OC) = Nothing
        Dim sql = g.WithClause(s.WithCtesAndXmlNamespaces) & g.Query(s.QueryExpression, cols)
        If s.Into IsNot Nothing Then
            Dim name = s.Into.BaseIdentifier.Value
            If cols Is Nothing Then Throw g.Fail("SELECT * INTO")
            Run("CREATE " & If(name.StartsWith("#"), "TEMP ", "") & "TABLE " & Qt(name) & " (" & String.Join(", ", cols.Select(Function(c, i) Qt(If(c.Name = "", "Column" & i, c.Name)) & " " & If(c.Type, "").Replace("(max)", "(-1)"))) & ")")
            Invalidate()
            Done(&HC3, NonQuery("INSERT INTO " & Qt(name) & " " & sql, g, sc))
            Return
        End If
        Using c = Cmd(sql, g, sc), rd = c.ExecuteReader()
            Dim rows As New List(Of Object())
            While rd.Read()
                Dim row(rd.FieldCount - 1) As Object
                rd.GetValues(row)
                rows.Add(row)
            End While
            ' Variables take the values of the last row only, and each expression sees the
            ' variables as they were before the statement. For example, SELECT @s = @s + Name over
            ' rows 'a' and 'b' with @s = '' gives 'ab' in SQL Server but 'b' here.
            If cols IsNot Nothing AndAlso cols.Any(Function(x) x.Var IsNot Nothing) Then
                If rows.Count > 0 Then
                    For i = 0 To cols.Count - 1
                        Dim v = sc.Vars(cols(i).Var)
                        v.Value = Coerce(rows.Last()(i), v.Type)
                    Next
                End If
                RowCount = rows.Count
                Return
            End If
            Dim res As New List(Of OC)
            For i = 0 To rd.FieldCount - 1
                Dim name = If(cols IsNot Nothing, cols(i).Name, rd.GetName(i))
                res.Add(New OC(If(name.StartsWith("__c"), "", name), If(If(cols IsNot Nothing, cols(i).Type, Nothing), Guess(rows, i))))
            Next
            Out.Rows(res, rows)
            RowCount = rows.Count
            Out.Done(&HC1, rows.Count, Not NoCount, Depth > 0)
        End Using
    End Sub

    ' The type of a result column that nothing declares, from its values
    Shared Function Guess(rows As List(Of Object()), i As Integer) As String
        Dim vals = rows.Select(Function(r) r(i)).Where(Function(v) Not IsNull(v)).ToList()
        If vals.Count = 0 Then Return "int"
        If vals.All(Function(v) TypeOf v Is Long) Then Return If(vals.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint")
        If vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return "float"
        If vals.All(Function(v) TypeOf v Is Byte()) Then Return "varbinary(max)"
        If vals.All(Function(v) IsCanonDate(v)) Then Return "datetime"
        Return "nvarchar(max)"
    End Function

    Sub DoExec(spec As ExecuteSpecification, sc As Scope, g As SqlGen)
        If TypeOf spec.ExecutableEntity Is ExecutableStringList Then
            Dim sql = String.Concat(DirectCast(spec.ExecutableEntity, ExecutableStringList).Strings.Select(Function(x) Funcs.Str(Eval(x, sc).V)))
            Depth += 1
            Try
                RunText(sql, New Scope())
            Finally
                Depth -= 1
            End Try
            Return
        End If
        Dim pr = TryCast(spec.ExecutableEntity, ExecutableProcedureReference)
        If pr Is Nothing OrElse pr.ProcedureReference.ProcedureReference Is Nothing Then Throw g.Fail(spec.ExecutableEntity)
        Dim name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value
        Dim args As New List(Of Arg)
        For Each p In pr.Parameters
            Dim r = Eval(p.ParameterValue, sc)
            args.Add(New Arg With {.Name = p.Variable?.Name, .Value = r.V, .Type = r.T, .IsOut = p.IsOutput})
        Next
        Dim ret = 0
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ExecSql(Funcs.Str(args(0).Value), If(args.Count > 1, Funcs.Str(args(1).Value), ""), args.Skip(2).ToList())
        Else
            ret = CallProc(name, args)
        End If
        For i = 0 To pr.Parameters.Count - 1
            Dim p = pr.Parameters(i)
            If p.IsOutput AndAlso TypeOf p.ParameterValue Is VariableReference Then
                Dim v = sc.Vars(VKey(DirectCast(p.ParameterValue, VariableReference).Name))
                v.Value = Coerce(args(i).Value, v.Type)
            End If
        Next
        If spec.Variable IsNot Nothing Then sc.Vars(VKey(spec.Variable.Name)).Value = CLng(ret)
    End Sub

    Function InsertExec(ins As InsertSpecification, g As SqlGen, sc As Scope, ByRef table As String) As Long
        table = g.TargetName(ins.Target)
        Dim cap As New Capture, saved = Out
        Out = cap
        Try
            DoExec(DirectCast(ins.InsertSource, ExecuteInsertSource).Execute, sc, g)
        Finally
            Out = saved
        End Try
        Dim tc = TableCols(table)
        Dim names = If(ins.Columns.Count > 0, ins.Columns.Select(Function(c) c.MultiPartIdentifier.Identifiers.Last().Value).ToList(), tc.Where(Function(c) c.Var Is Nothing).Select(Function(c) c.Name).ToList())
        For Each row In cap.Data
            Using c = Conn.CreateCommand()
                ' A captured row with fewer values than columns is padded with NULL, and extra
                ' values are dropped. SQL Server rejects INSERT ... EXEC when the counts differ.
                c.CommandText = "INSERT INTO " & Qt(table) & " (" & String.Join(", ", names.Select(Function(n) Qt(n))) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")"
                For i = 0 To names.Count - 1
                    Dim t = tc.Find(Function(x) x.Name.Equals(names(i), StringComparison.OrdinalIgnoreCase))?.Type
                    c.Parameters.AddWithValue("@p" & i, Coerce(If(i < row.Length, row(i), Nothing), t))
                Next
                c.ExecuteNonQuery()
            End Using
        Next
        Return cap.Data.Count
    End Function

    ' SQL Server's number and wording for an error
    Public Shared Function ToError(ex As Exception) As TSqlError
        If TypeOf ex Is TSqlError Then Return ex
        Dim msg = ex.Message
        If TypeOf ex Is SqliteException Then
            Dim m = Text.RegularExpressions.Regex.Match(msg, "^SQLite Error \d+: '(.*)'\.?$", Text.RegularExpressions.RegexOptions.Singleline)
            If m.Success Then msg = m.Groups(1).Value
            Dim w = Function(prefix As String) If(msg.StartsWith(prefix), msg.Substring(prefix.Length).Trim(), Nothing)
            If w("no such table:") IsNot Nothing Then Return New TSqlError(208, "Invalid object name '" & w("no such table:").Replace("main.", "") & "'.")
            If w("no such column:") IsNot Nothing Then Return New TSqlError(207, "Invalid column name '" & w("no such column:").Split("."c).Last() & "'.")
            If w("ambiguous column name:") IsNot Nothing Then Return New TSqlError(209, "Ambiguous column name '" & w("ambiguous column name:") & "'.")
            ' Every UNIQUE failure is worded as a PRIMARY KEY violation in dbo. SQL Server says
            ' UNIQUE KEY constraint for unique constraints and gives 2601 for unique indexes.
            If w("UNIQUE constraint failed:") IsNot Nothing Then Return New TSqlError(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object 'dbo." & w("UNIQUE constraint failed:").Split("."c)(0) & "'.", 14)
            If w("NOT NULL constraint failed:") IsNot Nothing Then
                Dim p = w("NOT NULL constraint failed:").Split("."c)
                Return New TSqlError(515, "Cannot insert the value NULL into column '" & p.Last() & "', table '" & p(0) & "'; column does not allow nulls. INSERT fails.")
            End If
            If msg.Contains(" values for ") Then Return New TSqlError(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.", 15)
            If msg.StartsWith("Conversion failed") Then Return New TSqlError(If(msg.Contains("date"), 241, 245), msg)
            If msg.Contains("is not a recognized datepart") Then Return New TSqlError(155, msg, 15)
        End If
        Return New TSqlError(50000, msg)
    End Function
End Class
