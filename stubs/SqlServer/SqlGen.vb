' Stand-in for SQL Server: walks a T-SQL syntax tree (ScriptDom) and writes the SQLite SQL that
' does the same, inferring each expression's SQL Server type on the way (for + on strings versus
' numbers, dates written as strings, and the column types sent back to the client).

' A result column or table column: its name and its SQL Server type ("int", "nvarchar(50)", ...)
Public Class OC
    Public Name As String, Type As String, Var As String
    Public Sub New(name As String, type As String, Optional var As String = Nothing)
        Me.Name = name : Me.Type = type : Me.Var = var
    End Sub
End Class

Public Module Types
    ' Category of a type: i integer, b bit, f float, m money/decimal, d datetime, g guid, x binary, s text
    Public Function Cat(t As String) As String
        If String.IsNullOrEmpty(t) Then Return ""
        Dim b = BaseType(t)
        Select Case b
            Case "int", "bigint", "smallint", "tinyint", "integer" : Return "i"
            Case "bit" : Return "b"
            Case "float", "real", "double" : Return "f"
            Case "money", "smallmoney", "decimal", "numeric" : Return "m"
            Case "datetime", "smalldatetime", "date", "datetime2", "time", "datetimeoffset" : Return "d"
            Case "uniqueidentifier" : Return "g"
            Case "image", "binary", "varbinary", "blob", "timestamp", "rowversion" : Return "x"
        End Select
        Return "s"
    End Function

    Public Function BaseType(t As String) As String
        Dim i = t.IndexOf("("c)
        Return If(i < 0, t, t.Substring(0, i)).Trim().ToLowerInvariant()
    End Function

    ' The numbers in "nvarchar(50)" or "decimal(18,2)"; -1 for max
    Public Function TypeArgs(t As String) As Integer()
        Dim i = t.IndexOf("("c)
        If i < 0 Then Return {}
        Return t.Substring(i + 1).TrimEnd(")"c).Split(","c).Select(Function(x) If(x.Trim().ToLowerInvariant() = "max", -1, CInt(x))).ToArray()
    End Function

    Public Function IsNum(c As String) As Boolean
        Return c <> "" AndAlso "ibfm".Contains(c)
    End Function

    Public Function TypeStr(dt As DataTypeReference) As String
        If dt Is Nothing Then Return Nothing
        Dim name As String
        If TypeOf dt Is SqlDataTypeReference Then
            name = DirectCast(dt, SqlDataTypeReference).SqlDataTypeOption.ToString().ToLowerInvariant()
        Else
            name = dt.Name.BaseIdentifier.Value.ToLowerInvariant()
            If name = "sysname" Then Return "nvarchar(128)"
        End If
        Dim p = TryCast(dt, ParameterizedDataTypeReference)
        If p IsNot Nothing AndAlso p.Parameters.Count > 0 Then
            name &= "(" & String.Join(",", p.Parameters.Select(Function(x) If(TypeOf x Is MaxLiteral, "max", x.Value))) & ")"
        End If
        Return name
    End Function

    Public Function VKey(name As String) As String
        Return "@" & Text.RegularExpressions.Regex.Replace(name.TrimStart("@"c).ToLowerInvariant(), "[^a-z0-9_]", "_")
    End Function

    Public Function Qt(n As String) As String
        Return """" & n.Replace("""", """""") & """"
    End Function

    Public Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Public Function FragText(f As TSqlFragment) As String
        Dim sb As New StringBuilder()
        For i = f.FirstTokenIndex To f.LastTokenIndex
            sb.Append(f.ScriptTokenStream(i).Text)
        Next
        Return sb.ToString()
    End Function
End Module

Public Class SqlGen
    ReadOnly Ses As Session, Sc As Scope
    Public ReadOnly Used As New HashSet(Of String)
    ReadOnly Lv As New List(Of List(Of Src))
    ReadOnly Ctes As New Dictionary(Of String, List(Of OC))(StringComparer.OrdinalIgnoreCase)
    Dim Qualify As Boolean   ' qualify bare column names (UPDATE ... FROM)

    Class Src
        Public Name As String, Table As String, Cols As List(Of OC)
    End Class

    Public Sub New(ses As Session, sc As Scope)
        Me.Ses = ses : Me.Sc = sc
    End Sub

    Function Fail(what As Object) As Exception
        Return New TSqlError(40000, "The SQL Server stand-in cannot run " & If(TypeOf what Is String, what, what.GetType().Name) & ".")
    End Function

    Function Cols(table As String) As List(Of OC)
        If Ctes.ContainsKey(table) Then Return Ctes(table)
        Return Ses.TableCols(table)
    End Function

    Function TableName(o As SchemaObjectName) As String
        Return o.BaseIdentifier.Value
    End Function

    Function TVar(name As String) As String
        Dim k = VKey(name)
        If Not Sc.TableVars.ContainsKey(k) Then Throw New TSqlError(1087, "Must declare the table variable """ & name & """.", 15)
        Return Sc.TableVars(k)
    End Function

    ' ---- queries ----
    Public Function WithClause(w As WithCtesAndXmlNamespaces) As String
        If w Is Nothing Then Return ""
        Dim parts As New List(Of String)
        For Each c As CommonTableExpression In w.CommonTableExpressions
            Dim cc As List(Of OC) = Nothing
            Dim name = c.ExpressionName.Value
            Dim sql = Query(c.QueryExpression, cc)
            If c.Columns.Count > 0 Then cc = c.Columns.Select(Function(x, i) New OC(x.Value, If(cc IsNot Nothing AndAlso i < cc.Count, cc(i).Type, Nothing))).ToList()
            Ctes(name) = cc
            parts.Add(Qt(name) & If(c.Columns.Count > 0, "(" & String.Join(", ", c.Columns.Select(Function(x) Qt(x.Value))) & ")", "") & " AS (" & sql & ")")
        Next
        Return "WITH RECURSIVE " & String.Join(", ", parts) & " "
    End Function

    Public Function Query(q As QueryExpression, ByRef cols As List(Of OC)) As String
        If TypeOf q Is QuerySpecification Then Return Spec(q, cols)
        Dim sql As String
        If TypeOf q Is QueryParenthesisExpression Then
            sql = "SELECT * FROM (" & Query(DirectCast(q, QueryParenthesisExpression).QueryExpression, cols) & ")"
        ElseIf TypeOf q Is BinaryQueryExpression Then
            Dim b = DirectCast(q, BinaryQueryExpression), c2 As List(Of OC) = Nothing
            Dim l = Member(b.FirstQueryExpression, cols), r = Member(b.SecondQueryExpression, c2)
            Dim op = SetOp(b.BinaryQueryExpressionType)
            sql = l & " " & op & If(b.All, " ALL ", " ") & r
            If cols IsNot Nothing AndAlso c2 IsNot Nothing Then
                For i = 0 To Math.Min(cols.Count, c2.Count) - 1
                    If cols(i).Type Is Nothing Then cols(i).Type = c2(i).Type
                Next
            End If
        Else
            Throw Fail(q)
        End If
        Return sql & OrderLimit(q.OrderByClause, q.OffsetClause, Nothing)
    End Function

    Shared Function SetOp(t As BinaryQueryExpressionType) As String
        Select Case t
            Case BinaryQueryExpressionType.Except : Return "EXCEPT"
            Case BinaryQueryExpressionType.Intersect : Return "INTERSECT"
        End Select
        Return "UNION"
    End Function

    Function Member(q As QueryExpression, ByRef cols As List(Of OC)) As String
        Dim s = TryCast(q, QuerySpecification)
        If s IsNot Nothing AndAlso s.TopRowFilter Is Nothing AndAlso s.OrderByClause Is Nothing Then Return Spec(s, cols)
        If TypeOf q Is BinaryQueryExpression AndAlso q.OrderByClause Is Nothing Then Return Query(q, cols)
        Return "SELECT * FROM (" & Query(q, cols) & ")"
    End Function

    Function Spec(q As QuerySpecification, ByRef cols As List(Of OC)) As String
        Lv.Add(New List(Of Src))
        Try
            Dim from = ""
            If q.FromClause IsNot Nothing Then from = " FROM " & String.Join(", ", q.FromClause.TableReferences.Select(Function(t) TRef(t)).ToList())
            Dim items As New List(Of String)
            cols = New List(Of OC)
            Dim unknownStar = False
            For Each el In q.SelectElements
                If TypeOf el Is SelectScalarExpression Then
                    Dim se = DirectCast(el, SelectScalarExpression)
                    Dim r = Ex(se.Expression)
                    Dim name = If(se.ColumnName IsNot Nothing, se.ColumnName.Value, "")
                    If name = "" AndAlso TypeOf se.Expression Is ColumnReferenceExpression AndAlso DirectCast(se.Expression, ColumnReferenceExpression).MultiPartIdentifier IsNot Nothing Then
                        name = DirectCast(se.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
                    End If
                    items.Add(r.S & " AS " & Qt(If(name = "", "__c" & cols.Count, name)))
                    cols.Add(New OC(name, r.T))
                ElseIf TypeOf el Is SelectSetVariable Then
                    Dim sv = DirectCast(el, SelectSetVariable)
                    Dim r = Ex(Compound(sv.Variable, sv.AssignmentKind, sv.Expression))
                    items.Add(r.S & " AS " & Qt("__c" & cols.Count))
                    cols.Add(New OC("", r.T, VKey(sv.Variable.Name)))
                ElseIf TypeOf el Is SelectStarExpression Then
                    Dim qual = DirectCast(el, SelectStarExpression).Qualifier
                    Dim qn = If(qual Is Nothing, Nothing, qual.Identifiers.Last().Value)
                    Dim srcs = Lv.Last().Where(Function(x) qn Is Nothing OrElse x.Name.Equals(qn, StringComparison.OrdinalIgnoreCase)).ToList()
                    If srcs.Count = 0 OrElse srcs.Any(Function(x) x.Cols Is Nothing) Then
                        items.Add(If(qn Is Nothing, "*", Qt(qn) & ".*")) : unknownStar = True
                    Else
                        For Each sr In srcs
                            For Each c In sr.Cols
                                items.Add(Qt(sr.Name) & "." & Qt(c.Name) & " AS " & Qt(c.Name))
                                cols.Add(New OC(c.Name, c.Type))
                            Next
                        Next
                    End If
                Else
                    Throw Fail(el)
                End If
            Next
            If unknownStar Then cols = Nothing
            Dim sb As New StringBuilder("SELECT ")
            If q.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
            sb.Append(String.Join(", ", items)).Append(from)
            If q.WhereClause IsNot Nothing Then sb.Append(" WHERE ").Append(Bool(q.WhereClause.SearchCondition))
            If q.GroupByClause IsNot Nothing Then
                sb.Append(" GROUP BY ").Append(String.Join(", ", q.GroupByClause.GroupingSpecifications.Select(Function(g)
                                                                                                              If TypeOf g IsNot ExpressionGroupingSpecification Then Throw Fail(g)
                                                                                                              Return Ex(DirectCast(g, ExpressionGroupingSpecification).Expression).S
                                                                                                          End Function).ToList()))
            End If
            If q.HavingClause IsNot Nothing Then sb.Append(" HAVING ").Append(Bool(q.HavingClause.SearchCondition))
            sb.Append(OrderLimit(q.OrderByClause, q.OffsetClause, q.TopRowFilter))
            Return sb.ToString()
        Finally
            Lv.RemoveAt(Lv.Count - 1)
        End Try
    End Function

    Function OrderLimit(ob As OrderByClause, off As OffsetClause, top As TopRowFilter) As String
        Dim s = ""
        If ob IsNot Nothing Then s = " ORDER BY " & String.Join(", ", ob.OrderByElements.Select(Function(o) Order(o)).ToList())
        ' TOP ... PERCENT adds no limit here, so every row comes back, whereas SQL Server returns
        ' only that percentage of the rows.
        If top IsNot Nothing AndAlso Not top.Percent Then s &= " LIMIT " & Ex(top.Expression).S
        If off IsNot Nothing Then s &= " LIMIT " & If(off.FetchExpression Is Nothing, "-1", Ex(off.FetchExpression).S) & " OFFSET " & Ex(off.OffsetExpression).S
        Return s
    End Function

    Function Order(o As ExpressionWithSortOrder) As String
        Dim r = Ex(o.Expression)
        Return r.S & If(Cat(r.T) = "s" AndAlso TypeOf o.Expression IsNot ColumnReferenceExpression, " COLLATE CI", "") & If(o.SortOrder = SortOrder.Descending, " DESC", "")
    End Function

    Function AddSrc(name As String, table As String, cols As List(Of OC)) As Src
        Dim s = New Src With {.Name = name, .Table = table, .Cols = cols}
        Lv.Last().Add(s)
        Return s
    End Function

    Function TRef(t As TableReference) As String
        Select Case True
            Case TypeOf t Is NamedTableReference
                Dim n = DirectCast(t, NamedTableReference)
                Dim name = TableName(n.SchemaObject), al = n.Alias?.Value
                AddSrc(If(al, name), name, Cols(name))
                Return Qt(name) & If(al Is Nothing, "", " AS " & Qt(al))
            Case TypeOf t Is VariableTableReference
                Dim v = DirectCast(t, VariableTableReference)
                Dim name = TVar(v.Variable.Name), al = If(v.Alias?.Value, v.Variable.Name)
                AddSrc(al, name, Cols(name))
                Return Qt(name) & " AS " & Qt(al)
            Case TypeOf t Is QueryDerivedTable
                Dim d = DirectCast(t, QueryDerivedTable), cc As List(Of OC) = Nothing
                Dim sql = Query(d.QueryExpression, cc)
                If d.Columns.Count > 0 Then cc = d.Columns.Select(Function(x, i) New OC(x.Value, If(cc IsNot Nothing AndAlso i < cc.Count, cc(i).Type, Nothing))).ToList()
                AddSrc(d.Alias.Value, Nothing, cc)
                Return "(" & sql & ") AS " & Qt(d.Alias.Value)
            Case TypeOf t Is QualifiedJoin
                Dim j = DirectCast(t, QualifiedJoin)
                Dim l = TRef(j.FirstTableReference), r = TRef(j.SecondTableReference)
                Dim kind = "JOIN"
                Select Case j.QualifiedJoinType
                    Case QualifiedJoinType.LeftOuter : kind = "LEFT JOIN"
                    Case QualifiedJoinType.RightOuter : kind = "RIGHT JOIN"
                    Case QualifiedJoinType.FullOuter : kind = "FULL JOIN"
                End Select
                Return l & " " & kind & " " & r & " ON " & Bool(j.SearchCondition)
            Case TypeOf t Is UnqualifiedJoin
                Dim j = DirectCast(t, UnqualifiedJoin)
                ' CROSS APPLY and OUTER APPLY end in an error here, though SQL Server supports
                ' both.
                If j.UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Throw Fail("CROSS/OUTER APPLY")
                Return TRef(j.FirstTableReference) & " CROSS JOIN " & TRef(j.SecondTableReference)
            Case TypeOf t Is JoinParenthesisTableReference
                Return "(" & TRef(DirectCast(t, JoinParenthesisTableReference).Join) & ")"
        End Select
        Throw Fail(t)
    End Function

    Function Resolve(qual As String, col As String, ByRef srcName As String) As String
        For i = Lv.Count - 1 To 0 Step -1
            For Each s In Lv(i)
                If qual IsNot Nothing AndAlso Not s.Name.Equals(qual, StringComparison.OrdinalIgnoreCase) Then Continue For
                If s.Cols Is Nothing Then Continue For
                Dim c = s.Cols.Find(Function(x) x.Name.Equals(col, StringComparison.OrdinalIgnoreCase))
                If c IsNot Nothing Then srcName = s.Name : Return c.Type
            Next
        Next
        Return Nothing
    End Function

    ' ---- scalar expressions: SQLite text and SQL Server type ----
    Public Function Ex(e As ScalarExpression) As (S As String, T As String)
        Select Case True
            Case TypeOf e Is ParenthesisExpression
                Dim r = Ex(DirectCast(e, ParenthesisExpression).Expression)
                Return ("(" & r.S & ")", r.T)
            Case TypeOf e Is IntegerLiteral
                Dim v = DirectCast(e, Literal).Value, n As Long
                ' An integer literal outside the int range is typed bigint here, while SQL Server
                ' types such a literal as decimal with as many digits as it has, for example
                ' 3000000000 as numeric(10,0).
                Return (v, If(Long.TryParse(v, n) AndAlso (n > Integer.MaxValue OrElse n < Integer.MinValue), "bigint", "int"))
            Case TypeOf e Is NumericLiteral
                Dim v = DirectCast(e, Literal).Value, dot = v.IndexOf("."c)
                Return (v, "decimal(" & Math.Max(1, v.Replace(".", "").Length) & "," & If(dot < 0, 0, v.Length - dot - 1) & ")")
            Case TypeOf e Is RealLiteral : Return (DirectCast(e, Literal).Value, "float")
            Case TypeOf e Is MoneyLiteral : Return (DirectCast(e, Literal).Value.TrimStart("$"c), "money")
            Case TypeOf e Is StringLiteral
                Dim s = DirectCast(e, StringLiteral)
                Return (Lit(s.Value), If(s.IsNational, "nvarchar(", "varchar(") & Math.Max(1, s.Value.Length) & ")")
            Case TypeOf e Is NullLiteral : Return ("NULL", Nothing)
            Case TypeOf e Is BinaryLiteral
                Dim v = DirectCast(e, Literal).Value.Substring(2)
                Return ("X'" & If(v.Length Mod 2 = 1, "0", "") & v & "'", "varbinary(max)")
            Case TypeOf e Is DefaultLiteral : Return ("DEFAULT", Nothing)
            Case TypeOf e Is VariableReference
                Dim k = VKey(DirectCast(e, VariableReference).Name)
                If Not Sc.Vars.ContainsKey(k) Then Throw New TSqlError(137, "Must declare the scalar variable """ & DirectCast(e, VariableReference).Name & """.", 15)
                Used.Add(k)
                Return (k, Sc.Vars(k).Type)
            Case TypeOf e Is GlobalVariableExpression : Return GlobalVar(DirectCast(e, GlobalVariableExpression).Name.ToUpperInvariant())
            Case TypeOf e Is ColumnReferenceExpression
                Dim c = DirectCast(e, ColumnReferenceExpression)
                If c.ColumnType = ColumnType.Wildcard Then Return ("*", Nothing)
                If c.MultiPartIdentifier Is Nothing Then Throw Fail(e)
                Dim ids = c.MultiPartIdentifier.Identifiers
                Dim col = ids.Last().Value, qual = If(ids.Count >= 2, ids(ids.Count - 2).Value, Nothing), src As String = Nothing
                Dim t = Resolve(qual, col, src)
                If qual Is Nothing AndAlso Qualify AndAlso src IsNot Nothing Then qual = src
                Return (If(qual Is Nothing, "", Qt(qual) & ".") & Qt(col), t)
            Case TypeOf e Is UnaryExpression
                Dim u = DirectCast(e, UnaryExpression), r = Ex(u.Expression)
                Select Case u.UnaryExpressionType
                    Case UnaryExpressionType.Negative : Return ("-" & r.S, r.T)
                    Case UnaryExpressionType.BitwiseNot : Return ("~" & r.S, r.T)
                End Select
                Return r
            Case TypeOf e Is BinaryExpression : Return Bin(DirectCast(e, BinaryExpression))
            Case TypeOf e Is ScalarSubquery
                Dim cc As List(Of OC) = Nothing
                Dim sql = Query(DirectCast(e, ScalarSubquery).QueryExpression, cc)
                Return ("(" & sql & ")", If(cc IsNot Nothing AndAlso cc.Count > 0, cc(0).Type, Nothing))
            Case TypeOf e Is SearchedCaseExpression
                Dim c = DirectCast(e, SearchedCaseExpression)
                Return CaseEx("", c.WhenClauses.Select(Function(w) (Bool(DirectCast(w, SearchedWhenClause).WhenExpression), w.ThenExpression)).ToList(), c.ElseExpression)
            Case TypeOf e Is SimpleCaseExpression
                Dim c = DirectCast(e, SimpleCaseExpression), input = Ex(c.InputExpression)
                Return CaseEx(input.S & " ", c.WhenClauses.Select(Function(w) (Fit(Ex(DirectCast(w, SimpleWhenClause).WhenExpression), input.T, DirectCast(w, SimpleWhenClause).WhenExpression, True), w.ThenExpression)).ToList(), c.ElseExpression)
            Case TypeOf e Is IIfCall
                Dim c = DirectCast(e, IIfCall)
                Return CaseEx("", New List(Of (String, ScalarExpression)) From {(Bool(c.Predicate), c.ThenExpression)}, c.ElseExpression)
            Case TypeOf e Is CoalesceExpression
                Dim rs = DirectCast(e, CoalesceExpression).Expressions.Select(Function(x) Ex(x)).ToList()
                Return ("coalesce(" & String.Join(", ", rs.Select(Function(x) x.S)) & ")", rs.Select(Function(x) x.T).FirstOrDefault(Function(x) x IsNot Nothing))
            Case TypeOf e Is NullIfExpression
                Dim n = DirectCast(e, NullIfExpression), a = Ex(n.FirstExpression)
                Return ("nullif(" & a.S & ", " & Fit(Ex(n.SecondExpression), a.T, n.SecondExpression, True) & ")", a.T)
            Case TypeOf e Is CastCall
                Dim c = DirectCast(e, CastCall) : Return Conv(c.DataType, c.Parameter, Nothing)
            Case TypeOf e Is ConvertCall
                Dim c = DirectCast(e, ConvertCall) : Return Conv(c.DataType, c.Parameter, c.Style)
            Case TypeOf e Is TryCastCall
                Dim c = DirectCast(e, TryCastCall) : Return Conv(c.DataType, c.Parameter, Nothing)
            Case TypeOf e Is TryConvertCall
                Dim c = DirectCast(e, TryConvertCall) : Return Conv(c.DataType, c.Parameter, c.Style)
            Case TypeOf e Is ParameterlessCall
                If DirectCast(e, ParameterlessCall).ParameterlessCallType = ParameterlessCallType.CurrentTimestamp Then Return ("t_getdate()", "datetime")
                ' Every parameterless call other than CURRENT_TIMESTAMP, such as USER,
                ' SESSION_USER or SYSTEM_USER, yields the fixed name 'dbo' rather than the name of
                ' the connected user as in SQL Server.
                Return ("'dbo'", "nvarchar(128)")
            Case TypeOf e Is LeftFunctionCall : Return Fn("LEFT", DirectCast(e, LeftFunctionCall).Parameters, Nothing)
            Case TypeOf e Is RightFunctionCall : Return Fn("RIGHT", DirectCast(e, RightFunctionCall).Parameters, Nothing)
            Case TypeOf e Is FunctionCall
                Dim f = DirectCast(e, FunctionCall)
                ' A schema-qualified call such as dbo.fn(x) is rejected here, so user-defined
                ' scalar functions cannot be called, unlike on SQL Server.
                If f.CallTarget IsNot Nothing Then Throw Fail("user-defined function " & f.FunctionName.Value)
                Return Fn(f.FunctionName.Value.ToUpperInvariant(), f.Parameters, f)
        End Select
        Throw Fail(e)
    End Function

    Function CaseEx(head As String, whens As List(Of (String, ScalarExpression)), els As ScalarExpression) As (S As String, T As String)
        Dim sb As New StringBuilder("CASE " & head)
        Dim t As String = Nothing
        For Each w In whens
            Dim r = Ex(w.Item2)
            sb.Append("WHEN ").Append(w.Item1).Append(" THEN ").Append(r.S).Append(" ")
            If t Is Nothing Then t = r.T
        Next
        If els IsNot Nothing Then
            Dim r = Ex(els)
            sb.Append("ELSE ").Append(r.S).Append(" ")
            If t Is Nothing Then t = r.T
        End If
        Return (sb.Append("END").ToString(), t)
    End Function

    Function GlobalVar(n As String) As (S As String, T As String)
        Select Case n
            Case "@@IDENTITY" : Used.Add("@__identity") : Return ("@__identity", "numeric(38,0)")
            Case "@@ROWCOUNT" : Used.Add("@__rowcount") : Return ("@__rowcount", "int")
            Case "@@ERROR" : Used.Add("@__errnum") : Return ("@__errnum", "int")
            Case "@@TRANCOUNT" : Return (Ses.Trans.ToString(), "int")
            ' @@SPID, @@DATEFIRST, @@VERSION, @@SERVERNAME and @@LANGUAGE are fixed values here,
            ' whereas SQL Server reports the session's own id, the current SET DATEFIRST and
            ' language settings, and its real version and server name.
            Case "@@SPID" : Return ("51", "smallint")
            Case "@@DATEFIRST" : Return ("7", "tinyint")
            Case "@@VERSION" : Return ("'Microsoft SQL Server stand-in on SQLite'", "nvarchar(300)")
            Case "@@SERVERNAME" : Return ("'localhost'", "nvarchar(128)")
            Case "@@LANGUAGE" : Return ("'us_english'", "nvarchar(128)")
        End Select
        Throw Fail(n)
    End Function

    Function Bin(b As BinaryExpression) As (S As String, T As String)
        Dim a = Ex(b.FirstExpression), c = Ex(b.SecondExpression)
        Dim ca = Cat(a.T), cb = Cat(c.T)
        Select Case b.BinaryExpressionType
            Case BinaryExpressionType.Add
                If (ca = "s" AndAlso (cb = "s" OrElse c.S = "NULL")) OrElse (cb = "s" AndAlso a.S = "NULL") Then Return ("(" & a.S & " || " & c.S & ")", StrType(a.T, c.T))
                If ca = "d" AndAlso IsNum(cb) Then Return ("t_dateadd('day', " & c.S & ", " & a.S & ")", "datetime")
                If cb = "d" AndAlso IsNum(ca) Then Return ("t_dateadd('day', " & a.S & ", " & c.S & ")", "datetime")
                If IsNum(ca) AndAlso IsNum(cb) Then Return ("(" & a.S & " + " & c.S & ")", NumType(a.T, c.T))
                Return ("t_add(" & a.S & ", " & c.S & ")", If(IsNum(ca) OrElse IsNum(cb), NumType(a.T, c.T), If(ca = "s" OrElse cb = "s", StrType(a.T, c.T), Nothing)))
            Case BinaryExpressionType.Subtract
                If ca = "d" AndAlso IsNum(cb) Then Return ("t_dateadd('day', -(" & c.S & "), " & a.S & ")", "datetime")
                Return ("(" & a.S & " - " & c.S & ")", NumType(a.T, c.T))
            Case BinaryExpressionType.Multiply : Return ("(" & a.S & " * " & c.S & ")", NumType(a.T, c.T))
            Case BinaryExpressionType.Divide : Return ("(" & a.S & " / " & c.S & ")", NumType(a.T, c.T))
            Case BinaryExpressionType.Modulo : Return ("(" & a.S & " % " & c.S & ")", NumType(a.T, c.T))
            Case BinaryExpressionType.BitwiseAnd : Return ("(" & a.S & " & " & c.S & ")", NumType(a.T, c.T))
            Case BinaryExpressionType.BitwiseOr : Return ("(" & a.S & " | " & c.S & ")", NumType(a.T, c.T))
            Case BinaryExpressionType.BitwiseXor : Return ("((" & a.S & " | " & c.S & ") - (" & a.S & " & " & c.S & "))", NumType(a.T, c.T))
        End Select
        Throw Fail(b)
    End Function

    Shared Function StrType(a As String, b As String) As String
        ' A concatenation is typed nvarchar(4000) or varchar(8000) whatever the operand lengths,
        ' whereas SQL Server sizes the result from the lengths of both operands.
        Return If(Cat(a) = "s" AndAlso BaseType(a).StartsWith("n") OrElse Cat(b) = "s" AndAlso BaseType(b).StartsWith("n"), "nvarchar(4000)", "varchar(8000)")
    End Function

    Shared Function NumType(a As String, b As String) As String
        Dim ca = Cat(a), cb = Cat(b)
        If Not IsNum(ca) Then Return If(IsNum(cb), b, Nothing)
        If Not IsNum(cb) Then Return a
        For Each k In {"f", "m"}
            If ca = k Then Return a
            If cb = k Then Return b
        Next
        If BaseType(a) = "bigint" OrElse BaseType(b) = "bigint" Then Return "bigint"
        Return "int"
    End Function

    ' Converts r to the category of type t where SQL Server would: a string (or number) where a date
    ' is expected becomes a canonical date, and likewise for bit and uniqueidentifier.
    Function Fit(r As (S As String, T As String), t As String, e As ScalarExpression, Optional compare As Boolean = False) As String
        Dim tc = Cat(t), rc = Cat(r.T)
        If tc = rc OrElse r.S = "NULL" OrElse tc = "" Then Return r.S
        Dim sl = TryCast(e, StringLiteral)
        Select Case tc
            Case "d"
                If sl IsNot Nothing Then Return Lit(DateText(sl.Value, Ses.Dmy))
                Return "t_todate(" & r.S & ")"
            Case "b"
                If compare AndAlso rc <> "s" Then Return r.S
                If sl IsNot Nothing Then Return ToBit(sl.Value).ToString()
                Return "t_bit(" & r.S & ")"
            Case "g"
                If compare AndAlso rc <> "s" Then Return r.S
                If sl IsNot Nothing Then Return Lit(ToGuid(sl.Value))
                Return "t_guid(" & r.S & ")"
            Case "i"
                If Not compare AndAlso (rc = "f" OrElse rc = "m") Then Return "t_int(" & r.S & ")"
            Case "s"
                If rc = "d" AndAlso Not compare Then Return "t_tostr(" & r.S & ", 0, 0, 'd')"
        End Select
        Return r.S
    End Function

    Function Conv(dt As DataTypeReference, p As ScalarExpression, style As ScalarExpression) As (S As String, T As String)
        Dim t = TypeStr(dt), r = Ex(p), st = If(style Is Nothing, "0", Ex(style).S)
        Select Case Cat(t)
            Case "i" : Return (If(Cat(r.T) = "i", r.S, "t_int(" & r.S & ")"), t)
            Case "b" : Return ("t_bit(" & r.S & ")", t)
            Case "f" : Return ("t_num(" & r.S & ")", t)
            Case "m"
                Dim a = TypeArgs(t)
                Dim scale = If(a.Length > 1, a(1), If(BaseType(t).EndsWith("money"), 4, 0))
                If a.Length = 0 AndAlso Not BaseType(t).EndsWith("money") Then t = "decimal(18,0)"
                Return ("t_num(" & r.S & ", " & scale & ")", t)
            Case "d"
                ' A CAST or CONVERT to any date or time type is reported as datetime here, so
                ' date, time and datetime2 targets do not keep their own type as they do in SQL
                ' Server.
                If TypeOf p Is StringLiteral AndAlso style Is Nothing Then Return (Lit(DateText(DirectCast(p, StringLiteral).Value, Ses.Dmy)), "datetime")
                Return ("t_todate(" & r.S & ", " & st & ")", "datetime")
            Case "g" : Return ("t_guid(" & r.S & ")", t)
            Case "x" : Return ("CAST(" & r.S & " AS BLOB)", t)
        End Select
        Dim ta = TypeArgs(t)
        Dim len = If(ta.Length = 0, 30, Math.Max(0, ta(0)))
        If ta.Length = 0 AndAlso BaseType(t).EndsWith("char") Then t &= "(30)"
        Return ("t_tostr(" & r.S & ", " & st & ", " & len & ", '" & Cat(r.T) & "')", t)
    End Function

    Function PartLit(e As ScalarExpression) As String
        If TypeOf e Is ColumnReferenceExpression Then Return Lit(DirectCast(e, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value)
        If TypeOf e Is Literal Then Return Lit(DirectCast(e, Literal).Value)
        Return Ex(e).S
    End Function

    Function Fn(n As String, ps As IList(Of ScalarExpression), f As FunctionCall) As (S As String, T As String)
        Dim A = Function(i As Integer) Ex(ps(i))
        Dim Args = Function() String.Join(", ", ps.Select(Function(x) Ex(x).S).ToList())
        Dim Need = Sub(k As Integer)
                       If ps.Count < k Then Throw New TSqlError(174, "The " & n.ToLowerInvariant() & " function requires " & k & " argument(s).", 15)
                   End Sub
        Select Case n
            Case "COUNT", "COUNT_BIG", "SUM", "AVG", "MIN", "MAX", "ROW_NUMBER", "RANK", "DENSE_RANK", "NTILE"
                Dim t As String = If(ps.Count > 0, A(0).T, Nothing)
                Select Case n
                    Case "COUNT" : t = "int"
                    Case "COUNT_BIG", "ROW_NUMBER", "RANK", "DENSE_RANK", "NTILE" : t = "bigint"
                    ' SUM or AVG over a bit argument is typed int here, whereas SQL Server rejects
                    ' bit as the operand of SUM and AVG.
                    Case "SUM", "AVG" : If Cat(t) = "i" OrElse Cat(t) = "b" Then t = If(BaseType(t) = "bigint", "bigint", "int")
                End Select
                Dim s = If(n = "COUNT_BIG", "count", n.ToLowerInvariant()) & "(" & If(f IsNot Nothing AndAlso f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "") & Args() & ")"
                If f?.OverClause IsNot Nothing Then
                    Dim o = f.OverClause, parts As New List(Of String)
                    If o.Partitions.Count > 0 Then parts.Add("PARTITION BY " & String.Join(", ", o.Partitions.Select(Function(x) Ex(x).S).ToList()))
                    If o.OrderByClause IsNot Nothing Then parts.Add("ORDER BY " & String.Join(", ", o.OrderByClause.OrderByElements.Select(Function(x) Order(x)).ToList()))
                    s &= " OVER (" & String.Join(" ", parts) & ")"
                End If
                If n = "AVG" AndAlso Cat(t) = "i" Then s = "CAST(" & s & " AS INTEGER)"
                Return (s, t)
            Case "ISNULL"
                Need(2)
                Dim a0 = A(0)
                Return ("ifnull(" & a0.S & ", " & Fit(A(1), a0.T, ps(1)) & ")", If(a0.T, A(1).T))
            ' SYSDATETIME and SYSUTCDATETIME are typed datetime here, while SQL Server returns
            ' datetime2(7) for them.
            Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP" : Return ("t_getdate()", "datetime")
            Case "GETUTCDATE", "SYSUTCDATETIME" : Return ("t_getutcdate()", "datetime")
            Case "DATEADD" : Need(3) : Return ("t_dateadd(" & PartLit(ps(0)) & ", " & A(1).S & ", " & A(2).S & ")", "datetime")
            Case "DATEDIFF" : Need(3) : Return ("t_datediff(" & PartLit(ps(0)) & ", " & A(1).S & ", " & A(2).S & ")", "int")
            Case "DATEPART" : Need(2) : Return ("t_datepart(" & PartLit(ps(0)) & ", " & A(1).S & ")", "int")
            Case "DATENAME" : Need(2) : Return ("t_datename(" & PartLit(ps(0)) & ", " & A(1).S & ")", "nvarchar(30)")
            Case "YEAR", "MONTH", "DAY" : Need(1) : Return ("t_datepart('" & n.ToLowerInvariant() & "', " & A(0).S & ")", "int")
            Case "LEN", "DATALENGTH", "CHARINDEX", "PATINDEX", "ISNUMERIC", "ISDATE", "ASCII", "UNICODE"
                Return ("t_" & If(n = "UNICODE", "ascii", n.ToLowerInvariant()) & "(" & Args() & ")", "int")
            Case "LEFT", "RIGHT", "SUBSTRING", "REPLACE", "REPLICATE", "REVERSE", "STUFF", "UPPER", "LOWER", "LTRIM", "RTRIM", "TRIM"
                Dim t = A(0).T
                Dim fname = If(n.EndsWith("TRIM") OrElse n = "UPPER" OrElse n = "LOWER", n.ToLowerInvariant(), "t_" & n.ToLowerInvariant())
                Return (fname & "(" & Args() & ")", If(Cat(t) = "s", t, "varchar(8000)"))
            Case "SPACE" : Return ("t_replicate(' ', " & A(0).S & ")", "varchar(8000)")
            Case "STR" : Return ("t_str(" & Args() & ")", "varchar(10)")
            Case "CONCAT" : Return ("t_concat(" & Args() & ")", "nvarchar(4000)")
            ' CHAR and NCHAR are both typed nchar(1) here, whereas in SQL Server CHAR returns
            ' char(1).
            Case "CHAR", "NCHAR" : Return ("t_char(" & A(0).S & ")", "nchar(1)")
            Case "ABS", "FLOOR", "CEILING", "SIGN" : Return (If(n = "ABS", "abs", "t_" & n.ToLowerInvariant()) & "(" & A(0).S & ")", A(0).T)
            Case "ROUND" : Return ("round(" & A(0).S & ", " & A(1).S & ")", A(0).T)
            Case "POWER" : Return ("t_power(" & Args() & ")", If(Cat(A(0).T) = "i", A(0).T, "float"))
            Case "SQRT" : Return ("t_sqrt(" & A(0).S & ")", "float")
            ' Any seed argument to RAND is dropped, so RAND(seed) does not give the repeatable
            ' value SQL Server gives for the same seed.
            Case "RAND" : Return ("t_rand()", "float")
            Case "NEWID" : Return ("t_newid()", "uniqueidentifier")
            Case "SCOPE_IDENTITY" : Used.Add("@__identity") : Return ("@__identity", "numeric(38,0)")
            Case "IDENT_CURRENT" : Return ("(SELECT seq FROM sqlite_sequence WHERE name = " & A(0).S & " COLLATE NOCASE)", "numeric(38,0)")
            Case "OBJECT_ID"
                Dim nm = A(0).S
                If TypeOf ps(0) Is StringLiteral Then nm = Lit(DirectCast(ps(0), StringLiteral).Value.Split("."c).Last().Trim("["c, "]"c))
                ' OBJECT_ID gives 1 for every object found rather than SQL Server's per-object id,
                ' so two objects cannot be told apart by its result; any schema prefix in a
                ' literal name is dropped before matching.
                Return ("(SELECT 1 FROM (SELECT name FROM sqlite_master UNION ALL SELECT name FROM sqlite_temp_master UNION ALL SELECT name FROM __procs) WHERE name = " & nm & " COLLATE NOCASE LIMIT 1)", "int")
            Case "DB_NAME" : Return (Lit(Ses.Db), "nvarchar(128)")
            ' All of these names come back as 'dbo', whereas SQL Server returns the actual user,
            ' login, client host and application names.
            Case "USER_NAME", "SUSER_SNAME", "SUSER_NAME", "CURRENT_USER", "SYSTEM_USER", "HOST_NAME", "APP_NAME" : Return ("'dbo'", "nvarchar(128)")
            Case "ERROR_MESSAGE" : Used.Add("@__errmsg") : Return ("@__errmsg", "nvarchar(4000)")
            Case "ERROR_NUMBER" : Used.Add("@__errnum") : Return ("@__errnum", "int")
            ' ERROR_SEVERITY and ERROR_STATE are the constants 16 and 1 here, whereas SQL Server
            ' reports the severity and state of the error being handled and NULL outside a CATCH
            ' block.
            Case "ERROR_SEVERITY" : Return ("16", "int")
            Case "ERROR_STATE" : Return ("1", "int")
            Case "COALESCE" : Return ("coalesce(" & Args() & ")", A(0).T)
            Case "NULLIF" : Return ("nullif(" & Args() & ")", A(0).T)
        End Select
        Throw New TSqlError(195, "'" & n.ToLowerInvariant() & "' is not a recognized built-in function name.", 15)
    End Function

    ' ---- predicates ----
    Public Function Bool(b As BooleanExpression) As String
        Select Case True
            Case TypeOf b Is BooleanComparisonExpression
                Dim c = DirectCast(b, BooleanComparisonExpression)
                Dim x = Ex(c.FirstExpression), y = Ex(c.SecondExpression)
                Dim op As String
                Select Case c.ComparisonType
                    Case BooleanComparisonType.Equals : op = "="
                    Case BooleanComparisonType.GreaterThan : op = ">"
                    Case BooleanComparisonType.LessThan : op = "<"
                    Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = ">="
                    Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = "<="
                    Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = "<>"
                    Case Else : Throw Fail("the comparison " & c.ComparisonType.ToString())
                End Select
                Return Fit(x, y.T, c.FirstExpression, True) & " " & op & " " & Fit(y, x.T, c.SecondExpression, True)
            Case TypeOf b Is BooleanBinaryExpression
                Dim c = DirectCast(b, BooleanBinaryExpression)
                Return "(" & Bool(c.FirstExpression) & If(c.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ") & Bool(c.SecondExpression) & ")"
            Case TypeOf b Is BooleanNotExpression : Return "NOT (" & Bool(DirectCast(b, BooleanNotExpression).Expression) & ")"
            Case TypeOf b Is BooleanParenthesisExpression : Return "(" & Bool(DirectCast(b, BooleanParenthesisExpression).Expression) & ")"
            Case TypeOf b Is BooleanIsNullExpression
                Dim c = DirectCast(b, BooleanIsNullExpression)
                Return Ex(c.Expression).S & If(c.IsNot, " IS NOT NULL", " IS NULL")
            Case TypeOf b Is LikePredicate
                Dim c = DirectCast(b, LikePredicate)
                Return Ex(c.FirstExpression).S & If(c.NotDefined, " NOT LIKE ", " LIKE ") & Ex(c.SecondExpression).S & If(c.EscapeExpression Is Nothing, "", " ESCAPE " & Ex(c.EscapeExpression).S)
            Case TypeOf b Is InPredicate
                Dim c = DirectCast(b, InPredicate), x = Ex(c.Expression)
                Dim cc As List(Of OC) = Nothing
                Dim body = If(c.Subquery IsNot Nothing, Query(c.Subquery.QueryExpression, cc), String.Join(", ", c.Values.Select(Function(v) Fit(Ex(v), x.T, v, True)).ToList()))
                Return x.S & If(c.NotDefined, " NOT IN (", " IN (") & body & ")"
            Case TypeOf b Is ExistsPredicate
                Dim cc As List(Of OC) = Nothing
                Return "EXISTS (" & Query(DirectCast(b, ExistsPredicate).Subquery.QueryExpression, cc) & ")"
            Case TypeOf b Is BooleanTernaryExpression
                Dim c = DirectCast(b, BooleanTernaryExpression), x = Ex(c.FirstExpression)
                Return x.S & If(c.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT BETWEEN ", " BETWEEN ") &
                    Fit(Ex(c.SecondExpression), x.T, c.SecondExpression, True) & " AND " & Fit(Ex(c.ThirdExpression), x.T, c.ThirdExpression, True)
        End Select
        Throw Fail(b)
    End Function

    Public Shared Function Compound(v As VariableReference, k As AssignmentKind, e As ScalarExpression) As ScalarExpression
        If k = AssignmentKind.Equals Then Return e
        Dim t As BinaryExpressionType
        Select Case k
            Case AssignmentKind.AddEquals : t = BinaryExpressionType.Add
            Case AssignmentKind.SubtractEquals : t = BinaryExpressionType.Subtract
            Case AssignmentKind.MultiplyEquals : t = BinaryExpressionType.Multiply
            Case AssignmentKind.DivideEquals : t = BinaryExpressionType.Divide
            Case AssignmentKind.ModEquals : t = BinaryExpressionType.Modulo
            Case AssignmentKind.BitwiseAndEquals : t = BinaryExpressionType.BitwiseAnd
            Case AssignmentKind.BitwiseOrEquals : t = BinaryExpressionType.BitwiseOr
            Case Else : t = BinaryExpressionType.BitwiseXor
        End Select
        Return New BinaryExpression With {.FirstExpression = v, .SecondExpression = e, .BinaryExpressionType = t}
    End Function

    ' ---- data modification ----
    Public Function TargetName(t As TableReference) As String
        If TypeOf t Is NamedTableReference Then Return TableName(DirectCast(t, NamedTableReference).SchemaObject)
        If TypeOf t Is VariableTableReference Then Return TVar(DirectCast(t, VariableTableReference).Variable.Name)
        Throw Fail(t)
    End Function

    Public Function Insert(ins As InsertSpecification, ByRef table As String) As String
        table = TargetName(ins.Target)
        Dim tc = Cols(table)
        Dim names = ins.Columns.Select(Function(c) c.MultiPartIdentifier.Identifiers.Last().Value).ToList()
        If names.Count = 0 AndAlso tc IsNot Nothing Then names = tc.Where(Function(c) c.Var Is Nothing).Select(Function(c) c.Name).ToList()
        Dim types = names.Select(Function(n) tc?.Find(Function(c) c.Name.Equals(n, StringComparison.OrdinalIgnoreCase))?.Type).ToList()
        Lv.Add(New List(Of Src))
        Try
            Dim head = "INSERT INTO " & Qt(table)
            If TypeOf ins.InsertSource Is ValuesInsertSource Then
                Dim v = DirectCast(ins.InsertSource, ValuesInsertSource)
                If v.IsDefaultValues Then Return head & " DEFAULT VALUES"
                Dim keep = Enumerable.Range(0, names.Count).ToList()
                If v.RowValues.Count = 1 Then keep = keep.Where(Function(i) i >= v.RowValues(0).ColumnValues.Count OrElse TypeOf v.RowValues(0).ColumnValues(i) IsNot DefaultLiteral).ToList()
                Dim rows = v.RowValues.Select(Function(rv) "(" & String.Join(", ", keep.Where(Function(i) i < rv.ColumnValues.Count).Select(Function(i) Fit(Ex(rv.ColumnValues(i)), types(i), rv.ColumnValues(i)))) & ")").ToList()
                If keep.Count = 0 Then Return head & " DEFAULT VALUES"
                Return head & " (" & String.Join(", ", keep.Select(Function(i) Qt(names(i)))) & ") VALUES " & String.Join(", ", rows)
            ElseIf TypeOf ins.InsertSource Is SelectInsertSource Then
                Dim cc As List(Of OC) = Nothing
                Return head & If(names.Count > 0, " (" & String.Join(", ", names.Select(Function(n) Qt(n))) & ") ", " ") & Query(DirectCast(ins.InsertSource, SelectInsertSource).Select, cc)
            End If
        Finally
            Lv.RemoveAt(Lv.Count - 1)
        End Try
        Throw Fail(ins.InsertSource)
    End Function

    Public Function Update(u As UpdateSpecification, ByRef table As String) As String
        Dim target = TargetName(u.Target)
        Lv.Add(New List(Of Src))
        Try
            Dim from = "", cond = "", head As String
            Dim src As Src = Nothing
            If u.FromClause IsNot Nothing Then
                from = " FROM " & String.Join(", ", u.FromClause.TableReferences.Select(Function(t) TRef(t)).ToList())
                src = Lv.Last().Find(Function(s) s.Name.Equals(target, StringComparison.OrdinalIgnoreCase) AndAlso s.Table IsNot Nothing)
            End If
            If src IsNot Nothing Then
                table = src.Table : Qualify = True
                head = "UPDATE " & Qt(table) & " AS ""__t"" SET "
                cond = Qt(src.Name) & ".rowid = ""__t"".rowid"
            Else
                table = target
                If u.FromClause IsNot Nothing Then Qualify = True
                AddSrc(table, table, Cols(table))
                head = "UPDATE " & Qt(table) & " SET "
            End If
            Dim tc = Cols(table)
            Dim sets As New List(Of String)
            For Each clause In u.SetClauses
                Dim a = TryCast(clause, AssignmentSetClause)
                ' Assigning a variable in the SET list of an UPDATE is rejected here, although SQL
                ' Server allows SET @v = column there.
                If a Is Nothing OrElse a.Column Is Nothing Then Throw Fail("UPDATE ... SET @variable")
                Dim col = a.Column.MultiPartIdentifier.Identifiers.Last().Value
                Dim t = tc?.Find(Function(c) c.Name.Equals(col, StringComparison.OrdinalIgnoreCase))?.Type
                Dim v = a.NewValue
                If a.AssignmentKind <> AssignmentKind.Equals Then v = New BinaryExpression With {.FirstExpression = a.Column, .SecondExpression = v, .BinaryExpressionType = If(a.AssignmentKind = AssignmentKind.AddEquals, BinaryExpressionType.Add, BinaryExpressionType.Subtract)}
                sets.Add(Qt(col) & " = " & Fit(Ex(v), t, v))
            Next
            If u.WhereClause IsNot Nothing Then cond = If(cond = "", "", cond & " AND ") & "(" & Bool(u.WhereClause.SearchCondition) & ")"
            Return head & String.Join(", ", sets) & from & If(cond = "", "", " WHERE " & cond)
        Finally
            Lv.RemoveAt(Lv.Count - 1)
            Qualify = False
        End Try
    End Function

    Public Function Delete(d As DeleteSpecification, ByRef table As String) As String
        Dim target = TargetName(d.Target)
        Lv.Add(New List(Of Src))
        Try
            If d.FromClause IsNot Nothing Then
                Dim from = String.Join(", ", d.FromClause.TableReferences.Select(Function(t) TRef(t)).ToList())
                Dim src = Lv.Last().Find(Function(s) s.Name.Equals(target, StringComparison.OrdinalIgnoreCase) AndAlso s.Table IsNot Nothing)
                If src Is Nothing Then src = AddSrc(target, target, Cols(target)) : from &= ", " & Qt(target)
                table = src.Table
                Return "DELETE FROM " & Qt(table) & " WHERE rowid IN (SELECT " & Qt(src.Name) & ".rowid FROM " & from & If(d.WhereClause Is Nothing, "", " WHERE " & Bool(d.WhereClause.SearchCondition)) & ")"
            End If
            table = target
            AddSrc(table, table, Cols(table))
            Return "DELETE FROM " & Qt(table) & If(d.WhereClause Is Nothing, "", " WHERE " & Bool(d.WhereClause.SearchCondition))
        Finally
            Lv.RemoveAt(Lv.Count - 1)
        End Try
    End Function

    ' ---- definitions ----
    Public Function ColumnDef(cd As ColumnDefinition, identity As Boolean, known As List(Of OC)) As String
        Dim name = cd.ColumnIdentifier.Value
        If cd.ComputedColumnExpression IsNot Nothing Then
            Lv.Add(New List(Of Src))
            AddSrc("", Nothing, known)
            Dim r = Ex(cd.ComputedColumnExpression)
            Lv.RemoveAt(Lv.Count - 1)
            known.Add(New OC(name, r.T))
            Return Qt(name) & " " & If(r.T, "") & " AS (" & r.S & ")"
        End If
        Dim t = TypeStr(cd.DataType)
        known.Add(New OC(name, t))
        ' An identity column becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT whatever its
        ' declared type, so it is also the table's primary key, whereas in SQL Server IDENTITY
        ' adds no key; CreateTable reads only the seed, and an increment other than 1 is not read.
        Dim s = Qt(name) & " " & If(identity, "INTEGER PRIMARY KEY AUTOINCREMENT", t.Replace("(max)", "(-1)") & If(Cat(t) = "s" OrElse Cat(t) = "g", " COLLATE CI", ""))
        ' Only NOT NULL, UNIQUE, PRIMARY KEY and DEFAULT are carried over; CHECK and FOREIGN KEY
        ' constraints on a column are left out, so values SQL Server would refuse are stored.
        For Each c In cd.Constraints
            If TypeOf c Is NullableConstraintDefinition AndAlso Not DirectCast(c, NullableConstraintDefinition).Nullable Then s &= " NOT NULL"
            If TypeOf c Is UniqueConstraintDefinition AndAlso Not identity Then s &= If(DirectCast(c, UniqueConstraintDefinition).IsPrimaryKey, " PRIMARY KEY", " UNIQUE")
            If TypeOf c Is DefaultConstraintDefinition Then s &= " DEFAULT (" & Fit(Ex(DirectCast(c, DefaultConstraintDefinition).Expression), t, DirectCast(c, DefaultConstraintDefinition).Expression) & ")"
        Next
        If cd.DefaultConstraint IsNot Nothing Then s &= " DEFAULT (" & Fit(Ex(cd.DefaultConstraint.Expression), t, cd.DefaultConstraint.Expression) & ")"
        Return s
    End Function

    Public Function CreateTable(name As String, def As TableDefinition, temp As Boolean, ByRef seed As Long) As String
        Dim items As New List(Of String), known As New List(Of OC)
        Dim idCol = def.ColumnDefinitions.FirstOrDefault(Function(c) c.IdentityOptions IsNot Nothing)
        seed = 1
        If idCol?.IdentityOptions.IdentitySeed IsNot Nothing Then seed = CLng(Ex(idCol.IdentityOptions.IdentitySeed).S)
        For Each cd In def.ColumnDefinitions
            items.Add(ColumnDef(cd, cd Is idCol, known))
        Next
        ' Table-level CHECK and FOREIGN KEY constraints are skipped too, and a table PRIMARY KEY
        ' becomes UNIQUE when the table has an identity column, since that column already holds
        ' the SQLite primary key.
        For Each c In def.TableConstraints
            Dim u = TryCast(c, UniqueConstraintDefinition)
            If u Is Nothing Then Continue For
            Dim cols = u.Columns.Select(Function(x) x.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList()
            If idCol IsNot Nothing AndAlso cols.Count = 1 AndAlso cols(0).Equals(idCol.ColumnIdentifier.Value, StringComparison.OrdinalIgnoreCase) Then Continue For
            items.Add(If(u.IsPrimaryKey AndAlso idCol Is Nothing, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", cols.Select(Function(x) Qt(x))) & ")")
        Next
        Return "CREATE " & If(temp, "TEMP ", "") & "TABLE " & Qt(name) & " (" & String.Join(", ", items) & ")"
    End Function
End Class
