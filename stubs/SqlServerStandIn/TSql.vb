' SQL Server stand-in (replaces Microsoft SQL Server for this project): reads the T-SQL dialect
' that the pages send and writes the same statements in SQLite's dialect.
Imports System.Text

Public Enum TokKind
    Ident
    QIdent
    Str
    Num
    Var
    Op
    EOF
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Sub New(k As TokKind, t As String)
        Kind = k : Text = t
    End Sub
    Public Function IsKw(ParamArray words() As String) As Boolean
        If Kind <> TokKind.Ident Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public Function IsOp(s As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = s
    End Function
End Class

Public Module Lexer
    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then
                            sb.Append("'"c) : i += 2
                        Else
                            Exit While
                        End If
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                End While
                i += 1
                r.Add(New Tok(TokKind.Str, sb.ToString()))
            ElseIf c = "["c Then
                ' The first ']' closes a bracketed name, so ']]' is not read as one literal
                ' bracket the way SQL Server reads it.
                Dim e = sql.IndexOf("]"c, i)
                r.Add(New Tok(TokKind.QIdent, sql.Substring(i + 1, e - i - 1)))
                i = e + 1
            ElseIf c = """"c Then
                ' Likewise, a doubled quote inside a double-quoted name is not taken as one quote
                ' character, as SQL Server takes it.
                Dim e = sql.IndexOf(""""c, i + 1)
                r.Add(New Tok(TokKind.QIdent, sql.Substring(i + 1, e - i - 1)))
                i = e + 1
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                ' Only digits and dots make a number. An exponent form such as 1E5 or a binary
                ' constant such as 0x1F therefore lexes as a number followed by a name, where SQL
                ' Server reads one float or binary constant.
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                r.Add(New Tok(TokKind.Num, sql.Substring(s, i - s)))
            ElseIf c = "@"c OrElse c = "#"c OrElse c = "_"c OrElse Char.IsLetter(c) Then
                Dim s = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "@"c OrElse sql(i) = "$"c)
                    i += 1
                End While
                Dim t = sql.Substring(s, i - s)
                r.Add(New Tok(If(c = "@"c, TokKind.Var, TokKind.Ident), t))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" Then
                    r.Add(New Tok(TokKind.Op, two)) : i += 2
                Else
                    r.Add(New Tok(TokKind.Op, c.ToString())) : i += 1
                End If
            End If
        End While
        r.Add(New Tok(TokKind.EOF, ""))
        Return r
    End Function
End Module

' ---- syntax tree ----
Public MustInherit Class Expr
End Class
Public Class LitExpr : Inherits Expr
    Public Sql As String
    Public IsString As Boolean
End Class
Public Class VarExpr : Inherits Expr
    Public Name As String
End Class
Public Class ColExpr : Inherits Expr
    Public Parts As New List(Of String)
    Public ReadOnly Property Name As String
        Get
            Return Parts(Parts.Count - 1)
        End Get
    End Property
End Class
Public Class StarExpr : Inherits Expr
    Public Qualifier As String
End Class
Public Class FuncExpr : Inherits Expr
    Public Name As String
    Public Args As New List(Of Expr)
    Public Distinct As Boolean
    Public StarArg As Boolean
    Public TypeArg As String
End Class
Public Class BinExpr : Inherits Expr
    Public Op As String
    Public L, R As Expr
End Class
Public Class UnExpr : Inherits Expr
    Public Op As String
    Public E As Expr
End Class
Public Class CaseExpr : Inherits Expr
    Public Operand As Expr
    Public Whens As New List(Of Expr())
    Public ElseE As Expr
End Class
Public Class SubExpr : Inherits Expr
    Public Q As QueryExpr
    Public Exists As Boolean
End Class
Public Class InExpr : Inherits Expr
    Public E As Expr
    Public List As List(Of Expr)
    Public Q As QueryExpr
    Public Negate As Boolean
End Class
Public Class BetweenExpr : Inherits Expr
    Public E, Lo, Hi As Expr
    Public Negate As Boolean
