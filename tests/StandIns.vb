Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One of the stand-ins in stubs/ (UnitStub or RelayStub), started with dotnet on a free
''' loopback port; it keeps every line the stand-in prints.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly _process As Process
    Private ReadOnly _lines As New ConcurrentQueue(Of String)

    Public Sub New(name As String)
        Port = FreePort()
        ' The stand-in is built in the same configuration as these tests.
        Dim binDir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        ' binDir.Parent.Name is taken as the configuration and four levels up as the folder
        ' holding stubs; with the tests under bin/Debug/<framework>, UnitStub resolves to
        ' stubs/UnitStub/bin/Debug/net10.0/UnitStub.dll there.
        Dim dll = Path.Combine(binDir.Parent.Parent.Parent.Parent.FullName, "stubs", name, "bin", binDir.Parent.Name, "net10.0", name & ".dll")
        _process = Process.Start(New ProcessStartInfo("dotnet", $"""{dll}"" {Port}") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' A null Data marks the end of the output and is not kept.
        AddHandler _process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then _lines.Enqueue(e.Data)
        _process.BeginOutputReadLine()
        Assert.True(Ui.WaitUntil(Function() _lines.Any(Function(l) l.Contains("listening"))), name & " did not start")
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public ReadOnly Property Address As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    Public Function Printed(text As String) As Boolean
        Return _lines.Any(Function(l) l.Contains(text))
    End Function

    ''' <summary>The messages of a type that the unit's stand-in has received, oldest first.</summary>
    Public Function Received(type As String) As List(Of JObject)
        Return _lines.Where(Function(l) l.StartsWith("<< ")).Select(Function(l) JObject.Parse(l.Substring(3))).
            Where(Function(m) m("Type").ToString() = type).ToList()
    End Function

    Public Sub TypeLine(line As String)
        _process.StandardInput.WriteLine(line)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
    End Sub
End Class

''' <summary>A web viewer of the test's own: joins a session at the relay and keeps what it gets.</summary>
Public Class TestViewer
    Private ReadOnly _ws As New ClientWebSocket()
    Private ReadOnly _got As New ConcurrentQueue(Of JObject)

    Public Sub New(relay As StandIn, sessionCode As String)
        _ws.ConnectAsync(New Uri($"ws://{relay.Address}/ws"), CancellationToken.None).GetAwaiter().GetResult()
        ' The reader starts before JoinSession is sent so that the relay's SessionJoined reply is
        ' kept.
        Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start()
        Send(New JObject From {{"Type", "JoinSession"}, {"SessionCode", sessionCode}})
        ' The constructor returns only once the relay has confirmed the join, and fails the test
        ' if that takes over ten seconds.
        Assert.True(Ui.WaitUntil(Function() Has("SessionJoined")))
    End Sub

    Public Sub Send(message As JObject)
        SendText(message.ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    Public Sub SendText(text As String)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        _ws.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None).GetAwaiter().GetResult()
    End Sub

    Public Function Has(type As String, Optional condition As Func(Of JObject, Boolean) = Nothing) As Boolean
        ' With no condition, any message of the type counts.
        Return _got.Any(Function(m) m("Type")?.ToString() = type AndAlso (condition Is Nothing OrElse condition(m)))
    End Function

    Private Sub ReadLoop()
        Dim buffer(65535) As Byte
        Try
            While True
                Dim text As New StringBuilder()
                Dim result As WebSocketReceiveResult
                Do
                    result = _ws.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).GetAwaiter().GetResult()
                    text.Append(Encoding.UTF8.GetString(buffer, 0, result.Count))
                Loop Until result.EndOfMessage
                ' A Close frame ends the loop.
                If result.MessageType = WebSocketMessageType.Close Then Return
                _got.Enqueue(JObject.Parse(text.ToString()))
            End While
        Catch ex As Exception
        End Try
    End Sub
End Class

Public Module Ui
    ''' <summary>Pumps the window's messages until the condition holds; False after ten seconds.</summary>
    Public Function WaitUntil(condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(10)
        While Not condition()
            If DateTime.Now > deadline Then Return False
            ' DoEvents runs pending window messages on this thread, so the form's timers and
            ' handlers keep working while the test waits.
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return True
    End Function

    Public Function Find(Of T As Control)(form As Form, name As String) As T
        ' Searches child controls at every depth; Single throws unless exactly one control has
        ' that name.
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Opens the main window and connects it to the unit's stand-in as a user does.</summary>
    Public Function ConnectedForm(unit As StandIn) As MainForm
        Dim form As New MainForm()
        form.Show()
        Find(Of TextBox)(form, "txtIp").Text = unit.Address
        Find(Of Button)(form, "btnConnect").PerformClick()
        ' Checked straight after the click, so connecting must finish within the click handler.
        Assert.Equal("Connected", Find(Of Label)(form, "lblStatus").Text)
        Return form
    End Function
End Module
