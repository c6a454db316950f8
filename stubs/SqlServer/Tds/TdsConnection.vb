' Stands in for Microsoft SQL Server: one client connection speaking TDS 7.4 (PRELOGIN without encryption, LOGIN7 with a
' SQL login, SQL batches, RPC sp_executesql, transaction manager requests, attention).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports SqlServer.Engine

Namespace Tds

    ''' <summary>
    ''' Serves one client over TDS on its own thread. Each request message is read in full and
    ''' answered with tokens built by TokenWriter: SQL goes to Executor, and its results return
    ''' through the IResultSink methods. The tokens are then sent back as reply packets. Unlike SQL
    ''' Server, it offers no encryption and runs no RPC but sp_executesql.
    ''' </summary>
    Public Class TdsConnection
        Implements IResultSink

#Region " Fields "
        Private Const PktSqlBatch As Byte = 1
        Private Const PktRpc As Byte = 3
        Private Const PktReply As Byte = 4
        Private Const PktAttention As Byte = 6
        Private Const PktTransaction As Byte = 14
        Private Const PktLogin7 As Byte = 16
        Private Const PktPrelogin As Byte = 18

        Private ReadOnly _client As TcpClient
        Private ReadOnly _stream As NetworkStream
        Private ReadOnly _session As New Session
        Private ReadOnly _out As New TokenWriter
        Private _packetSize As Integer = 4096
        Private _loggedIn As Boolean
        Private _inProc As Boolean          ' statements inside an RPC answer DONEINPROC

        Public Shared Verbose As Boolean = False
#End Region

        Public Sub New(ByVal client As TcpClient)
            _client = client
            _client.NoDelay = True
            _stream = client.GetStream
        End Sub

#Region " Loop "
        Public Sub Run()
            Try
                Do
                    Dim type As Byte, status As Byte
                    Dim msg() As Byte = ReadMessage(type, status)
                    If msg Is Nothing Then Exit Do
                    If _loggedIn AndAlso (status And &H18) <> 0 Then ResetSession()
                    Select Case type
                        Case PktPrelogin : Prelogin()
                        Case PktLogin7
                            If Not Login(msg) Then Exit Do
                        Case PktSqlBatch : SqlBatch(msg)
                        Case PktRpc : Rpc(msg)
                        Case PktTransaction : TransactionRequest(msg)
                        ' Requests run to completion before the next message is read, so an
                        ' attention only gets its acknowledging DONE here. It cannot cancel a
                        ' running batch the way SQL Server's attention does.
                        Case PktAttention
                            _out.Done(TokenWriter.TokDone, TokenWriter.DoneAttn, 0, 0)
                            Flush()
                        Case Else
                            _out.Message(TokenWriter.TokError, 50000, 1, 16, "The SQL Server stand-in does not take TDS packets of type " & type & ".")
                            _out.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
                            Flush()
                    End Select
                Loop
            Catch ex As IOException
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            Catch ex As Exception
                Console.Error.WriteLine("[session " & _session.Id & "] connection failed: " & ex.ToString)
            Finally
                Try
                    _session.Reset()
                Catch ex As Exception
                End Try
                Try
                    _client.Close()
                Catch ex As Exception
                End Try
            End Try
        End Sub

        ' A pooled connection taken again: its transaction and #temp tables go, the login's database comes back.
        Private Sub ResetSession()
            _session.Reset()
            _session.Db = Database.Get(_session.LoginDb)
        End Sub
#End Region