End Class
Public Class IsNullExpr : Inherits Expr
    Public E As Expr
    Public Negate As Boolean
End Class
Public Class ParenExpr : Inherits Expr
    Public E As Expr
End Class

Public Class SelItem
    Public E As Expr
    Public [Alias] As String
    Public AssignVar As String
End Class
Public Class OrderItem
    Public E As Expr
    Public Desc As Boolean
End Class

Public MustInherit Class TableRef
End Class
Public Class NamedTable : Inherits TableRef
    Public Name As String
    Public [Alias] As String
End Class
Public Class DerivedTable : Inherits TableRef
    Public Q As QueryExpr
    Public [Alias] As String
End Class
Public Class JoinTable : Inherits TableRef
    Public Left, Right As TableRef
    Public Kind As String
    Public [On] As Expr
End Class
Public Class ParenTable : Inherits TableRef
    Public Inner As TableRef
End Class

Public Class SelectCore
    Public Distinct As Boolean
    Public Top As Expr
    Public TopPercent As Boolean
    Public Items As New List(Of SelItem)
    Public Into As String
    Public From As New List(Of TableRef)
    Public Where As Expr
    Public GroupBy As New List(Of Expr)
    Public Rollup As Boolean
    Public Having As Expr
    Public OrderBy As New List(Of OrderItem)
End Class

Public Class QueryExpr
    Public Cores As New List(Of SelectCore)
    Public Ops As New List(Of String)
    Public OrderBy As New List(Of OrderItem)
End Class

Public MustInherit Class Stmt
End Class
Public Class SelectStmt : Inherits Stmt
    Public Q As QueryExpr
End Class
Public Class InsertStmt : Inherits Stmt
    Public Table As String
    Public Cols As New List(Of String)
    Public Rows As List(Of List(Of Expr))
    Public Q As QueryExpr
End Class
Public Class UpdateStmt : Inherits Stmt
    Public Table As String
    Public Sets As New List(Of KeyValuePair(Of String, Expr))
    Public From As New List(Of TableRef)
    Public Where As Expr
End Class
Public Class DeleteStmt : Inherits Stmt
    Public Table As String
    Public Where As Expr
End Class
Public Class DeclareStmt : Inherits Stmt
    Public Vars As New List(Of KeyValuePair(Of String, Expr))
End Class
Public Class SetVarStmt : Inherits Stmt
    Public Var As String
    Public E As Expr
End Class
Public Class RawStmt : Inherits Stmt
    Public Sql As String
End Class
Public Class NoopStmt : Inherits Stmt
End Class

