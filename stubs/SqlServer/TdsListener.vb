' Stand-in (test double) for the company's SQL Server: the TDS listener on 127.0.0.1 at the port of
' Settings.Server, which serves System.Data.SqlClient. One thread per client connection handles
' prelogin, login7 (user sa and Settings.SaPassword), SQL batches, sp_executesql RPCs, transaction
' manager requests and attention; statements run on the shared engine.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SqlServerStandIn

    Friend NotInheritable Class TdsListener

        ''' <summary>Starts listening on a background thread; warns when the port is taken.</summary>
        Friend Shared Sub Start(engine As Engine)
            Dim server = Settings.Server
            Dim comma = server.LastIndexOf(","c)
            Dim port = If(comma < 0, 1433, Integer.Parse(server.Substring(comma + 1).Trim()))
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            Try
                listener.Start()
            Catch ex As SocketException
                Console.Error.WriteLine("SQL Server stand-in: cannot listen on 127.0.0.1:{0} ({1}); SqlClient reaches whatever listens there.", port, ex.Message)
                Return
            End Try
            Dim thread As New Thread(Sub() Accept(listener, engine)) With {.IsBackground = True, .Name = "SQL Server stand-in listener"}
            thread.Start()
        End Sub

        Private Shared Sub Accept(listener As TcpListener, engine As Engine)
            Do
                Dim client = listener.AcceptTcpClient()
                Dim session As New TdsSession(client, engine)
                Dim thread As New Thread(AddressOf session.Run) With {.IsBackground = True, .Name = "SQL Server stand-in session"}
                thread.Start()
            Loop
        End Sub

    End Class

    ''' <summary>One client connection. It is also the owner of the transaction levels it begins.</summary>
    Friend NotInheritable Class TdsSession

        Private Const PacketSize As Integer = 4096
        Private ReadOnly _client As TcpClient
        Private ReadOnly _stream As NetworkStream
        Private ReadOnly _engine As Engine
        Private _packetId As Integer
        Private _transactionId As Long

        Friend Sub New(client As TcpClient, engine As Engine)
            _client = client
            _client.NoDelay = True ' replies go out at once, not after the client's delayed acknowledgement
            _stream = client.GetStream()
            _engine = engine
        End Sub

        Friend Sub Run()
            Try
                Do
                    Dim type = 0
                    Dim status = 0
                    Dim body = ReadMessage(type, status)
                    If body Is Nothing Then Exit Do
                    ' A pooled connection handed to a new user starts afresh (RESETCONNECTION flags).
                    If (status And &H18) <> 0 Then RollbackOpen()
                    ' Message types not handled here, such as bulk load, get no reply at all,
                    ' while SQL Server answers them.
                    Select Case type
                        Case &H12 : Send(PreloginReply())
                        Case &H10 : If Not Login(body) Then Exit Do
                        Case &H1 : Send(BatchReply(Encoding.Unicode.GetString(body, HeadersLength(body), body.Length - HeadersLength(body)), Nothing, False))
                        Case &H3 : Send(RpcReply(body))
                        Case &HE : Send(TransactionReply(body))
                        ' Attention gets its DONE at once and cancels nothing, because each
                        ' request has already been answered before the next message is read; SQL
                        ' Server stops the request that is still running.
                        Case &H6
                            Dim w As New TdsWriter()
                            w.Done(TdsWriter.DoneAttention)
                            Send(w)
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            Catch ex As ObjectDisposedException
            Catch ex As Exception
                Console.Error.WriteLine("SQL Server stand-in: connection dropped after an unexpected error: " & ex.ToString())
            Finally
                RollbackOpen()
                _client.Close()
            End Try
        End Sub

        ''' <summary>Rolls back what the client left open (it closed, or its pooled connection was reset).</summary>
        Private Sub RollbackOpen()
            Try
                If _engine.TransactionDepth(Me) > 0 Then _engine.Rollback(Me)
            Catch ex As EngineException
                Console.Error.WriteLine("SQL Server stand-in: rolling back a closed connection's transaction failed: " & ex.Message)
            End Try
        End Sub

        ' ---------------------------------------------------------------- packets

        ''' <summary>The body of the next message (its packets joined); Nothing when the client closed.</summary>
        Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
            Dim body As New MemoryStream()
            Dim header(7) As Byte
            Do
                If Not ReadExactly(header, 8) Then Return Nothing
                type = header(0)
                status = header(1) Or (status And &H18)
                Dim length = (CInt(header(2)) << 8) Or header(3)
                Dim data(length - 9) As Byte
                If Not ReadExactly(data, length - 8) Then Return Nothing
                body.Write(data, 0, data.Length)
            Loop Until (header(1) And 1) = 1
            Return body.ToArray()
        End Function

        Private Function ReadExactly(buffer As Byte(), count As Integer) As Boolean
            Dim done = 0
            While done < count
                Dim n = _stream.Read(buffer, done, count - done)
                If n <= 0 Then Return False
                done += n
            End While
            Return True
        End Function

        ''' <summary>Sends the tokens as reply packets (type 4) of at most PacketSize bytes.</summary>
        Private Sub Send(tokens As TdsWriter)
            Dim data = tokens.ToArray()
            Dim offset = 0
            Do
                Dim size = Math.Min(PacketSize - 8, data.Length - offset)
                Dim last = offset + size >= data.Length
                _packetId = (_packetId + 1) And &HFF
                ' Every packet carries SPID 51, whereas SQL Server puts each session's own id in
                ' the header.
                Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 51, CByte(_packetId), 0}
                _stream.Write(header, 0, 8)
                _stream.Write(data, offset, size)
                offset += size
                If last Then Exit Do
            Loop
            _stream.Flush()
        End Sub

        ''' <summary>The length of ALL_HEADERS at the start of a batch, RPC or transaction request.</summary>
        Private Shared Function HeadersLength(body As Byte()) As Integer
            If body.Length < 4 Then Return 0
            Return BitConverter.ToInt32(body, 0)
        End Function

        ' ---------------------------------------------------------------- prelogin and login

        ''' <summary>VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS (off).</summary>
        Private Shared Function PreloginReply() As TdsWriter
            Dim w As New TdsWriter()
            Dim options = {New Integer() {0, 26, 6}, New Integer() {1, 32, 1}, New Integer() {2, 33, 1}, New Integer() {3, 34, 0}, New Integer() {4, 34, 1}}
            For Each o In options
                w.U8(o(0))
                w.U8(o(1) >> 8) : w.U8(o(1))
                w.U8(o(2) >> 8) : w.U8(o(2))
            Next
            w.U8(&HFF)
            w.Raw({15, 0, &H7, &HD0, 0, 0})
            w.Raw({2, 0, 0})
            Return w
        End Function

        ''' <summary>Checks LOGIN7 (user sa, Settings.SaPassword, the company database) and answers it.</summary>
        Private Function Login(body As Byte()) As Boolean
            Dim user = LoginText(body, 40)
            Dim password = LoginPassword(body, 44)
            Dim database = LoginText(body, 68)
            Dim w As New TdsWriter()
            ' Only the login sa with this one password is accepted, unlike SQL Server, which
            ' checks any login defined on the server; integrated security sends no user name here
            ' and so fails.
            If Not String.Equals(user, "sa", StringComparison.OrdinalIgnoreCase) OrElse password <> Settings.SaPassword Then
                w.Error(18456, String.Format("Login failed for user '{0}'.", user), 14)
                w.Done(TdsWriter.DoneError)
                Send(w)
                Return False
            End If
            If database <> "" AndAlso Not String.Equals(database, Settings.CompanyDB, StringComparison.OrdinalIgnoreCase) Then
                w.Error(4060, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database), 11)
                w.Error(18456, String.Format("Login failed for user '{0}'.", user), 14)
                w.Done(TdsWriter.DoneError)
                Send(w)
                Return False
            End If
            w.EnvChange(1, Settings.CompanyDB, "master")
            w.EnvChange(7, TdsWriter.Collation, New Byte() {})
            ' The packet size stays at 4096 and the size the client asks for in LOGIN7 is not
            ' read, while SQL Server normally takes the client's size.
            w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
            w.LoginAck()
            w.Done(TdsWriter.DoneFinal)
            Send(w)
            Return True
        End Function

        ''' <summary>A text field of LOGIN7: its offset and length (in characters) stand at position.</summary>
        Private Shared Function LoginText(body As Byte(), position As Integer) As String
            Dim offset = BitConverter.ToUInt16(body, position)
            Dim length = BitConverter.ToUInt16(body, position + 2)
            Return Encoding.Unicode.GetString(body, offset, length * 2)
        End Function

        ''' <summary>The password: each byte was nibble-swapped then XORed with 0xA5; undo both.</summary>
        Private Shared Function LoginPassword(body As Byte(), position As Integer) As String
            Dim offset = BitConverter.ToUInt16(body, position)
            Dim length = BitConverter.ToUInt16(body, position + 2)
            Dim bytes(length * 2 - 1) As Byte
            For i = 0 To bytes.Length - 1
                Dim b = body(offset + i) Xor &HA5
                bytes(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
            Next
            Return Encoding.Unicode.GetString(bytes)
        End Function

        ' ---------------------------------------------------------------- batches and RPCs

        ''' <summary>
        ''' Runs a batch and answers with each statement's result set or row count, then ERROR if one failed.
        ''' Inside an RPC the statements end with DONEINPROC and the call with RETURNSTATUS and DONEPROC.
        ''' </summary>
        Private Function BatchReply(text As String, parameters As IDictionary(Of String, Object), inProc As Boolean) As TdsWriter
            Dim w As New TdsWriter()
            Dim results As List(Of ResultSet)
            Dim failure As EngineException = Nothing
            Try
                results = _engine.Execute(text, parameters, Me).Results
            Catch ex As EngineException
                failure = ex
                results = ex.Completed.Results
            End Try
            Dim doneToken = If(inProc, &HFF, &HFD)
            For n = 0 To results.Count - 1
                Dim r = results(n)
                Dim more = If(inProc OrElse failure IsNot Nothing OrElse n < results.Count - 1, TdsWriter.DoneMore, 0)
                If r.HasColumns Then
                    w.ResultSet(r)
                    w.Done(more Or TdsWriter.DoneCount, &HC1, r.Rows.Count, doneToken)
                ElseIf r.RowsAffected >= 0 Then
                    Dim command = If(r.Command = "INSERT", &HC3, If(r.Command = "DELETE", &HC4, &HC5))
                    w.Done(more Or TdsWriter.DoneCount, command, r.RowsAffected, doneToken)
                Else
                    w.Done(more, 0, 0, doneToken)
                End If
            Next
            If failure IsNot Nothing Then w.Error(failure.Number, failure.Message)
            If inProc Then
                w.ReturnStatus(If(failure Is Nothing, 0, 1))
                w.Done(If(failure Is Nothing, TdsWriter.DoneFinal, TdsWriter.DoneError), 0, 0, &HFE)
            ElseIf failure IsNot Nothing Then
                w.Done(TdsWriter.DoneError)
            ElseIf results.Count = 0 Then
                w.Done(TdsWriter.DoneFinal)
            End If
            Return w
        End Function

        ''' <summary>An RPC: sp_executesql (procedure id 10 or by name) with its statement and parameters.</summary>
        Private Function RpcReply(body As Byte()) As TdsWriter
            Dim pos = HeadersLength(body)
            Dim nameLength = BitConverter.ToUInt16(body, pos)
            pos += 2
            Dim name As String
            If nameLength = &HFFFF Then
                Dim id = BitConverter.ToUInt16(body, pos)
                name = If(id = 10, "sp_executesql", "procedure " & id)
                pos += 2
            Else
                name = Encoding.Unicode.GetString(body, pos, nameLength * 2)
                pos += nameLength * 2
            End If
            pos += 2 ' option flags
            Dim w As New TdsWriter()
            ' Only sp_executesql runs; any other procedure ends with error 2812, whereas SQL
            ' Server runs whatever procedure exists.
            If Not String.Equals(name, "sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                w.Error(2812, String.Format("Could not find stored procedure '{0}'.", name))
                w.Done(TdsWriter.DoneError, 0, 0, &HFE)
                Return w
            End If
            Dim values As New List(Of KeyValuePair(Of String, Object))
            Try
                While pos < body.Length AndAlso body(pos) <> &HFF AndAlso body(pos) <> &H80
                    Dim parameterName = Encoding.Unicode.GetString(body, pos + 1, body(pos) * 2)
                    pos += 1 + body(pos) * 2 + 1 ' name, status flags
                    values.Add(New KeyValuePair(Of String, Object)(parameterName, ReadValue(body, pos)))
                End While
            Catch ex As NotSupportedException
                w.Error(8016, ex.Message)
                w.Done(TdsWriter.DoneError, 0, 0, &HFE)
                Return w
            End Try
            ' The statement, the parameter declarations, then the parameters' values.
            Dim parameters = values.Skip(2).ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
            Return BatchReply(CStr(values(0).Value), parameters, True)
        End Function

        ''' <summary>A parameter value: NVARCHAR/NCHAR (also max, sent in chunks) or INTN.</summary>
        Private Shared Function ReadValue(body As Byte(), ByRef pos As Integer) As Object
            Dim type = body(pos)
            pos += 1
            Select Case type
                Case &HE7, &HEF
                    Dim maxLength = BitConverter.ToUInt16(body, pos)
                    pos += 2 + 5 ' max length, collation
                    If maxLength <> &HFFFF Then
                        Dim length = BitConverter.ToUInt16(body, pos)
                        pos += 2
                        If length = &HFFFF Then Return DBNull.Value
                        pos += length
                        Return Encoding.Unicode.GetString(body, pos - length, length)
                    End If
                    Dim total = BitConverter.ToInt64(body, pos)
                    pos += 8
                    If total = -1 Then Return DBNull.Value
                    Dim text As New MemoryStream()
                    Do
                        Dim chunk = BitConverter.ToInt32(body, pos)
                        pos += 4
                        If chunk = 0 Then Exit Do
                        text.Write(body, pos, chunk)
                        pos += chunk
                    Loop
                    Return Encoding.Unicode.GetString(text.ToArray())
                Case &H26
                    pos += 1 ' size
                    Dim length = body(pos)
                    pos += 1 + length
                    Select Case length
                        Case 0 : Return DBNull.Value
                        Case 1 : Return CInt(body(pos - 1))
                        Case 2 : Return CInt(BitConverter.ToInt16(body, pos - 2))
                        Case 4 : Return BitConverter.ToInt32(body, pos - 4)
                        Case Else : Return BitConverter.ToInt64(body, pos - 8)
                    End Select
                Case Else
                    Throw New NotSupportedException(String.Format("The SQL Server stand-in takes NVARCHAR and integer parameters only, not TDS type 0x{0:X2}.", type))
            End Select
        End Function

        ' ---------------------------------------------------------------- transactions

        ''' <summary>Transaction manager request: 5 begin, 7 commit, 8 rollback; answered with ENVCHANGE 8, 9 or 10.</summary>
        Private Function TransactionReply(body As Byte()) As TdsWriter
            Dim request = BitConverter.ToUInt16(body, HeadersLength(body))
            Dim w As New TdsWriter()
            Try
                Dim descriptor = BitConverter.GetBytes(_transactionId)
                ' Only begin, commit and rollback are taken, and save points and the other
                ' requests get error 50000. The isolation level and transaction name in a begin
                ' request are not read, while SQL Server applies them.
                Select Case request
                    Case 5
                        _engine.BeginTransaction(Me)
                        _transactionId += 1
                        w.EnvChange(8, BitConverter.GetBytes(_transactionId), New Byte() {})
                    ' A commit or rollback request can carry a flag asking for a new transaction
                    ' to begin at once; it is not read here, unlike SQL Server.
                    Case 7
                        _engine.Commit(Me)
                        w.EnvChange(9, New Byte() {}, descriptor)
                    Case 8
                        _engine.Rollback(Me)
                        w.EnvChange(10, New Byte() {}, descriptor)
                    Case Else
                        Throw New EngineException(String.Format("The SQL Server stand-in does not take transaction manager request {0}.", request), 50000)
                End Select
                w.Done(TdsWriter.DoneFinal)
            Catch ex As EngineException
                w.Error(ex.Number, ex.Message)
                w.Done(TdsWriter.DoneError)
            End Try
            Return w
        End Function

    End Class

End Namespace