#Region " Packets "
        Private Function ReadExact(ByVal buf() As Byte, ByVal count As Integer) As Boolean
            Dim got As Integer = 0
            While got < count
                Dim n As Integer = _stream.Read(buf, got, count - got)
                If n <= 0 Then Return False
                got += n
            End While
            Return True
        End Function

        ' One message: the packets up to the one marked end-of-message.
        Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
            Dim ms As New MemoryStream
            Dim first As Boolean = True
            Dim head(7) As Byte
            Do
                If Not ReadExact(head, 8) Then Return Nothing
                Dim len As Integer = (CInt(head(2)) << 8) Or head(3)
                If len < 8 Then Return Nothing
                Dim body(len - 9) As Byte
                If len > 8 AndAlso Not ReadExact(body, len - 8) Then Return Nothing
                ms.Write(body, 0, len - 8)
                If first Then
                    type = head(0)
                    status = head(1)
                    first = False
                End If
                If (head(1) And 1) <> 0 Then Exit Do
            Loop
            Return ms.ToArray
        End Function

        ' Sends the tokens written so far as one reply message.
        Private Sub Flush(Optional ByVal maxPacket As Integer = 0)
            Dim data() As Byte = _out.ToArray
            _out.Clear()
            Dim size As Integer = If(maxPacket > 0, maxPacket, _packetSize) - 8
            Dim pos As Integer = 0
            Dim id As Byte = 1
            Do
                Dim n As Integer = Math.Min(size, data.Length - pos)
                Dim last As Boolean = pos + n >= data.Length
                Dim pkt(n + 7) As Byte
                pkt(0) = PktReply
                pkt(1) = If(last, CByte(1), CByte(0))
                pkt(2) = CByte((n + 8) >> 8)
                pkt(3) = CByte((n + 8) And &HFF)
                pkt(4) = CByte((_session.Id >> 8) And &HFF)
                pkt(5) = CByte(_session.Id And &HFF)
                pkt(6) = id
                pkt(7) = 0
                Array.Copy(data, pos, pkt, 8, n)
                _stream.Write(pkt, 0, pkt.Length)
                pos += n
                id = CByte((id + 1) Mod 256)
                If last Then Exit Do
            Loop
            _stream.Flush()
        End Sub
#End Region

