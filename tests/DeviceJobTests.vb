''' <summary>
''' The script jobs and the error paths the device jobs rest on, through ZcMessages over
''' ZcWebSocket as MainForm joins them, against the unit's stand-in; a serial frame goes to
''' ZcSerial's handler directly, as Mono raises no DataReceived.
''' </summary>
Public Class DeviceJobTests
    Implements IDisposable

    Private ReadOnly _unit As New StandIn("UnitStub")
    Private ReadOnly _connection As New ZcWebSocket(_unit.Address)
    Private ReadOnly _messages As ZcMessages

    Public Sub New()
        _connection.Connect()
        _messages = New ZcMessages(_connection, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _connection.StopConnection()
        _unit.Dispose()
    End Sub

    Private Function Scripts() As String()
        Return _messages.GetLuaScripts().Select(Function(s) s("Index").ToString() & " " & s("Name").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub Upload_sends_every_line_and_keeps_the_script_in_its_slot()
        Dim lines = {"-- Slow ramp", "function Loop(t)", "end"}
        Assert.True(_messages.SendLuaStart(3))
        For i = 0 To lines.Length - 1
            ' Three spaces are added to each line, yet the check below expects each Text exactly
            ' as in lines, so SendLuaLine has to drop trailing whitespace before sending.
            Assert.True(_messages.SendLuaLine(i, lines(i) & "   "))
        Next
        Assert.True(_messages.SendLuaEnd())
        Assert.Equal({"0 -- Slow ramp", "1 function Loop(t)", "2 end"},
                     _unit.Received("LuaLine").Select(Function(m) m("LineNumber").ToString() & " " & m("Text").ToString()).ToArray())
        Assert.Equal({"3 Slow ramp"}, Scripts())
    End Sub

    <Fact>
    Public Sub Delete_removes_the_script_and_an_empty_slot_is_refused()
        For Each slot In {0, 1}
            _messages.SendLuaStart(slot)
            _messages.SendLuaLine(0, "-- Script " & slot)
            _messages.SendLuaEnd()
        Next
        Assert.True(_messages.DeleteLuaScript(0))
        Assert.Equal({"1 Script 1"}, Scripts())
        Assert.False(_messages.DeleteLuaScript(0))
    End Sub

    <Fact>
    Public Sub Details_of_a_pattern_the_unit_does_not_hold_are_nothing()
        Assert.Equal("Stand-in Waves", _messages.GetPatternDetails("5090")("Name").ToString())
        Assert.Null(_messages.GetPatternDetails("9999"))
    End Sub

    <Fact>
    Public Sub The_same_connection_gets_replies_again_after_a_reconnect()
        _connection.StopConnection()
        Assert.True(Ui.WaitUntil(Function() _unit.Printed("client left")))
        _connection.Connect()
        ' patterns.json holds two patterns, 5090 and 6427.
        Assert.Equal(2, _messages.GetPatterns().Count)
    End Sub

    <Fact>
    Public Sub A_serial_frame_that_is_not_JSON_is_dropped_and_the_next_one_queued()
        Dim serial As New ZcSerial("COM9")
        Dim process = GetType(ZcSerial).GetMethod("ProcessReceivedMessage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        process.Invoke(serial, {"{""Type"":""PowerStatus"",""Chan"})
        process.Invoke(serial, {"{""Type"":""PowerStatus""}"})
        Assert.Equal({"{""Type"":""PowerStatus""}"}, serial.RcvQueue.ToArray())
    End Sub

    <Fact>
    Public Sub Connecting_where_nothing_listens_fails()
        Dim nowhere As New ZcWebSocket("127.0.0.1:" & StandIn.FreePort())
        Assert.ThrowsAny(Of Exception)(Sub() nowhere.Connect())
        Assert.False(nowhere.IsConnected)
    End Sub
End Class
