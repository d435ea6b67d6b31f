Imports System.IO.Ports
Imports System.Reflection
Imports Newtonsoft.Json.Linq

''' <summary>
''' The jobs of the main window, through its named controls, against the unit's stand-in
''' (patterns.json: 5090 with a MIN_MAX 1..40 step 5 default 20, a MULTI_CHOICE and ButtonA
''' "Boost"; 6427 with none of them).
''' </summary>
Public Class MainFormJobTests
    Implements IDisposable

    Private ReadOnly _unit As New StandIn("UnitStub")
    Private _form As MainForm

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Null-conditional, since a test can fail before it assigns _form.
        _form?.Dispose()
        _unit.Dispose()
    End Sub

    Private Function Ctl(Of T As Control)(name As String) As T
        Return Ui.Find(Of T)(_form, name)
    End Function

    Private Sub StartFirstPattern()
        _form = Ui.ConnectedForm(_unit)
        Ctl(Of Button)("btnStartPattern").PerformClick()
        Assert.True(Ui.WaitUntil(Function() _unit.Received("PatternStart").Count = 1))
    End Sub

    <Fact>
    Public Sub Start_shows_the_title_four_channels_and_the_serial_ports()
        _form = New MainForm()
        _form.Show()
        Assert.StartsWith("ZC95 Remote Access - ", _form.Text)
        Assert.Equal(4, Ctl(Of Panel)("pnlPowerDisplays").Controls.OfType(Of PowerDisplayControl)().Count())
        Dim ports = Ctl(Of ComboBox)("cmbSerial")
        ' Emptied first so the check proves the refresh button fills the list again.
        ports.Items.Clear()
        Ctl(Of Button)("btnRefreshPorts").PerformClick()
        ' Items must match the system's port names in the same order.
        Assert.Equal(SerialPort.GetPortNames(), ports.Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub Connect_fills_the_patterns_from_the_unit()
        _form = Ui.ConnectedForm(_unit)
        Dim patterns = Ctl(Of ComboBox)("cmbPatterns")
        ' The names come in the order of patterns.json, shown through each item's name.
        Assert.Equal({"Stand-in Waves", "Stand-in Steady"}, patterns.Items.Cast(Of Object)().Select(Function(p) p.ToString()).ToArray())
        Assert.Equal(0, patterns.SelectedIndex)
        ' No pattern is started here, so a SetPower message can only come from the timer that the
        ' connection starts.
        Assert.True(Ui.WaitUntil(Function() _unit.Received("SetPower").Count > 0), "the power timer runs")
    End Sub

    <Fact>
    Public Sub Disconnect_stops_the_pattern_and_closes_the_connection()
        _form = Ui.ConnectedForm(_unit)
        Ctl(Of Button)("btnDisconnect").PerformClick()
        Assert.Single(_unit.Received("PatternStop"))
        Assert.Equal("Disconnected", Ctl(Of Label)("lblStatus").Text)
        Assert.Equal(0, Ctl(Of ComboBox)("cmbPatterns").Items.Count)
        Assert.True(Ui.WaitUntil(Function() _unit.Printed("client left")))
    End Sub

    <Fact>
    Public Sub Closing_the_window_while_connected_stops_the_pattern()
        _form = Ui.ConnectedForm(_unit)
        _form.Close()
        Assert.Single(_unit.Received("PatternStop"))
        Assert.True(Ui.WaitUntil(Function() _unit.Printed("client left")))
    End Sub

    <Fact>
    Public Sub Start_pattern_builds_its_options_and_starts_it()
        StartFirstPattern()
        Assert.Equal("5090", _unit.Received("PatternStart")(0)("Index").ToString())
        Dim options = Ctl(Of Panel)("pnlPatternOptions")
        ' 803 is the MenuId of the MIN_MAX option of 5090 in patterns.json.
        Assert.Equal(803, options.Controls.OfType(Of MinMaxControl)().Single().MenuId)
        Dim radios = options.Controls.OfType(Of Panel)().Single().Controls.OfType(Of RadioButton)()
        Assert.Equal({"Sine", "Square"}, radios.Select(Function(r) r.Text).ToArray())
        ' The first choice is expected to be checked as the default when the options are built.
        Assert.True(radios.First().Checked)
        Assert.True(Ctl(Of Button)("btnSoftButton").Visible)
        Assert.Equal("Boost", Ctl(Of Button)("btnSoftButton").Text)
    End Sub

    <Fact>
    Public Sub A_pattern_without_options_hides_the_soft_button()
        StartFirstPattern()
        ' Index 1 is 6427, which has no MIN_MAX, MULTI_CHOICE or soft button.
        Ctl(Of ComboBox)("cmbPatterns").SelectedIndex = 1
        Ctl(Of Button)("btnStartPattern").PerformClick()
        ' The second PatternStart, at index 1 of the list, belongs to this start.
        Assert.Equal("6427", _unit.Received("PatternStart")(1)("Index").ToString())
        Assert.Empty(Ctl(Of Panel)("pnlPatternOptions").Controls)
        Assert.False(Ctl(Of Button)("btnSoftButton").Visible)
    End Sub

    <Fact>
    Public Sub MinMax_plus_sends_each_value_up_to_the_maximum()
        StartFirstPattern()
        Dim plus = Ctl(Of Panel)("pnlPatternOptions").Controls.OfType(Of MinMaxControl)().Single().
            Controls.OfType(Of Button)().Single(Function(b) b.Text = "+")
        ' From the default 20 in steps of 5, the five clicks give 25, 30, 35, 40, then 40 again,
        ' as the value is held at the maximum of 40.
        For i = 1 To 5
            plus.PerformClick()
        Next
        Assert.True(Ui.WaitUntil(Function() _unit.Received("PatternMinMaxChange").Count = 5))
        Dim values = _unit.Received("PatternMinMaxChange").Select(Function(m) CInt(m("NewValue"))).OrderBy(Function(v) v)
        Assert.Equal({25, 30, 35, 40, 40}, values.ToArray())
        Assert.All(_unit.Received("PatternMinMaxChange"), Sub(m) Assert.Equal(803, CInt(m("MenuId"))))
    End Sub

    <Fact>
    Public Sub MultiChoice_radio_sends_the_choice()
        StartFirstPattern()
        Dim square = Ctl(Of Panel)("pnlPatternOptions").Controls.OfType(Of Panel)().Single().
            Controls.OfType(Of RadioButton)().Single(Function(r) r.Text = "Square")
        square.Checked = True
        Assert.True(Ui.WaitUntil(Function() _unit.Received("PatternMultiChoiceChange").Count = 1))
        Dim change = _unit.Received("PatternMultiChoiceChange")(0)
        ' 801 is the MenuId of the MULTI_CHOICE and 501 the ChoiceId of Square in patterns.json.
        Assert.Equal({801, 501}, {CInt(change("MenuId")), CInt(change("ChoiceId"))})
    End Sub

    <Fact>
    Public Sub Soft_button_sends_pressed_then_released()
        StartFirstPattern()
        Dim button = Ctl(Of Button)("btnSoftButton")
        ' PerformClick raises only Click, so the protected OnMouseDown and OnMouseUp of Control
        ' are called through reflection to press and release the button.
        Dim raise = Sub(name As String) GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(button, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
        raise("OnMouseDown")
        Assert.True(Ui.WaitUntil(Function() _unit.Received("PatternSoftButton").Count = 1))
        raise("OnMouseUp")
        Assert.True(Ui.WaitUntil(Function() _unit.Received("PatternSoftButton").Count = 2))
        ' Pressed is 1 on mouse down and 0 on mouse up, in that order.
        Assert.Equal({1, 0}, _unit.Received("PatternSoftButton").Select(Function(m) CInt(m("Pressed"))).ToArray())
    End Sub

    <Fact>
    Public Sub Power_slider_sets_the_level_and_the_unit_status_shows_it()
        StartFirstPattern()
        Dim displays = Ctl(Of Panel)("pnlPowerDisplays").Controls.OfType(Of PowerDisplayControl)().ToArray()
        ' Display 1 is channel 2, so the level is expected to go out in a SetPower as Chan2.
        displays(1).SetSetPowerLevel(400)
        Assert.True(Ui.WaitUntil(Function() _unit.Received("SetPower").Any(Function(m) CInt(m("Chan2")) = 400)))
        Dim sent = _unit.Received("SetPower").First(Function(m) CInt(m("Chan2")) = 400)
        Assert.Equal({0, 400, 0, 0}, {CInt(sent("Chan1")), CInt(sent("Chan2")), CInt(sent("Chan3")), CInt(sent("Chan4"))})
        Dim percent = displays(1).Controls.OfType(Of Label)().Single(Function(l) l.Text.EndsWith("%"))
        Assert.True(Ui.WaitUntil(Function() percent.Text = 40.0.ToString("F2") & "%"), percent.Text)
    End Sub

    <Fact>
    Public Sub Stop_pattern_sends_stop_and_zeroes_every_channel()
        StartFirstPattern()
        Dim displays = Ctl(Of Panel)("pnlPowerDisplays").Controls.OfType(Of PowerDisplayControl)().ToArray()
        ' A nonzero level on channel 1 shows that stopping also clears a level that was set.
        displays(0).SetSetPowerLevel(300)
        Ctl(Of Button)("btnStopPattern").PerformClick()
        Assert.True(Ui.WaitUntil(Function() _unit.Received("PatternStop").Count = 1))
        ' After the stop, some SetPower must carry 0 on all four channels.
        Assert.True(Ui.WaitUntil(Function() _unit.Received("SetPower").Any(Function(m) Enumerable.Range(1, 4).All(Function(c) CInt(m("Chan" & c)) = 0))))
        Assert.All(displays, Sub(d) Assert.Equal(0, d.GetSetPowerLevel()))
    End Sub

    <Fact>
    Public Sub Lua_output_from_the_unit_shows_in_the_log()
        _form = Ui.ConnectedForm(_unit)
        _unit.TypeLine("{""Type"":""LuaScriptOutput"",""TextType"":""String"",""Text"":""level is 12""}")
        Assert.True(Ui.WaitUntil(Function() Ctl(Of TextBox)("txtDebugLog").Text.Contains("level is 12")))
    End Sub

    <Fact>
    Public Sub Lua_scripts_tab_lists_slot_and_name()
        Dim uploader As New ZcWebSocket(_unit.Address)
        uploader.Connect()
        Dim messages As New ZcMessages(uploader, False)
        For Each slot In {2, 4}
            Assert.True(messages.SendLuaStart(slot))
            Assert.True(messages.SendLuaLine(0, "-- Script " & slot))
            Assert.True(messages.SendLuaEnd())
        Next
        uploader.StopConnection()
        Assert.True(Ui.WaitUntil(Function() _unit.Printed("client left")))

        _form = Ui.ConnectedForm(_unit)
        Ctl(Of TabControl)("tabControl").SelectedTab = Ctl(Of TabPage)("tabLuaScripts")
        Ctl(Of Button)("btnRefreshScripts").PerformClick()
        Assert.Equal({"2 - Script 2", "4 - Script 4"}, Ctl(Of ListBox)("lstLuaScripts").Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub Pattern_list_shows_id_and_name_under_their_columns()
        _form = Ui.ConnectedForm(_unit)
        Ctl(Of TabControl)("tabControl").SelectedTab = Ctl(Of TabPage)("tabPatternList")
        Dim list = Ctl(Of ListView)("lvPatterns")
        ' Emptied first so the check proves the refresh button fills the view again.
        list.Items.Clear()
        Ctl(Of Button)("btnRefreshPatterns").PerformClick()
        Assert.Equal({"Id", "Name"}, list.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text).ToArray())
        ' SubItems 0 and 1 are the Id and Name columns.
        Dim rows = list.Items.Cast(Of ListViewItem)().Select(Function(r) r.SubItems(0).Text & "|" & r.SubItems(1).Text)
        Assert.Equal({"5090|Stand-in Waves", "6427|Stand-in Steady"}, rows.ToArray())
    End Sub
End Class
