' Small working replacement of the web remote's relay server, which can't be had here.
'   RelayStub PORT   relays on ws://127.0.0.1:PORT/ws: a host registers a session code, viewers
'                    join it, a viewer's messages go to its host and a host's to its viewers.
'   RelayStub CODE   a plain viewer, a stand-in for the web page behind ShareUrl: it joins
'                    session CODE at ZC95_RELAY_URL, sends each line typed on its standard input
'                    and prints each message it receives.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    ' One connection; sends on it are taken one at a time.
    Private Class Peer
        Public ReadOnly Socket As WebSocket
        Public SessionCode As String
        Public IsHost As Boolean

        Public Sub New(socket As WebSocket)
            Me.Socket = socket
        End Sub

        Public Sub Send(text As String)
            SyncLock Me
                Try
                    Socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(text)), WebSocketMessageType.Text, True, CancellationToken.None).GetAwaiter().GetResult()
                Catch ex As Exception When TypeOf ex Is WebSocketException OrElse TypeOf ex Is ObjectDisposedException
                End Try
            End SyncLock
        End Sub
    End Class

    Private ReadOnly _hosts As New ConcurrentDictionary(Of String, Peer)
    Private ReadOnly _peers As New ConcurrentDictionary(Of Peer, Byte)

    Sub Main(args As String())
        Dim port As Integer
        If Integer.TryParse(args(0), port) Then
            RunRelay(port)
        Else
            RunViewer(args(0))
        End If
    End Sub

    Private Sub RunRelay(port As Integer)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/ws/")
        listener.Start()
        Console.WriteLine($"relay listening on ws://127.0.0.1:{port}/ws")
        While True
            Dim context = listener.GetContext()
            If Not context.Request.IsWebSocketRequest Then
                context.Response.StatusCode = 400
                context.Response.Close()
                Continue While
            End If
            Dim peer As New Peer(context.AcceptWebSocketAsync(Nothing).GetAwaiter().GetResult().WebSocket)
            Dim worker As New Thread(Sub() Serve(peer)) With {.IsBackground = True}
            worker.Start()
        End While
    End Sub

    Private Sub Serve(peer As Peer)
        _peers(peer) = 0
        Try
            Dim text = Receive(peer.Socket)
            While text IsNot Nothing
                Relay(peer, text)
                text = Receive(peer.Socket)
            End While
        Catch ex As Exception When TypeOf ex Is WebSocketException OrElse TypeOf ex Is JsonException
        End Try
        _peers.TryRemove(peer, Nothing)
        If peer.IsHost AndAlso _hosts.TryRemove(New KeyValuePair(Of String, Peer)(peer.SessionCode, peer)) Then
            Console.WriteLine("host left session " & peer.SessionCode)
            For Each viewer In ViewersOf(peer.SessionCode)
                viewer.Send(New JObject From {{"Type", "SessionClosed"}, {"SessionCode", peer.SessionCode}}.ToString(Formatting.None))
            Next
        End If
        peer.Socket.Dispose()
    End Sub

    Private Sub Relay(peer As Peer, text As String)
        If peer.SessionCode Is Nothing Then
            Dim message = JObject.Parse(text)
            Dim code = message("SessionCode")?.ToString()
            Select Case message("Type")?.ToString()
                Case "RegisterHost"
                    peer.SessionCode = code
                    peer.IsHost = True
                    _hosts(code) = peer
                    Console.WriteLine("host registered session " & code)
                    peer.Send(New JObject From {{"Type", "SessionCreated"}, {"SessionCode", code}}.ToString(Formatting.None))
                Case "JoinSession"
                    If code IsNot Nothing AndAlso _hosts.ContainsKey(code) Then
                        peer.SessionCode = code
                        Console.WriteLine("viewer joined session " & code)
                        peer.Send(New JObject From {{"Type", "SessionJoined"}, {"SessionCode", code}}.ToString(Formatting.None))
                    Else
                        peer.Send(New JObject From {{"Type", "SessionError"}, {"Error", "No session " & code}}.ToString(Formatting.None))
                    End If
            End Select
        ElseIf peer.IsHost Then
            For Each viewer In ViewersOf(peer.SessionCode)
                viewer.Send(text)
            Next
        Else
            Dim host As Peer = Nothing
            If _hosts.TryGetValue(peer.SessionCode, host) Then host.Send(text)
        End If
    End Sub

    Private Function ViewersOf(code As String) As IEnumerable(Of Peer)
        Return _peers.Keys.Where(Function(p) Not p.IsHost AndAlso p.SessionCode = code).ToList()
    End Function

    ' The next whole text message, or Nothing once the other side closes.
    Private Function Receive(socket As WebSocket) As String
        Dim buffer(4095) As Byte
        Dim text As New StringBuilder()
        Dim result As WebSocketReceiveResult
        Do
            result = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).GetAwaiter().GetResult()
            If result.MessageType = WebSocketMessageType.Close Then Return Nothing
            text.Append(Encoding.UTF8.GetString(buffer, 0, result.Count))
        Loop Until result.EndOfMessage
        Return text.ToString()
    End Function

    Private Sub RunViewer(code As String)
        Dim socket As New ClientWebSocket()
        socket.ConnectAsync(New Uri(Environment.GetEnvironmentVariable("ZC95_RELAY_URL")), CancellationToken.None).GetAwaiter().GetResult()
        Dim viewer As New Peer(socket)
        viewer.Send(New JObject From {{"Type", "JoinSession"}, {"SessionCode", code}}.ToString(Formatting.None))
        Dim input As New Thread(Sub()
                                    Dim line = Console.ReadLine()
                                    While line IsNot Nothing
                                        If line.Trim() <> "" Then viewer.Send(line)
                                        line = Console.ReadLine()
                                    End While
                                End Sub) With {.IsBackground = True}
        input.Start()
        Dim text = Receive(socket)
        While text IsNot Nothing
            Console.WriteLine(text)
            text = Receive(socket)
        End While
    End Sub
End Module
