' Stand-in for SQL Server, used because SQL Server cannot be had on this machine.
' T-SQL as the project writes it: tokens, statement splitting, the schema file, and the rewrite to SQLite.
Imports System.Text.RegularExpressions

''' <summary>A token: K is w(ord), v(ariable), s(tring), q(uoted name) or p(unctuation).</summary>
Public Class Tok
    Public ReadOnly K As Char, S As String, U As String
    Public Sub New(k As Char, s As String)
        Me.K = k : Me.S = s : U = If(k = "w"c OrElse k = "v"c, s.ToUpperInvariant(), "")
    End Sub
    Public Function Is_(p As String) As Boolean
        Return K = "p"c AndAlso S = p
    End Function
End Class

Public Class SqlFunc
    Public Params As List(Of String), Body As List(Of Tok)
End Class

Public Class ProcParam
    Public Name As String, Def As List(Of Tok)
End Class

Public Class SqlProc
    Public Params As New List(Of ProcParam), Body As List(Of Tok)
End Class

Public Module TSql
    Public Funcs As New Dictionary(Of String, SqlFunc)(StringComparer.OrdinalIgnoreCase)
    Public Procs As New Dictionary(Of String, SqlProc)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Declared T-SQL column types, by "table.column" and by "column".</summary>
    Public ColTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly AliasStop As String() = {"WHERE", "ORDER", "GROUP", "JOIN", "INNER", "LEFT", "RIGHT", "CROSS", "FULL", "OUTER", "ON", "UNION", "HAVING", "LIMIT", "EXCEPT", "INTERSECT"}
    ReadOnly ColStop As String() = {"NOT", "NULL", "IDENTITY", "PRIMARY", "DEFAULT", "CONSTRAINT", "UNIQUE", "CHECK", "REFERENCES", "COLLATE"}

    ''' <summary>Splits T-SQL into tokens; whitespace and comments are dropped, N'..' becomes '..'.</summary>
    Function Lex(s As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0
        While i < s.Length
            Dim c = s(i), j = i + 1, k = "p"c, nx = If(j < s.Length, s(j), " "c)
            If Char.IsWhiteSpace(c) Then
                k = " "c
            ElseIf c = "-"c AndAlso nx = "-"c Then
                j = s.IndexOf(vbLf, i) : j = If(j < 0, s.Length, j) : k = " "c
            ElseIf c = "/"c AndAlso nx = "*"c Then
                j = s.IndexOf("*/", i + 2) : j = If(j < 0, s.Length, j + 2) : k = " "c
            ElseIf c = "'"c OrElse c = "["c OrElse c = """"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c = "N"c OrElse c = "n"c Then i += 1 : j += 1 : c = "'"c
                Dim e = If(c = "["c, "]"c, c)
                Do
                    While j < s.Length AndAlso s(j) <> e : j += 1 : End While
                    j += 1
                    If j >= s.Length OrElse s(j) <> e Then Exit Do
                    j += 1
                Loop
                k = If(c = "'"c, "s"c, "q"c)
            ElseIf c = "@"c OrElse c = "_"c OrElse c = "#"c OrElse Char.IsLetterOrDigit(c) Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0 OrElse (s(j) = "."c AndAlso Char.IsDigit(c)))
                    j += 1
                End While
                k = If(c = "@"c, "v"c, "w"c)
            ElseIf "<>!".IndexOf(c) >= 0 AndAlso "=>".IndexOf(nx) >= 0 Then
                j += 1
            End If
            j = Math.Min(j, s.Length)
            If k <> " "c Then r.Add(New Tok(k, s.Substring(i, j - i)))
            i = j
        End While
        Return r
    End Function

    Function SqlText(t As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder, prev As Tok = Nothing
        For Each x In t
            If prev IsNot Nothing AndAlso Not prev.Is_("(") AndAlso Not prev.Is_(".") AndAlso Not (x.K = "p"c AndAlso "().,".Contains(x.S)) Then sb.Append(" "c)
            sb.Append(x.S) : prev = x
        Next
        Return sb.ToString()
    End Function

    Function Unq(s As String) As String
        If s.StartsWith("[") Then Return s.Substring(1, s.Length - 2).Replace("]]", "]")
        If s.StartsWith("""") Then Return s.Substring(1, s.Length - 2).Replace("""""", """")
        Return s
    End Function

    ''' <summary>Index of the ")" that closes the "(" at i.</summary>
    Function Closing(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If t(j).Is_("(") Then d += 1
            If t(j).Is_(")") Then d -= 1 : If d = 0 Then Return j
        Next
        Throw New SqlErr(102, "Incorrect syntax: a ')' is missing.")
    End Function

    ''' <summary>Index of the first word w outside parentheses, or -1.</summary>
    Function TopIndex(t As List(Of Tok), w As String, Optional start As Integer = 0) As Integer
        Dim d = 0
        For i = start To t.Count - 1
            If t(i).Is_("(") Then d += 1
            If t(i).Is_(")") Then d -= 1
            If d = 0 AndAlso t(i).U = w AndAlso t(i).K = "w"c Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The tokens from s to e-1 split at sep outside parentheses; empty parts are left out.</summary>
    Function SplitAt(t As List(Of Tok), s As Integer, e As Integer, sep As String) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For i = s To e - 1
            If t(i).Is_("(") Then d += 1
            If t(i).Is_(")") Then d -= 1
            If d = 0 AndAlso t(i).Is_(sep) Then r.Add(cur) : cur = New List(Of Tok) Else cur.Add(t(i))
        Next
        r.Add(cur)
        Return r.Where(Function(x) x.Count > 0).ToList()
    End Function

    ''' <summary>Splits a batch into statements at ";" and at statement keywords outside parentheses.</summary>
    Function Statements(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For Each t In toks
            If d = 0 AndAlso (t.Is_(";") OrElse (cur.Count > 0 AndAlso t.K = "w"c AndAlso StartsNew(t.U, cur))) Then
                If cur.Count > 0 Then r.Add(cur)
                cur = New List(Of Tok)
                If t.Is_(";") Then Continue For
            End If
            If t.Is_("(") Then d += 1
            If t.Is_(")") Then d -= 1
            cur.Add(t)
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Private Function StartsNew(w As String, cur As List(Of Tok)) As Boolean
        Dim first = cur(0).U, prev = cur(cur.Count - 1).U
        Select Case w
            Case "INSERT", "UPDATE", "DELETE", "DECLARE", "EXEC", "EXECUTE", "RETURN" : Return prev <> "ON"
            Case "SET" : Return first <> "UPDATE" OrElse TopIndex(cur, "SET") >= 0
            Case "SELECT"
                If {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(prev) Then Return False
                Return first <> "INSERT" OrElse TopIndex(cur, "VALUES") >= 0 OrElse TopIndex(cur, "SELECT") >= 0
        End Select
        Return False
    End Function

    Function StripDbo(t As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        For i = 0 To t.Count - 1
            If (t(i).K = "w"c OrElse t(i).K = "q"c) AndAlso String.Equals(Unq(t(i).S), "dbo", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < t.Count AndAlso t(i + 1).Is_(".") Then
                i += 1
            Else
                r.Add(t(i))
            End If
        Next
        Return r
    End Function

    ''' <summary>Replaces calls of the schema's inline table-valued functions by their bodies, parameters bound to the arguments.</summary>
    Function ExpandFunctions(t As List(Of Tok)) As List(Of Tok)
        Dim r = New List(Of Tok)(t), i = 0, f As SqlFunc = Nothing, guard = 0
        While i < r.Count - 1
            If (r(i).K = "w"c OrElse r(i).K = "q"c) AndAlso r(i + 1).Is_("(") AndAlso (i = 0 OrElse Not r(i - 1).Is_(".")) AndAlso Funcs.TryGetValue(Unq(r(i).S), f) Then
                Dim e = Closing(r, i + 1), args = SplitAt(r, i + 2, e, ","), body As New List(Of Tok) From {New Tok("p"c, "(")}
                For Each x In f.Body
                    Dim k = If(x.K = "v"c, f.Params.FindIndex(Function(p) p.ToUpperInvariant() = x.U), -1)
                    If k >= 0 AndAlso k < args.Count Then
                        body.Add(New Tok("p"c, "(")) : body.AddRange(args(k)) : body.Add(New Tok("p"c, ")"))
                    Else
                        body.Add(x)
                    End If
                Next
                body.Add(New Tok("p"c, ")"))
                If e + 1 >= r.Count OrElse r(e + 1).K = "p"c OrElse AliasStop.Contains(r(e + 1).U) Then
                    body.Add(New Tok("w"c, "AS")) : body.Add(New Tok("q"c, "[" & Unq(r(i).S) & "]"))
                End If
                r.RemoveRange(i, e - i + 1) : r.InsertRange(i, body)
                guard += 1
                ' Unlike SQL Server, whose error 217 counts how deeply calls are nested, this
                ' guard counts every expansion in the statement. So more than 100 calls to schema
                ' functions fail here even when none of them is nested.
                If guard > 100 Then Throw New SqlErr(217, "Function nesting level exceeded.")
            Else
                i += 1
            End If
        End While
        Return r
    End Function

    ''' <summary>Rewrites one T-SQL statement for SQLite. Variables stay as tokens; the executor binds them.</summary>
    Function Translate(src As List(Of Tok)) As List(Of Tok)
        Dim st = ExpandFunctions(StripDbo(src)), r As New List(Of Tok)
        For i = 0 To st.Count - 1
            Dim t = st(i)
            If t.K = "w"c AndAlso i + 1 < st.Count AndAlso st(i + 1).Is_("(") Then
                Select Case t.U
                    Case "GETDATE"
                        ' SQL Server's GETDATE returns a datetime value, but here the result is
                        ' SQLite text holding local time with milliseconds, so it compares and
                        ' sorts as a string.
                        r.AddRange(Lex("(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))")) : i += 2 : Continue For
                    Case "ISNULL" : t = New Tok("w"c, "IFNULL")
                    ' SQL Server's LEN ignores trailing spaces, while SQLite's LENGTH counts them,
                    ' so LEN('ab  ') gives 4 here instead of 2.
                    Case "LEN" : t = New Tok("w"c, "LENGTH")
                    ' SQLite's last_insert_rowid covers the whole connection rather than only the
                    ' current scope. When nothing has been inserted it gives 0 instead of SQL
                    ' Server's NULL.
                    Case "SCOPE_IDENTITY" : t = New Tok("w"c, "last_insert_rowid")
                End Select
            ElseIf t.Is_("(") AndAlso i + 2 < st.Count AndAlso st(i + 1).U = "MAX" AndAlso st(i + 2).Is_(")") AndAlso i > 0 AndAlso {"NVARCHAR", "VARCHAR", "VARBINARY"}.Contains(st(i - 1).U) Then
                i += 2 : Continue For           ' nvarchar(max) -> nvarchar
            ElseIf t.U = "@@IDENTITY" Then
                r.AddRange(Lex("last_insert_rowid()")) : Continue For
            End If
            r.Add(t)
        Next
        If r.Count < 2 Then Return r
        Select Case r(0).U
            Case "SELECT"       ' SELECT [DISTINCT] TOP (n) ... -> SELECT ... LIMIT n
                Dim k = If(r(1).U = "DISTINCT" OrElse r(1).U = "ALL", 2, 1)
                If k < r.Count AndAlso r(k).U = "TOP" Then
                    Dim lim = TakeTop(r, k)
                    r.Add(New Tok("w"c, "LIMIT")) : r.AddRange(lim)
                End If
            Case "DELETE"       ' DELETE [TOP (n)] [FROM] T rest -> DELETE FROM T WHERE rowid IN (SELECT rowid FROM T rest LIMIT n)
                Dim lim = If(r(1).U = "TOP", TakeTop(r, 1), Nothing)
                If r(1).U = "FROM" Then r.RemoveAt(1)
                Dim tbl = r(1), rest = r.Skip(2).ToList()
                r = Lex("DELETE FROM") : r.Add(tbl)
                If lim Is Nothing Then
                    r.AddRange(rest)
                Else
                    r.AddRange(Lex("WHERE rowid IN (SELECT rowid FROM")) : r.Add(tbl) : r.AddRange(rest)
                    r.Add(New Tok("w"c, "LIMIT")) : r.AddRange(lim) : r.Add(New Tok("p"c, ")"))
                End If
            Case "INSERT"
                If r(1).U <> "INTO" Then r.Insert(1, New Tok("w"c, "INTO"))
        End Select
        Return r
    End Function

    ''' <summary>Removes "TOP (n)" or "TOP n" at k and returns the tokens of n.</summary>
    Private Function TakeTop(r As List(Of Tok), k As Integer) As List(Of Tok)
        Dim e = If(r(k + 1).Is_("("), Closing(r, k + 1), k + 1)
        Dim lim = If(e = k + 1, r.GetRange(k + 1, 1), r.GetRange(k + 2, e - k - 2))
        r.RemoveRange(k, e - k + 1)
        Return lim
    End Function

    ''' <summary>Reads the schema file (batches split at GO): tables are created when the data file is new,
    ''' functions and procedures are loaded on every start.</summary>
    Sub LoadSchema(file As String, dbPath As String)
        Dim fresh = Not IO.File.Exists(dbPath), ex As New Executor(dbPath)
        Try
            If fresh Then ex.Run("BEGIN")
            For Each batch In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Dim t = StripDbo(Lex(batch))
                If t.Count = 0 Then Continue For
                Dim kind = If(t(0).U = "CREATE" AndAlso t.Count > 2, t(1).U, "")
                If kind = "TABLE" Then
                    Dim sql = CreateTable(t)
                    If fresh Then ex.Run(sql)
                ElseIf kind = "FUNCTION" Then
                    Dim e = Closing(t, 3), b = t.Skip(t.FindIndex(e, Function(x) x.U = "RETURN") + 1).ToList()
                    If b.Count > 1 AndAlso b(0).Is_("(") AndAlso Closing(b, 0) = b.Count - 1 Then b = b.GetRange(1, b.Count - 2)
                    Funcs(Unq(t(2).S)) = New SqlFunc With {.Params = SplitAt(t, 4, e, ",").Select(Function(p) p(0).S).ToList(), .Body = b}
                ElseIf kind = "PROC" OrElse kind = "PROCEDURE" Then
                    Dim a = TopIndex(t, "AS", 3), s = 3, e = a, p As New SqlProc
                    If t(3).Is_("(") AndAlso Closing(t, 3) = a - 1 Then s = 4 : e = a - 1
                    For Each d In SplitAt(t, s, e, ",")
                        Dim eq = d.FindIndex(Function(x) x.Is_("="))
                        p.Params.Add(New ProcParam With {.Name = d(0).S, .Def = If(eq < 0, Nothing, d.Skip(eq + 1).TakeWhile(Function(x) x.U <> "OUTPUT" AndAlso x.U <> "OUT" AndAlso x.U <> "READONLY").ToList())})
                    Next
                    p.Body = t.Skip(a + 1).ToList()
                    If p.Body.Count > 1 AndAlso p.Body(0).U = "BEGIN" AndAlso p.Body.Last().U = "END" Then p.Body = p.Body.GetRange(1, p.Body.Count - 2)
                    Procs(Unq(t(2).S)) = p
                ElseIf fresh Then
                    For Each st In Statements(t) : ex.Exec(st, New TdsOut, &HFD) : Next
                End If
            Next
            If fresh Then ex.Run("COMMIT")
        Catch
            ex.Db.Dispose()
            If fresh Then IO.File.Delete(dbPath)
            Throw
        End Try
        ex.Db.Dispose()
    End Sub

    ''' <summary>CREATE TABLE for SQLite; records each column's T-SQL type. IDENTITY becomes INTEGER PRIMARY KEY AUTOINCREMENT.</summary>
    Function CreateTable(t As List(Of Tok)) As String
        Dim tbl = Unq(t(2).S), defs As New List(Of String)
        For Each d In SplitAt(t, 4, Closing(t, 3), ",")
            d.RemoveAll(Function(x) x.U = "CLUSTERED" OrElse x.U = "NONCLUSTERED")
            If d(0).K = "q"c OrElse Not {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(d(0).U) Then
                Dim k = 1
                While k < d.Count AndAlso Not ColStop.Contains(d(k).U) : k += 1 : End While
                Dim typ = SqlText(d.GetRange(1, k - 1))
                ColTypes(tbl & "." & Unq(d(0).S)) = typ : ColTypes(Unq(d(0).S)) = typ
                Dim id = d.FindIndex(Function(x) x.U = "IDENTITY")
                If id > 0 Then
                    ' The seed and increment of IDENTITY(seed, increment) are dropped here. Unlike
                    ' SQL Server, the column numbers rows through SQLite AUTOINCREMENT from 1
                    ' upward by 1.
                    d.RemoveRange(id, If(id + 1 < d.Count AndAlso d(id + 1).Is_("("), Closing(d, id + 1) - id + 1, 1))
                    d.RemoveRange(1, k - 1) : d.Insert(1, New Tok("w"c, "INTEGER"))
                    Dim pk = d.FindIndex(Function(x) x.U = "KEY")
                    If pk > 0 Then d.Insert(pk + 1, New Tok("w"c, "AUTOINCREMENT")) Else d.AddRange(Lex("PRIMARY KEY AUTOINCREMENT"))
                End If
            End If
            defs.Add(SqlText(Translate(d)))
        Next
        Return "CREATE TABLE [" & tbl & "] (" & String.Join(", ", defs) & ")"
    End Function
End Module
