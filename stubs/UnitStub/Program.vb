' Stand-in for the four-channel unit, a device that can't be had here. It serves
' ws://127.0.0.1:PORT/stream to one client at a time and answers each message that ZcMessages
' sends with the MsgId, Type and fields that ZcMessages waits for. Its patterns come from
' patterns.json; scripts, the running pattern and the set levels come from what it is sent.
' Every 500 ms it sends PowerStatus, and each line typed on its standard input goes to the
' client as it is. It prints each message it receives as "<< message".
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private _patterns As JArray
    Private ReadOnly _scripts As New SortedDictionary(Of Integer, List(Of String))
    Private _upload As List(Of String)
    Private _uploadSlot As Integer
    Private _patternRunning As Boolean
    Private ReadOnly _levels(3) As Integer
    Private _client As WebSocket
    Private ReadOnly _sendLock As New Object()

    Sub Main(args As String())
        _patterns = JArray.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "patterns.json")))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/stream/")
        listener.Start()
        Console.WriteLine($"unit stand-in listening on ws://127.0.0.1:{args(0)}/stream")
        Dim statusThread As New Thread(AddressOf SendPowerStatusLoop) With {.IsBackground = True}
        statusThread.Start()
        Dim inputThread As New Thread(AddressOf SendInputLinesLoop) With {.IsBackground = True}
        inputThread.Start()
        While True
            Dim context = listener.GetContext()
            If Not context.Request.IsWebSocketRequest Then
                context.Response.StatusCode = 400
                context.Response.Close()
                Continue While
            End If
            Serve(context.AcceptWebSocketAsync(Nothing).GetAwaiter().GetResult().WebSocket)
        End While
    End Sub

    ' Answers one client until it leaves.
    Private Sub Serve(socket As WebSocket)
        _client = socket
        Dim buffer(4095) As Byte
        Try
            While socket.State = WebSocketState.Open
                Dim text As New StringBuilder()
                Dim result As WebSocketReceiveResult
                Do
                    result = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).GetAwaiter().GetResult()
                    text.Append(Encoding.UTF8.GetString(buffer, 0, result.Count))
                Loop Until result.EndOfMessage
                If result.MessageType = WebSocketMessageType.Close Then Exit While
                Console.WriteLine("<< " & text.ToString())
                Send(Answer(JObject.Parse(text.ToString())).ToString(Formatting.None))
            End While
        Catch ex As Exception When TypeOf ex Is WebSocketException OrElse TypeOf ex Is JsonException
            Console.WriteLine("client dropped: " & ex.Message)
        End Try
        Console.WriteLine("client left")
        _client = Nothing
        socket.Dispose()
    End Sub

    Private Function Answer(message As JObject) As JObject
        Dim reply As New JObject From {{"Type", "Ack"}, {"MsgId", message("MsgId")}, {"Result", "OK"}}
        Select Case message("Type")?.ToString()
            Case "GetPatterns"
                reply("Type") = "PatternList"
                reply("Patterns") = New JArray(_patterns.Select(Function(p) New JObject From {{"Id", p("Id")}, {"Name", p("Name")}}))
            Case "GetPatternDetail"
                reply("Type") = "PatternDetail"
                Dim pattern = _patterns.FirstOrDefault(Function(p) p("Id").ToString() = message("Id")?.ToString())
                If pattern Is Nothing Then Return Refuse(reply, "No pattern with Id " & message("Id")?.ToString())
                reply.Merge(pattern)
            Case "PatternStart"
                _patternRunning = True
            Case "PatternStop"
                _patternRunning = False
            Case "PatternMinMaxChange", "PatternMultiChoiceChange", "PatternSoftButton"
                ' Acknowledged; the stand-in makes no output of its own from a pattern.
            Case "SetPower"
                For ch = 1 To 4
                    _levels(ch - 1) = CInt(message("Chan" & ch))
                Next
            Case "LuaStart"
                _uploadSlot = CInt(message("Index"))
                _upload = New List(Of String)()
            Case "LuaLine"
                If _upload Is Nothing Then Return Refuse(reply, "No upload started")
                _upload.Add(message("Text").ToString())
            Case "LuaEnd"
                If _upload Is Nothing Then Return Refuse(reply, "No upload started")
                _scripts(_uploadSlot) = _upload
                _upload = Nothing
            Case "GetLuaScripts"
                reply("Type") = "LuaScripts"
                reply("Scripts") = New JArray(_scripts.Select(Function(s) New JObject From {{"Index", s.Key}, {"Name", ScriptName(s.Value)}}))
            Case "DeleteLuaScript"
                If Not _scripts.Remove(CInt(message("Index"))) Then Return Refuse(reply, "Slot is empty")
            Case "GetVersion"
                reply("Type") = "VersionDetails"
                reply("Version") = "stand-in"
            Case Else
                Return Refuse(reply, "Unknown message type")
        End Select
        Return reply
    End Function

    Private Function Refuse(reply As JObject, errorText As String) As JObject
        reply("Result") = "Error"
        reply("Error") = errorText
        Return reply
    End Function

    ' A script is named by its first line, without a leading Lua comment mark.
    Private Function ScriptName(lines As List(Of String)) As String
        Dim name = If(lines.Count > 0, lines(0).TrimStart("-"c).Trim(), "")
        Return If(name = "", "(unnamed)", name)
    End Function

    Private Sub SendPowerStatusLoop()
        While True
            Thread.Sleep(500)
            Dim channels As New JArray()
            For ch = 1 To 4
                channels.Add(New JObject From {
                    {"Channel", ch},
                    {"OutputPower", If(_patternRunning, _levels(ch - 1), 0)},
                    {"MaxOutputPower", _levels(ch - 1)},
                    {"PowerLimit", 1000}
                })
            Next
            Send(New JObject From {{"Type", "PowerStatus"}, {"Channels", channels}}.ToString(Formatting.None))
        End While
    End Sub

    Private Sub SendInputLinesLoop()
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            If line.Trim() <> "" Then Send(line)
            line = Console.ReadLine()
        End While
    End Sub

    Private Sub Send(text As String)
        Dim socket = _client
        If socket Is Nothing OrElse socket.State <> WebSocketState.Open Then Return
        SyncLock _sendLock
            Try
                socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(text)), WebSocketMessageType.Text, True, CancellationToken.None).GetAwaiter().GetResult()
            Catch ex As WebSocketException
            End Try
        End SyncLock
    End Sub
End Module
