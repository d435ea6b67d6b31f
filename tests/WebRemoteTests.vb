Imports System.Collections.Concurrent
Imports System.Reflection
Imports Newtonsoft.Json.Linq

''' <summary>
''' The web remote: CloudRelay over ZcWebSocket as MainForm joins them, with the relay's
''' replacement and the unit's stand-in, and a viewer of the test's own.
''' </summary>
Public Class WebRemoteTests
    Implements IDisposable

    Private ReadOnly _unit As New StandIn("UnitStub")
    Private ReadOnly _relay As New StandIn("RelayStub")
    Private ReadOnly _connection As New ZcWebSocket(_unit.Address)
    Private ReadOnly _commands As New ConcurrentQueue(Of String)
    Private _cloud As CloudRelay
    Private _viewer As TestViewer
    Private _form As MainForm

    Public Sub New()
        ' ZC95_RELAY_URL is set per test instance, before StartRelay or StartFormRelay creates a
        ' CloudRelay, and names _relay's address under the /ws path; environment variables are
        ' process-wide, so the value stays set after the test ends.
        Environment.SetEnvironmentVariable("ZC95_RELAY_URL", $"ws://{_relay.Address}/ws")
    End Sub

    ''' <summary>
    ''' Teardown stops the relay first, then the form, then the unit connection and both StandIn
    ''' objects. _cloud and _form stay Nothing in a test that never reached StartRelay or
    ''' StartFormRelay, hence the null-conditional calls, while the three readonly fields always
    ''' exist.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _cloud?.Stop()
        _form?.Dispose()
        _connection.StopConnection()
        _relay.Dispose()
        _unit.Dispose()
    End Sub

    ''' <summary>
    ''' The steps run in this order: the unit connection is opened, the relay is built on it, and
    ''' the ViewerCommand handler and CommandFilter are attached before Start. Passing no filter
    ''' leaves CommandFilter as Nothing.
    ''' </summary>
    Private Sub StartRelay(Optional filter As Func(Of String, String) = Nothing)
        _connection.Connect()
        _cloud = New CloudRelay(_connection)
        AddHandler _cloud.ViewerCommand, Sub(m) _commands.Enqueue(m)
        _cloud.CommandFilter = filter
        _cloud.Start()
        JoinViewer()
    End Sub

    Private Sub JoinViewer()
        ' A session code must be exactly six uppercase letters or digits, such as "A1B2C3". The
        ' viewer is created only after _relay has printed that it registered this code.
        Assert.Matches("^[A-Z0-9]{6}$", _cloud.SessionCode)
        Assert.True(Ui.WaitUntil(Function() _relay.Printed("host registered session " & _cloud.SessionCode)))
        _viewer = New TestViewer(_relay, _cloud.SessionCode)
    End Sub

    ''' <summary>
    ''' Fields come in name/value pairs after the type and id. For example, Msg("SetPower", 901,
    ''' "Chan1", 100) gives {"Type":"SetPower","MsgId":901,"Chan1":100}. A repeated name overwrites
    ''' the earlier value, and an odd count reaches fields(i + 1) past the end.
    ''' </summary>
    Private Shared Function Msg(type As String, msgId As Integer, ParamArray fields As Object()) As JObject
        Dim message As New JObject From {{"Type", type}, {"MsgId", msgId}}
        For i = 0 To fields.Length - 1 Step 2
            message(CStr(fields(i))) = JToken.FromObject(fields(i + 1))
        Next
        Return message
    End Function

    Private Function Acked(msgId As Integer) As Boolean
        ' Waits for an Ack from the unit whose MsgId matches and returns whatever Ui.WaitUntil
        ' gives for that condition.
        Return Ui.WaitUntil(Function() _viewer.Has("Ack", Function(m) CInt(m("MsgId")) = msgId))
    End Function

    <Fact>
    Public Sub A_viewers_SetPower_reaches_the_unit_and_its_Ack_comes_back()
        StartRelay()
        ' Each channel gets a distinct level, so reading Chan4 as 400 shows the whole message
        ' arrived intact. Single also fails if the unit saw SetPower more than once.
        _viewer.Send(Msg("SetPower", 901, "Chan1", 100, "Chan2", 200, "Chan3", 300, "Chan4", 400))
        Assert.True(Acked(901))
        Assert.Equal(400, CInt(_unit.Received("SetPower").Single()("Chan4")))
        ' The same viewer message also reaches the host through ViewerCommand, besides going to
        ' the unit.
        Assert.True(Ui.WaitUntil(Function() _commands.Any(Function(c) c.Contains("SetPower"))))
    End Sub

    <Fact>
    Public Sub A_viewers_GetPatternDetail_reply_is_kept()
        StartRelay()
        _viewer.Send(Msg("GetPatternDetail", 902, "Id", "5090"))
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("PatternDetail")))
        ' The relay keeps the unit's PatternDetail reply in LastPatternDetail; the Name checked
        ' below comes from _unit's reply.
        Assert.True(Ui.WaitUntil(Function() _cloud.LastPatternDetail IsNot Nothing))
        Assert.Equal("Stand-in Waves", _cloud.LastPatternDetail("Name").ToString())
    End Sub

    <Fact>
    Public Sub GetLockState_goes_to_the_host_only()
        StartRelay()
        ' This message has no MsgId. It is expected on the host side through _commands and never
        ' at the unit.
        _viewer.Send(New JObject From {{"Type", "GetLockState"}})
        Assert.True(Ui.WaitUntil(Function() _commands.Any(Function(c) c.Contains("GetLockState"))))
        Assert.Empty(_unit.Received("GetLockState"))
    End Sub

    <Fact>
    Public Sub A_message_the_filter_drops_never_reaches_the_unit()
        ' The filter returns Nothing for any text that contains PatternSoftButton and passes
        ' everything else through unchanged.
        StartRelay(Function(m) If(m.Contains("PatternSoftButton"), Nothing, m))
        _viewer.Send(Msg("PatternSoftButton", 903, "Pressed", 1))
        _viewer.Send(Msg("PatternStop", 904))
        ' PatternStop 904 is sent after the filtered message, and the absence checks wait for its
        ' Ack so they are not made before the relay has handled both messages.
        Assert.True(Acked(904))
        Assert.Empty(_unit.Received("PatternSoftButton"))
        Assert.False(_viewer.Has("Ack", Function(m) CInt(m("MsgId")) = 903))
        Assert.DoesNotContain(_commands, Function(c) c.Contains("PatternSoftButton"))
    End Sub

    <Fact>
    Public Sub A_viewers_message_that_is_not_JSON_or_has_no_whole_MsgId_is_dropped()
        StartRelay()
        _viewer.SendText("not JSON")
        ' The MsgId "x" is not a whole number, so this PatternStop must be dropped like the text
        ' that is not JSON.
        _viewer.Send(New JObject From {{"Type", "PatternStop"}, {"MsgId", "x"}})
        _viewer.Send(Msg("PatternStop", 905))
        Assert.True(Acked(905))
        ' Single shows that only the valid PatternStop 905 reached the unit.
        Assert.Single(_unit.Received("PatternStop"))
    End Sub

    <Fact>
    Public Sub The_units_own_messages_reach_the_viewer_until_Stop()
        StartRelay()
        ' EnqueueForward takes text in the unit's own message form and sends it on to the viewer.
        _cloud.EnqueueForward("{""Type"":""LuaScriptOutput"",""TextType"":""String"",""Text"":""hi""}")
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("LuaScriptOutput")))
        ' IsRunning is already False as soon as Stop returns, and the viewer is then told
        ' SessionClosed.
        _cloud.Stop()
        Assert.False(_cloud.IsRunning)
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("SessionClosed")))
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Through the main window: the relay is joined to it as StartWebRelay joins it, without the
    ' message box that StartWebRelay shows.
    ' ---------------------------------------------------------------------------------------

    Private Function Ctl(Of T As Control)(name As String) As T
        Return Ui.Find(Of T)(_form, name)
    End Function

    Private Function Member(name As String) As MemberInfo
        ' Looks up a non-public instance member of MainForm by name; First throws if MainForm has
        ' no such member.
        Return GetType(MainForm).GetMember(name, BindingFlags.NonPublic Or BindingFlags.Instance).First()
    End Function

    Private Sub StartFormRelay()
        _form = Ui.ConnectedForm(_unit)
        ' The relay is built on the form's own private _connection, so viewer commands share the
        ' unit link that the window uses.
        _cloud = New CloudRelay(CType(CType(Member("_connection"), FieldInfo).GetValue(_form), IZcConnection))
        Dim onViewer = CType(Member("OnViewerCommand"), MethodInfo)
        Dim filter = CType(Member("FilterViewerCommand"), MethodInfo)
        ' Viewer commands and filtering go to MainForm's private OnViewerCommand and
        ' FilterViewerCommand. CStr keeps a Nothing result as Nothing, which lets the form drop a
        ' message.
        AddHandler _cloud.ViewerCommand, Sub(m) onViewer.Invoke(_form, {m})
        _cloud.CommandFilter = Function(m) CStr(filter.Invoke(_form, {m}))
        _cloud.Start()
        ' Storing the relay in the form's _webRelay field lets the window's own code, such as
        ' btnWebRemote, see a running relay.
        CType(Member("_webRelay"), FieldInfo).SetValue(_form, _cloud)
        JoinViewer()
    End Sub

    Private Function Displays() As PowerDisplayControl()
        ' The displays come back in the panel's Controls order; these tests rely on index 0 being
        ' Chan1 and index 3 being Chan4.
        Return Ctl(Of Panel)("pnlPowerDisplays").Controls.OfType(Of PowerDisplayControl)().ToArray()
    End Function

    <Fact>
    Public Sub Viewers_drive_the_host_window()
        StartFormRelay()
        _viewer.Send(Msg("SetPower", 911, "Chan1", 250, "Chan2", 0, "Chan3", 0, "Chan4", 0))
        Assert.True(Ui.WaitUntil(Function() Displays()(0).GetSetPowerLevel() = 250))
        _viewer.Send(Msg("GetPatternDetail", 912, "Id", "5090"))
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("PatternDetail")))
        ' Starting pattern 5090 fills pnlPatternOptions, and the next steps wait for its
        ' MinMaxControl.
        _viewer.Send(Msg("PatternStart", 913, "Index", "5090"))
        Dim options = Ctl(Of Panel)("pnlPatternOptions")
        Assert.True(Ui.WaitUntil(Function() options.Controls.OfType(Of MinMaxControl)().Any()))
        ' Menu 803 is the min/max option and menu 801 is the multi-choice option, where choice 501
        ' is the radio button labelled Square.
        _viewer.Send(Msg("PatternMinMaxChange", 914, "MenuId", 803, "NewValue", 35))
        Assert.True(Ui.WaitUntil(Function() options.Controls.OfType(Of MinMaxControl)().Single().CurrentValue = 35))
        _viewer.Send(Msg("PatternMultiChoiceChange", 915, "MenuId", 801, "ChoiceId", 501))
        Dim square = options.Controls.OfType(Of Panel)().Single().Controls.OfType(Of RadioButton)().Single(Function(r) r.Text = "Square")
        Assert.True(Ui.WaitUntil(Function() square.Checked))
        ' Checking the radio button from a viewer's change must not make the form send the unit
        ' any further PatternMultiChoiceChange beyond the viewer's own 915.
        Assert.Empty(_unit.Received("PatternMultiChoiceChange").Where(Function(m) CInt(m("MsgId")) <> 915))
        _viewer.Send(Msg("PatternStop", 916))
        ' After PatternStop the option panel is emptied and the soft button is hidden.
        Assert.True(Ui.WaitUntil(Function() options.Controls.Count = 0 AndAlso Not Ctl(Of Button)("btnSoftButton").Visible))
    End Sub

    <Fact>
    Public Sub Locks_keep_the_hosts_level_and_drop_routine_changes()
        StartFormRelay()
        ' The host sets channel 1 to 300 and waits for the unit to get it, so the lock below holds
        ' a known level.
        Displays()(0).SetSetPowerLevel(300)
        Assert.True(Ui.WaitUntil(Function() _unit.Received("SetPower").Any(Function(m) CInt(m("Chan1")) = 300)))
        Ctl(Of MenuStrip)("menuStrip").Items.OfType(Of ToolStripMenuItem)().Single().DropDownItems("mnuLockCh1").PerformClick()
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostLockState", Function(m) CBool(m("Channels")(0)))))

        _viewer.Send(Msg("SetPower", 921, "Chan1", 900, "Chan2", 100, "Chan3", 0, "Chan4", 0))
        Assert.True(Acked(921))
        Dim sent = _unit.Received("SetPower").Single(Function(m) CInt(m("MsgId")) = 921)
        ' Channel 1 is locked, so the host's 300 replaces the viewer's 900, while channel 2's 100
        ' passes through. The Ack still reaches the viewer.
        Assert.Equal({300, 100}, {CInt(sent("Chan1")), CInt(sent("Chan2"))})
        Assert.True(Ui.WaitUntil(Function() Displays()(1).GetSetPowerLevel() = 100))
        Assert.Equal(300, Displays()(0).GetSetPowerLevel())

        Ctl(Of MenuStrip)("menuStrip").Items.OfType(Of ToolStripMenuItem)().Single().DropDownItems("mnuLockRoutine").PerformClick()
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostLockState", Function(m) CBool(m("RoutineSettings")))))
        _viewer.Send(Msg("PatternMinMaxChange", 922, "MenuId", 803, "NewValue", 5))
        ' GetVersion is sent after the routine change. Once VersionDetails arrives, the earlier
        ' PatternMinMaxChange has had its turn, so its absence at the unit is meaningful.
        _viewer.Send(Msg("GetVersion", 923))
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("VersionDetails")))
        Assert.Empty(_unit.Received("PatternMinMaxChange"))
    End Sub

    <Fact>
    Public Sub Viewers_see_the_hosts_actions_and_the_units_messages()
        StartFormRelay()
        Ctl(Of Button)("btnStartPattern").PerformClick()
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostStateSync", Function(m) m("Action").ToString() = "PatternStarted" AndAlso m("PatternId").ToString() = "5090")))
        ' Pressing "-" on the pattern's only MinMaxControl is expected to report NewValue 15 to
        ' the viewer.
        Ctl(Of Panel)("pnlPatternOptions").Controls.OfType(Of MinMaxControl)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "-").PerformClick()
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostMinMaxChange", Function(m) CInt(m("NewValue")) = 15)))
        Ctl(Of Panel)("pnlPatternOptions").Controls.OfType(Of Panel)().Single().Controls.OfType(Of RadioButton)().Last().Checked = True
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostMultiChoiceChange", Function(m) CInt(m("ChoiceId")) = 501)))
        ' A host change to display 3 shows up twice for the viewer: once as HostPowerLevels from
        ' the host and once as PowerStatus output from the unit.
        Displays()(3).SetSetPowerLevel(700)
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostPowerLevels", Function(m) CInt(m("Levels")(3)) = 700)))
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("PowerStatus", Function(m) CInt(m("Channels")(3)("OutputPower")) = 700)))
        _viewer.Send(New JObject From {{"Type", "GetLockState"}})
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostLockState")))
        Ctl(Of Button)("btnStopPattern").PerformClick()
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("HostStateSync", Function(m) m("Action").ToString() = "PatternStopped")))
    End Sub

    <Fact>
    Public Sub Web_remote_button_stops_a_running_relay()
        StartFormRelay()
        Dim button = Ctl(Of Button)("btnWebRemote")
        ' When the relay is running, the click stops it at once and puts the button text back to
        ' "Web Remote".
        button.PerformClick()
        Assert.False(_cloud.IsRunning)
        Assert.Equal("Web Remote", button.Text)
        Assert.True(Ui.WaitUntil(Function() _viewer.Has("SessionClosed")))
    End Sub
End Class
