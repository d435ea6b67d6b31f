Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports System.Collections.Concurrent

''' <summary>
''' Wraps one ClientWebSocket to the unit's /stream endpoint. The reply that Recv waits for is
''' handed over through _pendingRecvMessage and _recvEvent. Every other message goes to RcvQueue
''' for the caller to drain, including any message without a MsgId.
''' </summary>
Public Class ZcWebSocket
    Implements IZcConnection

    ' --- Private variables for the client and synchronization ---
    Private _ws As ClientWebSocket
    Private _ip As String
    Private _recvWaiting As Boolean = False
    Private _pendingRecvMessage As String = ""
    Private _recvEvent As New ManualResetEventSlim(False)
    ''' <summary>
    ''' This is only meaningful while _recvWaiting is True; Recv sets it back to 0 afterwards.
    ''' </summary>
    Private _waitingForMsgId As Integer = 0
    Private _connectionEvent As New ManualResetEventSlim(False)
    Private _connected As Boolean = False
    Private _debug As Boolean = False
    Private _rcvQueue As ConcurrentQueue(Of String)
    Private _cts As New CancellationTokenSource()

    ' -------------------------------------------------------------------------------
    Public Event Connected() Implements IZcConnection.Connected
    Public Event Disconnected() Implements IZcConnection.Disconnected

    ' --- Constructor: Create a new WebSocket object for a specified IP ---
    Public Sub New(ip As String)
        _ip = ip
        _rcvQueue = New ConcurrentQueue(Of String)()
    End Sub

    ''' <summary>
    ''' The receive loop enqueues into whatever queue this holds at that moment, so replacing it
    ''' leaves any unread messages in the old queue.
    ''' </summary>
    Public Property RcvQueue As ConcurrentQueue(Of String) Implements IZcConnection.RcvQueue
        Get
            Return _rcvQueue
        End Get
        Set(value As ConcurrentQueue(Of String))
            _rcvQueue = value
        End Set
    End Property


    Public Property Debug As Boolean Implements IZcConnection.Debug
        Get
            Return _debug
        End Get
        Set(value As Boolean)
            _debug = value
        End Set
    End Property


    ' --- IsConnected Property: Returns the current connection status ---
    Public ReadOnly Property IsConnected As Boolean Implements IZcConnection.IsConnected
        Get
            Return _connected
        End Get
    End Property

    ' -------------------------------------------------------------------------------
    '  Connect to the WebSocket server by performing the WebSocket handshake,
    '  starting the background receive loop (a dedicated thread), and setting _connected = True.
    ' -------------------------------------------------------------------------------
    Public Sub Connect() Implements IZcConnection.Connect
        ' Initialize the ClientWebSocket instance.
        _ws?.Dispose()
        _ws = New ClientWebSocket()
        _cts = New CancellationTokenSource()
        ' _ip is inserted unchanged, so a host followed by a port works as well as a bare
        ' host.
        Dim uri As New Uri("ws://" & _ip & "/stream")
        Try
            ' Wait for the asynchronous connection to complete.
            _ws.ConnectAsync(uri, CancellationToken.None).GetAwaiter().GetResult()
            _connected = True
            ' Signal that the connection is established.
            _connectionEvent.Set()
            ' Connected is raised on the caller's thread before the receive thread is started,
            ' so its handlers run before any incoming message is read.
            RaiseEvent Connected()
            ' Start the receive loop on a dedicated thread.
            Dim receiveThread As New Thread(AddressOf ReceiveLoop)
            receiveThread.IsBackground = True
            receiveThread.Start()
        Catch ex As Exception
            _connected = False
            ' On failure _connected is False and no event is raised; the exception goes to the
            ' caller.
            Throw ' Rethrow to let the caller handle the exception.
        End Try
    End Sub


    ' -------------------------------------------------------------------------------
    '  Send a message to the WebSocket server asynchronously and wait (synchronously)
    '  until the message is sent.
    ' -------------------------------------------------------------------------------
    Public Sub Send(message As String) Implements IZcConnection.Send
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(message)
        ' The send blocks the calling thread until it completes, and the whole message goes as
        ' a single text frame (endOfMessage is True).
        Dim buffer As New ArraySegment(Of Byte)(byteArray)
        ' Recv's wait is set up before the message goes out, so a reply that arrives before
        ' Recv is called still reaches it.
        Dim sentMsgId = JObject.Parse(message)("MsgId")
        If sentMsgId IsNot Nothing AndAlso CInt(sentMsgId) > 0 Then
            _waitingForMsgId = CInt(sentMsgId)
            _recvEvent.Reset()
            _recvWaiting = True
        End If
        ' Send the message asynchronously and wait for the operation to complete.
        _ws.SendAsync(buffer, WebSocketMessageType.Text, True, CancellationToken.None).GetAwaiter().GetResult()
    End Sub


    ' --- Recv() Method ---
    ' Called by the connection object to wait for a response with the specified message ID.
    Public Function Recv(msgId As Integer) As String Implements IZcConnection.Recv
        ' The rest of the waiting parameters were set by Send.
        _waitingForMsgId = msgId
        Dim result As String = Nothing

        ' Waits at most 6 seconds and returns Nothing on timeout. Because _recvWaiting is
        ' cleared afterwards, a reply that arrives later ends up in RcvQueue.
        If _recvEvent.Wait(TimeSpan.FromSeconds(6)) Then
            result = _pendingRecvMessage
        End If
        ' Reset waiting flags regardless of the outcome.
        _recvWaiting = False
        _waitingForMsgId = 0
        ' If no matching response was received, return Nothing.
        Return result
    End Function


    ' -------------------------------------------------------------------------------
    '  Stop the connection by signaling cancellation, initiating the WebSocket close 
    '  handshake, and setting _connected = False.
    ' -------------------------------------------------------------------------------
    Public Sub StopConnection() Implements IZcConnection.StopConnection
        ' Cleared before cancelling, so the receive loop's condition fails even if a receive
        ' completes normally in the meantime.
        _connected = False
        Try
            If _ws IsNot Nothing AndAlso _ws.State = WebSocketState.Open Then
                _ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).GetAwaiter().GetResult()
            End If
        Catch
            ' Ignore exceptions during close.
        End Try
        _cts.Cancel()
        ' Raised on every call, whether or not the socket was still open.
        RaiseEvent Disconnected()
    End Sub

    ' -------------------------------------------------------------------------------
    '  Private Sub ReceiveLoop()
    '  Continuously receives messages (which may span multiple frames) on a dedicated thread.
    '  Complete messages are reassembled in a StringBuilder; messages with a matching
    '  MsgId are signaled to Recv(), while all others are enqueued.
    ' -------------------------------------------------------------------------------
    Private Sub ReceiveLoop()
        ' Messages are read in 4096-byte chunks; a longer message takes several ReceiveAsync
        ' calls, each appended until EndOfMessage.
        Dim buffer(4095) As Byte
        Dim segment As New ArraySegment(Of Byte)(buffer)
        Dim decoder = Encoding.UTF8.GetDecoder()
        Dim chars(Encoding.UTF8.GetMaxCharCount(buffer.Length)) As Char
        Try
            ' Disconnected is raised from this background thread, so UI subscribers must
            ' marshal to the UI thread themselves.
            While _connected AndAlso Not _cts.IsCancellationRequested
                Dim completeMsg As New StringBuilder()
                Dim result As WebSocketReceiveResult
                Do
                    ' Wait until the current frame is fully received.
                    result = _ws.ReceiveAsync(segment, _cts.Token).GetAwaiter().GetResult()
                    completeMsg.Append(chars, 0, decoder.GetChars(buffer, 0, result.Count, chars, 0, result.EndOfMessage))
                Loop While Not result.EndOfMessage

                ' A close frame ends the loop and raises Disconnected from this thread.
                If result.MessageType = WebSocketMessageType.Close Then
                    _connected = False
                    RaiseEvent Disconnected()
                    Exit While
                End If

                Dim message As String = completeMsg.ToString()

                ' Every message must be a JSON object. Anything else throws into the general
                ' Catch below, which ends the loop and raises Disconnected.
                Dim jsonObj As JObject = JObject.Parse(message)
                Dim idExists As Boolean = (jsonObj("MsgId") IsNot Nothing)
                ' Only a message whose MsgId equals the awaited id wakes Recv; replies
                ' carrying other ids are queued.
                If _recvWaiting AndAlso idExists AndAlso CInt(jsonObj("MsgId")) = _waitingForMsgId Then
                    ' Matching response received: store the message and signal Recv().
                    _pendingRecvMessage = message
                    _recvEvent.Set()
                Else
                    ' No matching response; enqueue the message for later retrieval.
                    _rcvQueue.Enqueue(message)
                End If
            End While
        Catch ex As OperationCanceledException
            ' Ignore cancellation exceptions.
        Catch ex As Exception
            ' Any receive or parse failure marks the connection down. The cancellation
            ' exception caught above raises nothing here.
            _connected = False
            RaiseEvent Disconnected()
        End Try
        ' Exit the receive loop once cancellation is requested or _connected is set to False.
    End Sub
End Class
