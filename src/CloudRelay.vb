Imports System.Net.WebSockets
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class CloudRelay
    ''' <summary>
    ''' The one socket that the receive thread, the forward thread and callers of BroadcastToViewers
    ''' all share. SendToRelay locks on this object so that only one send runs at a time.
    ''' </summary>
    Private _ws As ClientWebSocket
    ''' <summary>
    ''' The device link. The receive loop locks on it for each send and reply pair, and
    ''' ZcMessages.SendAndGet locks the same object, so relayed commands and local requests never
    ''' interleave on the wire.
    ''' </summary>
    Private _connection As IZcConnection
    ''' <summary>
    ''' Cancelled by Stop so that the receive loop's blocking ReceiveAsync returns and both loops
    ''' exit.
    ''' </summary>
    Private _cts As System.Threading.CancellationTokenSource
    Private _sessionCode As String
    ''' <summary>
    ''' Gates both loop threads and the two public send methods. Start sets it to True only after
    ''' the registration message has gone out.
    ''' </summary>
    Private _running As Boolean = False
    ''' <summary>
    ''' EnqueueForward fills this queue and ForwardFromDeviceLoop drains it, so whoever supplies
    ''' device messages never waits on the socket.
    ''' </summary>
    Private _forwardQueue As New System.Collections.Concurrent.ConcurrentQueue(Of String)()
    ''' <summary>
    ''' Holds the last PatternDetail reply that passed through the relay on its way back to viewers.
    ''' </summary>
    Private _lastPatternDetail As JObject

    Private Const RELAY_URL As String = "wss://relay.example/ws"

    Public Event ViewerCommand(message As String)
    ''' <summary>
    ''' Takes the raw JSON of a viewer command and returns the text to send to the device instead.
    ''' Returning Nothing drops the command.
    ''' </summary>
    Public Property CommandFilter As Func(Of String, String)

    Public ReadOnly Property LastPatternDetail As JObject
        Get
            Return _lastPatternDetail
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _running
        End Get
    End Property

    Public ReadOnly Property SessionCode As String
        Get
            Return _sessionCode
        End Get
    End Property

    Public ReadOnly Property ShareUrl As String
        Get
            Return $"https://relay.example?session={_sessionCode}"
        End Get
    End Property

    ''' <summary>
    ''' The session code is fixed for the life of the object, so calling Start again registers the
    ''' same code.
    ''' </summary>
    Public Sub New(connection As IZcConnection)
        _connection = connection
        _sessionCode = GenerateSessionCode()
    End Sub

    ''' <summary>
    ''' Draws each of six characters from a 36-symbol alphabet by reading four random bytes as a
    ''' UInt32 and taking it mod 36. For example, a value of 40 gives index 4, which is 'E'.
    ''' </summary>
    Private Function GenerateSessionCode() As String
        Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        ' VB array bounds are upper indices, so this holds six characters and bytes(3) holds the
        ' four bytes that ToUInt32 reads.
        Dim code As Char() = New Char(5) {}
        Dim bytes(3) As Byte
        Using rng = System.Security.Cryptography.RandomNumberGenerator.Create()
            For i = 0 To 5
                rng.GetBytes(bytes)
                code(i) = chars(CInt(BitConverter.ToUInt32(bytes, 0) Mod CUInt(chars.Length)))
            Next
        End Using
        Return New String(code)
    End Function

    ''' <summary>
    ''' Blocks the caller until the socket is open, then registers as host and starts both loops.
    ''' _running is set before the threads start because each loop exits at once while it is False.
    ''' </summary>
    Public Sub Start()
        _cts = New System.Threading.CancellationTokenSource()
        _ws = New ClientWebSocket()
        
        Try
            ' An environment variable, when set, replaces the built-in relay URL.
            _ws.ConnectAsync(New Uri(If(Environment.GetEnvironmentVariable("ZC95_RELAY_URL"), RELAY_URL)), Threading.CancellationToken.None).GetAwaiter().GetResult()
        Catch ex As Exception
            _ws.Dispose()
            ' Only the inner exception's message is kept in the exception that is thrown.
            Throw New Exception($"Failed to connect to relay server: {ex.Message}")
        End Try

        Dim registerMsg As New JObject From {
            {"Type", "RegisterHost"},
            {"SessionCode", _sessionCode}
        }
        ' SendToRelay checks only the socket state, so registration goes out even though _running
        ' is still False.
        SendToRelay(registerMsg.ToString(Newtonsoft.Json.Formatting.None))
        _running = True
        
        Dim receiveThread As New System.Threading.Thread(AddressOf ReceiveFromRelayLoop)
        receiveThread.IsBackground = True
        receiveThread.Start()

        Dim forwardThread As New System.Threading.Thread(AddressOf ForwardFromDeviceLoop)
        forwardThread.IsBackground = True
        forwardThread.Start()
    End Sub

    ''' <summary>
    ''' Clears _running first so the loops and the public send methods stop. It then sends a close
    ''' frame if the socket is still open, ignoring any error, and cancels the pending receive
    ''' before disposing the socket.
    ''' </summary>
    Public Sub [Stop]()
        _running = False
        Try
            If _ws IsNot Nothing AndAlso _ws.State = WebSocketState.Open Then
                _ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", Threading.CancellationToken.None).GetAwaiter().GetResult()
            End If
        Catch
        End Try
        _cts?.Cancel()
        _ws?.Dispose()
    End Sub

    Private Sub SendToRelay(message As String)
        ' Messages are dropped silently when there is no open socket. Exceptions from SendAsync
        ' reach the caller.
        If _ws Is Nothing OrElse _ws.State <> WebSocketState.Open Then Return
        Dim bytes = Encoding.UTF8.GetBytes(message)
        Dim segment = New ArraySegment(Of Byte)(bytes)
        SyncLock _ws
            ' ClientWebSocket allows only one send at a time, which is why the lock is needed
            ' here.
            _ws.SendAsync(segment, WebSocketMessageType.Text, True, Threading.CancellationToken.None).GetAwaiter().GetResult()
        End SyncLock
    End Sub

    Public Sub BroadcastToViewers(message As String)
        If Not _running Then Return
        Try
            SendToRelay(message)
        Catch
        End Try
    End Sub

    Public Sub EnqueueForward(message As String)
        If Not _running Then Return
        _forwardQueue.Enqueue(message)
    End Sub

    ''' <summary>
    ''' The decoder keeps any partial UTF-8 sequence across fragments and flushes on EndOfMessage.
    ''' The char array has GetMaxCharCount plus one elements because of the VB bound rule.
    ''' </summary>
    Private Sub ReceiveFromRelayLoop()
        Dim receiveBuffer(4095) As Byte
        Dim segment = New ArraySegment(Of Byte)(receiveBuffer)
        Dim decoder = Encoding.UTF8.GetDecoder()
        Dim chars(Encoding.UTF8.GetMaxCharCount(receiveBuffer.Length)) As Char
        
        Try
            While _running AndAlso Not _cts.IsCancellationRequested
                Dim sb As New StringBuilder()
                Dim result As WebSocketReceiveResult
                Do
                    result = _ws.ReceiveAsync(segment, _cts.Token).GetAwaiter().GetResult()
                    sb.Append(chars, 0, decoder.GetChars(receiveBuffer, 0, result.Count, chars, 0, result.EndOfMessage))
                Loop Until result.EndOfMessage

                ' A Close frame also clears _running, which stops the forward loop.
                If result.MessageType = WebSocketMessageType.Close Then
                    _running = False
                    Exit While
                End If

                Dim json = sb.ToString()
                Dim msg As JObject
                Try
                    msg = JObject.Parse(json)
                Catch
                    Continue While
                End Try
                Dim msgType = msg("Type")?.ToString()

                ' Session management replies are ignored. GetLockState is raised to listeners
                ' without reaching the device.
                If msgType = "SessionCreated" OrElse msgType = "SessionJoined" OrElse msgType = "SessionError" OrElse msgType = "SessionClosed" Then
                    ' ignore session management messages
                ElseIf msgType = "GetLockState" Then
                    RaiseEvent ViewerCommand(json)
                Else
                    Dim filteredJson = json
                    If CommandFilter IsNot Nothing Then
                        filteredJson = CommandFilter(json)
                        If filteredJson Is Nothing Then Continue While
                    End If

                    Dim msgId As Integer = 0
                    ' If MsgId is present but not an integer, the command is dropped. If it is
                    ' absent or not positive, the command is sent without waiting for a reply.
                    ' With MsgId 7, the loop waits in Recv(7), relays the reply, and caches it if
                    ' its Type is PatternDetail.
                    If msg("MsgId") IsNot Nothing AndAlso Not Integer.TryParse(msg("MsgId").ToString(), msgId) Then Continue While
                    Dim respMsg As String = Nothing
                    SyncLock _connection
                        _connection.Send(filteredJson)
                        If msgId > 0 Then
                            respMsg = _connection.Recv(msgId)
                        End If
                    End SyncLock
                    If respMsg IsNot Nothing Then
                        SendToRelay(respMsg)
                        Try
                            Dim respJson = JObject.Parse(respMsg)
                            If respJson("Type")?.ToString() = "PatternDetail" Then
                                _lastPatternDetail = respJson
                            End If
                        Catch
                        End Try
                    End If
                    ' Listeners receive the original JSON, not the filtered text, and only after
                    ' the device exchange has finished.
                    RaiseEvent ViewerCommand(json)
                End If
            End While
        Catch ex As OperationCanceledException
        Catch ex As WebSocketException
        Catch ex As Exception
            ' Only unexpected exceptions clear _running here. Cancellation and socket errors just
            ' end the thread.
            _running = False
        End Try
    End Sub

    ''' <summary>
    ''' Sends queued messages back to back and sleeps 10 ms only when the queue is empty. A failed
    ''' send loses that message.
    ''' </summary>
    Private Sub ForwardFromDeviceLoop()
        Try
            While _running AndAlso Not _cts.IsCancellationRequested
                Dim msg As String = Nothing
                If _forwardQueue.TryDequeue(msg) Then
                    Try
                        SendToRelay(msg)
                    Catch
                    End Try
                    Continue While
                End If
                Threading.Thread.Sleep(10)
            End While
        Catch ex As OperationCanceledException
        End Try
    End Sub
End Class
