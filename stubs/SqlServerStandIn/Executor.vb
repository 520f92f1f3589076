' Stand-in for SQL Server, used because SQL Server cannot be had on this machine.
' Runs T-SQL statements of one client connection on its own SQLite connection and writes the TDS results.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class RpcParam
    Public Name As String, Status As Integer, Type As TI, Value As Object
End Class

Public Class Executor
    Public Db As SqliteConnection
    ''' <summary>
    ''' Variables stay here from one SQL batch to the next, since only RunRpc clears them. In SQL
    ''' Server a variable lasts only for its batch.
    ''' </summary>
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public RowCount As Long, NoCount As Boolean, InTran As Boolean, TranId As Long
    Shared lastTranId As Long
    ReadOnly saves As New List(Of String)
    Const WaitSeconds = 10   ' how long a writer waits for another connection's transaction

    Public Sub New(path As String)
        Db = New SqliteConnection("Data Source=" & path & ";Version=3;Journal Mode=WAL")   ' Open sets the journal mode, DELETE unless told
        Db.Open()
        Run("PRAGMA busy_timeout=" & WaitSeconds * 1000)
    End Sub

    Public Function Run(sql As String) As Integer
        Using c = Db.CreateCommand()
            c.CommandText = sql : c.CommandTimeout = WaitSeconds
            Return c.ExecuteNonQuery()
        End Using
    End Function

    ' ---- transactions (transaction manager requests) ----
    Public Sub Begin()
        Run("BEGIN IMMEDIATE")   ' takes the write lock now, so two transactions cannot deadlock on a lock upgrade
        InTran = True : saves.Clear() : TranId = Interlocked.Increment(lastTranId)
    End Sub
    Public Sub Commit()
        Run("COMMIT") : InTran = False
    End Sub
    ''' <summary>Rolls back to a savepoint of that name, else the whole transaction (then returns True).</summary>
    Public Function Rollback(name As String) As Boolean
        ' A name that matches no savepoint rolls back the whole transaction. SQL Server instead
        ' rejects a name that is neither a savepoint nor the transaction's name.
        If name <> "" AndAlso saves.Contains(name) Then Run("ROLLBACK TO """ & name.Replace("""", """""") & """") : Return False
        If InTran Then Run("ROLLBACK")
        InTran = False
        Return True
    End Function
    Public Sub Save(name As String)
        Run("SAVEPOINT """ & name.Replace("""", """""") & """") : saves.Add(name)
    End Sub
    ''' <summary>sp_reset_connection, or the client went away.</summary>
    Public Sub Reset()
        ' Only the transaction and NOCOUNT are reset, and Vars are kept. SQL Server's
        ' sp_reset_connection also drops temporary tables and resets the other SET options.
        If InTran Then Rollback("")
        NoCount = False
    End Sub

    ' ---- requests ----
    ''' <summary>Runs the statements of a batch; on the first error writes an ERROR token and stops.</summary>
    Public Function RunBatch(toks As List(Of Tok), o As TdsOut, doneTok As Byte) As Boolean
        Try
            For Each st In Statements(toks)
                If Not Exec(st, o, doneTok) Then Exit For
            Next
            Return True
        Catch ex As Exception
            o.Err(ex)
            Return False
        End Try
    End Function

    ''' <summary>sp_executesql or a schema procedure called by name; output parameters come back as RETURNVALUE.</summary>
    Public Sub RunRpc(name As String, ps As List(Of RpcParam), o As TdsOut)
        Vars.Clear()
        Dim ok = False, pname = Unq(StripDbo(Lex(name)).Last().S), pr As SqlProc = Nothing
        Try
            If pname.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                For Each p In ps.Skip(2) : Vars(p.Name) = p.Value : Next
                ok = RunBatch(Lex(CStr(ps(0).Value)), o, &HFF)
            ElseIf Procs.TryGetValue(pname, pr) Then
                For Each p In ps
                    If Not pr.Params.Any(Function(d) d.Name.Equals(p.Name, StringComparison.OrdinalIgnoreCase)) Then Throw New SqlErr(8145, p.Name & " is not a parameter for procedure " & pname & ".")
                    Vars(p.Name) = p.Value
                Next
                For Each d In pr.Params.Where(Function(x) Not Vars.ContainsKey(x.Name))
                    If d.Def Is Nothing Then Throw New SqlErr(201, "Procedure or function '" & pname & "' expects parameter '" & d.Name & "', which was not supplied.")
                    Vars(d.Name) = Eval(d.Def)
                Next
                Dim nc = NoCount
                ok = RunBatch(pr.Body, o, &HFF)
                NoCount = nc
            Else
                Throw New SqlErr(2812, "Could not find stored procedure '" & pname & "'.")
            End If
        Catch ex As Exception
            o.Err(ex)
        End Try
        If ok Then
            ' The return status is always 0, even after RETURN with a value, whereas SQL Server
            ' sends the value given to RETURN.
            o.RetStatus(0)
            For i = 0 To ps.Count - 1
                If (ps(i).Status And 1) <> 0 Then o.RetValue(i, ps(i).Name, ps(i).Type, If(Vars.ContainsKey(ps(i).Name), Vars(ps(i).Name), DBNull.Value))
            Next
        End If
        o.Done(&HFE, If(ok, 0, 2), &HE0, 0)
    End Sub

    ' ---- statements ----
    Private Function Cnt() As Integer
        Return If(NoCount, 1, &H11)   ' DONE_MORE, and DONE_COUNT unless NOCOUNT is on
    End Function

    ''' <summary>Runs one statement. Returns False for RETURN.</summary>
    Public Function Exec(st As List(Of Tok), o As TdsOut, doneTok As Byte) As Boolean
        Dim w = st(0).U
        Select Case w
            Case "SET"
                If st.Count > 1 AndAlso st(1).K = "v"c Then
                    Assign(st.Skip(1).ToList(), o, doneTok, False)
                ElseIf st.Count > 2 AndAlso st(1).U = "NOCOUNT" Then
                    NoCount = st(2).U = "ON"
                End If                       ' other SET options are accepted and ignored
            Case "DECLARE"
                For Each d In SplitAt(st, 1, st.Count, ",")
                    Dim eq = d.FindIndex(Function(x) x.Is_("="))
                    ' The declared type is ignored, and the variable holds whatever the expression
                    ' yields. SQL Server converts the value to the declared type.
                    Vars(d(0).S) = If(eq > 0, Eval(d.Skip(eq + 1).ToList()), DBNull.Value)
                Next
            Case "RETURN" : Return False
            Case "SELECT"
                If st.Count > 2 AndAlso st(1).K = "v"c AndAlso st(2).Is_("=") Then Assign(st.Skip(1).ToList(), o, doneTok, True) Else Query(st, o, doneTok)
            Case "INSERT", "UPDATE", "DELETE"
                Using c = Cmd(Translate(st))
                    RowCount = c.ExecuteNonQuery()
                End Using
                o.Done(doneTok, Cnt(), If(w = "INSERT", &HC3, If(w = "DELETE", &HC4, &HC5)), RowCount)
            Case Else
                If w = "CREATE" AndAlso st(1).U = "TABLE" Then Run(CreateTable(StripDbo(st))) : Return True
                Using c = Cmd(Translate(st)) : c.ExecuteNonQuery() : End Using
        End Select
        Return True
    End Function

    ''' <summary>A SQLite command for the statement, its T-SQL variables bound as parameters.</summary>
    Private Function Cmd(st As List(Of Tok)) As SqliteCommand
        Dim c = Db.CreateCommand(), ts As New List(Of Tok)
        c.CommandTimeout = WaitSeconds
        For Each t In st
            If t.K = "v"c Then
                Dim n = "@" & If(t.S.StartsWith("@@"), "g_", "v_") & t.S.TrimStart("@"c).ToLowerInvariant()
                If Not c.Parameters.Contains(n) Then c.Parameters.Add(New SqliteParameter(n, ToDb(GetVar(t.S))))
                ts.Add(New Tok("w"c, n))
            Else
                ts.Add(t)
            End If
        Next
        c.CommandText = SqlText(ts)
        Return c
    End Function

    Private Function GetVar(n As String) As Object
        Select Case n.ToUpperInvariant()
            Case "@@ROWCOUNT" : Return RowCount
            ' Only 0 or 1, where SQL Server counts each nested BEGIN TRANSACTION.
            Case "@@TRANCOUNT" : Return If(InTran, 1, 0)
            ' Always 0 in this stub, whereas SQL Server gives the number of the previous
            ' statement's error.
            Case "@@ERROR" : Return 0
        End Select
        Dim v As Object = Nothing
        If Vars.TryGetValue(n, v) Then Return v
        Throw New SqlErr(137, "Must declare the scalar variable """ & n & """.")
    End Function

    Private Shared Function Cell(r As SqliteDataReader, i As Integer) As Object
        If r.IsDBNull(i) Then Return DBNull.Value
        Try
            Return r.GetValue(i)
        Catch
            Return r.GetString(i)   ' e.g. a datetime column holding text that SQLite's parser does not take
        End Try
    End Function

    Private Function Eval(e As List(Of Tok)) As Object
        Dim q As New List(Of Tok) From {New Tok("w"c, "SELECT")}
        q.AddRange(e)
        Using c = Cmd(Translate(q)), r = c.ExecuteReader()
            Return If(r.Read(), Cell(r, 0), DBNull.Value)
        End Using
    End Function

    ''' <summary>SELECT @a = x, @b = y [FROM ...] and SET @a = x: each row read assigns the variables.</summary>
    Private Sub Assign(items As List(Of Tok), o As TdsOut, doneTok As Byte, isSelect As Boolean)
        Dim f = TopIndex(items, "FROM"), names As New List(Of String), q As New List(Of Tok) From {New Tok("w"c, "SELECT")}
        For Each it In SplitAt(items, 0, If(f < 0, items.Count, f), ",")
            If it.Count < 3 OrElse it(0).K <> "v"c OrElse Not it(1).Is_("=") Then Throw New SqlErr(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            names.Add(it(0).S)
            If q.Count > 1 Then q.Add(New Tok("p"c, ","))
            q.AddRange(it.Skip(2))
        Next
        If f >= 0 Then q.AddRange(items.Skip(f))
        Dim n = 0
        Using c = Cmd(Translate(q)), r = c.ExecuteReader()
            While r.Read()
                n += 1
                For i = 0 To names.Count - 1 : Vars(names(i)) = Cell(r, i) : Next
            End While
        End Using
        RowCount = n
        If isSelect Then o.Done(doneTok, Cnt(), &HC1, n)
    End Sub

    ''' <summary>A query: COLMETADATA typed from the declared column types, the rows, and DONE with the row count.</summary>
    Private Sub Query(st As List(Of Tok), o As TdsOut, doneTok As Byte)
        Dim tr = Translate(st)
        Using c = Cmd(tr), r = c.ExecuteReader()
            Dim n = r.FieldCount, rows As New List(Of Object()), decl(n - 1) As String, names(n - 1) As String, sch As DataTable = Nothing
            For i = 0 To n - 1
                decl(i) = r.GetDataTypeName(i) : names(i) = r.GetName(i)
                If String.Equals(decl(i), "INTEGER", StringComparison.OrdinalIgnoreCase) Then   ' an IDENTITY column: its T-SQL type was recorded from the schema
                    If sch Is Nothing Then sch = r.GetSchemaTable()
                    Dim key = sch.Rows(i)("BaseTableName").ToString() & "." & sch.Rows(i)("BaseColumnName").ToString()
                    decl(i) = If(ColTypes.ContainsKey(key), ColTypes(key), "bigint")
                End If
            Next
            While r.Read()
                Dim v(n - 1) As Object
                For i = 0 To n - 1 : v(i) = Cell(r, i) : Next
                rows.Add(v)
            End While
            If n > 0 Then
                Dim items = New List(Of String)
                If tr(0).U = "SELECT" Then
                    Dim f = TopIndex(tr, "FROM")
                    items = SplitAt(tr, If(tr(1).U = "DISTINCT" OrElse tr(1).U = "ALL", 2, 1), If(f < 0, tr.Count, f), ",").Select(Function(x) SqlText(x)).ToList()
                End If
                Dim types(n - 1) As TI
                For i = 0 To n - 1 : types(i) = PickType(decl(i), If(items.Count = n, items(i), ""), rows, i) : Next
                o.ColMeta(types, names)
                For Each v In rows : o.Row(types, v) : Next
            End If
            RowCount = rows.Count
            o.Done(doneTok, Cnt(), &HC1, RowCount)
        End Using
    End Sub

    ''' <summary>The declared type; for a computed column, the type of MAX/MIN's column, int for COUNT, else what the values are.</summary>
    Private Shared Function PickType(decl As String, expr As String, rows As List(Of Object()), i As Integer) As TI
        If String.IsNullOrEmpty(decl) Then
            Dim m = Regex.Match(expr, "^(\w+)\((.*)\)", RegexOptions.IgnoreCase)
            Dim fn = m.Groups(1).Value.ToUpperInvariant(), col = Regex.Match(m.Groups(2).Value, "(\w+)\]?\s*$").Groups(1).Value
            If fn = "COUNT" Then decl = "int"
            If (fn = "MAX" OrElse fn = "MIN") AndAlso ColTypes.ContainsKey(col) Then decl = ColTypes(col)
            If expr.StartsWith("(strftime(") Then decl = "datetime"
        End If
        Dim t = If(String.IsNullOrEmpty(decl), Nothing, TypeFor(decl))
        Dim vs = rows.Select(Function(x) x(i)).Where(Function(x) Not TypeOf x Is DBNull).ToList()
        If t Is Nothing Then
            Dim isInt = Function(x As Object) TypeOf x Is Long OrElse TypeOf x Is Integer OrElse TypeOf x Is Short OrElse TypeOf x Is Byte
            If vs.Count = 0 Then
                t = New TI(TNVARCHAR, 8000)
            ElseIf vs.All(isInt) Then
                t = New TI(TINT, If(vs.All(Function(x) CLng(x) >= Integer.MinValue AndAlso CLng(x) <= Integer.MaxValue), 4, 8))
            ElseIf vs.All(Function(x) isInt(x) OrElse TypeOf x Is Double OrElse TypeOf x Is Single OrElse TypeOf x Is Decimal) Then
                t = New TI(TFLT, 8)
            ElseIf TypeOf vs(0) Is Boolean Then
                t = New TI(TBIT, 1)
            ElseIf TypeOf vs(0) Is DateTime Then
                t = New TI(TDATETIME, 8)
            ElseIf TypeOf vs(0) Is Byte() Then
                t = New TI(TVARBIN, &HFFFF)
            Else
                t = New TI(TNVARCHAR, 2)
            End If
        End If
        If t.T = TNVARCHAR AndAlso Not t.Plp() AndAlso vs.Count > 0 Then    ' a value longer than the declared length
            Dim mx = vs.Max(Function(x) ToText(x).Length) * 2
            If mx > t.Len Then t.Len = If(mx > 8000, &HFFFF, mx)
        End If
        Return t
    End Function
End Class