#Region " PRELOGIN / LOGIN7 "
        ''' <summary>
        ''' The client's PRELOGIN payload is never read, so every client gets the same reply. A
        ''' client that demands encryption or MARS gets neither, where SQL Server could negotiate
        ''' them.
        ''' </summary>
        Private Sub Prelogin()
            ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
            Dim opts As New List(Of KeyValuePair(Of Byte, Byte()))
            opts.Add(New KeyValuePair(Of Byte, Byte())(0, New Byte() {15, 0, &H7, &HD0, 0, 0}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(1, New Byte() {2}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(2, New Byte() {0}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(3, New Byte() {}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(4, New Byte() {0}))
            Dim offset As Integer = opts.Count * 5 + 1
            For Each o As KeyValuePair(Of Byte, Byte()) In opts
                _out.B(o.Key)
                _out.B(CByte(offset >> 8)) : _out.B(CByte(offset And &HFF))
                _out.B(CByte(o.Value.Length >> 8)) : _out.B(CByte(o.Value.Length And &HFF))
                offset += o.Value.Length
            Next
            _out.B(&HFF)
            For Each o As KeyValuePair(Of Byte, Byte()) In opts
                _out.Bytes(o.Value)
            Next
            Flush()
        End Sub

        Private Function Login(ByVal msg() As Byte) As Boolean
            Try
                Dim field = Function(at As Integer) As String
                                Dim ib As Integer = BitConverter.ToUInt16(msg, at)
                                Dim cch As Integer = BitConverter.ToUInt16(msg, at + 2)
                                If cch = 0 OrElse ib + cch * 2 > msg.Length Then Return ""
                                Return Encoding.Unicode.GetString(msg, ib, cch * 2)
                            End Function
                Dim requested As Integer = BitConverter.ToInt32(msg, 8)
                Dim user As String = field(40)
                Dim dbName As String = field(68)
                Dim sspi As Integer = BitConverter.ToUInt16(msg, 80)
                ' Only the user name, database, packet size and SSPI length are read from LOGIN7.
                ' The password field is skipped, so any non-empty user name logs in, and
                ' integrated security is always refused; both differ from SQL Server.
                If sspi > 0 OrElse user = "" Then
                    LoginFailed(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication. (The SQL Server stand-in takes SQL logins: User ID=...;Password=...)")
                    Return False
                End If
                If dbName = "" Then dbName = "master"
                _session.UserName = user
                _session.LoginDb = dbName
                _session.Db = Database.Get(dbName)
                SyncLock _session.Db.Gate
                    Dim touch As Object = _session.Db.Conn
                End SyncLock
                _packetSize = Math.Max(512, Math.Min(32767, If(requested <= 0, 4096, requested)))
                _out.EnvChange(1, _session.Db.Name, "master")
                _out.Message(TokenWriter.TokInfo, 5701, 2, 0, "Changed database context to '" & _session.Db.Name & "'.")
                _out.EnvChangeBin(7, TokenWriter.Collation, New Byte() {})
                _out.EnvChange(2, "us_english", "")
                _out.LoginAck()
                _out.EnvChange(4, _packetSize.ToString, "4096")
                _out.Done(TokenWriter.TokDone, 0, 0, 0)
                Flush(4096)
                _loggedIn = True
                If Verbose Then Console.WriteLine("[session " & _session.Id & "] login " & user & " to " & dbName)
                Return True
            Catch ex As SqlError
                LoginFailed(ex.Number, ex.Message)
            Catch ex As Exception
                LoginFailed(18456, "Login failed for user. (" & ex.Message & ")")
            End Try
            Return False
        End Function

        Private Sub LoginFailed(ByVal number As Integer, ByVal text As String)
            Console.Error.WriteLine("[session " & _session.Id & "] login failed: " & text)
            _out.Message(TokenWriter.TokError, number, 1, 14, text)
            _out.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
            Flush(4096)
        End Sub
#End Region

#Region " Requests "
        Private Sub SqlBatch(ByVal msg() As Byte)
            Dim r As New PayloadReader(msg)
            r.SkipAllHeaders()
            Dim sql As String = Encoding.Unicode.GetString(r.Rest)
            If Verbose Then Console.WriteLine("[session " & _session.Id & "] batch: " & Shorten(sql))
            _inProc = False
            Try
                Dim executor As New Executor(_session, Me)
                executor.Run(sql)
            Catch e As Exception
                [Error](New SqlError(50000, "The SQL Server stand-in failed: " & e.Message))
            End Try
            _out.Done(TokenWriter.TokDone, 0, 0, 0)
            Flush()
        End Sub

        Private Sub Rpc(ByVal msg() As Byte)
            Dim r As New PayloadReader(msg)
            r.SkipAllHeaders()
            Do
                Dim procName As String
                Dim nameLen As Integer = r.U16()
                If nameLen = &HFFFF Then
                    Dim id As Integer = r.U16()
                    ' Of the well-known procedure ids only 10, sp_executesql, is recognised. Any
                    ' other id becomes "#" followed by the number and is answered with error 2812.
                    procName = If(id = 10, "sp_executesql", "#" & id)
                Else
                    procName = r.UnicodeChars(nameLen)
                End If
                r.U16()   ' option flags
                Dim params As New List(Of RpcParam)
                Dim failed As SqlError = Nothing
                Try
                    While Not r.AtEnd
                        Dim peek As Byte = msg(r.Position)
                        If peek = &H80 OrElse peek = &HFF OrElse peek = &HFE Then Exit While
                        params.Add(r.Param())
                    End While
                Catch ex As SqlError
                    failed = ex
                End Try
                _inProc = True
                If failed IsNot Nothing Then
                    [Error](failed)
                ElseIf Not String.Equals(procName, "sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse params.Count = 0 Then
                    [Error](New SqlError(2812, "Could not find stored procedure '" & procName & "'. (The SQL Server stand-in runs sp_executesql only.)"))
                Else
                    ' params(1), the declaration list, is never read, so each parameter's type
                    ' comes from its TYPE_INFO alone. SQL Server instead checks the values against
                    ' that declaration.
                    Dim sql As String = AsText(params(0).Value)
                    If Verbose Then Console.WriteLine("[session " & _session.Id & "] rpc: " & Shorten(sql) & String.Concat(params.Skip(2).Select(Function(p) " " & p.Name & "=" & AsText(If(p.Value, "")))))
                    Try
                        Dim executor As New Executor(_session, Me)
                        For k As Integer = 2 To params.Count - 1
                            executor.AddParameter(params(k).Name, params(k).Type, params(k).Value)
                        Next
                        executor.Run(sql)
                    Catch e As Exception
                        [Error](New SqlError(50000, "The SQL Server stand-in failed: " & e.Message))
                    End Try
                End If
                ' The return status is always 0 and no RETURNVALUE tokens are written, so unlike
                ' SQL Server, output parameters get no value back.
                _out.ReturnStatus(0)
                _inProc = False
                Dim more As Boolean = Not r.AtEnd AndAlso (msg(r.Position) = &H80 OrElse msg(r.Position) = &HFF OrElse msg(r.Position) = &HFE)
                _out.Done(TokenWriter.TokDoneProc, If(more, TokenWriter.DoneMore, 0US), &HE0, 0)
                If Not more Then Exit Do
                r.U8()
            Loop
            Flush()
        End Sub

        Private Sub TransactionRequest(ByVal msg() As Byte)
            Dim r As New PayloadReader(msg)
            r.SkipAllHeaders()
            Dim kind As Integer = r.U16()
            _inProc = False
            Try
                Select Case kind
                    Case 5      ' begin
                        If Not r.AtEnd Then r.U8()
                        If _session.TranCount > 0 Then Throw New SqlError(50000, "A transaction is already open on this connection.")
                        SyncLock _session.Db.Gate
                            _session.Begin()
                        End SyncLock
                        TranBegin(_session.Descriptor)
                    Case 7      ' commit
                        If _session.TranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                        Dim old As Long = _session.Descriptor
                        Dim ended As Boolean
                        SyncLock _session.TxnDb.Gate
                            ended = _session.Commit()
                        End SyncLock
                        If ended Then TranEnd(True, old)
                    Case 8      ' rollback [to savepoint]
                        Dim name As String = If(r.AtEnd, "", r.BVarChar())
                        If _session.TranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                        If name <> "" Then
                            SyncLock _session.TxnDb.Gate
                                _session.TxnDb.RollbackToSave(_session, name)
                            End SyncLock
                        Else
                            Dim old As Long = _session.Descriptor
                            SyncLock _session.TxnDb.Gate
                                _session.Rollback()
                            End SyncLock
                            TranEnd(False, old)
                        End If
                    Case 9      ' save
                        Dim name As String = r.BVarChar()
                        If _session.TranCount = 0 Then Throw New SqlError(628, "Cannot issue SAVE TRANSACTION when there is no active transaction.")
                        SyncLock _session.TxnDb.Gate
                            _session.TxnDb.SaveTran(_session, name)
                        End SyncLock
                    Case Else
                        Throw New SqlError(50000, "The SQL Server stand-in does not take transaction manager request " & kind & ".")
                End Select
                _out.Done(TokenWriter.TokDone, 0, 0, 0)
            Catch ex As SqlError
                [Error](ex)
                _out.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
            Catch ex As Exception
                [Error](New SqlError(50000, "The SQL Server stand-in failed: " & ex.Message))
                _out.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
            End Try
            Flush()
        End Sub
#End Region

#Region " IResultSink "
        Public Sub Result(ByVal rs As ResultSet) Implements IResultSink.Result
            _out.ColMetadata(rs)
            For Each row As Object() In rs.Rows
                _out.Row(rs, row)
                If _out.Length > 4 * 1024 * 1024 Then FlushPartial()
            Next
        End Sub

        ' Long results go out while they are written (all packets but the last lack end-of-message).
        Private Sub FlushPartial()
            Dim data() As Byte = _out.ToArray
            Dim size As Integer = _packetSize - 8
            Dim whole As Integer = (data.Length \ size) * size
            If whole = 0 Then Return
            Dim pos As Integer = 0
            While pos < whole
                Dim pkt(size + 7) As Byte
                pkt(0) = PktReply
                pkt(1) = 0
                pkt(2) = CByte((size + 8) >> 8)
                pkt(3) = CByte((size + 8) And &HFF)
                pkt(6) = 1
                Array.Copy(data, pos, pkt, 8, size)
                _stream.Write(pkt, 0, pkt.Length)
                pos += size
            End While
            Dim rest(data.Length - whole - 1) As Byte
            Array.Copy(data, whole, rest, 0, rest.Length)
            _out.Clear()
            _out.Bytes(rest)
        End Sub

        Public Sub Done(ByVal curCmd As Integer, ByVal count As Long, ByVal hasCount As Boolean, ByVal isError As Boolean) Implements IResultSink.Done
            Dim status As Integer = TokenWriter.DoneMore
            If hasCount Then status = status Or TokenWriter.DoneCount
            If isError Then status = status Or TokenWriter.DoneError
            If _session.TranCount > 0 Then status = status Or TokenWriter.DoneInXact
            _out.Done(If(_inProc, TokenWriter.TokDoneInProc, TokenWriter.TokDone), status, curCmd, count)
        End Sub

        Public Sub [Error](ByVal e As SqlError) Implements IResultSink.Error
            _out.Message(TokenWriter.TokError, e.Number, e.State, e.Class, e.Message)
        End Sub

        Public Sub Info(ByVal message As String) Implements IResultSink.Info
            _out.Message(TokenWriter.TokInfo, 0, 1, 0, message)
        End Sub

        Public Sub TranBegin(ByVal descriptor As Long) Implements IResultSink.TranBegin
            _out.EnvChangeBin(8, BitConverter.GetBytes(descriptor), New Byte() {})
        End Sub

        Public Sub TranEnd(ByVal committed As Boolean, ByVal descriptor As Long) Implements IResultSink.TranEnd
            _out.EnvChangeBin(If(committed, CByte(9), CByte(10)), New Byte() {}, BitConverter.GetBytes(descriptor))
        End Sub

        Public Sub DatabaseChanged(ByVal newDb As String, ByVal oldDb As String) Implements IResultSink.DatabaseChanged
            _out.EnvChange(1, newDb, oldDb)
        End Sub
#End Region

    End Class

End Namespace
