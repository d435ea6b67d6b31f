Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Main window that connects to the device over WebSocket or serial, shows channel power and
''' pattern options, forwards device traffic to web viewers through a CloudRelay, and applies lock
''' rules to what those viewers may change.
''' </summary>
Public Class MainForm

    ' App title
    Private Const APP_VERSION As String = "v1.3"
    Private Const APP_TITLE As String = "ZC95 Remote Access - remote-vendor.example - " & APP_VERSION
    ''' <summary>
    ''' Set by btnConnect_Click to either a ZcWebSocket or a ZcSerial; tmrQueueProcess_Tick drains
    ''' its RcvQueue and StartWebRelay builds the relay on it.
    ''' </summary>
    Private _connection As IZcConnection
    ''' <summary>
    ''' Created only after a successful connect and read by the handlers that talk to the device.
    ''' </summary>
    Private _messages As ZcMessages
    ''' <summary>
    ''' Four displays: index 0 to 3 stands for channels 1 to 4. They hold the set power that
    ''' tmrPowerUpdate_Tick sends to the device.
    ''' </summary>
    Private _powerDisplays(3) As PowerDisplayControl
    ''' <summary>
    ''' Details of the pattern last started from this window or from a viewer, a JSON object whose
    ''' ButtonA and MenuItems feed BuildPatternOptionsUI.
    ''' </summary>
    Private _patternDetails As JObject
    Private _softButtonText As String = ""

    ' Web remote relay
    Private _webRelay As CloudRelay
    ''' <summary>
    ''' UpdateMultiChoiceControl raises this while it checks a radio button for a viewer, so
    ''' MultiChoiceChanged neither resends that choice to the device nor echoes it back to viewers.
    ''' </summary>
    Private _suppressMultiChoiceBroadcast As Boolean = False

    ' Lock / filter for web viewers
    Private _channelLocked(3) As Boolean
    ''' <summary>
    ''' When True, FilterViewerCommand returns Nothing for viewer pattern option and soft button
    ''' commands. Toggled from the menu and announced by BroadcastLockState.
    ''' </summary>
    Private _routineSettingsLocked As Boolean

    ' Host's own power levels tracked in real-time for filtering viewer commands
    Private _hostPower(3) As Integer

    ' ------------------------------------------------------------------------------------------
    ' Window Load
    ' ------------------------------------------------------------------------------------------

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim n As Integer

        Me.Text = APP_TITLE

        ' Set the icon from the app's executable icon
        Try
            ' ExtractAssociatedIcon can throw; on failure the form keeps its default icon.
            Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
            ' Use default icon if extraction fails
        End Try

        ' Init Power display
        For n = 0 To 3
            ' Displays are numbered 1 to 4 for the user but stored at 0 to 3. They sit side by
            ' side 90 pixels apart, so display n starts at x = n * 90 and channel 4 starts at 270.
            _powerDisplays(n) = New PowerDisplayControl(n + 1)
            _powerDisplays(n).Location = New Drawing.Point(n * 90, 0)
            pnlPowerDisplays.Controls.Add(_powerDisplays(n))
        Next


        ' Fill serial ports
        RefreshSerialPorts()

    End Sub

    Private Sub RefreshSerialPorts()
        cmbSerial.Items.Clear()
        For Each port In SerialPort.GetPortNames()
            cmbSerial.Items.Add(port)
        Next
        ' The first port is selected so a connect can proceed at once. With no ports the combo
        ' stays empty and btnConnect_Click warns instead.
        If cmbSerial.Items.Count > 0 Then cmbSerial.SelectedIndex = 0
    End Sub

    Private Sub btnRefreshPorts_Click(sender As Object, e As EventArgs) Handles btnRefreshPorts.Click
        RefreshSerialPorts()
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Connection
    ' ------------------------------------------------------------------------------------------

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Try
            ' The radio button chooses the transport. Both branches produce an IZcConnection, so
            ' the rest of the method runs the same for either.
            If rbWebSocket.Checked Then
                _connection = New ZcWebSocket(txtIp.Text.Trim())
            Else
                ' A serial connection needs a port name; returning here leaves any earlier
                ' _connection field as it was.
                If cmbSerial.SelectedItem Is Nothing Then
                    MessageBox.Show("No serial port selected.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                _connection = New ZcSerial(cmbSerial.SelectedItem.ToString())
            End If

            ' Connect may throw or may just leave IsConnected False. A throw goes to the Catch
            ' below; False goes to the message box branch.
            _connection.Connect()

            If _connection.IsConnected Then
                ' The message layer exists only once the link is up. Both timers start after it
                ' because tmrPowerUpdate_Tick sends through it and tmrQueueProcess_Tick reads the
                ' connection's queue.
                _messages = New ZcMessages(_connection, False)
                lblStatus.Text = "Connected"
                lblStatus.ForeColor = Color.Green
                btnConnect.Enabled = False
                btnDisconnect.Enabled = True
                btnWebRemote.Enabled = True
                tmrPowerUpdate.Start()
                tmrQueueProcess.Start()
                ' The pattern list is fetched right away so the combo fills as soon as the device
                ' answers.
                LoadPatternList()
            Else
                MessageBox.Show("Connection failed. Check IP/port.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Connection error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnDisconnect_Click(sender As Object, e As EventArgs) Handles btnDisconnect.Click
        Disconnect()
    End Sub

    ''' <summary>
    ''' Shared by the Disconnect button and form closing. It stops traffic first, then tears down
    ''' the link, the web relay and the pattern list.
    ''' </summary>
    Private Sub Disconnect()
        ' Timers stop before the link closes so no tick reads the queue or sends power on a
        ' connection being shut down.
        tmrPowerUpdate.Stop()
        tmrQueueProcess.Stop()
        If _connection IsNot Nothing Then
            ' A failed stop request is ignored so the connection still closes when the device no
            ' longer answers.
            Try
                _messages.PatternStop()
            Catch
            End Try
            _connection.StopConnection()
        End If
        lblStatus.Text = "Disconnected"
        lblStatus.ForeColor = Color.Red
        btnConnect.Enabled = True
        btnDisconnect.Enabled = False
        btnWebRemote.Enabled = False
        ' The relay is built on this connection, so it is stopped with it. StopWebRelay copes with
        ' no relay being present.
        StopWebRelay()
        cmbPatterns.Items.Clear()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a live connection is shut down on close; otherwise there is nothing to stop.
        If _connection IsNot Nothing AndAlso _connection.IsConnected Then
            Disconnect()
        End If
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Web Remote (CloudRelay)
    ' ------------------------------------------------------------------------------------------

    Private Sub btnWebRemote_Click(sender As Object, e As EventArgs) Handles btnWebRemote.Click
        ' The same button starts and stops the relay, depending on whether a running relay exists.
        If _webRelay IsNot Nothing AndAlso _webRelay.IsRunning Then
            StopWebRelay()
            Return
        End If
        StartWebRelay()
    End Sub

    Private Sub StartWebRelay()
        Try
            ' Each start builds a new relay around the current connection.
            _webRelay = New CloudRelay(_connection)
            ' The handler and the filter are both attached before Start. FilterViewerCommand
            ' rewrites or blocks viewer commands, and OnViewerCommand mirrors them in this window.
            AddHandler _webRelay.ViewerCommand, AddressOf OnViewerCommand
            _webRelay.CommandFilter = AddressOf FilterViewerCommand
            _webRelay.Start()
            ' This must come after Start because BroadcastStateSync returns early unless the relay
            ' is running. It gives viewers the current lock settings.
            BroadcastLockState()
            lblWebRemoteUrl.Text = _webRelay.ShareUrl
            btnWebRemote.Text = "Stop Relay"
            Clipboard.SetText(_webRelay.ShareUrl)
            MessageBox.Show("Session started! Link copied to clipboard:" & vbCrLf & vbCrLf & _webRelay.ShareUrl & vbCrLf & vbCrLf & "Session Code: " & _webRelay.SessionCode, "Web Remote Active", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Failed to start relay: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The handler is removed before Stop so later viewer commands no longer reach this form. The
    ''' field is cleared even if the relay had already stopped, so the next click builds a fresh
    ''' one.
    ''' </summary>
    Private Sub StopWebRelay()
        If _webRelay IsNot Nothing Then
            RemoveHandler _webRelay.ViewerCommand, AddressOf OnViewerCommand
            If _webRelay.IsRunning Then _webRelay.Stop()
        End If
        _webRelay = Nothing
        lblWebRemoteUrl.Text = ""
        btnWebRemote.Text = "Web Remote"
    End Sub

    Private Sub lblWebRemoteUrl_Click(sender As Object, e As EventArgs) Handles lblWebRemoteUrl.Click
        ' The label is empty while no relay runs, so a click then does nothing.
        If Not String.IsNullOrEmpty(lblWebRemoteUrl.Text) Then
            Clipboard.SetText(lblWebRemoteUrl.Text)
            MessageBox.Show("WebSocket URL copied to clipboard!", "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Pattern Control
    ' ------------------------------------------------------------------------------------------

    Private Sub LoadPatternList()
        Dim patterns As JArray
        ' The combo and the list view are cleared and rebuilt from the same data, so after a load
        ' they list the same patterns in the order the device returned them.
        cmbPatterns.Items.Clear()
        lvPatterns.Items.Clear()
        ' GetPatterns may return Nothing, and then both lists stay empty.
        patterns = _messages.GetPatterns()
        If patterns IsNot Nothing Then
            For Each p In patterns
                Dim id As String = p("Id").ToString
                Dim name As String = p("Name").ToString
                ' PatternItem keeps the string id that btnStartPattern_Click and
                ' SelectPatternInCombo look up later.
                cmbPatterns.Items.Add(New PatternItem(id, name))
                lvPatterns.Items.Add(New ListViewItem({id, name}))
            Next
            If cmbPatterns.Items.Count > 0 Then cmbPatterns.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Details are fetched first so the options panel can be built, then the device is told to
    ''' start, then viewers receive the same details under PatternDetails.
    ''' </summary>
    Private Sub btnStartPattern_Click(sender As Object, e As EventArgs) Handles btnStartPattern.Click
        If cmbPatterns.SelectedItem Is Nothing Then Return
        Dim item As PatternItem = CType(cmbPatterns.SelectedItem, PatternItem)
        _patternDetails = _messages.GetPatternDetails(item.Id)
        ' Without details nothing is started, so the device never runs a pattern whose options
        ' this window cannot show.
        If _patternDetails Is Nothing Then
            MessageBox.Show("Failed to get pattern details.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        BuildPatternOptionsUI(_patternDetails)
        _messages.PatternStart(item.Id)
        BroadcastStateSync("PatternStarted", item.Id, _patternDetails)
    End Sub

    Private Sub btnStopPattern_Click(sender As Object, e As EventArgs) Handles btnStopPattern.Click
        If _messages IsNot Nothing Then
            _messages.PatternStop()
        End If
        ' Stopping also zeroes every channel, both here and on the device, before viewers are
        ' told.
        ZeroAllChannels()
        BroadcastStateSync("PatternStopped", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The displays and the cached host power are zeroed together, so FilterViewerCommand
    ''' substitutes 0 for locked channels at once rather than after the next power tick.
    ''' </summary>
    Private Sub ZeroAllChannels()
        Dim n As Integer
        For n = 0 To 3
            _powerDisplays(n).SetSetPowerLevel(0)
            _hostPower(n) = 0
        Next
        If _messages Is Nothing Then Return
        ' The zero command goes out on a pool thread so the UI does not wait on the link. It is
        ' sent whether or not the power tick later notices the change.
        ThreadPool.QueueUserWorkItem(Sub() _messages.SendSetPower(0, 0, 0, 0))
    End Sub

    ''' <summary>
    ''' Rebuilds the options panel from ButtonA and MenuItems, stacking controls top to bottom; yPos
    ''' tracks the next free row.
    ''' </summary>
    Private Sub BuildPatternOptionsUI(details As JObject)
        pnlPatternOptions.Controls.Clear()

        ' Soft button text
        Dim softButtonText As String = details("ButtonA")?.ToString()
        ' An empty or missing ButtonA hides the soft button.
        If Not String.IsNullOrEmpty(softButtonText) Then
            btnSoftButton.Text = softButtonText
            btnSoftButton.Visible = True
        Else
            btnSoftButton.Visible = False
        End If

        ' Build option controls
        Dim menuItems = details("MenuItems")
        If menuItems IsNot Nothing Then
            Dim yPos As Integer = 5
            For Each item In menuItems
                Dim itemType As String = item("Type")?.ToString()
                Dim title As String = item("Title")?.ToString()
                ' Id is the menu id sent back to the device with each change. Both MIN_MAX and
                ' MULTI_CHOICE controls carry it.
                Dim id As Integer = CInt(item("Id"))

                ' Add label for the control
                Dim lbl As New Label() With {
                    .Text = title,
                    .Location = New Drawing.Point(5, yPos),
                    .AutoSize = True,
                    .Font = New Font("Segoe UI", 9, FontStyle.Bold)
                }
                Dim uom As String = item("UoM")?.ToString()
                If Not String.IsNullOrEmpty(uom) Then
                    lbl.Text &= " (" & uom & ")"
                End If
                pnlPatternOptions.Controls.Add(lbl)
                ' Each label takes 20 pixels. Item types other than MIN_MAX and MULTI_CHOICE get
                ' only this label, and the next item starts right below it.
                yPos += 20

                If itemType = "MIN_MAX" Then
                    Dim minVal As Integer = CInt(item("Min"))
                    Dim maxVal As Integer = CInt(item("Max"))
                    Dim stepVal As Integer = CInt(item("IncrementStep"))
                    Dim def As Integer = CInt(item("Default"))

                    Dim minMaxCtrl As New MinMaxControl(id, minVal, maxVal, stepVal, def)
                    minMaxCtrl.Location = New Drawing.Point(5, yPos)
                    AddHandler minMaxCtrl.ValueChanged, AddressOf MinMaxValueChanged
                    pnlPatternOptions.Controls.Add(minMaxCtrl)
                    ' A min/max control takes 75 pixels, so a MIN_MAX item uses 95 in all.
                    ' Starting at yPos 5, the next item begins at 100.
                    yPos += 75
                ElseIf itemType = "MULTI_CHOICE" Then
                    Dim choices = item("Choices")
                    Dim def As Integer = CInt(item("Default"))

                    ' Add radio buttons for each choice
                    Dim pnl As New Panel() With {
                        .Location = New Drawing.Point(5, yPos),
                        .Width = 200,
                        .AutoSize = True
                    }
                    Dim choiceY As Integer = 0
                    For Each choice In choices
                        Dim choiceName As String = choice("Name").ToString()
                        Dim choiceId As Integer = CInt(choice("Id"))
                        ' Tag holds {menu id, choice id} for MultiChoiceChanged and
                        ' UpdateMultiChoiceControl. Checked is set before the handler is attached,
                        ' so the default choice triggers no send or broadcast.
                        Dim rb As New RadioButton() With {
                            .Text = choiceName,
                            .Tag = New Integer() {id, choiceId},
                            .Location = New Drawing.Point(0, choiceY),
                            .AutoSize = True,
                            .Checked = (choiceId = def)
                        }
                        AddHandler rb.CheckedChanged, AddressOf MultiChoiceChanged
                        ' Each item's radio buttons sit in their own panel, so they form a
                        ' separate group. Checking one clears only the others of the same item.
                        pnl.Controls.Add(rb)
                        choiceY += 22
                    Next
                    pnl.Height = choiceY
                    pnlPatternOptions.Controls.Add(pnl)
                    ' Each choice takes 22 pixels. Three choices give a 66 pixel panel and move
                    ' yPos on by 71.
                    yPos += choiceY + 5
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Raised by a MinMaxControl. The device change runs on a pool thread, and viewers get the new
    ''' value as HostMinMaxChange.
    ''' </summary>
    Private Sub MinMaxValueChanged(menuId As Integer, newValue As Integer)
        If _messages IsNot Nothing Then
            ThreadPool.QueueUserWorkItem(Sub() _messages.PatternMinMaxChange(menuId, newValue))
        End If
        BroadcastStateSync(New JObject From {
            {"Type", "HostMinMaxChange"},
            {"MenuId", menuId},
            {"NewValue", newValue}
        })
    End Sub

    Private Sub MultiChoiceChanged(sender As Object, e As EventArgs)
        Dim rb As RadioButton = CType(sender, RadioButton)
        ' CheckedChanged fires for the button being cleared as well as for the one being checked.
        ' Only the checked one acts, so one change sends one command.
        If rb.Checked AndAlso Not _suppressMultiChoiceBroadcast Then
            Dim data As Integer() = CType(rb.Tag, Integer())
            Dim menuId As Integer = data(0)
            Dim choiceId As Integer = data(1)
            If _messages IsNot Nothing Then
                ThreadPool.QueueUserWorkItem(Sub() _messages.PatternMultiChoiceChange(menuId, choiceId))
            End If
            BroadcastStateSync(New JObject From {
                {"Type", "HostMultiChoiceChange"},
                {"MenuId", menuId},
                {"ChoiceId", choiceId}
            })
        End If
    End Sub

    Private Sub btnSoftButton_MouseDown(sender As Object, e As MouseEventArgs) Handles btnSoftButton.MouseDown
        If _messages IsNot Nothing Then
            ' Pressing sends 1 and releasing sends 0, so the device sees the soft button held for
            ' as long as the mouse button is down.
            ThreadPool.QueueUserWorkItem(Sub() _messages.PatternSoftButton(1))
        End If
    End Sub

    Private Sub btnSoftButton_MouseUp(sender As Object, e As MouseEventArgs) Handles btnSoftButton.MouseUp
        If _messages IsNot Nothing Then
            ThreadPool.QueueUserWorkItem(Sub() _messages.PatternSoftButton(0))
        End If
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Pattern State Broadcast to Web Viewers
    ' ------------------------------------------------------------------------------------------

    Private Sub BroadcastStateSync(action As String, patternId As String, details As JObject)
        ' Returns when no relay is running, so both broadcast overloads, and every helper built on
        ' them, do nothing without a web session.
        If _webRelay Is Nothing OrElse Not _webRelay.IsRunning Then Return
        Dim syncMsg As New JObject From {
            {"Type", "HostStateSync"},
            {"Action", action}
        }
        If patternId IsNot Nothing Then syncMsg("PatternId") = patternId
        If details IsNot Nothing Then syncMsg("PatternDetails") = details
        ' The message is serialized and sent on a pool thread. The ?. re-reads the field there and
        ' skips the send if StopWebRelay has cleared it in the meantime.
        ThreadPool.QueueUserWorkItem(Sub() _webRelay?.BroadcastToViewers(syncMsg.ToString(Newtonsoft.Json.Formatting.None)))
    End Sub

    ''' <summary>
    ''' Overload for messages the caller has already built. It makes the same running check and
    ''' sends on a pool thread.
    ''' </summary>
    Private Sub BroadcastStateSync(msg As JObject)
        If _webRelay Is Nothing OrElse Not _webRelay.IsRunning Then Return
        ThreadPool.QueueUserWorkItem(Sub() _webRelay?.BroadcastToViewers(msg.ToString(Newtonsoft.Json.Formatting.None)))
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Lock / Filter Menu Items
    ' ------------------------------------------------------------------------------------------

    Private Sub mnuLockChannel_Click(sender As Object, e As EventArgs) Handles mnuLockCh1.Click, _
        mnuLockCh2.Click, _
        mnuLockCh3.Click, _
        mnuLockCh4.Click
        Dim mnu As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' The menu item's Tag carries the zero-based channel index; values outside 0 to 3 are
        ' ignored.
        Dim ch As Integer = CInt(mnu.Tag)
        If ch >= 0 AndAlso ch <= 3 Then
            _channelLocked(ch) = mnu.Checked
            BroadcastLockState()
        End If
    End Sub

    Private Sub mnuLockRoutine_Click(sender As Object, e As EventArgs) Handles mnuLockRoutine.Click
        ' Copies the menu's check state into the flag that FilterViewerCommand reads, then tells
        ' viewers.
        _routineSettingsLocked = mnuLockRoutine.Checked
        BroadcastLockState()
    End Sub

    ''' <summary>
    ''' Sends the four channel locks, channel 1 first, plus the routine lock. Used on relay start,
    ''' on each lock change and when a viewer sends GetLockState.
    ''' </summary>
    Private Sub BroadcastLockState()
        BroadcastStateSync(New JObject From {
            {"Type", "HostLockState"},
            {"Channels", New JArray(_channelLocked(0), _channelLocked(1), _channelLocked(2), _channelLocked(3))},
            {"RoutineSettings", _routineSettingsLocked}
        })
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Filter Output Commands for Viewers
    ' ------------------------------------------------------------------------------------------

    Private Function FilterViewerCommand(message As String) As String
        Try
            ' Returns the viewer message unchanged, a rewritten copy, or Nothing. Text that is not
            ' a JSON object returns Nothing through the Catch.
            Dim json = JObject.Parse(message)
            Dim t As String = json("Type")?.ToString()
            Select Case t
                Case "SetPower"
                    ' Replace locked channel values with host's current values
                    For ch As Integer = 1 To 4
                        If _channelLocked(ch - 1) Then
                            json("Chan" & ch) = _hostPower(ch - 1)
                        End If
                    Next
                    Return json.ToString(Newtonsoft.Json.Formatting.None)
                Case "PatternMinMaxChange", "PatternMultiChoiceChange", "PatternSoftButton"
                    ' With the routine lock off, these types fall through and the original message
                    ' is returned. Other types also pass unchanged.
                    If _routineSettingsLocked Then Return Nothing
            End Select
        Catch
            Return Nothing
        End Try
        Return message
    End Function

    ' ------------------------------------------------------------------------------------------
    ' Web Viewer Commands
    ' ------------------------------------------------------------------------------------------

    Private Sub OnViewerCommand(message As String)
        Dim json As JObject
        Try
            ' Text that is not a JSON object is dropped without notice.
            json = JObject.Parse(message)
        Catch
            Return
        End Try
        Dim msgType As String = json("Type")?.ToString()
        Select Case msgType
            Case "GetLockState"
                ' A viewer asking for state gets both the lock state and the current host power
                ' levels.
                BroadcastLockState()
                BroadcastPowerLevels()
            Case "SetPower"
                Dim nCh(3) As Integer
                For ch As Integer = 1 To 4
                    ' A missing ChanN counts as 0, so {"Chan1":50} gives {50, 0, 0, 0}. The levels
                    ' are applied on the UI thread, where locked channels are skipped.
                    nCh(ch - 1) = If(json("Chan" & ch) IsNot Nothing, CInt(json("Chan" & ch)), 0)
                Next
                RunOnUi(New Action(Sub() ApplyWebPowerLevels(nCh)))
            Case "PatternStart"
                Dim patId As String = json("Index")?.ToString()
                If String.IsNullOrEmpty(patId) Then Return
                ' Details cached by the relay come first. Only when it has none is the device
                ' asked, and that call runs on the thread that raised the event.
                Dim details As JObject = If(_webRelay IsNot Nothing, _webRelay.LastPatternDetail, Nothing)
                If details Is Nothing Then
                    details = _messages.GetPatternDetails(patId)
                End If
                If details Is Nothing Then Return
                ' Only the window changes here: the selection, the stored details and the option
                ' controls follow the viewer's pattern.
                RunOnUi(New Action(Sub()
                                       _patternDetails = details
                                       SelectPatternInCombo(patId)
                                       BuildPatternOptionsUI(details)
                                       WriteToLog("Web started pattern (id " & patId & ")", False)
                                   End Sub))
            Case "PatternStop"
                ' A viewer stop only clears the options panel and hides the soft button; displayed
                ' power levels stay as they are.
                RunOnUi(New Action(Sub()
                                       pnlPatternOptions.Controls.Clear()
                                       btnSoftButton.Visible = False
                                   End Sub))
            Case "PatternMinMaxChange"
                Dim menuId As Integer = CInt(json("MenuId"))
                Dim newVal As Integer = CInt(json("NewValue"))
                ' Option changes from a viewer update the matching control without rebuilding the
                ' panel.
                RunOnUi(New Action(Sub() UpdateMinMaxControl(menuId, newVal)))
            Case "PatternMultiChoiceChange"
                Dim menuId As Integer = CInt(json("MenuId"))
                Dim choiceId As Integer = CInt(json("ChoiceId"))
                RunOnUi(New Action(Sub() UpdateMultiChoiceControl(menuId, choiceId)))
        End Select
    End Sub

    ''' <summary>
    ''' Queues the action on the UI thread without waiting. It does nothing once the form is
    ''' disposed or before its handle exists, and it swallows errors from BeginInvoke, such as the
    ''' handle going away in between.
    ''' </summary>
    Private Sub RunOnUi(action As Action)
        Try
            If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            Me.BeginInvoke(action)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The selection stays unchanged when no item has the id, for example after Disconnect has
    ''' cleared the combo.
    ''' </summary>
    Private Sub SelectPatternInCombo(id As String)
        For i = 0 To cmbPatterns.Items.Count - 1
            Dim pi = TryCast(cmbPatterns.Items(i), PatternItem)
            If pi IsNot Nothing AndAlso pi.Id = id Then
                cmbPatterns.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    Private Sub UpdateMinMaxControl(menuId As Integer, newValue As Integer)

        ' Only the panel's direct children are searched, and the first MinMaxControl with this
        ' menu id wins. If none matches, nothing changes.
        For Each ctrl As Control In pnlPatternOptions.Controls
            Dim mmc = TryCast(ctrl, MinMaxControl)
            If mmc IsNot Nothing AndAlso mmc.MenuId = menuId Then
                mmc.SetValueExternal(newValue)
                Exit Sub
            End If
        Next
    End Sub

    Private Sub UpdateMultiChoiceControl(menuId As Integer, choiceId As Integer)
        ' The flag stays set for the whole search so the CheckedChanged this causes is not passed
        ' on. Finally clears it on each exit, including the early Exit Sub once the button is
        ' found.
        _suppressMultiChoiceBroadcast = True
        Try
            For Each ctrl As Control In pnlPatternOptions.Controls
                Dim pnl = TryCast(ctrl, Panel)
                If pnl IsNot Nothing Then
                    For Each sub_ctrl As Control In pnl.Controls
                        Dim rb = TryCast(sub_ctrl, RadioButton)
                        If rb IsNot Nothing Then
                            Dim data = TryCast(rb.Tag, Integer())
                            ' Both ids must match; a choice id missing from the item's list leaves
                            ' the current choice checked.
                            If data IsNot Nothing AndAlso data(0) = menuId AndAlso data(1) = choiceId Then
                                rb.Checked = True
                                Exit Sub
                            End If
                        End If
                    Next
                End If
            Next
        Finally
            _suppressMultiChoiceBroadcast = False
        End Try
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Power Output
    ' ------------------------------------------------------------------------------------------

    Private Sub tmrPowerUpdate_Tick(sender As Object, e As EventArgs) Handles tmrPowerUpdate.Tick
        ' Cache host's own power levels
        Dim n As Integer
        ' The cache is refreshed before the change check, so FilterViewerCommand and
        ' BroadcastPowerLevels see the levels about to be sent.
        For n = 0 To 3
            _hostPower(n) = _powerDisplays(n).GetSetPowerLevel()
        Next

        ' Check if any of the power values have to be updated
        Dim somethingHasChanged As Boolean = False
        ' Every channel is asked, with no early exit, so each display's change check runs on every
        ' tick.
        For n = 0 To 3
            If _powerDisplays(n).HasSetPowerLevelChangedSinceLastCheck() Then
                somethingHasChanged = True
            End If
        Next

        ' At least one of the power values has changed ===> send update to device
        If somethingHasChanged AndAlso _messages IsNot Nothing Then
            ' Levels are copied into locals so the pool thread sends the values read on this tick.
            ' All four are sent even when only one changed.
            Dim c1 As Integer = _powerDisplays(0).GetSetPowerLevel()
            Dim c2 As Integer = _powerDisplays(1).GetSetPowerLevel()
            Dim c3 As Integer = _powerDisplays(2).GetSetPowerLevel()
            Dim c4 As Integer = _powerDisplays(3).GetSetPowerLevel()
            ThreadPool.QueueUserWorkItem(Sub() _messages.SendSetPower(c1, c2, c3, c4))
            BroadcastPowerLevels()
        End If
    End Sub

    ''' <summary>
    ''' Sends _hostPower, channel 1 first, as kept by tmrPowerUpdate_Tick and ZeroAllChannels.
    ''' </summary>
    Private Sub BroadcastPowerLevels()
        BroadcastStateSync(New JObject From {
            {"Type", "HostPowerLevels"},
            {"Levels", New JArray(_hostPower(0), _hostPower(1), _hostPower(2), _hostPower(3))}
        })
    End Sub

    ''' <summary>
    ''' Expects four levels, channel 1 first. Locked channels keep the host's own setting, and the
    ''' change reaches the device on the next power tick.
    ''' </summary>
    Private Sub ApplyWebPowerLevels(levels As Integer())
        For n As Integer = 0 To 3
            If Not _channelLocked(n) Then
                _powerDisplays(n).SetSetPowerLevel(levels(n))
            End If
        Next
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Receive Process Thread - Process all Receives
    ' ------------------------------------------------------------------------------------------

    Private Sub tmrQueueProcess_Tick(sender As Object, e As EventArgs) Handles tmrQueueProcess.Tick
        ' ------------------------------------------------------------------------------
        ' Exit if not connected
        If _connection Is Nothing Then Exit Sub

        ' ----------------------------------------------
        ' Receive data
        Dim RcvStr As String = Nothing
        ' Drains the queue on each tick. Raw text goes to the relay before parsing, so viewers
        ' also get messages this window cannot parse. Parse errors are swallowed so one bad
        ' message does not end the loop.
        Do While _connection.RcvQueue.TryDequeue(RcvStr)
            ' Process ready command
            If _webRelay IsNot Nothing AndAlso _webRelay.IsRunning Then
                _webRelay.EnqueueForward(RcvStr)
            End If
            Try
                Dim json As JObject = JObject.Parse(RcvStr)
                Select Case json("Type")?.ToString()
                    Case "PowerStatus"
                        ProcessPowerStatus(json)
                    Case "LuaScriptOutput"
                        ProcessLuaOutput(json)
                End Select
            Catch

            End Try
        Loop

    End Sub

    Private Sub ProcessPowerStatus(msg As JObject)
        Dim chs As JToken = msg("Channels")
        If chs IsNot Nothing Then
            For Each curCh In chs
                ' Channel numbers arrive 1-based, so Channel 3 updates display index 2. Numbers
                ' outside 1 to 4 are skipped.
                Dim ch As Integer = CInt(curCh("Channel")) - 1
                If ch >= 0 AndAlso ch <= 3 Then
                    _powerDisplays(ch).SetActualPowerLevel(CInt(curCh("OutputPower")))
                    _powerDisplays(ch).SetMaxPowerLevel(CInt(curCh("MaxOutputPower")))
                    _powerDisplays(ch).SetPowerLimit(CInt(curCh("PowerLimit")))
                    _powerDisplays(ch).UpdateDisplayIfRequired()
                End If
            Next
        End If

    End Sub
    ' ------------------------------------------------------------------------------------------
    ' Lua Script output
    ' ------------------------------------------------------------------------------------------

    Private Sub ProcessLuaOutput(msg As JObject)
        Dim textType As String = msg("TextType")?.ToString()
        Dim text As String = msg("Text")?.ToString()
        ' Output without Text is ignored. A TextType of "Error" also raises a message box through
        ' WriteToLog.
        If text IsNot Nothing Then
            WriteToLog(text, textType = "Error")
        End If
    End Sub

    Private Sub WriteToLog(text As String, isError As Boolean)
        ' Callable from any thread: off the UI thread it re-runs itself through Invoke and waits
        ' for it.
        If txtDebugLog.InvokeRequired Then
            txtDebugLog.Invoke(New Action(Sub() WriteToLog(text, isError)))
            Return
        End If
        ' Once the box holds more than 50 lines it is emptied rather than trimmed, so the log
        ' restarts from the new line.
        If txtDebugLog.Lines.Length > 50 Then
            txtDebugLog.Clear()
        End If
        txtDebugLog.AppendText(text & Environment.NewLine)
        If isError Then
            MessageBox.Show(text, "Script Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Lua Scripts
    ' ------------------------------------------------------------------------------------------

    Private Sub btnRefreshScripts_Click(sender As Object, e As EventArgs) Handles btnRefreshScripts.Click
        Dim scripts As JArray
        If _messages IsNot Nothing Then
            ' The list is cleared only while connected. Each entry has the form "slot - name",
            ' which btnDeleteScript_Click parses.
            lstLuaScripts.Items.Clear()
            scripts = _messages.GetLuaScripts()
            If scripts IsNot Nothing Then
                For Each s In scripts
                    Dim slot As String = s("Index").ToString
                    Dim name As String = s("Name").ToString
                    lstLuaScripts.Items.Add(slot & " - " & name)
                Next
            End If
        End If
    End Sub

    Private Sub btnUploadScript_Click(sender As Object, e As EventArgs) Handles btnUploadScript.Click
        If _messages Is Nothing Then Return
        If cmbSlot.SelectedItem Is Nothing Then
            MessageBox.Show("No upload slot selected.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Lua Scripts (*.lua)|*.lua|All Files (*.*)|*.*"
            ofd.Title = "Select Lua Script"
            If ofd.ShowDialog() = DialogResult.OK Then
                ' The slot combo's text is converted to an integer, so its items are expected to
                ' be numbers.
                Dim slot As Integer = CInt(cmbSlot.SelectedItem.ToString())
                UploadLuaScript(ofd.FileName, slot)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The whole file is read on the UI thread. On a pool thread, a start message is sent, then one
    ''' message per line with its zero-based index, then an end message. The first failed step hides
    ''' the progress bar, reports the failure and stops.
    ''' </summary>
    Private Sub UploadLuaScript(filePath As String, slot As Integer)
        Dim lines As String() = File.ReadAllLines(filePath)
        Dim lineCount As Integer = lines.Length
        progUpload.Visible = True
        progUpload.Minimum = 0
        ' Progress counts lines. An empty file gives a zero-range bar, and only the start and end
        ' messages are sent.
        progUpload.Maximum = lineCount
        progUpload.Value = 0

        ThreadPool.QueueUserWorkItem(Sub()
                                         If Not _messages.SendLuaStart(slot) Then
                                             Invoke(New Action(Sub()
                                                                   progUpload.Visible = False
                                                                   MessageBox.Show("Upload start failed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                               End Sub))
                                             Return
                                         End If
                                         For i As Integer = 0 To lineCount - 1
                                             If Not _messages.SendLuaLine(i, lines(i)) Then
                                                 Invoke(New Action(Sub()
                                                                       progUpload.Visible = False
                                                                       MessageBox.Show("Upload failed at line " & (i + 1), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                                   End Sub))
                                                 Return
                                             End If
                                             ' Invoke waits for the UI update, so the next line is
                                             ' sent only after the bar has moved.
                                             Invoke(New Action(Sub() progUpload.Value = i + 1))
                                         Next
                                         If Not _messages.SendLuaEnd() Then
                                             Invoke(New Action(Sub()
                                                                   progUpload.Visible = False
                                                                   MessageBox.Show("Upload finalization failed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                               End Sub))
                                             Return
                                         End If
                                         Invoke(New Action(Sub()
                                                               progUpload.Visible = False
                                                               MessageBox.Show("Upload complete!", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                               ' On success the script list is reloaded from the
                                                               ' device so the new slot appears.
                                                               btnRefreshScripts_Click(Nothing, Nothing)
                                                           End Sub))
                                     End Sub)
    End Sub

    Private Sub btnDeleteScript_Click(sender As Object, e As EventArgs) Handles btnDeleteScript.Click
        If _messages Is Nothing Then Return
        If lstLuaScripts.SelectedIndex < 0 Then Return
        Dim selectedItem As String = lstLuaScripts.SelectedItem.ToString()
        ' The slot is the text before the first space of "slot - name", so "3 - demo" gives slot
        ' 3.
        Dim slot As Integer = CInt(selectedItem.Split(" "c)(0))

        Dim result = MessageBox.Show("Delete script at slot " & slot & "?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            If _messages.DeleteLuaScript(slot) Then
                btnRefreshScripts_Click(Nothing, Nothing)
            Else
                MessageBox.Show("Delete failed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' Pattern List
    ' ------------------------------------------------------------------------------------------

    Private Sub btnRefreshPatterns_Click(sender As Object, e As EventArgs) Handles btnRefreshPatterns.Click
        ' Reloads only when a message layer exists, since LoadPatternList reads from it.
        If _messages IsNot Nothing Then
            LoadPatternList()
        End If
    End Sub

End Class
