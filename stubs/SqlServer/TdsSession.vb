' SQL Server stand-in for PriceUpdate: one client connection speaking TDS 7.4 (the SQL Server
' network protocol): PRELOGIN, LOGIN7, SQL batches, transaction manager requests, attention.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class TdsSession
    Private Shared NextTx As Long = 0
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly client As TcpClient
    Private ReadOnly ns As NetworkStream
    Private packetSize As Integer = 4096
    Private engine As SqlEngine
    Private txId As Long = 0
    Private outBuf As New MemoryStream

    Public Sub New(c As TcpClient)
        client = c
        ns = c.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer, status As Integer
                Dim data As Byte() = ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                ' On a reset-connection request only an open transaction is rolled back, while SQL
                ' Server also resets other session state such as SET options and temporary tables.
                If (status And &H8) <> 0 AndAlso txId <> 0 Then EndTx(False, False) ' reset connection
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : If Not Login(data) Then Exit Do
                    Case 1 : Batch(data)
                    Case 14 : TransactionRequest(data)
                    ' Attention is answered with a DONE carrying the attention bit but cancels
                    ' nothing, because each batch has already finished before the next message is
                    ' read.
                    Case 6 : Done(&H20, 0, False)
                    ' RPC requests, which SqlClient uses for parameterized commands, fall through
                    ' to error 7311 here, while SQL Server executes them.
                    Case Else
                        ErrorToken(7311, "Request type " & type & " is not supported.", "")
                        Done(2, 0, False)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("Session ended: " & ex.ToString())
        Finally
            Try
                If engine IsNot Nothing Then
                    If txId <> 0 Then engine.Run("ROLLBACK")
                    engine.Connection.Dispose()
                End If
            Catch
            End Try
            client.Close()
        End Try
    End Sub

    ' ---- packets ----
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream
        Dim hdr(7) As Byte
        Do
            If Not ReadFully(hdr, 8) Then Return Nothing
            type = hdr(0)
            status = status Or hdr(1)
            Dim len As Integer = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(Math.Max(len - 8, 0) - 1) As Byte
            If body.Length > 0 AndAlso Not ReadFully(body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Function ReadFully(buf As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = ns.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub Flush()
        Dim data As Byte() = outBuf.ToArray()
        If data.Length = 0 Then Return
        outBuf = New MemoryStream
        Dim pos As Integer = 0, id As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = If(pos + n >= data.Length, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(6) = CByte(id And &HFF)
            Buffer.BlockCopy(data, pos, pkt, 8, n)
            ns.Write(pkt, 0, pkt.Length)
            pos += n : id += 1
        Loop While pos < data.Length
    End Sub

    ' ---- writing ----
    Private Sub B(v As Integer)
        outBuf.WriteByte(CByte(v And &HFF))
    End Sub
    Private Sub Bytes(v As Byte())
        outBuf.Write(v, 0, v.Length)
    End Sub
    Private Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub
    Private Sub U32(v As Long)
        Bytes(BitConverter.GetBytes(CUInt(v And &HFFFFFFFFL)))
    End Sub
    Private Sub U64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Private Sub BVarChar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub USVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    ''' <summary>A token with a 2-byte length: the body is written by fill.</summary>
    Private Sub LengthToken(token As Integer, fill As Action)
        Dim saved As MemoryStream = outBuf
        outBuf = New MemoryStream
        fill()
        Dim body As Byte() = outBuf.ToArray()
        outBuf = saved
        B(token) : U16(body.Length) : Bytes(body)
    End Sub

    Private Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        LengthToken(&HE3, Sub()
                              B(type) : BVarChar(newValue) : BVarChar(oldValue)
                          End Sub)
    End Sub
    Private Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        LengthToken(&HE3, Sub()
                              B(type) : B(newValue.Length) : Bytes(newValue) : B(oldValue.Length) : Bytes(oldValue)
                          End Sub)
    End Sub

    Private Sub Done(status As Integer, count As Long, hasCount As Boolean, Optional isSelect As Boolean = True)
        B(&HFD) : U16(status Or If(hasCount, &H10, 0)) : U16(If(isSelect, &HC1, &HC5)) : U64(If(hasCount, count, 0))
    End Sub

    Private Sub ErrorToken(number As Integer, message As String, proc As String, Optional cls As Integer = 16)
        LengthToken(&HAA, Sub()
                              U32(number) : B(1) : B(cls) : USVarChar(message)
                              ' Line number and state are always 1, while SQL Server reports the
                              ' line of the failing statement.
                              BVarChar(Environment.MachineName) : BVarChar(proc) : U32(1)
                          End Sub)
    End Sub

    ' ---- PRELOGIN / LOGIN7 ----
    Private Sub Prelogin()
        ' options: VERSION, ENCRYPTION (ENCRYPT_NOT_SUP), INSTOPT, THREADID, MARS
        Dim opts As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0},
                                BitConverter.GetBytes(Thread.CurrentThread.ManagedThreadId), New Byte() {0}}
        ' Encryption is always answered as not supported, so a client that requires encryption
        ' cannot connect.
        Dim offset As Integer = opts.Length * 5 + 1
        For i As Integer = 0 To opts.Length - 1
            B(i) : B(offset >> 8) : B(offset) : B(0) : B(opts(i).Length)
            offset += opts(i).Length
        Next
        B(&HFF)
        For Each o In opts
            Bytes(o)
        Next
    End Sub

    Private Shared Function LoginString(data As Byte(), at As Integer, Optional password As Boolean = False) As String
        Dim off As Integer = BitConverter.ToUInt16(data, at), cch As Integer = BitConverter.ToUInt16(data, at + 2)
        If cch = 0 OrElse off + cch * 2 > data.Length Then Return ""
        Dim raw(cch * 2 - 1) As Byte
        Buffer.BlockCopy(data, off, raw, 0, raw.Length)
        If password Then
            For i As Integer = 0 To raw.Length - 1
                Dim x As Integer = raw(i) Xor &HA5
                raw(i) = CByte(((x << 4) Or (x >> 4)) And &HFF)
            Next
        End If
        Return Encoding.Unicode.GetString(raw)
    End Function

    Private Function Login(data As Byte()) As Boolean
        Dim version As UInteger = Math.Min(BitConverter.ToUInt32(data, 4), &H74000004UI)
        Dim wanted As Integer = BitConverter.ToInt32(data, 8)
        Dim user As String = LoginString(data, 40)
        Dim password As String = LoginString(data, 44, True)
        Dim dbName As String = LoginString(data, 68)
        If dbName = "" Then dbName = "master"
        ' Only the single login from the settings is checked, by exact comparison of user and
        ' password. Windows authentication sends no user name here, so it always fails.
        If user <> LoginUser OrElse password <> LoginPassword Then
            ErrorToken(18456, "Login failed for user '" & user & "'.", "", 14)
            Done(2, 0, False)
            Flush()
            Return False
        End If
        Dim file As String = Nothing
        Try
            file = Program.DatabaseFile(dbName)
        Catch ex As Exception
            Console.WriteLine("Cannot create database " & dbName & ": " & ex.Message)
        End Try
        If file Is Nothing Then
            ErrorToken(4060, "Cannot open database """ & dbName & """ requested by the login. The login failed.", "", 11)
            Done(2, 0, False)
            Flush()
            Return False
        End If
        engine = New SqlEngine(Program.OpenDatabase(file))
        EnvChange(1, dbName, "master")
        EnvChangeBytes(7, Collation, New Byte() {})
        EnvChange(2, "us_english", "")
        LengthToken(&HAD, Sub()
                              B(1)
                              Bytes(BitConverter.GetBytes(version).Reverse().ToArray())
                              BVarChar("Microsoft SQL Server")
                              Bytes(New Byte() {16, 0, 0, 0})
                          End Sub)
        If wanted >= 512 AndAlso wanted <= 32767 Then packetSize = wanted
        EnvChange(4, packetSize.ToString(), "4096")
        Done(0, 0, False)
        Flush()
        Return True
    End Function

    ' ---- requests ----
    Private Shared Function SkipHeaders(data As Byte()) As Integer
        If data.Length >= 4 Then
            Dim total As Long = BitConverter.ToUInt32(data, 0)
            If total >= 4 AndAlso total <= data.Length AndAlso total < &H10000 Then Return CInt(total)
        End If
        Return 0
    End Function

    Private Sub Batch(data As Byte())
        Dim start As Integer = SkipHeaders(data)
        Dim sql As String = Encoding.Unicode.GetString(data, start, data.Length - start)
        Try
            Dim results As List(Of SqlResult) = engine.Execute(sql)
            For i As Integer = 0 To results.Count - 1
                Dim r As SqlResult = results(i)
                If r.Columns IsNot Nothing Then WriteResultSet(r)
                Done(If(i < results.Count - 1, 1, 0), r.Count, r.Count >= 0, r.Columns IsNot Nothing)
            Next
            If results.Count = 0 Then Done(0, 0, False)
        Catch ex As Exception
            Failed(ex)
        End Try
    End Sub

    Private Sub TransactionRequest(data As Byte())
        Dim pos As Integer = SkipHeaders(data)
        Dim request As Integer = BitConverter.ToUInt16(data, pos)
        Try
            Select Case request
                Case 5 ' TM_BEGIN_XACT
                    ' The isolation level in the request is ignored. BEGIN IMMEDIATE takes
                    ' SQLite's write lock at once, so another connection's transaction waits up to
                    ' the busy timeout instead of locking per row as SQL Server does.
                    If txId <> 0 Then Throw New SqlError(3902, "A transaction is already open on this connection.")
                    BeginTx()
                Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                    If txId = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                    Dim nameLen As Integer = If(data.Length > pos + 2, data(pos + 2), 0)
                    Dim flagsAt As Integer = pos + 3 + nameLen * 2
                    Dim again As Boolean = data.Length > flagsAt AndAlso (data(flagsAt) And 1) <> 0
                    EndTx(request = 7, True)
                    If again Then BeginTx()
                ' Save-transaction requests create no savepoint, and a rollback naming a savepoint
                ' rolls back and ends the whole transaction, unlike SQL Server.
                Case Else
                    ' TM_SAVE_XACT and others: accepted without effect
            End Select
            Done(0, 0, False)
        Catch ex As Exception
            Failed(ex)
        End Try
    End Sub

    ''' <summary>Answers a failed request: its ERROR token, then DONE with the error bit.</summary>
    Private Sub Failed(ex As Exception)
        Dim e As SqlError = SqlError.FromException(ex)
        ErrorToken(e.Number, e.Message, e.Proc)
        Done(2, 0, False)
    End Sub

    Private Sub BeginTx()
        engine.Run("BEGIN IMMEDIATE")
        txId = Interlocked.Increment(NextTx)
        EnvChangeBytes(8, BitConverter.GetBytes(txId), New Byte() {})
    End Sub

    Private Sub EndTx(commit As Boolean, notify As Boolean)
        Dim old As Long = txId
        txId = 0
        If commit Then
            engine.Run("COMMIT")
        Else
            Try
                engine.Run("ROLLBACK")
            Catch
            End Try
        End If
        If notify Then EnvChangeBytes(If(commit, 9, 10), New Byte() {}, BitConverter.GetBytes(old))
    End Sub

    ' ---- result sets ----
    Private Sub WriteResultSet(r As SqlResult)
        B(&H81) : U16(r.Columns.Count)
        For Each c As SqlColumn In r.Columns
            U32(0) : U16(1) ' user type, flags: nullable
            Select Case c.Kind
                Case ColKind.Int : B(&H26) : B(4)
                Case ColKind.BigInt : B(&H26) : B(8)
                Case ColKind.Float : B(&H6D) : B(8)
                Case ColKind.Dec : B(&H6A) : B(DecLength(c.Precision)) : B(c.Precision) : B(c.Scale)
                ' Text columns are always described as nvarchar(4000), whatever length they were
                ' declared with.
                Case ColKind.Text : B(&HE7) : U16(8000) : Bytes(Collation)
                Case ColKind.TextMax : B(&HE7) : U16(&HFFFF) : Bytes(Collation)
            End Select
            BVarChar(c.Name)
        Next
        For Each row As Object() In r.Rows
            B(&HD1)
            For i As Integer = 0 To r.Columns.Count - 1
                WriteValue(r.Columns(i), row(i))
            Next
        Next
    End Sub

    Private Shared Function DecLength(precision As Integer) As Integer
        If precision <= 9 Then Return 5
        If precision <= 19 Then Return 9
        If precision <= 28 Then Return 13
        Return 17
    End Function

    Private Sub WriteValue(c As SqlColumn, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Kind
            Case ColKind.Int
                If isNull Then B(0) Else B(4) : Bytes(BitConverter.GetBytes(CInt(v)))
            Case ColKind.BigInt
                If isNull Then B(0) Else B(8) : Bytes(BitConverter.GetBytes(CLng(v)))
            Case ColKind.Float
                If isNull Then B(0) Else B(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
            Case ColKind.Dec
                If isNull Then
                    B(0)
                Else
                    Dim len As Integer = DecLength(c.Precision)
                    Dim d As Decimal = Math.Round(CDec(v), c.Scale, MidpointRounding.AwayFromZero)
                    B(len) : B(If(d < 0, 0, 1))
                    Dim n As Decimal = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale)))
                    Dim bits As Integer() = Decimal.GetBits(n)
                    Dim mag(15) As Byte
                    For k As Integer = 0 To 2
                        Buffer.BlockCopy(BitConverter.GetBytes(bits(k)), 0, mag, k * 4, 4)
                    Next
                    outBuf.Write(mag, 0, len - 1)
                End If
            Case ColKind.Text
                If isNull Then
                    U16(&HFFFF)
                Else
                    Dim b2 As Byte() = Encoding.Unicode.GetBytes(CStr(v))
                    U16(b2.Length) : Bytes(b2)
                End If
            Case ColKind.TextMax
                If isNull Then
                    U64(-1)
                Else
                    Dim b2 As Byte() = Encoding.Unicode.GetBytes(CStr(v))
                    U64(b2.Length)
                    Dim pos As Integer = 0
                    While pos < b2.Length
                        Dim n As Integer = Math.Min(8000, b2.Length - pos)
                        U32(n) : outBuf.Write(b2, pos, n)
                        pos += n
                    End While
                    U32(0)
                End If
        End Select
    End Sub
End Class
