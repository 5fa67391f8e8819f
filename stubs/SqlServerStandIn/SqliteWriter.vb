' SQL Server stand-in: writes the parsed T-SQL statements as SQLite SQL. T-SQL functions that
' SQLite lacks are written as calls to the functions that Engine.vb registers (tsql_*).
Imports System.Text

Public Class SqliteWriter
    ' parameter and variable names met, lower case, without '@'
    Public ReadOnly Params As New HashSet(Of String)

    ' the group-by expressions a ROLLUP level has rolled up (they read as NULL there)
    Private RolledUp As List(Of Expr)
    Private InAggregate As Boolean
    Private InSubquery As Boolean

    Private Shared ReadOnly Aggregates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"SUM", "COUNT", "MAX", "MIN", "AVG"}

    Private Shared Function Q(n As String) As String
        Return TParser.Q(n)
    End Function

    Private Shared Function IsTemp(name As String) As Boolean
        Return name.StartsWith("#")
    End Function

    Public Function Query(qe As QueryExpr) As String
        If qe.Cores.Count = 1 AndAlso qe.OrderBy.Count = 0 Then Return Core(qe.Cores(0))
        Dim sb As New StringBuilder
        For i = 0 To qe.Cores.Count - 1
            If i > 0 Then sb.Append(" " & qe.Ops(i - 1) & " ")
            Dim c = qe.Cores(i)
            If c.OrderBy.Count > 0 OrElse c.Top IsNot Nothing OrElse c.Rollup Then
                sb.Append("SELECT * FROM (" & Core(c) & ")")
            Else
                sb.Append(Core(c))
            End If
        Next
        If qe.OrderBy.Count = 0 Then Return sb.ToString()
        ' ORDER BY of a compound names its result columns, so qualifiers go
        Dim terms As New List(Of String)
        For Each o In qe.OrderBy
            Dim col = TryCast(o.E, ColExpr)
            terms.Add(If(col IsNot Nothing, Q(col.Name), Ex(o.E)) & If(o.Desc, " DESC", ""))
        Next
        Return "SELECT * FROM (" & sb.ToString() & ") ORDER BY " & String.Join(", ", terms)
    End Function

    Public Function Core(c As SelectCore) As String
        If c.Rollup Then Return RollupCore(c)
        Dim sb As New StringBuilder("SELECT ")
        If c.Distinct Then sb.Append("DISTINCT ")
        sb.Append(Items(c.Items))
        sb.Append(Tail(c, c.GroupBy))
        If c.OrderBy.Count > 0 Then sb.Append(" ORDER BY " & Orders(c.OrderBy))
        ' TOP n PERCENT writes no LIMIT here, so every row comes back, whereas SQL Server returns
        ' only that percentage of the rows.
        If c.Top IsNot Nothing AndAlso Not c.TopPercent Then sb.Append(" LIMIT " & Ex(c.Top))
        Return sb.ToString()
    End Function

    Private Function Items(list As List(Of SelItem)) As String
        Dim parts As New List(Of String)
        For Each it In list
            Dim s = Ex(it.E)
            If it.Alias IsNot Nothing Then
                s &= " AS " & Q(it.Alias)
            ElseIf TypeOf it.E Is ColExpr Then
                s &= " AS " & Q(DirectCast(it.E, ColExpr).Name)
            End If
            parts.Add(s)
        Next
        Return String.Join(", ", parts)
    End Function

    ' A ROLLUP level passes the expressions it rolls up: they read as NULL in its HAVING, not in
    ' its FROM, WHERE and GROUP BY.
    Private Function Tail(c As SelectCore, groupBy As List(Of Expr), Optional levelRolledUp As List(Of Expr) = Nothing) As String
        Dim sb As New StringBuilder
        If c.From.Count > 0 Then sb.Append(" FROM " & FromList(c.From))
        If c.Where IsNot Nothing Then sb.Append(" WHERE " & Ex(c.Where))
        If groupBy.Count > 0 Then sb.Append(" GROUP BY " & String.Join(", ", groupBy.Select(Function(g) Ex(g))))
        If levelRolledUp IsNot Nothing Then RolledUp = levelRolledUp
        If c.Having IsNot Nothing Then sb.Append(" HAVING " & Ex(c.Having))
        Return sb.ToString()
    End Function

    Private Function Orders(list As List(Of OrderItem)) As String
        Return String.Join(", ", list.Select(Function(o) Ex(o.E) & If(o.Desc, " DESC", "")))
    End Function

    ' GROUP BY a, b, c WITH ROLLUP is the union of the groupings (a,b,c), (a,b), (a) and ();
    ' a rolled-up expression reads as NULL and GROUPING() of it as 1. The ORDER BY terms ride
    ' along as extra columns so that the union can be sorted by them.
    Private Function RollupCore(c As SelectCore) As String
        Dim names As New List(Of String)
        For Each it In c.Items
            names.Add(If(it.Alias, If(TypeOf it.E Is ColExpr, DirectCast(it.E, ColExpr).Name, "")))
        Next
        Dim parts As New List(Of String)
        Dim k = c.GroupBy.Count
        For level = 0 To k
            RolledUp = c.GroupBy.Skip(k - level).ToList()
            Dim sb As New StringBuilder("SELECT ")
            Dim cols As New List(Of String)
            For i = 0 To c.Items.Count - 1
                cols.Add(Ex(c.Items(i).E) & " AS " & Q(If(names(i) = "", "c" & i, names(i))))
            Next
            For i = 0 To c.OrderBy.Count - 1
                If OutputName(c.OrderBy(i).E, names) Is Nothing Then cols.Add(Ex(c.OrderBy(i).E) & " AS " & Q("__o" & i))
            Next
            sb.Append(String.Join(", ", cols))
            Dim rolled = RolledUp
            RolledUp = Nothing
            sb.Append(Tail(c, c.GroupBy.Take(k - level).ToList(), rolled))
            parts.Add(sb.ToString())
        Next
        RolledUp = Nothing
        Dim outCols = String.Join(", ", names.Select(Function(n, i) Q(If(n = "", "c" & i, n))))
        Dim sql = "SELECT " & outCols & " FROM (" & String.Join(" UNION ALL ", parts) & ")"
        If c.OrderBy.Count > 0 Then
            sql &= " ORDER BY " & String.Join(", ", c.OrderBy.Select(Function(o, i) Q(If(OutputName(o.E, names), "__o" & i)) & If(o.Desc, " DESC", "")))
        End If
        Return sql
    End Function

    ' An ORDER BY term that is a bare name of a select-list column sorts by that column.
    Private Shared Function OutputName(e As Expr, names As List(Of String)) As String
        Dim col = TryCast(e, ColExpr)
        If col Is Nothing OrElse col.Parts.Count > 1 Then Return Nothing
        Return names.FirstOrDefault(Function(n) String.Equals(n, col.Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function SameExpr(a As Expr, b As Expr) As Boolean
        Dim ca = TryCast(a, ColExpr), cb = TryCast(b, ColExpr)
        If ca Is Nothing AndAlso cb Is Nothing Then
            ' other expressions are the same when they are written the same
            Dim level = RolledUp
            RolledUp = Nothing
            Dim same = String.Equals(Ex(a), Ex(b), StringComparison.OrdinalIgnoreCase)
            RolledUp = level
            Return same
        End If
        If ca Is Nothing OrElse cb Is Nothing Then Return False
        If Not String.Equals(ca.Name, cb.Name, StringComparison.OrdinalIgnoreCase) Then Return False
        If ca.Parts.Count > 1 AndAlso cb.Parts.Count > 1 Then
            Return String.Equals(ca.Parts(ca.Parts.Count - 2), cb.Parts(cb.Parts.Count - 2), StringComparison.OrdinalIgnoreCase)
        End If
        Return True
    End Function

    Private Function IsRolledUp(e As Expr) As Boolean
        If RolledUp Is Nothing Then Return False
        ' a subquery sees the outer rolled-up columns only where it names them with their table
        If InSubquery Then Return Qualified(e) AndAlso RolledUp.Any(Function(g) Qualified(g) AndAlso SameExpr(g, e))
        Return RolledUp.Any(Function(g) SameExpr(g, e))
    End Function

    Private Shared Function Qualified(e As Expr) As Boolean
        Return TypeOf e Is ColExpr AndAlso DirectCast(e, ColExpr).Parts.Count > 1
    End Function

    Public Function FromList(list As List(Of TableRef)) As String
        Return String.Join(", ", list.Select(Function(t) Table(t)))
    End Function

    Private Function Table(t As TableRef) As String
        Select Case True
            Case TypeOf t Is NamedTable
                Dim n = DirectCast(t, NamedTable)
                Return Q(n.Name) & If(n.Alias IsNot Nothing, " AS " & Q(n.Alias), "")
            Case TypeOf t Is DerivedTable
                Dim d = DirectCast(t, DerivedTable)
                Return "(" & Query(d.Q) & ")" & If(d.Alias IsNot Nothing, " AS " & Q(d.Alias), "")
            Case TypeOf t Is ParenTable
                Return "(" & Table(DirectCast(t, ParenTable).Inner) & ")"
            Case Else
                Dim j = DirectCast(t, JoinTable)
                Return Table(j.Left) & " " & j.Kind & " " & Table(j.Right) & If(j.On IsNot Nothing, " ON " & Ex(j.On), "")
        End Select
    End Function

    Public Function Ex(e As Expr) As String
        If RolledUp IsNot Nothing AndAlso Not InAggregate AndAlso IsRolledUp(e) Then Return "NULL"
        Select Case True
            Case TypeOf e Is LitExpr
                Return DirectCast(e, LitExpr).Sql
            Case TypeOf e Is VarExpr
                Dim n = DirectCast(e, VarExpr).Name.Substring(1).ToLowerInvariant()
                Params.Add(n)
                Return "@" & n
            Case TypeOf e Is ColExpr
                Return String.Join(".", DirectCast(e, ColExpr).Parts.Select(Function(p) Q(p)))
            Case TypeOf e Is StarExpr
                Dim s = DirectCast(e, StarExpr)
                Return If(s.Qualifier Is Nothing, "*", Q(s.Qualifier) & ".*")
            Case TypeOf e Is ParenExpr
                Return "(" & Ex(DirectCast(e, ParenExpr).E) & ")"
            Case TypeOf e Is UnExpr
                Dim u = DirectCast(e, UnExpr)
                Return u.Op & Ex(u.E)
            Case TypeOf e Is BinExpr
                Dim b = DirectCast(e, BinExpr)
                If b.Op = "+" Then
                    If TypeOf b.L Is LitExpr AndAlso TypeOf b.R Is LitExpr AndAlso Not DirectCast(b.L, LitExpr).IsString AndAlso Not DirectCast(b.R, LitExpr).IsString Then
                        Return Ex(b.L) & " + " & Ex(b.R)
                    End If
                    Return "tsql_add(" & Ex(b.L) & ", " & Ex(b.R) & ")"
                End If
                Return Ex(b.L) & " " & b.Op & " " & Ex(b.R)
            Case TypeOf e Is IsNullExpr
                Dim n = DirectCast(e, IsNullExpr)
                Return Ex(n.E) & If(n.Negate, " IS NOT NULL", " IS NULL")
            Case TypeOf e Is BetweenExpr
                Dim b = DirectCast(e, BetweenExpr)
                Return Ex(b.E) & If(b.Negate, " NOT", "") & " BETWEEN " & Ex(b.Lo) & " AND " & Ex(b.Hi)
            Case TypeOf e Is InExpr
                Dim i = DirectCast(e, InExpr)
                Dim inner = If(i.Q IsNot Nothing, Query(i.Q), String.Join(", ", i.List.Select(Function(x) Ex(x))))
                Return Ex(i.E) & If(i.Negate, " NOT", "") & " IN (" & inner & ")"
            Case TypeOf e Is SubExpr
                Dim s = DirectCast(e, SubExpr)
                Dim wasSub = InSubquery
                InSubquery = True
                Dim inner = Query(s.Q)
                InSubquery = wasSub
                Return If(s.Exists, "EXISTS ", "") & "(" & inner & ")"
            Case TypeOf e Is CaseExpr
                Dim c = DirectCast(e, CaseExpr)
                Dim sb As New StringBuilder("CASE")
                If c.Operand IsNot Nothing Then sb.Append(" " & Ex(c.Operand))
                For Each w In c.Whens
                    sb.Append(" WHEN " & Ex(w(0)) & " THEN " & Ex(w(1)))
                Next
                If c.ElseE IsNot Nothing Then sb.Append(" ELSE " & Ex(c.ElseE))
                Return sb.Append(" END").ToString()
            Case TypeOf e Is FuncExpr
                Return Func(DirectCast(e, FuncExpr))
        End Select
        Throw New TSqlException("Unsupported expression.")
    End Function

    Private Function Func(f As FuncExpr) As String
        If f.Name = "GROUPING" Then
            Return If(IsRolledUp(f.Args(0)), "1", "0")
        End If
        Dim wasAgg = InAggregate
        If Aggregates.Contains(f.Name) Then InAggregate = True
        Dim a = f.Args.Select(Function(x) Ex(x)).ToList()
        InAggregate = wasAgg
        Select Case f.Name
            Case "ISNULL" : Return "ifnull(" & a(0) & ", " & a(1) & ")"
            Case "LEN" : Return "length(rtrim(" & a(0) & "))"
            Case "SUBSTRING" : Return "substr(" & String.Join(", ", a) & ")"
            ' A third CHARINDEX argument, the start position, is dropped here, so the search
            ' always begins at the first character; SQL Server begins at the given position.
            Case "CHARINDEX" : Return "instr(" & a(1) & ", " & a(0) & ")"
            Case "LEFT" : Return "substr(" & a(0) & ", 1, " & a(1) & ")"
            Case "RIGHT" : Return "substr(" & a(0) & ", -(" & a(1) & "))"
            ' GETDATE gives local time to the whole second here, while SQL Server's datetime also
            ' carries fractions of a second.
            Case "GETDATE" : Return "strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime')"
            Case "YEAR", "MONTH", "DAY", "STR" : Return "tsql_" & f.Name.ToLowerInvariant() & "(" & String.Join(", ", a) & ")"
            ' IDENTITY numbers rows from 1 in steps of 1 whatever seed and increment were written,
            ' unlike SQL Server, which honours both; the parser skips those arguments, so they
            ' never reach this point.
            Case "IDENTITY" : Return "row_number() OVER ()"
            Case "CONVERT", "CAST"
                Dim tn = f.TypeArg.ToLowerInvariant()
                ' The length of a character type is ignored, so CONVERT(varchar(3), 'abcdef')
                ' keeps all six characters here, where SQL Server truncates to 'abc'.
                If tn.Contains("char") OrElse tn.Contains("text") Then Return "CAST(" & a(0) & " AS TEXT)"
                ' bit is cast like int, so CAST(5 AS bit) stays 5 here, where SQL Server gives 1
                ' for any nonzero value.
                If tn.Contains("int") OrElse tn = "bit" Then Return "CAST(" & a(0) & " AS INTEGER)"
                If tn.Contains("date") OrElse tn.Contains("time") Then Return "tsql_datetime(" & a(0) & ")"
                ' decimal, numeric, money and float all become REAL here. Precision and scale are
                ' dropped, and exact decimals turn into binary floating point, unlike SQL Server.
                Return "CAST(" & a(0) & " AS REAL)"
        End Select
        If f.StarArg Then Return f.Name & "(*)"
        Return f.Name & "(" & If(f.Distinct, "DISTINCT ", "") & String.Join(", ", a) & ")"
    End Function

    Public Function Insert(s As InsertStmt) As String
        Dim sb As New StringBuilder("INSERT INTO " & Q(s.Table))
        If s.Cols.Count > 0 Then sb.Append(" (" & String.Join(", ", s.Cols.Select(Function(c) Q(c))) & ")")
        If s.Rows IsNot Nothing Then
            sb.Append(" VALUES " & String.Join(", ", s.Rows.Select(Function(r) "(" & String.Join(", ", r.Select(Function(x) Ex(x))) & ")")))
        Else
            sb.Append(" " & Query(s.Q))
        End If
        Return sb.ToString()
    End Function

    Public Function Delete(s As DeleteStmt) As String
        Return "DELETE FROM " & Q(s.Table) & If(s.Where IsNot Nothing, " WHERE " & Ex(s.Where), "")
    End Function

    ' UPDATE t SET ... FROM ... t X ...: the row to change is the one the FROM clause names X,
    ' so each new value is read from the FROM clause at that row.
    Public Function Update(s As UpdateStmt) As String
        Dim target = If(s.From.Count > 0, FindTarget(s.From, s.Table), Nothing)
        If target Is Nothing Then
            Dim sb As New StringBuilder("UPDATE " & Q(s.Table) & " SET ")
            sb.Append(String.Join(", ", s.Sets.Select(Function(kv) Q(kv.Key) & " = " & Ex(kv.Value))))
            If s.From.Count > 0 Then sb.Append(" FROM " & FromList(s.From))
            If s.Where IsNot Nothing Then sb.Append(" WHERE " & Ex(s.Where))
            Return sb.ToString()
        End If
        Dim fromSql = FromList(s.From)
        Dim whereSql = If(s.Where IsNot Nothing, "(" & Ex(s.Where) & ")", "1=1")
        Dim sets = s.Sets.Select(Function(kv) Q(kv.Key) & " = (SELECT " & Ex(kv.Value) & " FROM " & fromSql & " WHERE " & whereSql &
                                     " AND " & Q(target) & ".rowid = ""__u"".rowid LIMIT 1)")
        Return "UPDATE " & Q(s.Table) & " AS ""__u"" SET " & String.Join(", ", sets) &
               " WHERE ""__u"".rowid IN (SELECT " & Q(target) & ".rowid FROM " & fromSql & " WHERE " & whereSql & ")"
    End Function

    Private Function FindTarget(list As IEnumerable(Of TableRef), table As String) As String
        For Each t In list
            Select Case True
                Case TypeOf t Is NamedTable
                    Dim n = DirectCast(t, NamedTable)
                    If String.Equals(n.Name, table, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(n.Alias, table, StringComparison.OrdinalIgnoreCase) Then
                        Return If(n.Alias, n.Name)
                    End If
                Case TypeOf t Is ParenTable
                    Dim r = FindTarget({DirectCast(t, ParenTable).Inner}, table)
                    If r IsNot Nothing Then Return r
                Case TypeOf t Is JoinTable
                    Dim j = DirectCast(t, JoinTable)
                    Dim r = FindTarget({j.Left, j.Right}, table)
                    If r IsNot Nothing Then Return r
            End Select
        Next
        Return Nothing
    End Function

    Public Function SelectInto(c As SelectCore, qe As QueryExpr) As String
        Dim target = c.Into
        c.Into = Nothing
        ' Any name starting with '#', a '##' name included, becomes a TEMP table seen only by this
        ' SQLite connection, whereas SQL Server lets other sessions see a '##' table.
        Return "CREATE " & If(IsTemp(target), "TEMP ", "") & "TABLE " & Q(target) & " AS " & Query(qe)
    End Function
End Class
