' Stand-in for SQL Server, used because SQL Server cannot be had on this machine.
' A small TDS 7.4 server for Mono's System.Data.SqlClient that keeps its data in SQLite.
' Usage: mono SqlServerStandIn.exe PORT SCHEMA.sql DATAFILE.db [USER [PASSWORD]]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program
    Public DbPath As String, User As String = "sa", Password As String = "StandIn#1"

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: mono SqlServerStandIn.exe PORT SCHEMA.sql DATAFILE.db [USER [PASSWORD]]")
            Return 2
        End If
        DbPath = Path.GetFullPath(args(2))
        If args.Length > 3 Then User = args(3)
        If args.Length > 4 Then Password = args(4)
        LoadSchema(args(1), DbPath)
        ' Listens on loopback only, so only clients on the same machine can connect; SQL Server
        ' can listen on any interface.
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SqlServerStandIn listening on 127.0.0.1:" & args(0) & ", data in " & DbPath)
        Do
            Dim s As New TdsSession(listener.AcceptTcpClient())
            Call New Thread(AddressOf s.Run) With {.IsBackground = True}.Start()
        Loop
    End Function
End Module

''' <summary>One client connection: its packets, login, and requests, on its own thread and SQLite connection.</summary>
Public Class TdsSession
    ReadOnly client As TcpClient
    Dim st As NetworkStream, packetSize As Integer = 4096, ex As Executor

    Public Sub New(c As TcpClient)
        client = c
    End Sub

    Public Sub Run()
        Try
            st = client.GetStream()
            Do
                Dim typ, status As Integer, d = ReadMessage(typ, status)
                If d Is Nothing Then Exit Do
                Dim o As New TdsOut
                If typ = 18 Then
                    o.B(Prelogin())
                ElseIf typ = 16 Then
                    If Not Login(d, o) Then Send(o) : Exit Do
                ElseIf typ = 6 Then
                    o.Done(&HFD, &H20, 0, 0)                 ' attention: the request has already been answered
                ElseIf ex IsNot Nothing Then
                    If (status And 8) <> 0 Then ex.Reset()     ' sp_reset_connection from the pool
                    Try
                        Request(typ, d, o)
                    Catch e As Exception                      ' a request the stand-in cannot read
                        o = New TdsOut : o.Err(e) : o.Done(&HFD, 2, 0, 0)
                    End Try
                End If
                Send(o)
            Loop
        Catch e As Exception When TypeOf e Is IOException OrElse TypeOf e Is SocketException OrElse TypeOf e Is ObjectDisposedException
        Catch e As Exception
            Console.Error.WriteLine("SqlServerStandIn: connection ended: " & e.ToString())
        Finally
            Try
                If ex IsNot Nothing Then ex.Reset() : ex.Db.Dispose()
            Catch
            End Try
            client.Close()
        End Try
    End Sub

    Private Sub Request(typ As Integer, d As Byte(), o As TdsOut)
        Dim r As New TdsIn(d)
        r.SkipHeaders()
        Select Case typ
            Case 1      ' SQL batch
                Dim ok = ex.RunBatch(Lex(r.Str((d.Length - r.P) \ 2)), o, &HFD)
                o.Done(&HFD, If(ok, 0, 2), 0, 0)
            Case 3      ' RPC: one call, by ProcID (10 = sp_executesql) or by name
                Dim n = r.U16(), name = If(n = &HFFFF, "", r.Str(n))
                If n = &HFFFF Then
                    Dim id = r.U16()
                    ' Only ProcID 10 is known. Any other id, such as those SQL Server gives its
                    ' cursor and prepare procedures, becomes a name that no procedure has and
                    ' fails.
                    name = If(id = 10, "sp_executesql", "procid " & id)
                End If
                r.U16()   ' option flags
                Dim ps As New List(Of RpcParam)
                While r.More() AndAlso r.D(r.P) <> &H80 AndAlso r.D(r.P) <> &HFF AndAlso r.D(r.P) <> &HFE
                    Dim p As New RpcParam With {.Name = r.BStr(), .Status = r.U8()}
                    p.Type = r.ReadType() : p.Value = r.ReadValue(p.Type)
                    ps.Add(p)
                End While
                ex.RunRpc(name, ps, o)
            Case 14     ' transaction manager: 5 begin, 7 commit, 8 rollback, 9 save
                Dim kind = r.U16()
                Try
                    Select Case kind
                        Case 5
                            r.U8() : ex.Begin()
                            o.EnvBin(8, BitConverter.GetBytes(ex.TranId), {})
                        Case 7, 8
                            Dim name = If(r.More(), r.BStr(), ""), flags = If(r.More(), r.U8(), 0), id = BitConverter.GetBytes(ex.TranId)
                            If kind = 7 Then
                                ex.Commit() : o.EnvBin(9, {}, id)
                            ElseIf ex.Rollback(name) Then
                                o.EnvBin(10, {}, id)
                            End If
                            If (flags And 1) <> 0 Then ex.Begin() : o.EnvBin(8, BitConverter.GetBytes(ex.TranId), {})
                        Case 9
                            ex.Save(r.BStr())
                        Case Else
                            Throw New SqlErr(50000, "Transaction request " & kind & " is not supported by the SQL Server stand-in.")
                    End Select
                    o.Done(&HFD, 0, 0, 0)
                Catch e As Exception
                    o.Err(e) : o.Done(&HFD, 2, 0, 0)
                End Try
            Case Else
                Throw New SqlErr(50000, "TDS packet type " & typ & " is not supported by the SQL Server stand-in.")
        End Select
    End Sub

    ''' <summary>PRELOGIN answer: version, encryption NOT_SUP (so no TLS starts), no instance, no MARS.</summary>
    Private Shared Function Prelogin() As Byte()
        ' Encryption is always reported as not supported, so a client that requires encryption
        ' cannot connect, whereas SQL Server can offer TLS.
        Dim opts = {New Byte() {0, 15, 0, 7, &HD0, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {4, 0}}
        Dim head As New MemoryStream, data As New MemoryStream, off = opts.Length * 5 + 1
        For Each op In opts
            Dim at = off + CInt(data.Length)
            head.Write({op(0), CByte(at >> 8), CByte(at And 255), 0, CByte(op.Length - 1)}, 0, 5)
            data.Write(op, 1, op.Length - 1)
        Next
        head.WriteByte(&HFF) : data.WriteTo(head)
        Return head.ToArray()
    End Function

    ''' <summary>LOGIN7: checks the SQL login, then LOGINACK with the database, collation and packet size.</summary>
    Private Function Login(d As Byte(), o As TdsOut) As Boolean
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2)
        Dim pw = d.Skip(BitConverter.ToUInt16(d, 44)).Take(BitConverter.ToUInt16(d, 46) * 2).Select(Function(b) CByte((((b Xor &HA5) << 4) And &HF0) Or ((b Xor &HA5) >> 4))).ToArray()
        Dim us = field(40), db = field(68)
        ' Only the single user name and password given on the command line, or the defaults, are
        ' accepted; SQL Server checks against its logins.
        If Not us.Equals(User, StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(pw) <> Password Then
            o.Err(New SqlErr(18456, "Login failed for user '" & us & "'."), 14) : o.Done(&HFD, 2, 0, 0)
            Return False
        End If
        ex = New Executor(DbPath)
        Dim asked = BitConverter.ToInt32(d, 8)
        packetSize = If(asked = 0, 4096, Math.Max(512, Math.Min(32767, asked)))
        ' An empty database name gets a fixed name rather than the login's default database. Any
        ' name is accepted without checking that such a database exists, which SQL Server does
        ' check.
        o.EnvStr(1, If(db = "", "WoodTRACK", db), "master")
        o.EnvBin(7, Collation, {})
        o.LoginAck()
        o.EnvStr(4, packetSize.ToString(), "4096")
        o.Done(&HFD, 0, 0, 0)
        Return True
    End Function

    Private Function ReadMessage(ByRef typ As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadN(8)
            If h Is Nothing Then Return Nothing
            If first Then typ = h(0) : status = h(1) : first = False
            Dim body = ReadN(h(2) * 256 + h(3) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadN(n As Integer) As Byte()
        Dim b(n - 1) As Byte, p = 0
        While p < n
            Dim k = st.Read(b, p, n - p)
            If k <= 0 Then Return Nothing
            p += k
        End While
        Return b
    End Function

    ''' <summary>Sends a tabular-result message in packets of the negotiated size.</summary>
    Private Sub Send(o As TdsOut)
        Dim d = o.M.ToArray(), pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, d.Length - pos)
            st.Write(New Byte() {4, If(pos + n >= d.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            st.Write(d, pos, n)
            pos += n : id += 1
        Loop While pos < d.Length
        st.Flush()
    End Sub
End Class