' ---- parser ----
Public Class TParser
    Private ReadOnly T As List(Of Tok)
    Private P As Integer

    Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "select", "from", "where", "group", "order", "having", "join", "left", "right", "inner", "outer", "cross", "full",
        "on", "union", "all", "insert", "update", "delete", "set", "declare", "drop", "create", "into", "values", "and", "or",
        "not", "as", "with", "case", "when", "then", "else", "end", "is", "null", "in", "like", "between", "exists",
        "distinct", "top", "by", "asc", "desc", "begin", "commit", "rollback", "if", "except", "intersect", "percent"}

    Public Sub New(sql As String)
        T = Tokenize(sql)
    End Sub

    Private ReadOnly Property Cur As Tok
        Get
            Return T(P)
        End Get
    End Property
    Private Function Peek(k As Integer) As Tok
        Return T(Math.Min(P + k, T.Count - 1))
    End Function
    Private Function Kw(ParamArray w() As String) As Boolean
        Return Cur.IsKw(w)
    End Function
    Private Function AcceptKw(w As String) As Boolean
        If Cur.IsKw(w) Then P += 1 : Return True
        Return False
    End Function
    Private Function AcceptOp(o As String) As Boolean
        If Cur.IsOp(o) Then P += 1 : Return True
        Return False
    End Function
    Private Sub ExpectKw(w As String)
        If Not AcceptKw(w) Then Throw New TSqlException("Incorrect syntax near '" & Cur.Text & "'. Expected " & w.ToUpper() & ".")
    End Sub
    Private Sub ExpectOp(o As String)
        If Not AcceptOp(o) Then Throw New TSqlException("Incorrect syntax near '" & Cur.Text & "'. Expected '" & o & "'.")
    End Sub
    Private Function IsName(t As Tok) As Boolean
        Return t.Kind = TokKind.QIdent OrElse (t.Kind = TokKind.Ident AndAlso Not Reserved.Contains(t.Text))
    End Function
    Private Function Name() As String
        If Cur.Kind = TokKind.QIdent OrElse Cur.Kind = TokKind.Ident Then
            Dim s = Cur.Text : P += 1 : Return s
        End If
        Throw New TSqlException("Incorrect syntax near '" & Cur.Text & "'.")
    End Function
    ' dotted object name; only its last part is kept (dbo.actMain is actMain)
    Private Function ObjName() As String
        Dim s = Name()
        While Cur.IsOp(".")
            P += 1 : s = Name()
        End While
        Return s
    End Function

    Public Function ParseBatch() As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While Cur.Kind <> TokKind.EOF
            If AcceptOp(";") Then Continue While
            r.Add(ParseStatement())
        End While
        Return r
    End Function

    Private Function ParseStatement() As Stmt
        If Kw("select") OrElse Cur.IsOp("(") Then
            Return New SelectStmt With {.Q = ParseQuery()}
        ElseIf AcceptKw("insert") Then
            AcceptKw("into")
            Dim s As New InsertStmt With {.Table = ObjName()}
            If Cur.IsOp("(") AndAlso Not Peek(1).IsKw("select") Then
                P += 1
                Do
                    s.Cols.Add(Name())
                Loop While AcceptOp(",")
                ExpectOp(")")
            End If
            If AcceptKw("values") Then
                s.Rows = New List(Of List(Of Expr))
                Do
                    ExpectOp("(")
                    Dim row As New List(Of Expr)
                    Do
                        row.Add(ParseExpr())
                    Loop While AcceptOp(",")
                    ExpectOp(")")
                    s.Rows.Add(row)
                Loop While AcceptOp(",")
            Else
                s.Q = ParseQuery()
            End If
            Return s
        ElseIf AcceptKw("update") Then
            Dim s As New UpdateStmt With {.Table = ObjName()}
            ExpectKw("set")
            Do
                Dim col = Name()
                While AcceptOp(".") : col = Name() : End While
                ExpectOp("=")
                s.Sets.Add(New KeyValuePair(Of String, Expr)(col, ParseExpr()))
            Loop While AcceptOp(",")
            If AcceptKw("from") Then s.From = ParseFromList()
            If AcceptKw("where") Then s.Where = ParseExpr()
            Return s
        ElseIf AcceptKw("delete") Then
            AcceptKw("from")
            Dim s As New DeleteStmt With {.Table = ObjName()}
            If AcceptKw("where") Then s.Where = ParseExpr()
            Return s
        ElseIf AcceptKw("declare") Then
            Dim s As New DeclareStmt
            Do
                Dim v = Cur.Text : P += 1
                AcceptKw("as")
                ' The declared type is read and thrown away, so a value assigned later keeps its
                ' own type. SQL Server converts it to the declared type.
                ParseTypeName()
                Dim init As Expr = Nothing
                If AcceptOp("=") Then init = ParseExpr()
                s.Vars.Add(New KeyValuePair(Of String, Expr)(v, init))
            Loop While AcceptOp(",")
            Return s
        ElseIf Kw("set") AndAlso Peek(1).Kind = TokKind.Var Then
            P += 1
            Dim v = Cur.Text : P += 1
            ExpectOp("=")
            Return New SetVarStmt With {.Var = v, .E = ParseExpr()}
        ElseIf AcceptKw("set") Then
            ' SET NOCOUNT ON and the like change nothing here
            Name()
            While Cur.Kind = TokKind.Ident AndAlso Not Reserved.Contains(Cur.Text) OrElse Kw("on") : P += 1 : End While
            Return New NoopStmt
        ElseIf Kw("begin", "commit", "rollback") Then
            Dim w = Cur.Text.ToUpperInvariant() : P += 1
            If Kw("tran", "transaction", "work") Then P += 1
            ' BEGIN TRAN becomes BEGIN IMMEDIATE, which takes SQLite's write lock at once; SQL
            ' Server takes locks only as statements touch data.
            If w = "BEGIN" Then Return New RawStmt With {.Sql = "BEGIN IMMEDIATE"}
            Return New RawStmt With {.Sql = w}
        ElseIf AcceptKw("drop") Then
            ExpectKw("table")
            Return New RawStmt With {.Sql = "DROP TABLE " & Q(ObjName())}
        Else
            ' CREATE and other statements pass through as written, up to the next ';'
            Dim sb As New StringBuilder
            Dim depth = 0
            While Cur.Kind <> TokKind.EOF AndAlso Not (depth = 0 AndAlso Cur.IsOp(";"))
                If Cur.IsOp("(") Then depth += 1
                If Cur.IsOp(")") Then depth -= 1
                Select Case Cur.Kind
                    Case TokKind.Str : sb.Append(Lit(Cur.Text))
                    Case TokKind.QIdent : sb.Append(Q(Cur.Text))
                    Case Else : sb.Append(Cur.Text)
                End Select
                sb.Append(" "c)
                P += 1
            End While
            Return New RawStmt With {.Sql = sb.ToString()}
        End If
    End Function

    Private Function ParseTypeName() As String
        Dim s = Name()
        If Cur.IsOp("(") Then
            P += 1
            Dim args As New List(Of String)
            Do
                args.Add(Cur.Text) : P += 1
            Loop While AcceptOp(",")
            ExpectOp(")")
            s &= "(" & String.Join(",", args) & ")"
        End If
        Return s
    End Function

    Public Function ParseQuery() As QueryExpr
        Dim q As New QueryExpr
        q.Cores.Add(ParseCore())
        While Kw("union", "except", "intersect")
            Dim op = Cur.Text.ToUpperInvariant() : P += 1
            If AcceptKw("all") Then op &= " ALL"
            q.Ops.Add(op)
            q.Cores.Add(ParseCore())
        End While
        ' a trailing ORDER BY of a compound belongs to the whole compound
        If q.Cores.Count > 1 Then
            Dim last = q.Cores(q.Cores.Count - 1)
            If last.Top Is Nothing AndAlso last.OrderBy.Count > 0 Then
                q.OrderBy = last.OrderBy
                last.OrderBy = New List(Of OrderItem)
            End If
        End If
        Return q
    End Function

    Private Function ParseCore() As SelectCore
        If AcceptOp("(") Then
            ' a parenthesised query standing as a compound member
            Dim inner = ParseQuery()
            ExpectOp(")")
            Dim wrap As New SelectCore
            wrap.Items.Add(New SelItem With {.E = New StarExpr})
            wrap.From.Add(New DerivedTable With {.Q = inner})
            Return wrap
        End If
        ExpectKw("select")
        Dim c As New SelectCore
        If AcceptKw("distinct") Then c.Distinct = True
        AcceptKw("all")
        If AcceptKw("top") Then
            If AcceptOp("(") Then
                c.Top = ParseExpr() : ExpectOp(")")
            Else
                c.Top = ParsePrimary()
            End If
            If AcceptKw("percent") Then c.TopPercent = True
        End If
        Do
            c.Items.Add(ParseSelItem())
        Loop While AcceptOp(",")
        If AcceptKw("into") Then c.Into = ObjName()
        If AcceptKw("from") Then c.From = ParseFromList()
        If AcceptKw("where") Then c.Where = ParseExpr()
        If Kw("group") Then
            P += 1 : ExpectKw("by")
            Do
                c.GroupBy.Add(ParseExpr())
            Loop While AcceptOp(",")
            If Kw("with") AndAlso Peek(1).IsKw("rollup") Then P += 2 : c.Rollup = True
        End If
        If AcceptKw("having") Then c.Having = ParseExpr()
        If Kw("order") Then
            P += 1 : ExpectKw("by")
            Do
                Dim oi As New OrderItem With {.E = ParseExpr()}
                If AcceptKw("desc") Then
                    oi.Desc = True
                Else
                    AcceptKw("asc")
                End If
                c.OrderBy.Add(oi)
            Loop While AcceptOp(",")
        End If
        Return c
    End Function

    Private Function ParseSelItem() As SelItem
        Dim it As New SelItem
        If Cur.IsOp("*") Then
            P += 1 : it.E = New StarExpr : Return it
        End If
        If IsName(Cur) AndAlso Peek(1).IsOp(".") AndAlso Peek(2).IsOp("*") Then
            it.E = New StarExpr With {.Qualifier = Cur.Text} : P += 3 : Return it
        End If
        If Cur.Kind = TokKind.Var AndAlso Peek(1).IsOp("=") Then
            it.AssignVar = Cur.Text : P += 2
        End If
        it.E = ParseExpr()
        If AcceptKw("as") Then
            it.Alias = If(Cur.Kind = TokKind.Str, Cur.Text, Nothing)
            If it.Alias IsNot Nothing Then P += 1 Else it.Alias = Name()
        ElseIf IsName(Cur) OrElse Cur.Kind = TokKind.Str Then
            it.Alias = Cur.Text : P += 1
        End If
        Return it
    End Function

    Private Function ParseFromList() As List(Of TableRef)
        Dim r As New List(Of TableRef)
        Do
            r.Add(ParseJoinTree())
        Loop While AcceptOp(",")
        Return r
    End Function

    Private Function ParseJoinTree() As TableRef
        Dim left = ParseTablePrimary()
        Do
            Dim kind As String = Nothing
            If Kw("join") Then
                kind = "JOIN" : P += 1
            ElseIf Kw("inner") Then
                P += 1 : ExpectKw("join") : kind = "JOIN"
            ElseIf Kw("left", "right", "full") Then
                kind = Cur.Text.ToUpperInvariant() & " JOIN" : P += 1
                AcceptKw("outer") : ExpectKw("join")
            ElseIf Kw("cross") Then
                P += 1 : ExpectKw("join") : kind = "CROSS JOIN"
            End If
            If kind Is Nothing Then Return left
            Dim j As New JoinTable With {.Left = left, .Kind = kind, .Right = ParseTablePrimary()}
            If kind <> "CROSS JOIN" Then ExpectKw("on") : j.On = ParseExpr()
            left = j
        Loop
    End Function

    Private Function ParseTablePrimary() As TableRef
        If AcceptOp("(") Then
            If Kw("select") Then
                Dim d As New DerivedTable With {.Q = ParseQuery()}
                ExpectOp(")")
                AcceptKw("as")
                If IsName(Cur) Then d.Alias = Name()
                Return d
            End If
            Dim inner = ParseJoinTree()
            ExpectOp(")")
            Return New ParenTable With {.Inner = inner}
        End If
        Dim nt As New NamedTable With {.Name = ObjName()}
        AcceptKw("as")
        If IsName(Cur) Then nt.Alias = Name()
        If Kw("with") AndAlso Peek(1).IsOp("(") Then
            ' table hints such as WITH (NOLOCK)
            P += 1
            ' Table hints are skipped and have no effect here, unlike SQL Server, where hints such
            ' as NOLOCK change how the table is locked.
            While Not Cur.IsOp(")") : P += 1 : End While
            P += 1
        End If
        Return nt
    End Function

    Public Function ParseExpr() As Expr
        Dim l = ParseAnd()
        While AcceptKw("or")
            l = New BinExpr With {.Op = "OR", .L = l, .R = ParseAnd()}
        End While
        Return l
    End Function
    Private Function ParseAnd() As Expr
        Dim l = ParseNot()
        While AcceptKw("and")
            l = New BinExpr With {.Op = "AND", .L = l, .R = ParseNot()}
        End While
        Return l
    End Function
    Private Function ParseNot() As Expr
        If AcceptKw("not") Then Return New UnExpr With {.Op = "NOT ", .E = ParseNot()}
        Return ParseCompare()
    End Function
    Private Function ParseCompare() As Expr
        Dim l = ParseAdd()
        Do
            If Cur.Kind = TokKind.Op AndAlso (Cur.Text = "=" OrElse Cur.Text = "<>" OrElse Cur.Text = "!=" OrElse Cur.Text = "<" OrElse Cur.Text = ">" OrElse Cur.Text = "<=" OrElse Cur.Text = ">=" OrElse Cur.Text = "!<" OrElse Cur.Text = "!>") Then
                Dim op = Cur.Text : P += 1
                If op = "!=" Then op = "<>"
                If op = "!<" Then op = ">="
                If op = "!>" Then op = "<="
                l = New BinExpr With {.Op = op, .L = l, .R = ParseAdd()}
            ElseIf Kw("is") Then
                P += 1
                Dim neg = AcceptKw("not")
                ExpectKw("null")
                l = New IsNullExpr With {.E = l, .Negate = neg}
            ElseIf Kw("not") AndAlso Peek(1).IsKw("in", "like", "between") Then
                P += 1
                l = ParsePostfix(l, True)
            ElseIf Kw("in", "like", "between") Then
                l = ParsePostfix(l, False)
            Else
                Return l
            End If
        Loop
    End Function
    Private Function ParsePostfix(l As Expr, neg As Boolean) As Expr
        If AcceptKw("in") Then
            ExpectOp("(")
            Dim ie As New InExpr With {.E = l, .Negate = neg}
            If Kw("select") Then
                ie.Q = ParseQuery()
            Else
                ie.List = New List(Of Expr)
                Do
                    ie.List.Add(ParseExpr())
                Loop While AcceptOp(",")
            End If
            ExpectOp(")")
            Return ie
        ElseIf AcceptKw("like") Then
            ' LIKE reaches SQLite unchanged, and there only % and _ are wildcards. A SQL Server
            ' bracket pattern such as '[a-c]%' therefore matches the brackets literally.
            Return New BinExpr With {.Op = If(neg, "NOT LIKE", "LIKE"), .L = l, .R = ParseAdd()}
        Else
            ExpectKw("between")
            Dim b As New BetweenExpr With {.E = l, .Negate = neg, .Lo = ParseAdd()}
            ExpectKw("and")
            b.Hi = ParseAdd()
            Return b
        End If
    End Function
    Private Function ParseAdd() As Expr
        Dim l = ParseMul()
        While Cur.Kind = TokKind.Op AndAlso (Cur.Text = "+" OrElse Cur.Text = "-" OrElse Cur.Text = "&" OrElse Cur.Text = "|")
            Dim op = Cur.Text : P += 1
            l = New BinExpr With {.Op = op, .L = l, .R = ParseMul()}
        End While
        Return l
    End Function
    Private Function ParseMul() As Expr
        Dim l = ParseUnary()
        While Cur.Kind = TokKind.Op AndAlso (Cur.Text = "*" OrElse Cur.Text = "/" OrElse Cur.Text = "%")
            Dim op = Cur.Text : P += 1
            l = New BinExpr With {.Op = op, .L = l, .R = ParseUnary()}
        End While
        Return l
    End Function
    Private Function ParseUnary() As Expr
        If Cur.IsOp("-") OrElse Cur.IsOp("+") OrElse Cur.IsOp("~") Then
            Dim op = Cur.Text : P += 1
            Return New UnExpr With {.Op = op, .E = ParseUnary()}
        End If
        Return ParsePrimary()
    End Function

    Private Function ParsePrimary() As Expr
        Dim t = Cur
        Select Case t.Kind
            Case TokKind.Num
                P += 1 : Return New LitExpr With {.Sql = t.Text}
            Case TokKind.Str
                P += 1 : Return New LitExpr With {.Sql = Lit(t.Text), .IsString = True}
            Case TokKind.Var
                P += 1 : Return New VarExpr With {.Name = t.Text}
            Case TokKind.Op
                If t.Text = "(" Then
                    P += 1
                    If Kw("select") Then
                        Dim s As New SubExpr With {.Q = ParseQuery()}
                        ExpectOp(")")
                        Return s
                    End If
                    Dim e = ParseExpr()
                    ExpectOp(")")
                    Return New ParenExpr With {.E = e}
                End If
                Throw New TSqlException("Incorrect syntax near '" & t.Text & "'.")
            Case TokKind.EOF
                Throw New TSqlException("Incorrect syntax near the end of the batch.")
        End Select
        If t.IsKw("null") Then P += 1 : Return New LitExpr With {.Sql = "NULL"}
        If t.IsKw("case") Then
            P += 1
            Dim c As New CaseExpr
            If Not Kw("when") Then c.Operand = ParseExpr()
            While AcceptKw("when")
                Dim w = ParseExpr()
                ExpectKw("then")
                c.Whens.Add({w, ParseExpr()})
            End While
            If AcceptKw("else") Then c.ElseE = ParseExpr()
            ExpectKw("end")
            Return c
        End If
        If t.IsKw("exists") Then
            P += 1 : ExpectOp("(")
            Dim s As New SubExpr With {.Q = ParseQuery(), .Exists = True}
            ExpectOp(")")
            Return s
        End If
        If (t.Kind = TokKind.Ident OrElse t.Kind = TokKind.QIdent) AndAlso Peek(1).IsOp("(") Then
            Dim f As New FuncExpr With {.Name = t.Text.ToUpperInvariant()}
            P += 2
            If f.Name = "CONVERT" Then
                f.TypeArg = ParseTypeName()
                ExpectOp(",")
                f.Args.Add(ParseExpr())
                ' A CONVERT style argument is parsed and discarded, so a style that picks a date
                ' or number format in SQL Server changes nothing here.
                If AcceptOp(",") Then ParseExpr()
                ExpectOp(")")
                Return f
            End If
            If f.Name = "CAST" Then
                f.Args.Add(ParseExpr())
                ExpectKw("as")
                f.TypeArg = ParseTypeName()
                ExpectOp(")")
                Return f
            End If
            If f.Name = "IDENTITY" Then
                ' The IDENTITY arguments (type, seed, increment) are skipped token by token up to
                ' the closing parenthesis, so none of them affects the numbering.
                While Not Cur.IsOp(")") : P += 1 : End While
                P += 1
                Return f
            End If
            If AcceptOp(")") Then Return f
            If AcceptOp("*") Then
                f.StarArg = True : ExpectOp(")") : Return f
            End If
            If AcceptKw("distinct") Then f.Distinct = True
            Do
                f.Args.Add(ParseExpr())
            Loop While AcceptOp(",")
            ExpectOp(")")
            Return f
        End If
        If t.Kind = TokKind.QIdent OrElse t.Kind = TokKind.Ident Then
            Dim c As New ColExpr
            c.Parts.Add(Name())
            While Cur.IsOp(".") AndAlso (Peek(1).Kind = TokKind.Ident OrElse Peek(1).Kind = TokKind.QIdent)
                P += 1 : c.Parts.Add(Name())
            End While
            Return c
        End If
        Throw New TSqlException("Incorrect syntax near '" & t.Text & "'.")
    End Function

    Public Shared Function Q(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function
    Public Shared Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function
End Class

Public Class TSqlException
    Inherits Exception
    Public Sub New(msg As String)
        MyBase.New(msg)
    End Sub
End Class
