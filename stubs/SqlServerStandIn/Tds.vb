' Stand-in for SQL Server, used because SQL Server cannot be had on this machine.
' The TDS 7.4 pieces that Mono's System.Data.SqlClient uses: TYPE_INFO, values and tokens.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>A TDS TYPE_INFO: type byte, maximum length (0xFFFF = max, sent as PLP), precision, scale, collation.</summary>
Public Class TI
    Public T As Byte, Len As Integer, Prec As Byte, Scale As Byte, Coll As Byte() = Tds.Collation
    Public Sub New(t As Byte, Optional len As Integer = 0, Optional prec As Integer = 0, Optional scale As Integer = 0)
        Me.T = t : Me.Len = len : Me.Prec = prec : Me.Scale = scale
    End Sub
    Public Function IsChar() As Boolean
        Return T = &HE7 OrElse T = &HEF OrElse T = &HA7 OrElse T = &HAF
    End Function
    Public Function IsShortLen() As Boolean
        Return IsChar() OrElse T = &HA5 OrElse T = &HAD
    End Function
    Public Function Plp() As Boolean
        Return IsShortLen() AndAlso Len = &HFFFF
    End Function
End Class

Public Class SqlErr
    Inherits Exception
    Public Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message) : Me.Number = number
    End Sub
End Class

