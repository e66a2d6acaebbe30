' Stand-in for Microsoft SQL Server for this project's tests and runs: a small TDS server over SQLite.
' This file is one client connection speaking TDS 7.4 (MS-TDS) the way Mono's SqlClient uses it:
' PRELOGIN (no encryption), LOGIN7, SQL batches, RPC sp_executesql with parameters, transaction
' manager requests and attention. The SQL itself is run by SqlEngine.

Public Class TdsSession
    ' Packet types (MS-TDS 2.2.3.1.1) and tokens (2.2.7).
    Private Const PKT_BATCH As Byte = 1, PKT_RPC As Byte = 3, PKT_REPLY As Byte = 4, PKT_ATTENTION As Byte = 6
    Private Const PKT_TRANSACTION As Byte = 14, PKT_LOGIN7 As Byte = 16, PKT_PRELOGIN As Byte = 18
    Private Const TOK_COLMETADATA As Byte = &H81, TOK_ROW As Byte = &HD1, TOK_ERROR As Byte = &HAA, TOK_LOGINACK As Byte = &HAD
    Private Const TOK_ENVCHANGE As Byte = &HE3, TOK_RETURNSTATUS As Byte = &H79
    Private Const TOK_DONE As Byte = &HFD, TOK_DONEPROC As Byte = &HFE, TOK_DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As Short = 1, DONE_ERROR As Short = 2, DONE_COUNT As Short = &H10, DONE_ATTN As Short = &H20
    ' Japanese_CI_AS: LCID 0x0411, ignore case, kana and width, sort id 0 (code page 932).
    Private Shared ReadOnly Collation As Byte() = {&H11, &H4, &HD0, &H0, &H0}

    Private ReadOnly vClient As TcpClient
    Private ReadOnly vStream As NetworkStream
    Private ReadOnly vEngine As SqlEngine
    Private ReadOnly vServerName As String
    Private ReadOnly vSpid As Integer
    Private vPacketSize As Integer = 4096
    Private vPacketId As Byte = 1
    Private vLoginDb As String = "master"
    Private vTranId As Long
    Private Shared sLastTranId As Long
    Private vOut As New MemoryStream
    Private w As New BinaryWriter(vOut)

    Public Sub New(client As TcpClient, dataDir As String, serverName As String, spid As Integer)
        vClient = client
        vClient.NoDelay = True
        vStream = client.GetStream()
        vEngine = New SqlEngine(dataDir)
        vServerName = serverName
        vSpid = spid
    End Sub

    Public Sub Run()
        Try
            Do
                Dim msgType As Byte, status As Byte
                Dim payload = ReadMessage(msgType, status)
                If payload Is Nothing Then Exit Do
                ' RESETCONNECTION (0x08) / RESETCONNECTIONSKIPTRAN (0x10): a pooled connection is reused.
                If (status And &H18) <> 0 Then ResetConnection((status And &H10) <> 0)
                Select Case msgType
                    Case PKT_PRELOGIN : SendPrelogin()
                    Case PKT_LOGIN7 : Login(payload)
                    Case PKT_BATCH : Batch(payload)
                    Case PKT_RPC : Rpc(payload)
                    Case PKT_TRANSACTION : TransactionRequest(payload)
                    Case PKT_ATTENTION
                        Done(TOK_DONE, DONE_ATTN, 0, 0)
                        Send()
                    Case Else
                        Console.WriteLine("TdsServer: unknown packet type {0}, closing the connection", msgType)
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("TdsServer: session {0} failed: {1}", vSpid, ex)
        Finally
            Try
                vEngine.Close()
            Catch
            End Try
            vClient.Close()
        End Try
    End Sub

    '======================================================================== packets

    Private Function ReadExact(count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = vStream.Read(buf, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    ''' <summary>Reads packets up to the one marked end-of-message and returns their joined data.</summary>
    Private Function ReadMessage(ByRef msgType As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim first = True
        Do
            Dim header = ReadExact(8)
            If header Is Nothing Then Return Nothing
            If first Then
                msgType = header(0)
                status = header(1)
                first = False
            End If
            Dim body = ReadExact(header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    ''' <summary>Sends what was written to the token buffer as one message, in packets of the agreed size.</summary>
    Private Sub Send(Optional msgType As Byte = PKT_REPLY)
        w.Flush()
        Dim data = vOut.ToArray()
        vOut = New MemoryStream
        w = New BinaryWriter(vOut)
        Dim offset = 0
        Do
            Dim n = Math.Min(vPacketSize - 8, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = msgType
            pkt(1) = CByte(If(last, 1, 0))
            pkt(2) = CByte((n + 8) >> 8)
            pkt(3) = CByte((n + 8) And 255)
            pkt(4) = CByte((vSpid >> 8) And 255)
            pkt(5) = CByte(vSpid And 255)
            pkt(6) = vPacketId
            vPacketId = CByte((vPacketId + 1) And 255)
            Buffer.BlockCopy(data, offset, pkt, 8, n)
            vStream.Write(pkt, 0, pkt.Length)
            offset += n
            If last Then Exit Do
        Loop
        vStream.Flush()
    End Sub

    '======================================================================== token writing

    Private Sub BVarchar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub Done(token As Byte, status As Short, curCmd As Integer, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CShort(curCmd))
        w.Write(count)
    End Sub

    Private Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        w.Write(TOK_ENVCHANGE)
        w.Write(CShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type)
        BVarchar(newValue)
        BVarchar(oldValue)
    End Sub

    ''' <summary>ENVCHANGE whose values are B_VARBYTE (collation 7, begin 8, commit 9, rollback 10).</summary>
    Private Sub EnvChangeBytes(type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(TOK_ENVCHANGE)
        w.Write(CShort(3 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(CByte(newValue.Length))
        w.Write(newValue)
        w.Write(CByte(oldValue.Length))
        w.Write(oldValue)
    End Sub

    Private Sub ErrorToken(number As Integer, message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        w.Write(TOK_ERROR)
        w.Write(CShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * vServerName.Length + 1 + 4))
        w.Write(number)
        ' Every error carries state 1 and severity 16, and the line number written below is always
        ' 1; SQL Server reports the real severity and the line of the failing statement.
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        BVarchar(vServerName)
        BVarchar("")
        w.Write(1)
        Console.WriteLine("TdsServer: error {0}: {1}", number, message)
    End Sub

    '======================================================================== login

    Private Sub SendPrelogin()
        ' Options VERSION, ENCRYPTION, INSTOPT, THREADID, MARS; then their data after the table.
        Dim opts = {New Byte() {0, 6}, New Byte() {1, 1}, New Byte() {2, 1}, New Byte() {3, 0}, New Byte() {4, 1}}
        ' The ENCRYPTION option is answered as not supported, so the login packet and all later
        ' traffic go unencrypted, unlike SQL Server, which sets up TLS at least for the login.
        Dim data = {New Byte() {14, 0, &H3, &HE8, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.Write(opts(i)(0))
            w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And 255))
            w.Write(CByte(0)) : w.Write(opts(i)(1))
            offset += opts(i)(1)
        Next
        w.Write(CByte(&HFF))
        For Each d In data
            w.Write(d)
        Next
        Send()
    End Sub

    Private Sub Login(p As Byte())
        Dim requested = BitConverter.ToInt32(p, 8)
        ' The login name is only logged and the password is never read, so any credentials are
        ' accepted, unlike SQL Server, which fails a bad login with error 18456.
        Dim user = Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, 40), 2 * BitConverter.ToUInt16(p, 42))
        Dim db = Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, 68), 2 * BitConverter.ToUInt16(p, 70))
        If db = "" Then db = "master"
        Try
            vEngine.Open(db)
        Catch ex As Exception
            ErrorToken(4060, String.Format("Cannot open database ""{0}"" requested by the login. The login failed. {1}", db, ex.Message))
            Done(TOK_DONE, DONE_ERROR, 0, 0)
            Send()
            Return
        End Try
        vLoginDb = vEngine.CurrentDb
        Console.WriteLine("TdsServer: login {0} as '{1}' to {2}", vSpid, user, db)
        EnvChange(1, db, "master")
        ' Every database reports the same fixed collation, while SQL Server reports the collation
        ' of the database that was actually opened.
        EnvChangeBytes(7, Collation, New Byte() {})
        EnvChange(2, "us_english", "")
        Dim progName = "Microsoft SQL Server"
        w.Write(TOK_LOGINACK)
        w.Write(CShort(1 + 4 + 1 + 2 * progName.Length + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarchar(progName)
        w.Write(New Byte() {14, 0, &H3, &HE8})
        Dim size = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
        EnvChange(4, size.ToString(), vPacketSize.ToString())
        Done(TOK_DONE, 0, 0, 0)
        Send()
        vPacketSize = size
    End Sub

    Private Sub ResetConnection(keepTransaction As Boolean)
        ' A reset only rolls back the open transaction and returns to the login database. SQL
        ' Server also drops temporary objects and restores session settings, and it answers with a
        ' reset acknowledgement ENVCHANGE, which this stub never sends.
        If vEngine.InTransaction AndAlso Not keepTransaction Then
            vEngine.RollbackTran(Nothing)
            vTranId = 0
        End If
        If Not vEngine.InTransaction AndAlso Not String.Equals(vEngine.CurrentDb, vLoginDb, StringComparison.OrdinalIgnoreCase) Then vEngine.Open(vLoginDb)
    End Sub

    '======================================================================== requests

    ''' <summary>Position just after ALL_HEADERS (TDS 7.2+), whose first DWORD is its own total length.</summary>
    Private Shared Function SkipHeaders(p As Byte()) As Integer
        If p.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(p, 0)
        Return If(total >= 4 AndAlso total <= p.Length, total, 0)
    End Function

    Private Sub Batch(p As Byte())
        Dim start = SkipHeaders(p)
        WriteResults(vEngine.RunBatch(Encoding.Unicode.GetString(p, start, p.Length - start), Nothing), False, True)
        Send()
    End Sub

    Private Sub Rpc(p As Byte())
        Dim r As New PayloadReader(p, SkipHeaders(p))
        Do
            Dim nameLen = r.U16()
            Dim procName As String
            If nameLen = &HFFFF Then
                procName = "#" & r.U16().ToString()
            Else
                procName = r.Chars(nameLen)
            End If
            r.U16()   ' option flags
            Dim values As New List(Of Object)
            Dim params As New Dictionary(Of String, Object)
            While Not r.AtEnd AndAlso r.Peek() <> &H80 AndAlso r.Peek() <> &HFF
                Dim name = r.Chars(r.U8())
                ' Status flags, including the by-reference bit, are skipped, so output parameters
                ' never get the RETURNVALUE tokens that SQL Server sends back for them.
                r.U8()   ' status flags
                Dim v = r.TypedValue()
                values.Add(v)
                If name <> "" Then params((If(name.StartsWith("@"), "", "@") & name).ToLowerInvariant()) = v
            End While
            Dim more = Not r.AtEnd
            If more Then r.U8()
            ' Only sp_executesql, by name or by procedure id 10, is run. Other special procedures
            ' such as sp_prepare and sp_execute get error 2812 here, though SQL Server runs them.
            If (procName = "#10" OrElse procName.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase)) AndAlso values.Count > 0 Then
                WriteResults(vEngine.RunBatch(Convert.ToString(values(0)), params), True, Not more)
            Else
                ErrorToken(2812, String.Format("Could not find stored procedure '{0}'.", procName))
                Done(TOK_DONEPROC, CShort(DONE_ERROR Or If(more, DONE_MORE, 0)), 0, 0)
            End If
            If Not more Then Exit Do
        Loop
        Send()
    End Sub

    ''' <summary>Writes each statement's tokens; a batch ends with DONE, an RPC with RETURNSTATUS and DONEPROC.</summary>
    Private Sub WriteResults(results As List(Of StmtResult), inProc As Boolean, final As Boolean)
        Dim failed = False
        For i = 0 To results.Count - 1
            Dim res = results(i)
            If res.ErrorMessage IsNot Nothing Then
                ErrorToken(res.ErrorNumber, res.ErrorMessage)
                failed = True
                Exit For
            End If
            If res.NewDb IsNot Nothing Then EnvChange(1, res.NewDb, res.OldDb)
            If res.Columns IsNot Nothing Then WriteResultSet(res)
            Dim status = CShort(If(res.HasCount, DONE_COUNT, 0))
            If inProc Then
                Done(TOK_DONEINPROC, status Or DONE_MORE, res.CurCmd, res.Count)
            Else
                Done(TOK_DONE, CShort(status Or If(i < results.Count - 1 OrElse Not final, DONE_MORE, 0)), res.CurCmd, res.Count)
            End If
        Next
        If inProc Then
            w.Write(TOK_RETURNSTATUS)
            w.Write(If(failed, 1, 0))
            Done(TOK_DONEPROC, CShort(If(failed, DONE_ERROR, 0) Or If(final, 0, DONE_MORE)), 0, 0)
        ElseIf failed OrElse results.Count = 0 Then
            Done(TOK_DONE, CShort(If(failed, DONE_ERROR, 0) Or If(final, 0, DONE_MORE)), 0, 0)
        End If
    End Sub

    Private Sub TransactionRequest(p As Byte())
        Dim r As New PayloadReader(p, SkipHeaders(p))
        Dim request = r.U16()
        Try
            Select Case request
                Case 5   ' TM_BEGIN_XACT
                    ' The isolation level and transaction name sent with TM_BEGIN_XACT are not
                    ' read, so every transaction starts with the engine's default behaviour rather
                    ' than the requested level.
                    vEngine.BeginTran()
                    BeganTransaction()
                Case 7, 8   ' TM_COMMIT_XACT, TM_ROLLBACK_XACT: name, then flags (bit 0: begin a new one)
                    Dim name = If(r.AtEnd, "", r.Chars(r.U8()))
                    Dim flags = If(r.AtEnd, 0, r.U8())
                    If request = 8 AndAlso name <> "" Then
                        vEngine.RollbackTran(name)
                    Else
                        If request = 7 Then vEngine.CommitTran() Else vEngine.RollbackTran(Nothing)
                        EnvChangeBytes(CByte(If(request = 7, 9, 10)), New Byte() {}, BitConverter.GetBytes(vTranId))
                        vTranId = 0
                        If (flags And 1) <> 0 Then
                            vEngine.BeginTran()
                            BeganTransaction()
                        End If
                    End If
                Case 9   ' TM_SAVE_XACT
                    vEngine.SaveTran(r.Chars(r.U8()))
                Case Else
                    ' Distributed-transaction requests (promote, propagate, DTC address) end here
                    ' with error 50000, whereas SQL Server supports them.
                    Throw New SqlError(50000, "Transaction manager request " & request & " is not supported.")
            End Select
            Done(TOK_DONE, 0, 0, 0)
        Catch ex As Exception
            ErrorToken(If(TypeOf ex Is SqlError, DirectCast(ex, SqlError).Number, 50000), ex.Message.Replace(vbLf, " "))
            Done(TOK_DONE, DONE_ERROR, 0, 0)
        End Try
        Send()
    End Sub

    Private Sub BeganTransaction()
        vTranId = Interlocked.Increment(sLastTranId)
        EnvChangeBytes(8, BitConverter.GetBytes(vTranId), New Byte() {})
    End Sub

    '======================================================================== result sets

    Private Sub WriteResultSet(res As StmtResult)
        w.Write(TOK_COLMETADATA)
        w.Write(CShort(res.Columns.Count))
        For Each c In res.Columns
            w.Write(0)               ' user type
            ' Every column is flagged nullable whatever its definition, while SQL Server reports
            ' the real nullability of each result column.
            w.Write(CShort(1))       ' flags: nullable
            Select Case c.Kind
                Case ColKind.Int : w.Write(New Byte() {&H26, 4})
                Case ColKind.BigInt : w.Write(New Byte() {&H26, 8})
                Case ColKind.SmallInt : w.Write(New Byte() {&H26, 2})
                Case ColKind.TinyInt : w.Write(New Byte() {&H26, 1})
                Case ColKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColKind.Decimal : w.Write(New Byte() {&H6A, 17, c.Precision, c.Scale})
                Case ColKind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case ColKind.Guid : w.Write(New Byte() {&H24, 16})
                Case ColKind.NVarChar
                    w.Write(CByte(&HE7))
                    ' Non-max nvarchar and varbinary columns always declare 8000 bytes, not the
                    ' column's declared length as SQL Server does.
                    w.Write(CUShort(If(c.IsMax, &HFFFF, 8000)))
                    w.Write(Collation)
                Case ColKind.VarBinary
                    w.Write(CByte(&HA5))
                    w.Write(CUShort(If(c.IsMax, &HFFFF, 8000)))
            End Select
            BVarchar(c.Name)
        Next
        For Each row In res.Rows
            w.Write(TOK_ROW)
            For i = 0 To res.Columns.Count - 1
                WriteValue(res.Columns(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(c As ColInfo, v As Object)
        If v Is Nothing AndAlso c.Kind <> ColKind.NVarChar AndAlso c.Kind <> ColKind.VarBinary Then
            w.Write(CByte(0))
            Return
        End If
        Select Case c.Kind
            Case ColKind.Int : w.Write(CByte(4)) : w.Write(CInt(v))
            Case ColKind.BigInt : w.Write(CByte(8)) : w.Write(CLng(v))
            Case ColKind.SmallInt : w.Write(CByte(2)) : w.Write(CShort(v))
            Case ColKind.TinyInt : w.Write(CByte(1)) : w.Write(CByte(v))
            Case ColKind.Bit : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case ColKind.Float : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case ColKind.Decimal
                Dim scaled = CDec(v)
                For s = 1 To c.Scale
                    scaled *= 10D
                Next
                Dim bits = Decimal.GetBits(Decimal.Truncate(scaled))
                w.Write(CByte(17))
                w.Write(CByte(If(scaled < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case ColKind.DateTime
                Dim dt = CDate(v)
                Dim days = (dt.Date - New DateTime(1900, 1, 1)).Days
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If ticks >= 300L * 86400 Then
                    days += 1
                    ticks = 0
                End If
                w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
            Case ColKind.Guid : w.Write(CByte(16)) : w.Write(DirectCast(v, Guid).ToByteArray())
            Case ColKind.NVarChar, ColKind.VarBinary
                Dim bytes As Byte() = Nothing
                If v IsNot Nothing Then bytes = If(c.Kind = ColKind.NVarChar, Encoding.Unicode.GetBytes(CStr(v)), DirectCast(v, Byte()))
                If Not c.IsMax Then
                    w.Write(CUShort(If(bytes Is Nothing, &HFFFF, bytes.Length)))
                    If bytes IsNot Nothing Then w.Write(bytes)
                ElseIf bytes Is Nothing Then
                    w.Write(ULong.MaxValue)      ' PLP NULL
                Else
                    w.Write(CULng(bytes.Length))  ' PLP: total length, one chunk, terminator
                    If bytes.Length > 0 Then
                        w.Write(bytes.Length)
                        w.Write(bytes)
                    End If
                    w.Write(0)
                End If
        End Select
    End Sub
End Class

''' <summary>Reads request data: RPC names, parameter TYPE_INFO and values (MS-TDS 2.2.5), turned into
''' values SQLite can bind (Long, Double, String, Byte(), Nothing).</summary>
Public Class PayloadReader
    Private ReadOnly p As Byte()
    Private pos As Integer

    Public Sub New(data As Byte(), start As Integer)
        p = data
        pos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return pos >= p.Length
        End Get
    End Property

    Public Function Peek() As Byte
        Return p(pos)
    End Function

    Public Function U8() As Byte
        pos += 1
        Return p(pos - 1)
    End Function

    Public Function U16() As Integer
        pos += 2
        Return BitConverter.ToUInt16(p, pos - 2)
    End Function

    Private Function I32() As Integer
        pos += 4
        Return BitConverter.ToInt32(p, pos - 4)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(p, pos, b, 0, n)
        pos += n
        Return b
    End Function

    Public Function Chars(n As Integer) As String
        pos += 2 * n
        Return Encoding.Unicode.GetString(p, pos - 2 * n, 2 * n)
    End Function

    ''' <summary>Little-endian unsigned integer of n bytes (n up to 8).</summary>
    Private Function UInt(n As Integer) As ULong
        Dim v As ULong = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or p(pos + i)
        Next
        pos += n
        Return v
    End Function

    Private Function Plp() As Byte()
        Dim total = UInt(8)
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim chunk = I32()
            If chunk = 0 Then Exit Do
            ms.Write(p, pos, chunk)
            pos += chunk
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function Text(b As Byte(), unicode As Boolean, coll As Byte()) As String
        If b Is Nothing Then Return Nothing
        If unicode Then Return Encoding.Unicode.GetString(b)
        Dim codePage = 1252
        If coll(4) = 0 Then
            Try
                codePage = CultureInfo.GetCultureInfo(CInt(coll(0)) Or (CInt(coll(1)) << 8) Or ((CInt(coll(2)) And &HF) << 16)).TextInfo.ANSICodePage
            Catch ex As ArgumentException
            End Try
        End If
        Return Encoding.GetEncoding(codePage).GetString(b)
    End Function

    Private Function DateValue(days As Long) As DateTime
        Return New DateTime(1, 1, 1).AddDays(days)
    End Function

    Private Function TimeValue(scale As Integer, len As Integer) As TimeSpan
        Dim units = CLng(UInt(len))
        For s = scale To 6
            units *= 10
        Next
        Return TimeSpan.FromTicks(units)
    End Function

    Private Shared Function Stamp(dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>One parameter: TYPE_INFO then its value.</summary>
    Public Function TypedValue() As Object
        Dim t = U8()
        Select Case t
            Case &H1F : Return Nothing                                   ' NULLTYPE
            Case &H30, &H34, &H38, &H7F                                  ' INT1, INT2, INT4, INT8
                Return FixedOrN(&H26, If(t = &H30, 1, If(t = &H34, 2, If(t = &H38, 4, 8))))
            Case &H32 : Return FixedOrN(&H68, 1)                         ' BIT
            Case &H3B, &H3E : Return FixedOrN(&H6D, If(t = &H3B, 4, 8))  ' FLT4, FLT8
            Case &H3A, &H3D, &H3C, &H7A                                  ' DATETIM4, DATETIME, MONEY, MONEY4
                Return FixedOrN(t, If(t = &H3A OrElse t = &H7A, 4, 8))
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24                      ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                U8()
                Dim len = U8()
                If len = 0 Then Return Nothing
                Return FixedOrN(t, len)
            Case &H6A, &H6C                                              ' DECIMALN, NUMERICN
                U8()
                U8()
                Dim scale = U8()
                Dim len = U8()
                If len = 0 Then Return Nothing
                Dim positive = U8() = 1
                Dim mag = Bytes(len - 1)
                Dim v As Double = 0
                For i = mag.Length - 1 To 0 Step -1
                    v = v * 256 + mag(i)
                Next
                ' Decimal and numeric parameters become Double, so digits beyond double precision
                ' are lost, unlike SQL Server, which keeps the exact value.
                Return If(positive, 1, -1) * v / Math.Pow(10, scale)
            Case &H28                                                    ' DATEN
                If U8() = 0 Then Return Nothing
                Return Stamp(DateValue(CLng(UInt(3))))
            Case &H29, &H2A, &H2B                                        ' TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim scale = U8()
                Dim len = U8()
                If len = 0 Then Return Nothing
                Dim timeLen = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim time = TimeValue(scale, timeLen)
                If t = &H29 Then Return time.ToString("hh\:mm\:ss\.fffffff", CultureInfo.InvariantCulture)
                Dim dt = DateValue(CLng(UInt(3))).Add(time)
                If t = &H2B Then
                    Dim offsetMinutes = CInt(UInt(2))
                    If offsetMinutes >= 32768 Then offsetMinutes -= 65536
                    Return New DateTimeOffset(dt.AddMinutes(offsetMinutes), TimeSpan.FromMinutes(offsetMinutes)).ToString("yyyy-MM-dd HH:mm:ss.fff zzz", CultureInfo.InvariantCulture)
                End If
                Return Stamp(dt)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD                      ' (N)(VAR)CHAR, (VAR)BINARY
                Dim maxLen = U16()
                Dim isText = t <> &HA5 AndAlso t <> &HAD
                Dim coll = If(isText, Bytes(5), Nothing)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = Plp()
                Else
                    Dim len = U16()
                    data = If(len = &HFFFF, Nothing, Bytes(len))
                End If
                If Not isText Then Return data
                Return Text(data, t = &HE7 OrElse t = &HEF, coll)
            Case &H23, &H63, &H22                                        ' TEXT, NTEXT, IMAGE
                I32()
                Dim coll = If(t <> &H22, Bytes(5), Nothing)
                Dim len = I32()
                Dim data = If(len = -1, Nothing, Bytes(len))
                If t = &H22 Then Return data
                Return Text(data, t = &H63, coll)
            Case Else
                ' Types not listed above, such as xml, table-valued and user-defined types, fail
                ' with this error, though SQL Server accepts them.
                Throw New SqlError(8016, String.Format("The parameter type 0x{0:X2} is not supported by this server.", t))
        End Select
    End Function

    ''' <summary>Values whose size is known: integers, bit, float, money, datetime, uniqueidentifier.</summary>
    Private Function FixedOrN(t As Byte, len As Integer) As Object
        Select Case t
            Case &H26
                Dim v = UInt(len)
                Dim bits = len * 8
                If bits > 8 AndAlso bits < 64 AndAlso (v And (1UL << (bits - 1))) <> 0 Then Return CLng(v) - (1L << bits)
                Return CLng(v)
            Case &H68 : Return CLng(U8() And 1)
            Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(Bytes(4), 0)), BitConverter.ToDouble(Bytes(8), 0))
            Case &H24 : Return New Guid(Bytes(16)).ToString("D").ToUpperInvariant()
            Case &H6E, &H3C, &H7A                                        ' money: 8 bytes are high DWORD then low DWORD
                Dim units As Long = If(len = 4, CLng(I32()), (CLng(I32()) << 32) Or CLng(CUInt(I32() And &HFFFFFFFFL)))
                Return units / 10000.0
            Case Else                                                    ' &H6F, &H3A, &H3D: datetime or smalldatetime
                If len = 4 Then
                    Dim days = U16()
                    Dim minutes = U16()
                    Return Stamp(New DateTime(1900, 1, 1).AddDays(days).AddMinutes(minutes))
                End If
                Dim d = I32()
                Dim ticks = CUInt(I32() And &HFFFFFFFFL)
                Return Stamp(New DateTime(1900, 1, 1).AddDays(d).AddTicks(CLng(ticks) * TimeSpan.TicksPerSecond \ 300))
        End Select
    End Function
End Class
