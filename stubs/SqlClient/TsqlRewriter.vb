' Stand-in for SQL Server's T-SQL dialect (part of the SqlClient stand-in, written from its callers in src/):
' rewrites the T-SQL text the server code sends into PostgreSQL 15 SQL. Table and column names are lowercase
' in PostgreSQL, character columns are citext (case-insensitive like SQL Server's default collation), and the
' compat schema "tsql" (PgCompat.vb) supplies T-SQL functions, operators and catalog views.
Imports System.Collections.Generic
Imports System.Text

Namespace Global.System.Data.SqlClient

    Friend Enum TokKind
        Word
        QIdent
        Str
        Num
        Var
        Temp
        Op
        LParen
        RParen
        Comma
        Semi
        Dot
    End Enum

    Friend Class Tok
        Public Kind As TokKind
        Public Text As String   ' text written out
        Public Name As String   ' identifier as spelled (words, [..], "..")
        Public Sp As Boolean    ' whitespace before it

        Public Sub New(kind As TokKind, text As String, Optional sp As Boolean = True, Optional name As String = Nothing)
            Me.Kind = kind : Me.Text = text : Me.Sp = sp : Me.Name = If(name, text)
        End Sub

        Public ReadOnly Property Up As String
            Get
                Return If(Kind = TokKind.Word, Text.ToUpperInvariant(), "")
            End Get
        End Property

        Public Function Iz(ParamArray words As String()) As Boolean
            Return Kind = TokKind.Word AndAlso Array.IndexOf(words, Up) >= 0
        End Function

        Public ReadOnly Property IsIdent As Boolean
            Get
                Return Kind = TokKind.Word OrElse Kind = TokKind.QIdent
            End Get
        End Property

        Public Function Copy() As Tok
            Return New Tok(Kind, Text, Sp, Name)
        End Function
    End Class

    ''' <summary>How to rebuild the XML of a FOR XML AUTO query from its rows.</summary>
    Friend Class ForXmlInfo
        Public Elements As Boolean
        Public Levels As New List(Of String)
        Public ColumnLevel As New List(Of Integer)
        Public ColumnName As New List(Of String)
    End Class

    Friend Class RewriteResult
        Public Sql As String
        Public ForXml As ForXmlInfo
        ' a single plain SELECT from tables, which may take FOR UPDATE
        Public Lockable As Boolean
    End Class

    Friend Module TsqlRewriter
        Private ReadOnly cache As New Dictionary(Of String, RewriteResult)
        ' words PostgreSQL reserves but T-SQL does not: as names they must be quoted
        Private ReadOnly pgOnlyReserved As String() = {"LIMIT", "OFFSET", "WINDOW", "ARRAY", "DO", "ONLY", "BOTH", "LEADING", "TRAILING",
            "ANALYSE", "ANALYZE", "VERBOSE", "SIMILAR", "RETURNING", "PLACING", "SYMMETRIC", "ASYMMETRIC", "VARIADIC", "LATERAL",
            "ILIKE", "NOTNULL", "FREEZE", "CONCURRENTLY", "OVERLAPS", "FILTER"}
        Private ReadOnly startWords As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "DROP", "CREATE", "ALTER", "EXEC", "EXECUTE",
            "DECLARE", "IF", "TRUNCATE"}
        Private ReadOnly objectWords As String() = {"TABLE", "VIEW", "INDEX", "UNIQUE", "CLUSTERED", "NONCLUSTERED", "FUNCTION",
            "PROCEDURE", "PROC", "TRIGGER", "SCHEMA", "SEQUENCE", "DATABASE"}

        Public Function Rewrite(tsql As String) As RewriteResult
            SyncLock cache
                Dim hit As RewriteResult = Nothing
                If cache.TryGetValue(tsql, hit) Then Return hit
            End SyncLock
            Dim r As New RewriteResult
            Dim stmts As List(Of List(Of Tok)) = Split(Tokenize(tsql))
            stmts = InlineVariables(stmts)
            Dim parts As New List(Of String)
            For k As Integer = 0 To stmts.Count - 1
                Dim s As List(Of Tok) = stmts(k)
                If k = stmts.Count - 1 Then r.ForXml = StripForXml(s)
                If stmts.Count = 1 Then r.Lockable = IsLockable(s)
                parts.Add(Render(Statement(s)))
            Next
            r.Sql = String.Join(";" & vbLf, parts)
            SyncLock cache
                If cache.Count > 5000 Then cache.Clear()
                cache(tsql) = r
            End SyncLock
            Return r
        End Function

#Region "tokens"
        Friend Function Tokenize(s As String) As List(Of Tok)
            Dim toks As New List(Of Tok)
            Dim i As Integer = 0, n As Integer = s.Length, sp As Boolean = False
            While i < n
                Dim c As Char = s(i)
                Dim nx As Char = If(i + 1 < n, s(i + 1), ChrW(0))
                Dim st As Integer = i
                If Char.IsWhiteSpace(c) Then
                    sp = True : i += 1 : Continue While
                ElseIf c = "-"c AndAlso nx = "-"c Then
                    While i < n AndAlso s(i) <> ChrW(10) : i += 1 : End While
                    sp = True : Continue While
                ElseIf c = "/"c AndAlso nx = "*"c Then
                    Dim e As Integer = s.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(e < 0, n, e + 2) : sp = True : Continue While
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                    If c <> "'"c Then i += 1
                    Dim j As Integer = i + 1
                    While j < n
                        If s(j) = "'"c Then
                            If j + 1 < n AndAlso s(j + 1) = "'"c Then j += 2 : Continue While
                            Exit While
                        End If
                        j += 1
                    End While
                    ' An unclosed string literal runs to the end of the text as one token, where
                    ' SQL Server rejects the batch with an unclosed quotation mark error.
                    toks.Add(New Tok(TokKind.Str, s.Substring(i, Math.Min(j + 1, n) - i), sp))
                    i = j + 1
                ElseIf c = "["c OrElse c = """"c Then
                    Dim close As Char = If(c = "["c, "]"c, """"c)
                    Dim b As New StringBuilder
                    Dim j As Integer = i + 1
                    While j < n
                        If s(j) = close Then
                            If j + 1 < n AndAlso s(j + 1) = close Then b.Append(close) : j += 2 : Continue While
                            Exit While
                        End If
                        b.Append(s(j)) : j += 1
                    End While
                    toks.Add(QIdent(b.ToString(), sp))
                    i = j + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                    While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                    If i < n AndAlso (s(i) = "e"c OrElse s(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(s(i + 1)) OrElse ((s(i + 1) = "+"c OrElse s(i + 1) = "-"c) AndAlso i + 2 < n AndAlso Char.IsDigit(s(i + 2)))) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(s(i)) : i += 1 : End While
                    End If
                    toks.Add(New Tok(TokKind.Num, s.Substring(st, i - st), sp))
                ElseIf c = "@"c OrElse c = "#"c OrElse IsIdentChar(c) Then
                    i += 1
                    While i < n AndAlso (IsIdentChar(s(i)) OrElse Char.IsDigit(s(i)) OrElse s(i) = "@"c OrElse s(i) = "#"c OrElse s(i) = "$"c) : i += 1 : End While
                    Dim w As String = s.Substring(st, i - st)
                    If c = "@"c Then
                        toks.Add(New Tok(TokKind.Var, w, sp))
                    ElseIf c = "#"c Then
                        toks.Add(New Tok(TokKind.Temp, """" & w.ToLowerInvariant() & """", sp, w))
                    Else
                        toks.Add(New Tok(TokKind.Word, w, sp))
                    End If
                Else
                    Dim two As String = If(i + 1 < n, s.Substring(i, 2), "")
                    If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" Then
                        toks.Add(New Tok(TokKind.Op, two, sp)) : i += 2
                    ElseIf two = "!<" OrElse two = "!>" Then
                        toks.Add(New Tok(TokKind.Op, If(two = "!<", ">=", "<="), sp)) : i += 2
                    Else
                        Dim k As TokKind = TokKind.Op
                        Select Case c
                            Case "("c : k = TokKind.LParen
                            Case ")"c : k = TokKind.RParen
                            Case ","c : k = TokKind.Comma
                            Case ";"c : k = TokKind.Semi
                            Case "."c : k = TokKind.Dot
                        End Select
                        toks.Add(New Tok(k, c.ToString(), sp)) : i += 1
                    End If
                End If
                sp = False
            End While
            Return TokenRules(toks)
        End Function

        Private Function IsIdentChar(c As Char) As Boolean
            Return Char.IsLetter(c) OrElse c = "_"c
        End Function

        Friend Function QIdent(name As String, Optional sp As Boolean = True) As Tok
            Return New Tok(TokKind.QIdent, """" & name.ToLowerInvariant().Replace("""", """""") & """", sp, name)
        End Function

        Friend Function W(text As String) As Tok
            Return New Tok(TokKind.Word, text)
        End Function

        ' token rules: isnull -> coalesce, "++" -> "+", dbo. prefix, WITH (UPDLOCK), INFORMATION_SCHEMA.TABLES, PostgreSQL-only reserved words
        Private Function TokenRules(t As List(Of Tok)) As List(Of Tok)
            Dim o As New List(Of Tok)
            For i As Integer = 0 To t.Count - 1
                Dim k As Tok = t(i)
                Dim nx As Tok = If(i + 1 < t.Count, t(i + 1), Nothing)
                Dim pv As Tok = If(o.Count > 0, o(o.Count - 1), Nothing)
                If k.Iz("ISNULL") AndAlso nx IsNot Nothing AndAlso nx.Kind = TokKind.LParen Then
                    ' The result type can differ: T-SQL's ISNULL takes the type of its first
                    ' argument and may truncate the second to it, while coalesce takes a type
                    ' common to all its arguments.
                    k.Text = "coalesce"
                ElseIf k.Kind = TokKind.Op AndAlso k.Text = "+" AndAlso pv IsNot Nothing AndAlso pv.Kind = TokKind.Op AndAlso pv.Text = "+" Then
                    Continue For
                ElseIf k.IsIdent AndAlso k.Name.ToUpperInvariant() = "DBO" AndAlso nx IsNot Nothing AndAlso nx.Kind = TokKind.Dot AndAlso i + 2 < t.Count AndAlso (pv Is Nothing OrElse pv.Kind <> TokKind.Dot) Then
                    t(i + 2).Sp = k.Sp
                    i += 1
                    Continue For
                ElseIf k.Iz("INFORMATION_SCHEMA") AndAlso nx IsNot Nothing AndAlso nx.Kind = TokKind.Dot AndAlso i + 2 < t.Count AndAlso t(i + 2).Iz("TABLES") Then
                    o.Add(New Tok(TokKind.Word, "tsql.information_schema_tables", k.Sp))
                    i += 2
                    Continue For
                ElseIf k.Iz("WITH") AndAlso nx IsNot Nothing AndAlso nx.Kind = TokKind.LParen AndAlso i + 3 < t.Count AndAlso t(i + 2).Iz("UPDLOCK") AndAlso t(i + 3).Kind = TokKind.RParen Then
                    ' table hint: a Serializable transaction's plain SELECT already takes FOR UPDATE
                    i += 3
                    ' The hint is dropped outright, so the lock it asks for is taken only when the
                    ' transaction is Serializable and the statement counts as lockable; SQL Server
                    ' honours UPDLOCK in any transaction.
                    Continue For
                ElseIf k.Kind = TokKind.Word AndAlso Array.IndexOf(pgOnlyReserved, k.Up) >= 0 Then
                    k = QIdent(k.Text, k.Sp)
                End If
                o.Add(k)
            Next
            Return o
        End Function

        Friend Function Render(t As List(Of Tok)) As String
            Dim b As New StringBuilder
            For Each k As Tok In t
                If b.Length > 0 AndAlso k.Text.Length > 0 AndAlso (k.Sp OrElse (IsWordChar(b(b.Length - 1)) AndAlso IsWordChar(k.Text(0)))) Then b.Append(" "c)
                b.Append(k.Text)
            Next
            Return b.ToString()
        End Function

        Private Function IsWordChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c
        End Function

        ' index of the ")" matching the "(" at i (or the last index)
        Friend Function Match(t As List(Of Tok), i As Integer) As Integer
            Dim d As Integer = 0
            For j As Integer = i To t.Count - 1
                If t(j).Kind = TokKind.LParen Then d += 1
                If t(j).Kind = TokKind.RParen Then d -= 1 : If d = 0 Then Return j
            Next
            Return t.Count - 1
        End Function

        Private Function Part(t As List(Of Tok), a As Integer, b As Integer) As List(Of Tok)
            If b < a Then Return New List(Of Tok)
            Return t.GetRange(a, b - a + 1)
        End Function

        ' splits t(a..b) on commas at depth 0
        Private Function SplitCommas(t As List(Of Tok), a As Integer, b As Integer) As List(Of List(Of Tok))
            Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok), d As Integer = 0
            For j As Integer = a To b
                Dim k As Tok = t(j)
                If k.Kind = TokKind.LParen Then d += 1
                If k.Kind = TokKind.RParen Then d -= 1
                If k.Kind = TokKind.Comma AndAlso d = 0 Then
                    res.Add(cur) : cur = New List(Of Tok)
                Else
                    cur.Add(k)
                End If
            Next
            res.Add(cur)
            Return res
        End Function

        Private Function IndexOfWord(t As List(Of Tok), word As String, Optional from As Integer = 0) As Integer
            Dim d As Integer = 0
            For j As Integer = from To t.Count - 1
                If t(j).Kind = TokKind.LParen Then d += 1
                If t(j).Kind = TokKind.RParen Then d -= 1
                If d = 0 AndAlso t(j).Iz(word) Then Return j
            Next
            Return -1
        End Function
#End Region

#Region "statements"
        ' splits a batch into statements: at ";" and where a statement keyword starts a new statement
        Friend Function Split(t As List(Of Tok)) As List(Of List(Of Tok))
            Dim res As New List(Of List(Of Tok))
            Dim cur As New List(Of Tok)
            Dim head As String = "", ifBody As Boolean = False, sawQuery As Boolean = False, d As Integer = 0
            For i As Integer = 0 To t.Count - 1
                Dim k As Tok = t(i)
                Dim nx As Tok = If(i + 1 < t.Count, t(i + 1), Nothing)
                If k.Kind = TokKind.LParen Then d += 1
                If k.Kind = TokKind.RParen Then d -= 1
                If d = 0 AndAlso head <> "ROUTINE" Then
                    If k.Kind = TokKind.Semi Then
                        If cur.Count > 0 Then res.Add(cur)
                        cur = New List(Of Tok) : head = ""
                        Continue For
                    End If
                    ' Only the first statement after an IF condition becomes its body; a BEGIN ...
                    ' END block is not kept as a unit, so a second statement inside it is split
                    ' off and runs unconditionally, unlike T-SQL.
                    If k.Kind = TokKind.Word AndAlso Array.IndexOf(startWords, k.Up) >= 0 AndAlso StartsStatement(k, nx, cur, head, sawQuery) Then
                        If head = "IF" AndAlso Not ifBody Then
                            ifBody = True
                            head = k.Up
                        ElseIf cur.Count > 0 Then
                            res.Add(cur) : cur = New List(Of Tok) : head = ""
                        End If
                        If head = "" Then
                            head = k.Up : ifBody = False : sawQuery = False
                            If k.Up = "CREATE" AndAlso nx IsNot Nothing AndAlso nx.Iz("VIEW") Then head = "VIEW"
                            If k.Up = "CREATE" AndAlso nx IsNot Nothing AndAlso nx.Iz("FUNCTION", "PROCEDURE", "PROC", "TRIGGER") Then head = "ROUTINE"
                        End If
                    ElseIf head = "INSERT" AndAlso k.Iz("SELECT", "VALUES") Then
                        sawQuery = True
                    End If
                End If
                cur.Add(k)
            Next
            If cur.Count > 0 Then res.Add(cur)
            Return res
        End Function

        Private Function StartsStatement(k As Tok, nx As Tok, cur As List(Of Tok), head As String, sawQuery As Boolean) As Boolean
            Dim pv As Tok = If(cur.Count > 0, cur(cur.Count - 1), Nothing)
            If pv IsNot Nothing AndAlso pv.Iz("ON", "UNION", "ALL", "EXCEPT", "INTERSECT") Then Return False
            Select Case k.Up
                Case "CREATE", "ALTER", "DROP"
                    Return nx IsNot Nothing AndAlso nx.Kind = TokKind.Word AndAlso Array.IndexOf(objectWords, nx.Up) >= 0
                Case "SELECT"
                    If head = "VIEW" Then Return False
                    If head = "INSERT" AndAlso Not sawQuery Then Return False
            End Select
            Return True
        End Function

        ' DECLARE @v type; SELECT @v=<x> FROM <y>; ... @v ...  ->  ... (SELECT <x> FROM <y>) ...
        Private Function InlineVariables(stmts As List(Of List(Of Tok))) As List(Of List(Of Tok))
            Dim vars As New Dictionary(Of String, List(Of Tok))(StringComparer.OrdinalIgnoreCase)
            Dim res As New List(Of List(Of Tok))
            For Each s As List(Of Tok) In stmts
                ' A DECLARE is skipped whole, initial value included (DECLARE @n int = 5), and SET
                ' @v = ... is not inlined but passes through as written, so such a variable stays
                ' a bare @v reference in the output.
                If s(0).Iz("DECLARE") AndAlso s.Count > 1 AndAlso s(1).Kind = TokKind.Var Then Continue For
                If s(0).Iz("SELECT") AndAlso s.Count > 3 AndAlso s(1).Kind = TokKind.Var AndAlso s(2).Text = "=" Then
                    Dim q As New List(Of Tok) From {New Tok(TokKind.LParen, "("), W("SELECT")}
                    q.AddRange(Substitute(Part(s, 3, s.Count - 1), vars))
                    q.Add(New Tok(TokKind.RParen, ")", False))
                    ' The SELECT is inlined as a scalar subquery at every later use, so it runs at
                    ' each use rather than once, sees changes made by statements in between, and
                    ' fails in PostgreSQL when it returns more than one row, where T-SQL keeps the
                    ' value from the last row.
                    vars(s(1).Text) = q
                    Continue For
                End If
                res.Add(Substitute(s, vars))
            Next
            Return res
        End Function

        Private Function Substitute(s As List(Of Tok), vars As Dictionary(Of String, List(Of Tok))) As List(Of Tok)
            If vars.Count = 0 Then Return s
            Dim o As New List(Of Tok)
            For Each k As Tok In s
                If k.Kind = TokKind.Var AndAlso vars.ContainsKey(k.Text) Then
                    For Each q As Tok In vars(k.Text) : o.Add(q.Copy()) : Next
                Else
                    o.Add(k)
                End If
            Next
            Return o
        End Function

        Private Function Statement(s As List(Of Tok)) As List(Of Tok)
            If s.Count < 2 Then Return Expr(s)
            Dim nx As Tok = s(1)
            Select Case s(0).Up
                Case "IF" : Return IfStatement(s)
                Case "EXEC", "EXECUTE" : Return Expr(ExecStatement(s))
                Case "CREATE"
                    If nx.Iz("FUNCTION") Then Return CreateFunction(s)
                    If nx.Iz("TABLE", "VIEW") Then DropOwner(s)
                    If nx.Iz("TABLE") Then CreateTable(s)
                    If nx.Iz("UNIQUE", "INDEX", "CLUSTERED", "NONCLUSTERED") Then CreateIndex(s)
                Case "ALTER"
                    If nx.Iz("TABLE") Then s = AlterTable(s)
                Case "DROP"
                    ' DROP INDEX [T].ix / DROP INDEX ix ON [T]  ->  DROP INDEX ix
                    If nx.Iz("INDEX") AndAlso s.Count >= 5 AndAlso s(3).Kind = TokKind.Dot Then s.RemoveRange(2, 2)
                    If nx.Iz("INDEX") AndAlso s.Count >= 5 AndAlso s(3).Iz("ON") Then s.RemoveRange(3, s.Count - 3)
            End Select
            Return Expr(s)
        End Function

        ' IF <cond> <statement>  ->  DO block
        Private Function IfStatement(s As List(Of Tok)) As List(Of Tok)
            Dim d As Integer = 0, b As Integer = s.Count
            For j As Integer = 1 To s.Count - 1
                If s(j).Kind = TokKind.LParen Then d += 1
                If s(j).Kind = TokKind.RParen Then d -= 1
                If d = 0 AndAlso s(j).Kind = TokKind.Word AndAlso Array.IndexOf(startWords, s(j).Up) >= 0 Then b = j : Exit For
            Next
            ' A DO block returns no rows, so IF ... SELECT gives no result set here, where SQL
            ' Server returns the SELECT's rows when the condition holds.
            Dim o As New List(Of Tok) From {W("DO $tsql$ BEGIN IF")}
            o.AddRange(Expr(Part(s, 1, b - 1)))
            o.Add(W("THEN"))
            o.AddRange(Statement(Part(s, b, s.Count - 1)))
            o.Add(W("; END IF; END $tsql$"))
            Return o
        End Function

        ' EXEC[UTE] sp_rename 'a', 'b'[, 'COLUMN']  ->  CALL tsql.sp_rename(...); EXEC p args -> CALL p(args)
        Private Function ExecStatement(s As List(Of Tok)) As List(Of Tok)
            Dim o As New List(Of Tok) From {W("CALL")}
            Dim name As Tok = s(1)
            o.Add(If(name.Name.ToLowerInvariant() = "sp_rename", W("tsql.sp_rename"), name))
            o.Add(New Tok(TokKind.LParen, "(", False))
            o.AddRange(Part(s, 2, s.Count - 1))
            o.Add(New Tok(TokKind.RParen, ")", False))
            Return o
        End Function

        Private Sub DropOwner(s As List(Of Tok))
            If s.Count > 4 AndAlso s(2).IsIdent AndAlso s(3).Kind = TokKind.Dot AndAlso s(4).IsIdent Then s(4).Sp = True : s.RemoveRange(2, 2)
        End Sub

        ' T-SQL column type at t(i) (with its "(n)") -> PostgreSQL type; returns the index after it
        Private Function MapType(t As List(Of Tok), i As Integer) As Integer
            If i >= t.Count OrElse t(i).Kind <> TokKind.Word Then Return i
            Dim e As Integer = i
            If i + 1 < t.Count AndAlso t(i + 1).Kind = TokKind.LParen Then e = Match(t, i + 1)
            Dim pg As String = Nothing
            ' Character, GUID and XML types all become citext, so declared lengths are not
            ' enforced, GUID and XML content is not checked, and trailing spaces count in
            ' comparisons, which SQL Server's = ignores; DATETIME keeps microseconds instead of
            ' SQL Server's steps of about 3 ms; TINYINT and BIT become smallint, which also
            ' accepts negatives and values other than 0 and 1.
            Select Case t(i).Up
                Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT", "UNIQUEIDENTIFIER", "SYSNAME", "XML" : pg = "citext"
                Case "DATETIME", "SMALLDATETIME", "DATETIME2", "DATE" : pg = If(t(i).Up = "DATE", "date", "timestamp")
                Case "FLOAT", "REAL" : pg = "double precision"
                Case "INT", "INTEGER" : pg = "integer"
                Case "TINYINT", "BIT" : pg = "smallint"
                Case "IMAGE", "VARBINARY", "BINARY" : pg = "bytea"
                Case "MONEY" : pg = "numeric(19,4)"
            End Select
            If pg Is Nothing Then Return e + 1
            Dim sp As Boolean = t(i).Sp
            t.RemoveRange(i, e - i + 1)
            t.Insert(i, New Tok(TokKind.Word, pg, sp))
            Return i + 1
        End Function

        ' CREATE TABLE t (col type ..., CONSTRAINT ...)
        Private Sub CreateTable(s As List(Of Tok))
            Dim p As Integer = s.FindIndex(Function(k) k.Kind = TokKind.LParen)
            If p < 0 Then Return
            Dim i As Integer = p + 1
            While i < s.Count AndAlso s(i).Kind <> TokKind.RParen
                If s(i).Iz("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                    i = ConstraintClause(s, i)
                Else
                    i = MapType(s, i + 1)
                End If
                ' to the next element
                While i < s.Count AndAlso s(i).Kind <> TokKind.Comma AndAlso s(i).Kind <> TokKind.RParen
                    If s(i).Kind = TokKind.LParen Then i = Match(s, i)
                    If s(i).Iz("CLUSTERED", "NONCLUSTERED") Then s.RemoveAt(i) : Continue While
                    i += 1
                End While
                If i < s.Count AndAlso s(i).Kind = TokKind.Comma Then i += 1
            End While
        End Sub

        ' [CONSTRAINT name] UNIQUE/PRIMARY KEY [CLUSTERED] (...) -> UNIQUE NULLS NOT DISTINCT (...)
        Private Function ConstraintClause(s As List(Of Tok), i As Integer) As Integer
            If s(i).Iz("CONSTRAINT") Then i += 2
            If i < s.Count AndAlso s(i).Iz("UNIQUE") Then s.Insert(i + 1, W("NULLS NOT DISTINCT")) : i += 1
            Return i + 1
        End Function

        ' CREATE [UNIQUE] [NON]CLUSTERED INDEX ix ON t (cols)
        Private Sub CreateIndex(s As List(Of Tok))
            s.RemoveAll(Function(k) k.Iz("CLUSTERED", "NONCLUSTERED"))
            If s(1).Iz("UNIQUE") Then
                Dim p As Integer = s.FindIndex(Function(k) k.Kind = TokKind.LParen)
                If p > 0 Then s.Insert(Match(s, p) + 1, W("NULLS NOT DISTINCT"))
            End If
        End Sub

        Private Function AlterTable(s As List(Of Tok)) As List(Of Tok)
            Dim a As Integer = 3 ' after ALTER TABLE name
            If s.Count > 5 AndAlso s(3).Kind = TokKind.Dot Then a = 5
            If a >= s.Count Then Return s
            Dim head As List(Of Tok) = Part(s, 0, a - 1)
            Dim act As Tok = s(a)
            Dim o As New List(Of Tok)(head)
            If act.Iz("ADD") AndAlso a + 1 < s.Count AndAlso s(a + 1).Iz("CONSTRAINT") Then
                Dim f As Integer = IndexOfWord(s, "FOR", a)
                If a + 3 < s.Count AndAlso s(a + 3).Iz("DEFAULT") AndAlso f > 0 Then
                    ' ADD CONSTRAINT name DEFAULT expr FOR col  ->  ALTER COLUMN col SET DEFAULT expr
                    o.Add(W("ALTER COLUMN"))
                    o.AddRange(Part(s, f + 1, s.Count - 1))
                    o.Add(W("SET DEFAULT"))
                    o.AddRange(Part(s, a + 4, f - 1))
                    Return o
                End If
                s.RemoveAll(Function(k) k.Iz("CLUSTERED", "NONCLUSTERED"))
                ConstraintClause(s, a + 1)
                Return s
            ElseIf act.Iz("ADD") Then
                ' ADD c1 type ..., c2 type ...  ->  ADD c1 pgtype ..., ADD c2 pgtype ...
                Dim first As Boolean = True
                For Each c As List(Of Tok) In SplitCommas(s, a + 1, s.Count - 1)
                    If Not first Then o.Add(New Tok(TokKind.Comma, ",", False))
                    o.Add(W("ADD"))
                    MapType(c, 1)
                    o.AddRange(c)
                    first = False
                Next
                Return o
            ElseIf act.Iz("ALTER") AndAlso a + 3 < s.Count AndAlso s(a + 1).Iz("COLUMN") Then
                ' ALTER COLUMN c type [NULL|NOT NULL]  ->  ALTER COLUMN c TYPE t USING c::text::t, ALTER COLUMN c SET|DROP NOT NULL
                Dim col As Tok = s(a + 2)
                Dim rest As List(Of Tok) = Part(s, a + 3, s.Count - 1)
                MapType(rest, 0)
                Dim notNull As Boolean = IndexOfWord(rest, "NOT") >= 0
                Dim nul As Integer = IndexOfWord(rest, If(notNull, "NOT", "NULL"))
                Dim typ As String = Render(If(nul >= 0, Part(rest, 0, nul - 1), rest))
                Dim cn As String = col.Text
                If col.Kind = TokKind.Word Then cn = QIdent(col.Text).Text
                o.Add(W("ALTER COLUMN " & cn & " TYPE " & typ & " USING " & cn & "::text::" & typ & ", ALTER COLUMN " & cn & If(notNull, " SET NOT NULL", " DROP NOT NULL")))
                Return o
            ElseIf act.Iz("DROP") AndAlso a + 2 < s.Count AndAlso s(a + 1).Iz("CONSTRAINT") AndAlso s(a + 2).Name.ToLowerInvariant().StartsWith("tsqldf__") Then
                ' a column default shows in sysobjects as constraint tsqldf__<col>
                o.Add(W("ALTER COLUMN"))
                o.Add(QIdent(s(a + 2).Name.Substring(8)))
                o.Add(W("DROP DEFAULT"))
                Return o
            End If
            Return s
        End Function

        ' CREATE FUNCTION name (@a type, ...) RETURNS type AS BEGIN RETURN (expr) END  ->  SQL function
        Private Function CreateFunction(s As List(Of Tok)) As List(Of Tok)
            Dim p As Integer = s.FindIndex(Function(k) k.Kind = TokKind.LParen)
            Dim q As Integer = Match(s, p)
            Dim o As New List(Of Tok) From {W("CREATE OR REPLACE FUNCTION")}
            o.AddRange(Part(s, 2, p - 1))
            o.Add(New Tok(TokKind.LParen, "(", False))
            Dim first As Boolean = True
            For Each a As List(Of Tok) In SplitCommas(s, p + 1, q - 1)
                If a.Count = 0 Then Continue For
                If Not first Then o.Add(New Tok(TokKind.Comma, ",", False))
                MapType(a, 1)
                a(0) = W("p_" & a(0).Text.Substring(1))
                o.AddRange(a)
                first = False
            Next
            o.Add(New Tok(TokKind.RParen, ")", False))
            Dim r As Integer = IndexOfWord(s, "RETURNS", q + 1)
            Dim ret As List(Of Tok) = Part(s, r + 1, r + 1)
            MapType(ret, 0)
            o.Add(W("RETURNS"))
            o.AddRange(ret)
            ' Only the expression after RETURN is kept; any statement between BEGIN and RETURN is
            ' dropped, where T-SQL would run it.
            Dim b As Integer = IndexOfWord(s, "RETURN", r + 1)
            Dim e As Integer = s.Count - 1
            If s(e).Iz("END") Then e -= 1
            Dim body As List(Of Tok) = Part(s, b + 1, e)
            For k As Integer = 0 To body.Count - 1
                If body(k).Kind = TokKind.Var Then body(k) = New Tok(TokKind.Word, "p_" & body(k).Text.Substring(1), body(k).Sp)
            Next
            o.Add(W("LANGUAGE sql STABLE AS $tsqlfn$ SELECT"))
            o.AddRange(Expr(body))
            o.Add(W("$tsqlfn$"))
            Return o
        End Function
#End Region

#Region "expressions"
        ' CONVERT, CAST, TOP, ORDER BY null order, on every nesting level
        Friend Function Expr(t As List(Of Tok)) As List(Of Tok)
            Dim o As New List(Of Tok)
            Dim i As Integer = 0
            While i < t.Count
                Dim k As Tok = t(i)
                Dim nx As Tok = If(i + 1 < t.Count, t(i + 1), Nothing)
                If k.Iz("CONVERT", "CAST") AndAlso nx IsNot Nothing AndAlso nx.Kind = TokKind.LParen Then
                    Dim j As Integer = Match(t, i + 1)
                    o.AddRange(If(k.Up = "CAST", CastCall(t, i, j), ConvertCall(t, i, j)))
                    i = j + 1
                ElseIf k.Kind = TokKind.LParen Then
                    Dim j As Integer = Match(t, i)
                    o.Add(k)
                    o.AddRange(Expr(Part(t, i + 1, j - 1)))
                    If j > i AndAlso j < t.Count Then o.Add(t(j))
                    i = j + 1
                Else
                    o.Add(k)
                    i += 1
                End If
            End While
            OrderByNulls(o)
            TopToLimit(o)
            Return o
        End Function

        Private Function CastType(t As List(Of Tok)) As List(Of Tok)
            If t.Count > 0 Then
                Select Case t(0).Up
                    Case "DATETIME", "SMALLDATETIME", "DATETIME2" : Return New List(Of Tok) From {W("timestamp")}
                    Case "NVARCHAR" : t(0) = New Tok(TokKind.Word, "varchar", t(0).Sp)
                    Case "NCHAR" : t(0) = New Tok(TokKind.Word, "char", t(0).Sp)
                    Case "NTEXT" : t(0) = New Tok(TokKind.Word, "text", t(0).Sp)
                    Case "FLOAT" : Return New List(Of Tok) From {W("double precision")}
                    Case "BIT", "TINYINT" : Return New List(Of Tok) From {W("smallint")}
                End Select
                ' A type written without a length keeps none, so CAST(x AS varchar) is unbounded
                ' here, while SQL Server gives CAST and CONVERT a default length of 30.
                If t.Count > 2 AndAlso t(2).Iz("MAX") Then t.RemoveRange(1, t.Count - 1)
            End If
            Return t
        End Function

        ' CAST(e AS type)
        Private Function CastCall(t As List(Of Tok), i As Integer, j As Integer) As List(Of Tok)
            Dim inner As List(Of Tok) = Part(t, i + 2, j - 1)
            Dim a As Integer = -1, d As Integer = 0
            For x As Integer = 0 To inner.Count - 1
                If inner(x).Kind = TokKind.LParen Then d += 1
                If inner(x).Kind = TokKind.RParen Then d -= 1
                If d = 0 AndAlso inner(x).Iz("AS") Then a = x
            Next
            Dim o As New List(Of Tok) From {t(i), t(i + 1)}
            If a < 0 Then o.AddRange(Expr(inner)) : o.Add(t(j)) : Return o
            o.AddRange(Expr(Part(inner, 0, a - 1)))
            o.Add(inner(a))
            o.AddRange(CastType(Part(inner, a + 1, inner.Count - 1)))
            o.Add(t(j))
            Return o
        End Function

        ' CONVERT(type, e[, style])  ->  CAST(e AS type) or to_char(e, 'format')
        Private Function ConvertCall(t As List(Of Tok), i As Integer, j As Integer) As List(Of Tok)
            Dim args As List(Of List(Of Tok)) = SplitCommas(t, i + 2, j - 1)
            Dim typ As List(Of Tok) = CastType(args(0))
            Dim e As List(Of Tok) = Expr(args(1))
            Dim o As New List(Of Tok)
            Dim fmt As String = Nothing
            If args.Count > 2 AndAlso args(0).Count > 0 AndAlso args(0)(0).Iz("VARCHAR", "NVARCHAR", "CHAR", "NCHAR") Then
                ' Style numbers not listed fall through to a plain CAST that ignores the style.
                ' With a listed style the target length is dropped, so CONVERT(varchar(10), d,
                ' 120) returns the full date and time where SQL Server cuts it to the date; style
                ' 126 always prints milliseconds, which SQL Server omits when they are zero.
                Select Case args(2)(0).Text
                    Case "101" : fmt = "MM/DD/YYYY"
                    Case "103" : fmt = "DD/MM/YYYY"
                    Case "8", "108" : fmt = "HH24:MI:SS"
                    Case "112" : fmt = "YYYYMMDD"
                    Case "20", "120" : fmt = "YYYY-MM-DD HH24:MI:SS"
                    Case "126" : fmt = "YYYY-MM-DD""T""HH24:MI:SS.MS"
                End Select
            End If
            If fmt IsNot Nothing Then
                o.Add(New Tok(TokKind.Word, "to_char", t(i).Sp))
                o.Add(New Tok(TokKind.LParen, "(", False))
                ' a text argument (e.g. a date literal) is read as a timestamp first
                o.Add(New Tok(TokKind.LParen, "(", False))
                o.AddRange(e)
                o.Add(New Tok(TokKind.RParen, ")::timestamp", False))
                o.Add(New Tok(TokKind.Comma, ",", False))
                o.Add(New Tok(TokKind.Str, "'" & fmt.Replace("'", "''") & "'"))
                o.Add(New Tok(TokKind.RParen, ")", False))
                Return o
            End If
            o.Add(New Tok(TokKind.Word, "CAST", t(i).Sp))
            o.Add(New Tok(TokKind.LParen, "(", False))
            o.AddRange(e)
            o.Add(W("AS"))
            o.AddRange(typ)
            o.Add(New Tok(TokKind.RParen, ")", False))
            Return o
        End Function

        ' SQL Server sorts NULL first in ascending order, PostgreSQL last
        Private Sub OrderByNulls(t As List(Of Tok))
            Dim d As Integer = 0
            For i As Integer = 0 To t.Count - 2
                If t(i).Kind = TokKind.LParen Then d += 1
                If t(i).Kind = TokKind.RParen Then d -= 1
                If d = 0 AndAlso t(i).Iz("ORDER") AndAlso t(i + 1).Iz("BY") Then
                    Dim j As Integer = i + 2, dd As Integer = 0
                    While j <= t.Count
                        Dim k As Tok = If(j < t.Count, t(j), Nothing)
                        If k IsNot Nothing AndAlso k.Kind = TokKind.LParen Then dd += 1
                        If k IsNot Nothing AndAlso k.Kind = TokKind.RParen Then dd -= 1
                        Dim ends As Boolean = k Is Nothing OrElse (dd = 0 AndAlso k.Iz("FOR", "OPTION", "OFFSET", "LIMIT", "UNION"))
                        If ends OrElse (dd = 0 AndAlso k.Kind = TokKind.Comma) Then
                            Dim pv As Tok = t(j - 1)
                            If Not pv.Iz("FIRST", "LAST") Then
                                t.Insert(j, W(If(pv.Iz("DESC"), "NULLS LAST", "NULLS FIRST")))
                                j += 1
                            End If
                            If ends Then Exit While
                        End If
                        j += 1
                    End While
                    Return
                End If
            Next
        End Sub

        ' SELECT [DISTINCT] TOP n ...  ->  SELECT [DISTINCT] ... LIMIT n
        Private Sub TopToLimit(t As List(Of Tok))
            Dim s As Integer = IndexOfWord(t, "SELECT")
            If s < 0 Then Return
            Dim i As Integer = s + 1
            If i < t.Count AndAlso t(i).Iz("DISTINCT", "ALL") Then i += 1
            If i + 1 < t.Count AndAlso t(i).Iz("TOP") Then
                Dim n As List(Of Tok)
                If t(i + 1).Kind = TokKind.LParen Then
                    Dim j As Integer = Match(t, i + 1)
                    n = Part(t, i + 1, j)
                    t.RemoveRange(i, j - i + 1)
                Else
                    n = Part(t, i + 1, i + 1)
                    t.RemoveRange(i, 2)
                End If
                ' LIMIT goes at the end of the whole statement, so with UNION it limits the
                ' combined result rather than the first SELECT as TOP does; TOP ... PERCENT and
                ' WITH TIES are not recognised, and UPDATE or DELETE with TOP is left unchanged.
                t.Add(W("LIMIT"))
                t.AddRange(n)
            End If
        End Sub
#End Region

#Region "FOR XML, locking"
        ' removes a trailing FOR XML AUTO[, ELEMENTS] and records how the rows map to elements
        Private Function StripForXml(s As List(Of Tok)) As ForXmlInfo
            Dim f As Integer = IndexOfWord(s, "FOR")
            ' The mode word after FOR XML is not checked, so RAW, PATH and EXPLICIT are all shaped
            ' as AUTO, and options such as TYPE or ROOT are removed without effect.
            If f < 0 OrElse f + 2 >= s.Count OrElse Not s(f + 1).Iz("XML") Then Return Nothing
            Dim x As New ForXmlInfo
            x.Elements = IndexOfWord(s, "ELEMENTS", f) > 0
            s.RemoveRange(f, s.Count - f)
            Dim sel As Integer = IndexOfWord(s, "SELECT"), frm As Integer = IndexOfWord(s, "FROM")
            ' element name of an unqualified column: the first table's alias, else its name
            Dim def As String = "row"
            If frm > 0 Then
                Dim j As Integer = frm + 1
                While j + 2 < s.Count AndAlso s(j + 1).Kind = TokKind.Dot : j += 2 : End While
                def = s(j).Name
                If j + 1 < s.Count AndAlso s(j + 1).Iz("AS") Then j += 1
                If j + 1 < s.Count AndAlso s(j + 1).IsIdent AndAlso Not s(j + 1).Iz("WHERE", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "ORDER", "GROUP", "ON") Then def = s(j + 1).Name
            End If
            Dim a As Integer = sel + 1
            If s(a).Iz("DISTINCT") Then a += 1
            If s(a).Iz("TOP") Then a += 2
            For Each item As List(Of Tok) In SplitCommas(s, a, frm - 1)
                Dim n As Integer = item.Count
                Dim name As String = item(n - 1).Name
                Dim table As String = Nothing
                If n >= 3 AndAlso item(0).IsIdent AndAlso item(1).Kind = TokKind.Dot AndAlso item(2).IsIdent AndAlso n <= 5 Then
                    table = item(0).Name
                ElseIf n <= 3 AndAlso item(0).IsIdent Then
                    table = def
                End If
                Dim lvl As Integer = -1
                If table Is Nothing Then
                    lvl = Math.Max(0, x.Levels.Count - 1)
                    If x.Levels.Count = 0 Then x.Levels.Add(def)
                Else
                    lvl = x.Levels.FindIndex(Function(l) String.Equals(l, table, StringComparison.OrdinalIgnoreCase))
                    If lvl < 0 Then x.Levels.Add(table) : lvl = x.Levels.Count - 1
                End If
                x.ColumnLevel.Add(lvl)
                x.ColumnName.Add(name)
            Next
            Return x
        End Function

        Private Function IsLockable(s As List(Of Tok)) As Boolean
            If s.Count = 0 OrElse Not s(0).Iz("SELECT") OrElse IndexOfWord(s, "FROM") < 0 Then Return False
            For Each w As String In {"DISTINCT", "GROUP", "UNION", "COUNT", "SUM", "MIN", "MAX", "AVG", "FOR", "INTO"}
                If IndexOfWord(s, w) >= 0 Then Return False
            Next
            Return True
        End Function
#End Region
    End Module
End Namespace
