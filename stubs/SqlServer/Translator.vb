' Stand-in for SQL Server for local runs and tests (not part of the product).
' Translates the T-SQL that the site sends into PostgreSQL: a tokenizer (string literals,
' [quoted] names and comments are recognised, so rewrites never touch the inside of a literal)
' and a set of token rewrites. Functions and operators that need no rewrite (getdate(), datediff,
' dateadd, datetime + days, string + string, bit = 0/1) live in PostgreSQL; see Prelude.
Imports System.Globalization
Imports System.Text

Public Enum TokKind
    Word        ' bare identifier or keyword
    QName       ' identifier that was [bracketed] or "quoted" (Text holds the bare name)
    Str         ' string literal, Text holds the PostgreSQL literal including quotes
    Num
    Var         ' @name or @@name
    Op
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Sub New(k As TokKind, t As String)
        Kind = k : Text = t
    End Sub
    Public Function IsWord(ParamArray words() As String) As Boolean
        If Kind <> TokKind.Word Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public Function IsOp(s As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = s
    End Function
    Public Function IsName() As Boolean
        Return Kind = TokKind.Word OrElse Kind = TokKind.QName
    End Function
    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

''' <summary>One statement of a batch, after splitting; Kind is its first keyword in upper case.</summary>
Public Class TStatement
    Public Toks As List(Of Tok)
    Public ReadOnly Property Kind As String
        Get
            If Toks.Count = 0 Then Return ""
            Return Toks(0).Text.ToUpperInvariant()
        End Get
    End Property
End Class

Public Module Translator

    ' ---------------------------------------------------------------- tokenizer
    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        Dim n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> ControlChars.Lf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c AndAlso (i = 0 OrElse Not IsIdentChar(sql(i - 1)))) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder("'")
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then
                            sb.Append("''") : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        ' NUL characters are dropped from string literals because PostgreSQL text
                        ' cannot hold them, whereas SQL Server keeps them, so such values are
                        ' stored shorter than sent.
                        If sql(i) <> ChrW(0) Then sb.Append(sql(i))
                        i += 1
                    End If
                End While
                sb.Append("'"c)
                r.Add(New Tok(TokKind.Str, sb.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                ' a quoted name, [name] or "name"; a doubled closing character stands for itself
                Dim close = If(c = "["c, "]"c, """"c)
                Dim sb As New StringBuilder()
                i += 1
                While i < n
                    If sql(i) = close Then
                        If i + 1 < n AndAlso sql(i + 1) = close Then
                            sb.Append(close) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                End While
                r.Add(New Tok(TokKind.QName, sb.ToString()))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                If c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                Else
                    While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                    If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse ((sql(i + 1) = "+"c OrElse sql(i + 1) = "-"c) AndAlso i + 2 < n AndAlso Char.IsDigit(sql(i + 2)))) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                    End If
                End If
                r.Add(New Tok(TokKind.Num, sql.Substring(s, i - s)))
            ElseIf c = "@"c Then
                Dim s = i
                i += 1
                If i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso IsIdentChar(sql(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Var, sql.Substring(s, i - s)))
            ElseIf IsIdentStart(c) Then
                Dim s = i
                While i < n AndAlso IsIdentChar(sql(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Word, sql.Substring(s, i - s)))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" OrElse two = "||" OrElse two = "::" Then
                    If two = "!<" Then two = ">="
                    If two = "!>" Then two = "<="
                    r.Add(New Tok(TokKind.Op, two)) : i += 2
                Else
                    r.Add(New Tok(TokKind.Op, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    Private Function IsIdentStart(c As Char) As Boolean
        Return Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c
    End Function
    Private Function IsIdentChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse c = "@"c
    End Function

    ' ---------------------------------------------------------------- batch splitting
    Private ReadOnly StmtStarters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "TRUNCATE", "SET", "BEGIN", "COMMIT", "ROLLBACK", "PRINT", "USE", "DECLARE", "EXEC", "EXECUTE", "SAVE"}

    ''' <summary>Splits a batch into statements: at ';' and, as T-SQL allows, where a new statement keyword starts at depth 0.</summary>
    Public Function SplitBatch(toks As List(Of Tok)) As List(Of TStatement)
        Dim res As New List(Of TStatement)
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For i = 0 To toks.Count - 1
            Dim t = toks(i)
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth = Math.Max(0, depth - 1)
            If t.IsOp(";") AndAlso depth = 0 Then
                If cur.Count > 0 Then res.Add(New TStatement With {.Toks = cur})
                cur = New List(Of Tok)
                Continue For
            End If
            If depth = 0 AndAlso cur.Count > 0 AndAlso t.Kind = TokKind.Word AndAlso StmtStarters.Contains(t.Text) AndAlso StartsNewStatement(cur, t) Then
                res.Add(New TStatement With {.Toks = cur})
                cur = New List(Of Tok)
            End If
            cur.Add(t)
        Next
        If cur.Count > 0 Then res.Add(New TStatement With {.Toks = cur})
        Return res
    End Function

    Private Function StartsNewStatement(cur As List(Of Tok), t As Tok) As Boolean
        Dim prev = cur(cur.Count - 1)
        Dim first = cur(0)
        Dim kw = t.Text.ToUpperInvariant()
        If prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "ON", "FOR", "AS", "DISTINCT") Then Return False
        If first.IsWord("BEGIN", "COMMIT", "ROLLBACK", "SAVE") AndAlso kw <> "SELECT" AndAlso kw <> "INSERT" AndAlso kw <> "UPDATE" AndAlso kw <> "DELETE" AndAlso kw <> "CREATE" AndAlso kw <> "DROP" AndAlso kw <> "ALTER" AndAlso kw <> "SET" Then Return True
        Select Case kw
            Case "SELECT"
                ' INSERT ... SELECT, CREATE TABLE/VIEW ... AS SELECT stay in their statement
                If first.IsWord("INSERT") AndAlso Not cur.Exists(Function(x) x.IsWord("VALUES", "SELECT")) Then Return False
                Return True
            Case "SET"
                ' UPDATE t SET ...
                If first.IsWord("UPDATE") AndAlso Not cur.Exists(Function(x) x.IsWord("SET")) Then Return False
                Return True
            Case "DELETE", "UPDATE", "INSERT"
                Return True
            Case Else
                Return True
        End Select
    End Function

    ' ---------------------------------------------------------------- rewriting
    Private ReadOnly Hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "nolock", "rowlock", "updlock", "readpast", "holdlock", "tablock", "tablockx", "paglock", "xlock", "nowait",
        "readuncommitted", "readcommitted", "repeatableread", "serializable", "readcommittedlock", "forceseek", "noexpand"}

    Private ReadOnly PgReserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "all", "analyse", "analyze", "and", "any", "array", "as", "asc", "asymmetric", "both", "case", "cast", "check", "collate", "column",
        "constraint", "create", "current_date", "current_role", "current_time", "current_timestamp", "current_user", "default",
        "deferrable", "desc", "distinct", "do", "else", "end", "except", "false", "fetch", "for", "foreign", "from", "grant", "group",
        "having", "in", "initially", "intersect", "into", "lateral", "leading", "limit", "localtime", "localtimestamp", "not", "null",
        "offset", "on", "only", "or", "order", "placing", "primary", "references", "returning", "select", "session_user", "some",
        "symmetric", "table", "then", "to", "trailing", "true", "union", "unique", "user", "using", "variadic", "when", "where", "window", "with"}

    ''' <summary>Maps a T-SQL type name (DDL and CAST) to PostgreSQL; Nothing if it is not a type to map.
    ''' dropArgs tells whether a following (n) / (max) must be dropped.</summary>
    Private Function MapType(name As String, ByRef dropArgs As Boolean) As String
        dropArgs = True
        Select Case name.ToLowerInvariant()
            ' Every character type becomes citext and any (n) length is dropped, so values longer
            ' than the declared length are stored whole, where SQL Server rejects them with a
            ' truncation error.
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text", "sysname", "xml", "citext" : Return "citext"
            ' timestamp(3) keeps any millisecond, while SQL Server datetime rounds to steps of
            ' .000, .003 and .007 seconds and smalldatetime to the minute, so stored values can
            ' differ in the last digits.
            Case "datetime", "smalldatetime" : Return "timestamp(3)"
            Case "datetime2" : Return "timestamp"
            Case "datetimeoffset" : Return "timestamptz"
            Case "bit" : Return "boolean"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            ' smallint accepts negative numbers and values above 255, which a SQL Server tinyint
            ' column rejects.
            Case "tinyint" : Return "smallint"
            ' The (n) of float is dropped, so float(24) or less becomes double precision here,
            ' where SQL Server makes it real.
            Case "float" : Return "double precision"
            Case "image", "varbinary", "binary" : Return "bytea"
            Case "uniqueidentifier" : Return "uuid"
        End Select
        dropArgs = False
        Return Nothing
    End Function

    Private Function IdentOut(name As String) As String
        Dim l = name.ToLowerInvariant()
        Dim ok = l.Length > 0 AndAlso (Char.IsLetter(l(0)) OrElse l(0) = "_"c)
        If ok Then
            For Each ch In l
                If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then ok = False : Exit For
            Next
        End If
        If ok AndAlso Not PgReserved.Contains(l) Then Return l
        Return """" & l.Replace("""", """""") & """"
    End Function

    ''' <summary>Index of the ')' that closes the '(' at index open, or -1.</summary>
    Private Function Closing(t As List(Of Tok), open As Integer) As Integer
        Dim d = 0
        For i = open To t.Count - 1
            If t(i).IsOp("(") Then d += 1
            If t(i).IsOp(")") Then
                d -= 1
                If d = 0 Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Translates one statement to PostgreSQL text. params: @name (lower case) -> literal text.</summary>
    Public Function Translate(stmt As List(Of Tok), params As Dictionary(Of String, String)) As String
        Dim t As New List(Of Tok)(stmt)
        Dim isDdl = t.Count > 0 AndAlso t(0).IsWord("CREATE", "ALTER")

        ' 1. parameters and @@IDENTITY / SCOPE_IDENTITY()
        For i = t.Count - 1 To 0 Step -1
            Dim x = t(i)
            If x.Kind = TokKind.Var Then
                Dim key = x.Text.ToLowerInvariant()
                ' lastval() gives the last value taken from any sequence in this PostgreSQL
                ' session. IDENT_CURRENT's table argument is therefore ignored, and an error is
                ' raised where no sequence was used yet, where SQL Server returns NULL.
                If key = "@@identity" Then
                    t(i) = New Tok(TokKind.Word, "lastval()")
                ElseIf params IsNot Nothing AndAlso params.ContainsKey(key) Then
                    t(i) = New Tok(TokKind.Str, params(key))
                End If
            ElseIf x.IsWord("scope_identity", "ident_current") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsOp("(") Then
                Dim c = Closing(t, i + 1)
                If c > 0 Then
                    t.RemoveRange(i, c - i + 1)
                    t.Insert(i, New Tok(TokKind.Word, "lastval()"))
                End If
            End If
        Next

        ' 2. table hints: WITH (NOLOCK, ...) and t (NOLOCK)
        Dim k = 0
        ' Table hints are removed, not emulated, so NOLOCK dirty reads, UPDLOCK, READPAST and the
        ' like run with the ordinary locking of the PostgreSQL session.
        While k < t.Count
            If t(k).IsOp("(") Then
                Dim c = Closing(t, k)
                If c > k + 1 Then
                    Dim allHints = True
                    For j = k + 1 To c - 1
                        If Not (t(j).IsOp(",") OrElse (t(j).Kind = TokKind.Word AndAlso Hints.Contains(t(j).Text))) Then allHints = False : Exit For
                    Next
                    If allHints Then
                        Dim start = k
                        If k > 0 AndAlso t(k - 1).IsWord("WITH") Then start = k - 1
                        t.RemoveRange(start, c - start + 1)
                        k = start
                        Continue While
                    End If
                End If
            End If
            k += 1
        End While

        ' 3. dbo. prefixes
        For i = t.Count - 2 To 0 Step -1
            If t(i).IsName() AndAlso t(i).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso t(i + 1).IsOp(".") Then t.RemoveRange(i, 2)
        Next

        ' 4. DDL
        If isDdl Then
            Dim i = 0
            While i < t.Count
                Dim x = t(i)
                If x.IsWord("CLUSTERED", "NONCLUSTERED") Then
                    t.RemoveAt(i) : Continue While
                End If
                If x.IsWord("WITH") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsWord("NOCHECK", "CHECK") Then
                    t.RemoveRange(i, 2) : Continue While
                End If
                If x.IsWord("ON", "TEXTIMAGE_ON") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsName() AndAlso t(i + 1).Text.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) AndAlso Not (i + 2 < t.Count AndAlso t(i + 2).IsWord("KEY")) Then
                    t.RemoveRange(i, 2) : Continue While
                End If
                If x.IsWord("IDENTITY") Then
                    ' GENERATED BY DEFAULT lets an INSERT supply its own value for the column
                    ' without SET IDENTITY_INSERT, where SQL Server rejects an explicit value.
                    Dim repl = "GENERATED BY DEFAULT AS IDENTITY"
                    Dim endI = i
                    If i + 1 < t.Count AndAlso t(i + 1).IsOp("(") Then
                        Dim c = Closing(t, i + 1)
                        Dim args = t.GetRange(i + 2, c - i - 2).Where(Function(a) a.Kind = TokKind.Num).Select(Function(a) a.Text).ToList()
                        If args.Count = 2 Then repl &= " (START WITH " & args(0) & " INCREMENT BY " & args(1) & ")"
                        endI = c
                    End If
                    t.RemoveRange(i, endI - i + 1)
                    t.Insert(i, New Tok(TokKind.Op, repl))
                    i += 1 : Continue While
                End If
                If x.IsName() AndAlso i > 0 AndAlso t(i - 1).IsName() AndAlso Not t(i - 1).IsWord("TABLE", "COLUMN", "CONSTRAINT", "INDEX", "ON", "KEY", "ADD", "DROP", "ALTER", "EXISTS") Then
                    Dim drop As Boolean
                    Dim m = MapType(x.Text, drop)
                    If m IsNot Nothing Then
                        t(i) = New Tok(TokKind.Op, m)
                        If drop AndAlso i + 1 < t.Count AndAlso t(i + 1).IsOp("(") Then
                            Dim c = Closing(t, i + 1)
                            If c > 0 Then t.RemoveRange(i + 1, c - i)
                        End If
                    End If
                End If
                i += 1
            End While
        End If

        ' 5. functions, CAST types, LIKE, count(), DATEDIFF units, TOP
        Dim castDepth As New Stack(Of Integer)
        Dim depthNow = 0
        k = 0
        While k < t.Count
            Dim x = t(k)
            Dim nextIsParen = k + 1 < t.Count AndAlso t(k + 1).IsOp("(")
            If x.Kind = TokKind.Word AndAlso nextIsParen Then
                Select Case x.Text.ToLowerInvariant()
                    ' coalesce takes its result type from all its arguments, while ISNULL takes
                    ' the type of its first one, so a longer second value is not cut to the first
                    ' argument's length here.
                    Case "isnull" : t(k) = New Tok(TokKind.Word, "coalesce")
                    Case "newid" : t(k) = New Tok(TokKind.Word, "gen_random_uuid")
                    ' The unit is passed as a lower-case string to the Prelude functions. There, a
                    ' unit they do not list, such as microsecond or nanosecond, counts days.
                    ' DATEPART week or millisecond gives the day of the month, where SQL Server
                    ' returns that unit.
                    Case "datediff", "dateadd", "datepart", "datename"
                        If k + 2 < t.Count AndAlso t(k + 2).Kind = TokKind.Word Then
                            t(k + 2) = New Tok(TokKind.Str, "'" & t(k + 2).Text.ToLowerInvariant() & "'")
                        End If
                    ' TRY_CAST becomes a plain cast, so a value that cannot be converted raises an
                    ' error instead of giving NULL as in SQL Server.
                    Case "cast", "try_cast"
                        castDepth.Push(depthNow + 1)
                        t(k) = New Tok(TokKind.Word, "cast")
                    ' COUNT_BIG is cast to int like COUNT, whereas SQL Server returns bigint for
                    ' it, so counts above the int range fail here.
                    Case "count", "count_big"
                        Dim c = Closing(t, k + 1)
                        If c > 0 AndAlso Not (k > 0 AndAlso t(k - 1).IsOp(".")) Then
                            Dim endI = c
                            If c + 2 < t.Count AndAlso t(c + 1).IsWord("OVER") AndAlso t(c + 2).IsOp("(") Then endI = Closing(t, c + 2)
                            t(k) = New Tok(TokKind.Word, "count")
                            t.Insert(endI + 1, New Tok(TokKind.Op, "AS int)"))
                            t.Insert(k, New Tok(TokKind.Op, "CAST("))
                            k += 1
                        End If
                End Select
            ElseIf x.IsWord("AS") AndAlso castDepth.Count > 0 AndAlso castDepth.Peek() = depthNow AndAlso k + 1 < t.Count AndAlso t(k + 1).IsName() Then
                Dim drop As Boolean
                Dim m = MapType(t(k + 1).Text, drop)
                If m IsNot Nothing Then
                    t(k + 1) = New Tok(TokKind.Op, m)
                    If drop AndAlso k + 2 < t.Count AndAlso t(k + 2).IsOp("(") Then
                        Dim c = Closing(t, k + 2)
                        If c > 0 Then t.RemoveRange(k + 2, c - k - 1)
                    End If
                End If
            ElseIf x.IsWord("LIKE") Then
                ' ILIKE ignores case whatever the column's type, where SQL Server follows the
                ' collation. [a-c] and [^x] patterns are passed through and match as literal
                ' brackets in PostgreSQL. ESCAPE '' is only added after a literal pattern, so with
                ' a column or expression pattern a backslash still escapes, unlike SQL Server.
                t(k) = New Tok(TokKind.Word, "ILIKE")
                If k + 1 < t.Count AndAlso t(k + 1).Kind = TokKind.Str AndAlso Not (k + 2 < t.Count AndAlso t(k + 2).IsWord("ESCAPE")) Then
                    t.Insert(k + 2, New Tok(TokKind.Op, "ESCAPE ''"))
                End If
            ElseIf x.IsWord("TOP") AndAlso k > 0 AndAlso t(k - 1).IsWord("SELECT", "DISTINCT", "ALL") Then
                ' SELECT TOP n / TOP (n) [PERCENT] [WITH TIES] -> ... LIMIT n at the end of this SELECT
                Dim j = k + 1
                Dim nText As String = Nothing
                If j < t.Count AndAlso t(j).IsOp("(") Then
                    Dim c = Closing(t, j)
                    nText = String.Join(" ", t.GetRange(j + 1, c - j - 1).Select(Function(a) a.Text))
                    j = c + 1
                ElseIf j < t.Count Then
                    nText = t(j).Text
                    j += 1
                End If
                Dim percent = False
                ' With PERCENT no LIMIT is added further down, so every row is returned. WITH TIES
                ' is dropped, so rows tied with the last one beyond n are cut off.
                If j < t.Count AndAlso t(j).IsWord("PERCENT") Then percent = True : j += 1
                If j + 1 < t.Count AndAlso t(j).IsWord("WITH") AndAlso t(j + 1).IsWord("TIES") Then j += 2
                t.RemoveRange(k, j - k)
                If Not percent Then
                    ' find the end of this select: first ')' below current depth, or the end
                    Dim d = 0, e = t.Count
                    For q = k To t.Count - 1
                        If t(q).IsOp("(") Then d += 1
                        If t(q).IsOp(")") Then
                            If d = 0 Then e = q : Exit For
                            d -= 1
                        End If
                        If d = 0 AndAlso t(q).IsWord("UNION", "EXCEPT", "INTERSECT") Then e = q : Exit For
                    Next
                    t.Insert(e, New Tok(TokKind.Op, "LIMIT " & nText))
                End If
                Continue While
            End If
            If t(k).IsOp("(") Then depthNow += 1
            If t(k).IsOp(")") Then
                If castDepth.Count > 0 AndAlso castDepth.Peek() = depthNow Then castDepth.Pop()
                depthNow -= 1
            End If
            k += 1
        End While

        ' 6. '' for a number, bit or datetime column means 0 / false / 1900-01-01, as SQL Server converts it
        If ColumnTypes.Count > 0 Then
            For i = 2 To t.Count - 1
                If t(i).Kind = TokKind.Str AndAlso t(i).Text = "''" AndAlso (t(i - 1).IsOp("=") OrElse t(i - 1).IsOp("<>") OrElse t(i - 1).IsOp("!=")) AndAlso t(i - 2).IsName() Then
                    Dim e = EmptyFor(t(i - 2).Text)
                    If e IsNot Nothing Then t(i) = New Tok(TokKind.Op, e)
                End If
            Next
            If t.Count > 0 AndAlso t(0).IsWord("INSERT") Then
                Dim vi = t.FindIndex(Function(a) a.IsWord("VALUES"))
                Dim ci = t.FindIndex(Function(a) a.IsOp("("))
                If vi > 0 AndAlso ci > 0 AndAlso ci < vi AndAlso vi + 1 < t.Count AndAlso t(vi + 1).IsOp("(") Then
                    Dim cols = t.GetRange(ci + 1, Closing(t, ci) - ci - 1).Where(Function(a) a.IsName()).ToList()
                    Dim col = 0, d = 0
                    Dim ve = Closing(t, vi + 1)
                    For q = vi + 2 To ve - 1
                        If t(q).IsOp("(") Then d += 1
                        If t(q).IsOp(")") Then d -= 1
                        If d = 0 AndAlso t(q).IsOp(",") Then col += 1 : Continue For
                        If d = 0 AndAlso t(q).Kind = TokKind.Str AndAlso t(q).Text = "''" AndAlso (q = vi + 2 OrElse t(q - 1).IsOp(",")) AndAlso (q + 1 = ve OrElse t(q + 1).IsOp(",")) AndAlso col < cols.Count Then
                            Dim e = EmptyFor(cols(col).Text)
                            If e IsNot Nothing Then t(q) = New Tok(TokKind.Op, e)
                        End If
                    Next
                End If
            End If
        End If

        ' 7. output
        Dim sb As New StringBuilder()
        For Each x In t
            If sb.Length > 0 Then sb.Append(" "c)
            Select Case x.Kind
                Case TokKind.QName : sb.Append(IdentOut(x.Text))
                Case Else : sb.Append(x.Text)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Column name (lower case) -> PostgreSQL data type, for the columns of the public schema
    ''' (the schema's column names are unique across tables). Filled by the session at start and after DDL.</summary>
    Public ColumnTypes As New Concurrent.ConcurrentDictionary(Of String, String)

    Private Function EmptyFor(col As String) As String
        Dim ty As String = Nothing
        If Not ColumnTypes.TryGetValue(col.ToLowerInvariant(), ty) Then Return Nothing
        Select Case ty
            Case "integer", "bigint", "smallint", "numeric", "double precision", "real" : Return "0"
            Case "boolean" : Return "false"
            Case "timestamp without time zone", "timestamp with time zone", "date" : Return "'1900-01-01'"
        End Select
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- literals for inlined parameters
    Public Function StrLiteral(s As String) As String
        Return "'" & s.Replace(ChrW(0), "").Replace("'", "''") & "'"
    End Function

    Public Function ValueLiteral(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
        Select Case True
            Case TypeOf v Is String : Return StrLiteral(CStr(v))
            Case TypeOf v Is Boolean : Return If(CBool(v), "true", "false")
            ' The value is written to the millisecond, so finer ticks are lost, while a SQL Server
            ' datetime2 parameter keeps 100 ns.
            Case TypeOf v Is DateTime : Return "CAST('" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "' AS timestamp)"
            Case TypeOf v Is DateTimeOffset : Return "CAST('" & CType(v, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.fffffffzzz", CultureInfo.InvariantCulture) & "' AS timestamptz)"
            Case TypeOf v Is TimeSpan : Return "CAST('" & CType(v, TimeSpan).ToString("c", CultureInfo.InvariantCulture) & "' AS time)"
            Case TypeOf v Is Double, TypeOf v Is Single
                Dim d = Convert.ToDouble(v)
                If Double.IsNaN(d) OrElse Double.IsInfinity(d) Then Return "CAST('" & d.ToString(CultureInfo.InvariantCulture) & "' AS double precision)"
                Return "CAST(" & d.ToString("R", CultureInfo.InvariantCulture) & " AS double precision)"
            Case TypeOf v Is Decimal
                Dim s = CDec(v).ToString(CultureInfo.InvariantCulture)
                Return If(s.StartsWith("-"), "(" & s & ")", s)
            Case TypeOf v Is Byte(), TypeOf v Is Guid
                If TypeOf v Is Guid Then Return StrLiteral(v.ToString())
                Return "'\x" & Convert.ToHexString(CType(v, Byte())) & "'::bytea"
            Case Else
                Dim s = Convert.ToString(v, CultureInfo.InvariantCulture)
                Return If(s.StartsWith("-"), "(" & s & ")", s)
        End Select
    End Function

    ' ---------------------------------------------------------------- PostgreSQL side, run once per start (idempotent)
    Public Const Prelude As String = "
CREATE EXTENSION IF NOT EXISTS citext;
-- bit columns are boolean: let 0/1 be assigned to them and compared with them
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype AND castcontext <> 'a';
CREATE OR REPLACE FUNCTION tsql_booleq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OR REPLACE FUNCTION tsql_boolne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
CREATE OR REPLACE FUNCTION tsql_inteqbool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT ($1 <> 0) = $2';
CREATE OR REPLACE FUNCTION tsql_intnebool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT ($1 <> 0) <> $2';
-- datetime + / - a number of days
CREATE OR REPLACE FUNCTION tsql_tsplus(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 + $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tsql_tsminus(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tsql_tsplus(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 + $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tsql_tsminus(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tsql_numplusts(integer, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $2 + $1 * interval ''1 day''';
-- string + string
CREATE OR REPLACE FUNCTION tsql_concat(citext, citext) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT ($1::text || $2::text)::citext';
CREATE OR REPLACE FUNCTION tsql_concat_t(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
DO $$
BEGIN
  BEGIN CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_booleq, COMMUTATOR = =, NEGATOR = <>); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_boolne, COMMUTATOR = <>, NEGATOR = =); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql_inteqbool, COMMUTATOR = =, NEGATOR = <>); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR <> (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql_intnebool, COMMUTATOR = <>, NEGATOR = =); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_tsplus); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql_tsplus); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_tsminus); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql_tsminus); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR + (LEFTARG = integer, RIGHTARG = timestamp, FUNCTION = tsql_numplusts); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR + (LEFTARG = citext, RIGHTARG = citext, FUNCTION = tsql_concat); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
  BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat_t); EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
END $$;
-- T-SQL functions
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT date_trunc(''milliseconds'', statement_timestamp()::timestamp)';
CREATE OR REPLACE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT date_trunc(''milliseconds'', statement_timestamp() AT TIME ZONE ''UTC'')';
CREATE OR REPLACE FUNCTION sysdatetime() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT statement_timestamp()::timestamp';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos($2, $1)';
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::integer';
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::integer';
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM $1)::integer';
-- DATEDIFF counts unit boundaries crossed, as SQL Server does
CREATE OR REPLACE FUNCTION datediff(u text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $f$
SELECT (CASE lower(u)
  WHEN 'year' THEN extract(year FROM b) - extract(year FROM a)
  WHEN 'yy' THEN extract(year FROM b) - extract(year FROM a)
  WHEN 'yyyy' THEN extract(year FROM b) - extract(year FROM a)
  WHEN 'quarter' THEN (extract(year FROM b) - extract(year FROM a)) * 4 + extract(quarter FROM b) - extract(quarter FROM a)
  WHEN 'qq' THEN (extract(year FROM b) - extract(year FROM a)) * 4 + extract(quarter FROM b) - extract(quarter FROM a)
  WHEN 'q' THEN (extract(year FROM b) - extract(year FROM a)) * 4 + extract(quarter FROM b) - extract(quarter FROM a)
  WHEN 'month' THEN (extract(year FROM b) - extract(year FROM a)) * 12 + extract(month FROM b) - extract(month FROM a)
  WHEN 'mm' THEN (extract(year FROM b) - extract(year FROM a)) * 12 + extract(month FROM b) - extract(month FROM a)
  WHEN 'm' THEN (extract(year FROM b) - extract(year FROM a)) * 12 + extract(month FROM b) - extract(month FROM a)
  WHEN 'week' THEN floor((b::date - date '1900-01-07') / 7.0) - floor((a::date - date '1900-01-07') / 7.0)
  WHEN 'wk' THEN floor((b::date - date '1900-01-07') / 7.0) - floor((a::date - date '1900-01-07') / 7.0)
  WHEN 'ww' THEN floor((b::date - date '1900-01-07') / 7.0) - floor((a::date - date '1900-01-07') / 7.0)
  WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', b)) - extract(epoch FROM date_trunc('hour', a))) / 3600
  WHEN 'hh' THEN (extract(epoch FROM date_trunc('hour', b)) - extract(epoch FROM date_trunc('hour', a))) / 3600
  WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', b)) - extract(epoch FROM date_trunc('minute', a))) / 60
  WHEN 'mi' THEN (extract(epoch FROM date_trunc('minute', b)) - extract(epoch FROM date_trunc('minute', a))) / 60
  WHEN 'n' THEN (extract(epoch FROM date_trunc('minute', b)) - extract(epoch FROM date_trunc('minute', a))) / 60
  WHEN 'second' THEN extract(epoch FROM date_trunc('second', b)) - extract(epoch FROM date_trunc('second', a))
  WHEN 'ss' THEN extract(epoch FROM date_trunc('second', b)) - extract(epoch FROM date_trunc('second', a))
  WHEN 's' THEN extract(epoch FROM date_trunc('second', b)) - extract(epoch FROM date_trunc('second', a))
  WHEN 'millisecond' THEN extract(epoch FROM date_trunc('milliseconds', b)) * 1000 - extract(epoch FROM date_trunc('milliseconds', a)) * 1000
  WHEN 'ms' THEN extract(epoch FROM date_trunc('milliseconds', b)) * 1000 - extract(epoch FROM date_trunc('milliseconds', a)) * 1000
  ELSE (b::date - a::date)
END)::integer
$f$;
CREATE OR REPLACE FUNCTION dateadd(u text, n numeric, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $f$
SELECT d + trunc(n) * (CASE lower(u)
  WHEN 'year' THEN interval '1 year' WHEN 'yy' THEN interval '1 year' WHEN 'yyyy' THEN interval '1 year'
  WHEN 'quarter' THEN interval '3 months' WHEN 'qq' THEN interval '3 months' WHEN 'q' THEN interval '3 months'
  WHEN 'month' THEN interval '1 month' WHEN 'mm' THEN interval '1 month' WHEN 'm' THEN interval '1 month'
  WHEN 'week' THEN interval '7 days' WHEN 'wk' THEN interval '7 days' WHEN 'ww' THEN interval '7 days'
  WHEN 'hour' THEN interval '1 hour' WHEN 'hh' THEN interval '1 hour'
  WHEN 'minute' THEN interval '1 minute' WHEN 'mi' THEN interval '1 minute' WHEN 'n' THEN interval '1 minute'
  WHEN 'second' THEN interval '1 second' WHEN 'ss' THEN interval '1 second' WHEN 's' THEN interval '1 second'
  WHEN 'millisecond' THEN interval '1 millisecond' WHEN 'ms' THEN interval '1 millisecond'
  ELSE interval '1 day' END)
$f$;
CREATE OR REPLACE FUNCTION datepart(u text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $f$
SELECT (CASE lower(u)
  WHEN 'year' THEN extract(year FROM d) WHEN 'yy' THEN extract(year FROM d) WHEN 'yyyy' THEN extract(year FROM d)
  WHEN 'quarter' THEN extract(quarter FROM d) WHEN 'qq' THEN extract(quarter FROM d) WHEN 'q' THEN extract(quarter FROM d)
  WHEN 'month' THEN extract(month FROM d) WHEN 'mm' THEN extract(month FROM d) WHEN 'm' THEN extract(month FROM d)
  WHEN 'dayofyear' THEN extract(doy FROM d) WHEN 'dy' THEN extract(doy FROM d) WHEN 'y' THEN extract(doy FROM d)
  WHEN 'weekday' THEN extract(dow FROM d) + 1 WHEN 'dw' THEN extract(dow FROM d) + 1
  WHEN 'hour' THEN extract(hour FROM d) WHEN 'hh' THEN extract(hour FROM d)
  WHEN 'minute' THEN extract(minute FROM d) WHEN 'mi' THEN extract(minute FROM d) WHEN 'n' THEN extract(minute FROM d)
  WHEN 'second' THEN floor(extract(second FROM d)) WHEN 'ss' THEN floor(extract(second FROM d)) WHEN 's' THEN floor(extract(second FROM d))
  ELSE extract(day FROM d) END)::integer
$f$;
"

End Module
