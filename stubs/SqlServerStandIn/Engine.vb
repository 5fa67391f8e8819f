' SQL Server stand-in: one client session on the SQLite file. It runs a T-SQL batch statement by
' statement, keeps the batch's variables and the session's #temp tables, as SQL Server does.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Public Class ResultSet
    Public Names As New List(Of String)
    Public DeclaredTypes As New List(Of String)
    Public Rows As New List(Of Object())
End Class

Public Class Engine
    Implements IDisposable

    Public ReadOnly Conn As SqliteConnection
    Private ReadOnly Vars As New Dictionary(Of String, Object)
    Public InTransaction As Boolean

    Public Sub New(dbFile As String)
        Conn = New SqliteConnection("Data Source=" & dbFile & ";Pooling=False")
        Conn.Open()
        Exec("PRAGMA journal_mode=WAL")
        Exec("PRAGMA busy_timeout=20000")
        Conn.CreateFunction(Of Object, Object, Object)("tsql_add", AddressOf TAdd, True)
        Conn.CreateFunction(Of Object, Object)("tsql_year", Function(d) DatePart(d, 0), True)
        Conn.CreateFunction(Of Object, Object)("tsql_month", Function(d) DatePart(d, 1), True)
        Conn.CreateFunction(Of Object, Object)("tsql_day", Function(d) DatePart(d, 2), True)
        Conn.CreateFunction(Of Object, Object)("tsql_datetime", Function(d) If(ToDate(d).HasValue, ToDate(d).Value.ToString("yyyy-MM-dd HH:mm:ss"), Nothing), True)
        Conn.CreateFunction(Of Object, Object)("tsql_str", Function(x) TStr(x, 10L, 0L), True)
        Conn.CreateFunction(Of Object, Object, Object)("tsql_str", Function(x, l) TStr(x, l, 0L), True)
        Conn.CreateFunction(Of Object, Object, Object, Object)("tsql_str", AddressOf TStr, True)
    End Sub

    Private Sub Exec(sql As String)
        Using c = Conn.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function IsNum(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer
    End Function

    ' T-SQL '+': numbers add, strings join, a number and a numeric string add
    Private Shared Function TAdd(a As Object, b As Object) As Object
        If a Is Nothing OrElse b Is Nothing OrElse TypeOf a Is DBNull OrElse TypeOf b Is DBNull Then Return Nothing
        Dim da As Double, db As Double
        If IsNum(a) AndAlso IsNum(b) Then
            If TypeOf a Is Double OrElse TypeOf b Is Double Then Return CDbl(a) + CDbl(b)
            Return CLng(a) + CLng(b)
        End If
        If IsNum(a) AndAlso Double.TryParse(CStr(b), NumberStyles.Float, CultureInfo.InvariantCulture, db) Then Return CDbl(a) + db
        If IsNum(b) AndAlso Double.TryParse(CStr(a), NumberStyles.Float, CultureInfo.InvariantCulture, da) Then Return da + CDbl(b)
        ' A number and a non-numeric string are joined here, so 1 + 'abc' gives '1abc'; SQL Server
        ' instead converts the string to the number's type and raises a conversion error.
        Return Convert.ToString(a, CultureInfo.InvariantCulture) & Convert.ToString(b, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToDate(v As Object) As Date?
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim d As Date
        If Date.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Private Shared Function DatePart(v As Object, part As Integer) As Object
        Dim d = ToDate(v)
        ' A value that does not parse as a date gives NULL here, unlike SQL Server, where YEAR,
        ' MONTH or DAY of such a string raises a conversion error.
        If Not d.HasValue Then Return Nothing
        Return CLng(If(part = 0, d.Value.Year, If(part = 1, d.Value.Month, d.Value.Day)))
    End Function

    ' STR(x, len, decimals): the number rounded and right-aligned in len characters
    Private Shared Function TStr(x As Object, l As Object, dec As Object) As Object
        If x Is Nothing OrElse TypeOf x Is DBNull Then Return Nothing
        Dim s = Math.Round(CDbl(x), CInt(dec), MidpointRounding.AwayFromZero).ToString("F" & CInt(dec), CultureInfo.InvariantCulture)
        If s.Length > CInt(l) Then Return New String("*"c, CInt(l))
        Return s.PadLeft(CInt(l))
    End Function

    ' What a pooled connection's reset does on SQL Server: the session starts clean.
    Public Sub Reset()
        If InTransaction Then
            Exec("ROLLBACK")
            InTransaction = False
        End If
        DropTempTablesExcept(New List(Of String))
        Vars.Clear()
    End Sub

    Private Function TempTables() As List(Of String)
        Dim names As New List(Of String)
        Using c = Conn.CreateCommand()
            c.CommandText = "SELECT name FROM sqlite_temp_master WHERE type='table'"
            Using r = c.ExecuteReader()
                While r.Read() : names.Add(r.GetString(0)) : End While
            End Using
        End Using
        Return names
    End Function

    Private Sub DropTempTablesExcept(kept As List(Of String))
        For Each n In TempTables().Except(kept)
            Exec("DROP TABLE temp." & TParser.Q(n))
        Next
    End Sub

    Public Sub BeginTran()
        If Not InTransaction Then Exec("BEGIN IMMEDIATE")
        InTransaction = True
    End Sub
    Public Sub EndTran(commit As Boolean)
        ' One COMMIT ends the whole transaction here even after several BEGINs, and an unmatched
        ' COMMIT or ROLLBACK does nothing; SQL Server counts nested BEGINs in @@TRANCOUNT and
        ' raises an error for an unmatched one.
        If InTransaction Then Exec(If(commit, "COMMIT", "ROLLBACK"))
        InTransaction = False
    End Sub

    ' Runs a batch. The list holds a ResultSet for each query, a Long row count for each other
    ' statement, and the exception that stopped the batch, if one did. A parameterised batch runs
    ' as sp_executesql does: the #temp tables it creates are dropped when it ends.
    Public Function Execute(sql As String, params As Dictionary(Of String, Object)) As List(Of Object)
        Dim results As New List(Of Object)
        Dim before = If(params Is Nothing, Nothing, TempTables())
        Vars.Clear()
        Try
            Dim stmts = New TParser(sql).ParseBatch()
            For Each s In stmts
                RunStatement(s, params, results)
            Next
        Catch ex As Exception
            ' Any error stops the rest of the batch here; in SQL Server many runtime errors, such
            ' as a constraint violation, end only the failing statement.
            results.Add(ex)
        Finally
            If before IsNot Nothing Then DropTempTablesExcept(before)
        End Try
        Return results
    End Function

    Private Sub RunStatement(s As Stmt, params As Dictionary(Of String, Object), results As List(Of Object))
        Dim w As New SqliteWriter
        Select Case True
            Case TypeOf s Is NoopStmt
            Case TypeOf s Is DeclareStmt
                For Each kv In DirectCast(s, DeclareStmt).Vars
                    Dim v As Object = DBNull.Value
                    If kv.Value IsNot Nothing Then v = Scalar(w, "SELECT " & w.Ex(kv.Value), params)
                    Vars(kv.Key.Substring(1).ToLowerInvariant()) = v
                Next
            Case TypeOf s Is SetVarStmt
                Dim sv = DirectCast(s, SetVarStmt)
                Vars(sv.Var.Substring(1).ToLowerInvariant()) = Scalar(w, "SELECT " & w.Ex(sv.E), params)
            Case TypeOf s Is SelectStmt
                Dim q = DirectCast(s, SelectStmt).Q
                Dim first = q.Cores(0)
                If first.Into IsNot Nothing Then
                    Dim target = first.Into
                    NonQuery(w, w.SelectInto(first, q), params)
                    results.Add(CLng(Scalar(New SqliteWriter, "SELECT count(*) FROM " & TParser.Q(target), params)))
                ElseIf first.Items.Any(Function(i) i.AssignVar IsNot Nothing) Then
                    Dim rs = Rows(w, w.Query(q), params)
                    For Each row In rs.Rows
                        For i = 0 To first.Items.Count - 1
                            If first.Items(i).AssignVar IsNot Nothing Then Vars(first.Items(i).AssignVar.Substring(1).ToLowerInvariant()) = row(i)
                        Next
                    Next
                Else
                    results.Add(Rows(w, w.Query(q), params))
                End If
            Case TypeOf s Is InsertStmt
                results.Add(CLng(NonQuery(w, w.Insert(DirectCast(s, InsertStmt)), params)))
            Case TypeOf s Is UpdateStmt
                results.Add(CLng(NonQuery(w, w.Update(DirectCast(s, UpdateStmt)), params)))
            Case TypeOf s Is DeleteStmt
                results.Add(CLng(NonQuery(w, w.Delete(DirectCast(s, DeleteStmt)), params)))
            Case TypeOf s Is RawStmt
                Dim raw = DirectCast(s, RawStmt).Sql
                Select Case raw
                    Case "BEGIN IMMEDIATE" : BeginTran()
                    Case "COMMIT" : EndTran(True)
                    Case "ROLLBACK" : EndTran(False)
                    Case Else : NonQuery(w, raw, params)
                End Select
        End Select
    End Sub

    Private Function Command(w As SqliteWriter, sql As String, params As Dictionary(Of String, Object)) As SqliteCommand
        Dim c = Conn.CreateCommand()
        c.CommandText = sql
        For Each n In w.Params
            Dim v As Object = Nothing
            If params Is Nothing OrElse Not params.TryGetValue(n, v) Then
                ' A name found neither among the parameters nor the declared variables is bound as
                ' NULL here, whereas SQL Server rejects it with "Must declare the scalar
                ' variable".
                If Not Vars.TryGetValue(n, v) Then v = DBNull.Value
            End If
            c.Parameters.AddWithValue("@" & n, If(v, DBNull.Value))
        Next
        Return c
    End Function

    Private Function NonQuery(w As SqliteWriter, sql As String, params As Dictionary(Of String, Object)) As Integer
        Using c = Command(w, sql, params)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    Private Function Scalar(w As SqliteWriter, sql As String, params As Dictionary(Of String, Object)) As Object
        Using c = Command(w, sql, params)
            Dim v = c.ExecuteScalar()
            Return If(v, DBNull.Value)
        End Using
    End Function

    Private Function Rows(w As SqliteWriter, sql As String, params As Dictionary(Of String, Object)) As ResultSet
        Dim rs As New ResultSet
        Using c = Command(w, sql, params)
            Using r = c.ExecuteReader()
                For i = 0 To r.FieldCount - 1
                    rs.Names.Add(r.GetName(i))
                    Dim t = ""
                    Try
                        t = r.GetDataTypeName(i)
                    Catch
                    End Try
                    rs.DeclaredTypes.Add(t)
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rs.Rows.Add(row)
                End While
            End Using
        End Using
        Return rs
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub
End Class