Public Module Tds
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    Public ReadOnly Base1900 As New DateTime(1900, 1, 1)
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public ReadOnly Ansi As Encoding = Encoding.GetEncoding(28591)
    Public Const DateFmt = "yyyy-MM-dd HH:mm:ss.fff"
    Public Const TINT As Byte = &H26, TBIT As Byte = &H68, TFLT As Byte = &H6D, TDEC As Byte = &H6A, TMONEY As Byte = &H6E
    Public Const TDATETIME As Byte = &H6F, TDATE As Byte = &H28, TTIME As Byte = &H29, TDT2 As Byte = &H2A, TGUID As Byte = &H24
    Public Const TNVARCHAR As Byte = &HE7, TVARBIN As Byte = &HA5

    Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return v
        Dim d As DateTime, s = CStr(v).Trim()
        If DateTime.TryParseExact(s, {DateFmt, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"}, Inv, DateTimeStyles.None, d) Then Return d
        Return DateTime.Parse(s, Inv)
    End Function

    Function ToText(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFmt, Inv)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        Return Convert.ToString(v, Inv)
    End Function

    Function ToBool(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return v
        If TypeOf v Is String Then Return CStr(v).Trim() = "1" OrElse String.Equals(CStr(v).Trim(), "true", StringComparison.OrdinalIgnoreCase)
        Return Convert.ToDouble(v) <> 0
    End Function

    ''' <summary>A parameter value as SQLite keeps it: dates as sortable text, bits as 0/1, decimals as REAL.</summary>
    Function ToDb(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return ToText(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        ' SQL Server stores decimal and money exactly, but here they become doubles, so values
        ' with more than about 15 significant digits come back rounded.
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is TimeSpan Then Return v.ToString()
        Return v
    End Function

    Function DecLen(prec As Integer) As Integer
        Return If(prec <= 9, 5, If(prec <= 19, 9, If(prec <= 28, 13, 17)))
    End Function

    ''' <summary>The TDS type for a declared T-SQL column type, or Nothing when the type is unknown.</summary>
    Function TypeFor(decl As String) As TI
        Dim m = Regex.Match(decl.ToLowerInvariant(), "^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim n = m.Groups(2).Value, a = If(n = "max", &HFFFF, If(Regex.IsMatch(n, "^\d+$"), CInt(n), 0))
        Select Case m.Groups(1).Value
            Case "int" : Return New TI(TINT, 4)
            Case "bigint", "integer" : Return New TI(TINT, 8)
            Case "smallint" : Return New TI(TINT, 2)
            Case "tinyint" : Return New TI(TINT, 1)
            Case "bit" : Return New TI(TBIT, 1)
            Case "float", "double" : Return New TI(TFLT, 8)
            Case "real" : Return New TI(TFLT, 4)
            Case "decimal", "numeric"
                Dim p = If(a = 0, 18, a)
                Return New TI(TDEC, DecLen(p), p, If(m.Groups(3).Value = "", 0, CInt(m.Groups(3).Value)))
            Case "money" : Return New TI(TMONEY, 8)
            Case "smallmoney" : Return New TI(TMONEY, 4)
            Case "datetime", "smalldatetime" : Return New TI(TDATETIME, 8)
            Case "date" : Return New TI(TDATE)
            Case "datetime2" : Return New TI(TDT2, 0, 0, If(n = "", 7, a))
            Case "time" : Return New TI(TTIME, 0, 0, If(n = "", 7, a))
            Case "uniqueidentifier" : Return New TI(TGUID, 16)
            Case "varbinary", "binary", "image", "blob" : Return New TI(TVARBIN, If(a = 0 OrElse a > 8000, &HFFFF, a))
            Case "nvarchar", "nchar", "varchar", "char", "text", "ntext", "xml", "sysname"
                ' Every character type, varchar and char included, is reported as nvarchar with
                ' twice the declared length. A missing length or one above 4000 becomes max,
                ' whereas SQL Server reports varchar, reads a bare nvarchar in a declaration as
                ' nvarchar(1) and rejects nvarchar(5000). Binary lengths above 8000 likewise
                ' become max.
                Return New TI(TNVARCHAR, If(a = 0 OrElse a > 4000, &HFFFF, a * 2))
        End Select
        Return Nothing
    End Function

    Function TimeLen(scale As Integer) As Integer
        Return If(scale <= 2, 3, If(scale <= 4, 4, 5))
    End Function
End Module

''' <summary>Reads a client message: ALL_HEADERS, strings, TYPE_INFO and typed values.</summary>
Public Class TdsIn
    Public D As Byte(), P As Integer
    Public Sub New(d As Byte())
        Me.D = d
    End Sub
    Function More() As Boolean
        Return P < D.Length
    End Function
    Function U8() As Integer
        P += 1 : Return D(P - 1)
    End Function
    Function U16() As Integer
        P += 2 : Return BitConverter.ToUInt16(D, P - 2)
    End Function
    Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(D, P, b, 0, n) : P += n : Return b
    End Function
    Function Str(chars As Integer) As String
        P += chars * 2 : Return Encoding.Unicode.GetString(D, P - chars * 2, chars * 2)
    End Function
    Function BStr() As String
        Return Str(U8())
    End Function
    Sub SkipHeaders()
        P += BitConverter.ToInt32(D, P)
    End Sub

    Function ReadType() As TI
        Dim t = New TI(U8())
        Select Case t.T
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : t.Len = U8()
            Case &H6A, &H6C : t.Len = U8() : t.Prec = U8() : t.Scale = U8()
            Case &H29, &H2A : t.Scale = U8()
            Case &H28
            Case &HA5, &HAD : t.Len = U16()
            Case &HA7, &HAF, &HE7, &HEF : t.Len = U16() : t.Coll = Bytes(5)
            Case Else : Throw New SqlErr(50000, "TDS type 0x" & Hex(t.T) & " is not supported by the SQL Server stand-in.")
        End Select
        Return t
    End Function

    Function ReadValue(t As TI) As Object
        Dim b As Byte()
        If t.Plp() Then
            If BitConverter.ToUInt64(D, P) = UInt64.MaxValue Then P += 8 : Return DBNull.Value
            P += 8
            Dim ms As New MemoryStream
            Do
                Dim n = BitConverter.ToInt32(D, P) : P += 4
                If n = 0 Then Exit Do
                ms.Write(D, P, n) : P += n
            Loop
            b = ms.ToArray()
        ElseIf t.IsShortLen() Then
            Dim n = U16()
            If n = &HFFFF Then Return DBNull.Value
            b = Bytes(n)
        Else
            Dim n = U8()
            If n = 0 Then Return DBNull.Value
            b = Bytes(n)
        End If
        Select Case t.T
            Case &HE7, &HEF : Return Encoding.Unicode.GetString(b)
            Case &HA7, &HAF : Return Ansi.GetString(b)
            Case &HA5, &HAD : Return b
            Case TINT : Return If(b.Length = 1, CObj(b(0)), If(b.Length = 2, BitConverter.ToInt16(b, 0), If(b.Length = 4, CObj(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
            Case TBIT : Return b(0) <> 0
            Case TFLT : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6A, &H6C
                Dim m(15) As Byte
                Array.Copy(b, 1, m, 0, b.Length - 1)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, t.Scale)
            Case TMONEY
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case TDATETIME
                If b.Length = 4 Then Return Base1900.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return Base1900.AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4) * 100000D / 3))
            Case TDATE : Return Day(b, 0)
            Case TDT2 : Return Day(b, b.Length - 3).AddTicks(Ticks(b, b.Length - 3, t.Scale))
            Case TTIME : Return New TimeSpan(Ticks(b, b.Length, t.Scale))
            Case TGUID : Return New Guid(b)
        End Select
        Return DBNull.Value
    End Function

    Private Shared Function Day(b As Byte(), o As Integer) As DateTime
        Return New DateTime(1, 1, 1).AddDays(b(o) Or (CInt(b(o + 1)) << 8) Or (CInt(b(o + 2)) << 16))
    End Function
    Private Shared Function Ticks(b As Byte(), n As Integer, scale As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1 : v = (v << 8) Or b(i) : Next
        Return v * CLng(10 ^ (7 - scale))
    End Function
End Class

''' <summary>Builds a server response: tokens and typed values, little-endian.</summary>
Public Class TdsOut
    Public M As New MemoryStream
    Sub B(ParamArray x As Byte())
        M.Write(x, 0, x.Length)
    End Sub
    Sub U16(v As Integer)
        B(BitConverter.GetBytes(CUShort(v)))
    End Sub
    Sub I32(v As Integer)
        B(BitConverter.GetBytes(v))
    End Sub
    Sub I64(v As Long)
        B(BitConverter.GetBytes(v))
    End Sub
    Sub Str(s As String)
        B(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub BStr(s As String)
        B(CByte(s.Length)) : Str(s)
    End Sub
    ''' <summary>A token whose body is preceded by its USHORT length.</summary>
    Sub Token(tok As Byte, body As TdsOut)
        B(tok) : U16(body.M.Length) : B(body.M.ToArray())
    End Sub

    Sub Done(tok As Byte, status As Integer, curCmd As Integer, count As Long)
        B(tok) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Sub Err(ex As Exception, Optional cls As Byte = 16)
        Dim msg = ex.Message.Replace(vbCr, "").Replace(vbLf, ": ").Replace("SQLite error: ", ""), num = 50000
        If TypeOf ex Is SqlErr Then
            num = CType(ex, SqlErr).Number
        Else
            ' Error numbers are guessed from SQLite's message text, and the first matching pattern
            ' wins. A client can therefore see a different number than SQL Server would raise for
            ' the same failure.
            For Each p In {"no such table|208", "no such column|207", "syntax error|102", "UNIQUE|2627", "PRIMARY KEY|2627", "NOT NULL|515", "locked|1222", "busy|1222"}
                If msg.Contains(p.Split("|"c)(0)) Then num = CInt(p.Split("|"c)(1)) : Exit For
            Next
        End If
        Dim o As New TdsOut
        ' The state is always 1, the procedure name empty and the line number 1, whereas SQL
        ' Server reports the real state, procedure and line.
        o.I32(num) : o.B(1, cls) : o.U16(msg.Length) : o.Str(msg) : o.BStr("SQLSTANDIN") : o.BStr("") : o.I32(1)
        Token(&HAA, o)
    End Sub

    Sub EnvStr(type As Byte, nv As String, ov As String)
        Dim o As New TdsOut
        o.B(type) : o.BStr(nv) : o.BStr(ov)
        Token(&HE3, o)
    End Sub

    Sub EnvBin(type As Byte, nv As Byte(), ov As Byte())
        Dim o As New TdsOut
        o.B(type, nv.Length) : o.B(nv) : o.B(ov.Length) : o.B(ov)
        Token(&HE3, o)
    End Sub

    Sub LoginAck()
        Dim o As New TdsOut
        o.B(1, &H74, 0, 0, 4) : o.BStr("Microsoft SQL Server") : o.B(15, 0, 7, &HD0)
        Token(&HAD, o)
    End Sub

    Sub ColMeta(types As TI(), names As String())
        B(&H81) : U16(types.Length)
        For i = 0 To types.Length - 1
            ' Every column is sent with user type 0 and flags 1, which marks it nullable. SQL
            ' Server sets these flags per column, for example clearing the nullable bit on NOT
            ' NULL columns.
            I32(0) : U16(1) : TypeInfo(types(i)) : BStr(names(i))
        Next
    End Sub

    Sub Row(types As TI(), vals As Object())
        B(&HD1)
        For i = 0 To types.Length - 1 : Value(types(i), vals(i)) : Next
    End Sub

    Sub RetStatus(v As Integer)
        B(&H79) : I32(v)
    End Sub

    Sub RetValue(ordinal As Integer, name As String, t As TI, v As Object)
        B(&HAC) : U16(ordinal) : BStr(name) : B(1) : I32(0) : U16(1) : TypeInfo(t) : Value(t, v)
    End Sub

    Sub TypeInfo(t As TI)
        B(t.T)
        Select Case t.T
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : B(t.Len)
            Case &H6A, &H6C : B(t.Len, t.Prec, t.Scale)
            Case &H29, &H2A : B(t.Scale)
            Case Else
                If t.IsShortLen() Then U16(t.Len)
                If t.IsChar() Then B(t.Coll)
        End Select
    End Sub

    Sub Value(t As TI, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        If t.IsShortLen() Then
            If isNull Then
                If t.Plp() Then I64(-1) Else U16(&HFFFF)
                Return
            End If
            Dim d As Byte() = If(TypeOf v Is Byte(), v, If(t.T = &HE7 OrElse t.T = &HEF, Encoding.Unicode, Ansi).GetBytes(ToText(v)))
            If t.Plp() Then
                I64(d.Length)
                If d.Length > 0 Then I32(d.Length) : B(d)
                I32(0)
            Else
                U16(d.Length) : B(d)
            End If
            Return
        End If
        If isNull Then B(0) : Return
        Select Case t.T
            Case TINT
                Dim n = Convert.ToInt64(v)
                B(t.Len)
                If t.Len = 1 Then B(CByte(n)) Else If t.Len = 2 Then B(BitConverter.GetBytes(CShort(n))) Else If t.Len = 4 Then I32(CInt(n)) Else I64(n)
            Case TBIT : B(1, If(ToBool(v), 1, 0))
            Case TFLT
                If t.Len = 4 Then B(4) : B(BitConverter.GetBytes(CSng(Convert.ToDouble(v)))) Else B(8) : B(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case &H6A, &H6C
                Dim d = Math.Round(Convert.ToDecimal(v), t.Scale)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ t.Scale)))
                Dim mag As New TdsOut
                mag.I32(bits(0)) : mag.I32(bits(1)) : mag.I32(bits(2)) : mag.I32(0)
                B(t.Len, If(d < 0, 0, 1)) : M.Write(mag.M.ToArray(), 0, t.Len - 1)
            Case TMONEY
                Dim n = CLng(Math.Round(Convert.ToDecimal(v) * 10000D)), x = BitConverter.GetBytes(n)
                If t.Len = 4 Then B(4) : I32(CInt(n)) Else B(8, x(4), x(5), x(6), x(7), x(0), x(1), x(2), x(3))
            Case TDATETIME
                Dim dt = ToDate(v), days = (dt.Date - Base1900).Days, tk = CLng(Math.Round(dt.TimeOfDay.Ticks * 3 / 100000D))
                If tk >= 25920000 Then days += 1 : tk = 0
                If t.Len = 4 Then B(4) : U16(days) : U16(CInt(dt.TimeOfDay.TotalMinutes)) Else B(8) : I32(days) : I32(CInt(tk))
            Case TDATE
                B(3) : Day3(ToDate(v))
            Case TDT2
                Dim dt = ToDate(v), n = TimeLen(t.Scale)
                B(n + 3) : Time(dt.TimeOfDay.Ticks, t.Scale, n) : Day3(dt)
            Case TTIME
                Dim ts = If(TypeOf v Is TimeSpan, CType(v, TimeSpan), ToDate(v).TimeOfDay), n = TimeLen(t.Scale)
                B(n) : Time(ts.Ticks, t.Scale, n)
            Case TGUID
                B(16) : B(If(TypeOf v Is Guid, CType(v, Guid), New Guid(ToText(v))).ToByteArray())
        End Select
    End Sub

    Private Sub Day3(d As DateTime)
        Dim n = (d.Date - New DateTime(1, 1, 1)).Days
        B(n And 255, (n >> 8) And 255, (n >> 16) And 255)
    End Sub
    Private Sub Time(ticks As Long, scale As Integer, n As Integer)
        M.Write(BitConverter.GetBytes(ticks \ CLng(10 ^ (7 - scale))), 0, n)
    End Sub
End Class
