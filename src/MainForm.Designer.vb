<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlConnection = New System.Windows.Forms.Panel()
        Me.rbWebSocket = New System.Windows.Forms.RadioButton()
        Me.lblIp = New System.Windows.Forms.Label()
        Me.txtIp = New System.Windows.Forms.TextBox()
        Me.rbSerial = New System.Windows.Forms.RadioButton()
        Me.lblSerial = New System.Windows.Forms.Label()
        Me.cmbSerial = New System.Windows.Forms.ComboBox()
        Me.btnRefreshPorts = New System.Windows.Forms.Button()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.btnDisconnect = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnWebRemote = New System.Windows.Forms.Button()
        Me.lblWebRemoteUrl = New System.Windows.Forms.Label()
        Me.tabControl = New System.Windows.Forms.TabControl()
        Me.tabPatternControl = New System.Windows.Forms.TabPage()
        Me.cmbPatterns = New System.Windows.Forms.ComboBox()
        Me.btnStartPattern = New System.Windows.Forms.Button()
        Me.btnStopPattern = New System.Windows.Forms.Button()
        Me.btnSoftButton = New System.Windows.Forms.Button()
        Me.pnlPatternOptions = New System.Windows.Forms.Panel()
        Me.pnlPowerDisplays = New System.Windows.Forms.Panel()
        Me.txtDebugLog = New System.Windows.Forms.TextBox()
        Me.tabLuaScripts = New System.Windows.Forms.TabPage()
        Me.lstLuaScripts = New System.Windows.Forms.ListBox()
        Me.btnRefreshScripts = New System.Windows.Forms.Button()
        Me.lblSlot = New System.Windows.Forms.Label()
        Me.cmbSlot = New System.Windows.Forms.ComboBox()
        Me.btnUploadScript = New System.Windows.Forms.Button()
        Me.btnDeleteScript = New System.Windows.Forms.Button()
        Me.progUpload = New System.Windows.Forms.ProgressBar()
        Me.tabPatternList = New System.Windows.Forms.TabPage()
        Me.lvPatterns = New System.Windows.Forms.ListView()
        Me.colPatternId = New System.Windows.Forms.ColumnHeader()
        Me.colPatternName = New System.Windows.Forms.ColumnHeader()
        Me.btnRefreshPatterns = New System.Windows.Forms.Button()
        Me.tmrPowerUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.tmrQueueProcess = New System.Windows.Forms.Timer(Me.components)
        Me.menuStrip = New System.Windows.Forms.MenuStrip()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLockCh1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLockCh2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLockCh3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLockCh4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLockRoutine = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlConnection.SuspendLayout()
        Me.tabControl.SuspendLayout()
        Me.tabPatternControl.SuspendLayout()
        Me.tabLuaScripts.SuspendLayout()
        Me.tabPatternList.SuspendLayout()
        Me.menuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlConnection
        '
        Me.pnlConnection.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlConnection.Controls.Add(Me.rbWebSocket)
        Me.pnlConnection.Controls.Add(Me.lblIp)
        Me.pnlConnection.Controls.Add(Me.txtIp)
        Me.pnlConnection.Controls.Add(Me.rbSerial)
        Me.pnlConnection.Controls.Add(Me.lblSerial)
        Me.pnlConnection.Controls.Add(Me.cmbSerial)
        Me.pnlConnection.Controls.Add(Me.btnRefreshPorts)
        Me.pnlConnection.Controls.Add(Me.btnConnect)
        Me.pnlConnection.Controls.Add(Me.btnDisconnect)
        Me.pnlConnection.Controls.Add(Me.lblStatus)
        Me.pnlConnection.Controls.Add(Me.btnWebRemote)
        Me.pnlConnection.Controls.Add(Me.lblWebRemoteUrl)
        Me.pnlConnection.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlConnection.Location = New System.Drawing.Point(0, 33)
        Me.pnlConnection.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlConnection.Name = "pnlConnection"
        Me.pnlConnection.Size = New System.Drawing.Size(1277, 99)
        Me.pnlConnection.TabIndex = 1
        '
        'rbWebSocket
        '
        Me.rbWebSocket.AutoSize = True
        Me.rbWebSocket.Checked = True
        Me.rbWebSocket.Location = New System.Drawing.Point(14, 13)
        Me.rbWebSocket.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.rbWebSocket.Name = "rbWebSocket"
        Me.rbWebSocket.Size = New System.Drawing.Size(126, 29)
        Me.rbWebSocket.TabIndex = 0
        Me.rbWebSocket.TabStop = True
        Me.rbWebSocket.Text = "WebSocket"
        '
        'lblIp
        '
        Me.lblIp.AutoSize = True
        Me.lblIp.Location = New System.Drawing.Point(157, 18)
        Me.lblIp.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblIp.Name = "lblIp"
        Me.lblIp.Size = New System.Drawing.Size(31, 25)
        Me.lblIp.TabIndex = 1
        Me.lblIp.Text = "IP:"
        '
        'txtIp
        '
        Me.txtIp.Location = New System.Drawing.Point(196, 13)
        Me.txtIp.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtIp.Name = "txtIp"
        Me.txtIp.Size = New System.Drawing.Size(184, 31)
        Me.txtIp.TabIndex = 2
        Me.txtIp.Text = "192.168.178.150"
        '
        'rbSerial
        '
        Me.rbSerial.AutoSize = True
        Me.rbSerial.Location = New System.Drawing.Point(14, 57)
        Me.rbSerial.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.rbSerial.Name = "rbSerial"
        Me.rbSerial.Size = New System.Drawing.Size(79, 29)
        Me.rbSerial.TabIndex = 3
        Me.rbSerial.Text = "Serial"
        '
        'lblSerial
        '
        Me.lblSerial.AutoSize = True
        Me.lblSerial.Location = New System.Drawing.Point(157, 62)
        Me.lblSerial.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSerial.Name = "lblSerial"
        Me.lblSerial.Size = New System.Drawing.Size(48, 25)
        Me.lblSerial.TabIndex = 4
        Me.lblSerial.Text = "Port:"
        '
        'cmbSerial
        '
        Me.cmbSerial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSerial.Location = New System.Drawing.Point(207, 57)
        Me.cmbSerial.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cmbSerial.Name = "cmbSerial"
        Me.cmbSerial.Size = New System.Drawing.Size(141, 33)
        Me.cmbSerial.TabIndex = 5
        '
        'btnRefreshPorts
        '
        Me.btnRefreshPorts.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.btnRefreshPorts.Location = New System.Drawing.Point(357, 55)
        Me.btnRefreshPorts.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefreshPorts.Name = "btnRefreshPorts"
        Me.btnRefreshPorts.Size = New System.Drawing.Size(40, 40)
        Me.btnRefreshPorts.TabIndex = 6
        Me.btnRefreshPorts.Text = "?"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(429, 13)
        Me.btnConnect.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(114, 73)
        Me.btnConnect.TabIndex = 7
        Me.btnConnect.Text = "Connect"
        '
        'btnDisconnect
        '
        Me.btnDisconnect.Enabled = False
        Me.btnDisconnect.Location = New System.Drawing.Point(557, 13)
        Me.btnDisconnect.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnDisconnect.Name = "btnDisconnect"
        Me.btnDisconnect.Size = New System.Drawing.Size(114, 73)
        Me.btnDisconnect.TabIndex = 8
        Me.btnDisconnect.Text = "Disconnect"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblStatus.ForeColor = System.Drawing.Color.Red
        Me.lblStatus.Location = New System.Drawing.Point(700, 33)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(127, 25)
        Me.lblStatus.TabIndex = 9
        Me.lblStatus.Text = "Disconnected"
        '
        'btnWebRemote
        '
        Me.btnWebRemote.Enabled = False
        Me.btnWebRemote.Location = New System.Drawing.Point(857, 13)
        Me.btnWebRemote.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnWebRemote.Name = "btnWebRemote"
        Me.btnWebRemote.Size = New System.Drawing.Size(143, 73)
        Me.btnWebRemote.TabIndex = 10
        Me.btnWebRemote.Text = "Web Remote"
        '
        'lblWebRemoteUrl
        '
        Me.lblWebRemoteUrl.AutoSize = True
        Me.lblWebRemoteUrl.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblWebRemoteUrl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Underline)
        Me.lblWebRemoteUrl.ForeColor = System.Drawing.Color.Blue
        Me.lblWebRemoteUrl.Location = New System.Drawing.Point(1014, 33)
        Me.lblWebRemoteUrl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblWebRemoteUrl.Name = "lblWebRemoteUrl"
        Me.lblWebRemoteUrl.Size = New System.Drawing.Size(0, 25)
        Me.lblWebRemoteUrl.TabIndex = 11
        '
        'tabControl
        '
        Me.tabControl.Controls.Add(Me.tabPatternControl)
        Me.tabControl.Controls.Add(Me.tabLuaScripts)
        Me.tabControl.Controls.Add(Me.tabPatternList)
        Me.tabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabControl.Location = New System.Drawing.Point(0, 132)
        Me.tabControl.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tabControl.Name = "tabControl"
        Me.tabControl.SelectedIndex = 0
        Me.tabControl.Size = New System.Drawing.Size(1277, 1010)
        Me.tabControl.TabIndex = 0
        '
        'tabPatternControl
        '
        Me.tabPatternControl.Controls.Add(Me.cmbPatterns)
        Me.tabPatternControl.Controls.Add(Me.btnStartPattern)
        Me.tabPatternControl.Controls.Add(Me.btnStopPattern)
        Me.tabPatternControl.Controls.Add(Me.btnSoftButton)
        Me.tabPatternControl.Controls.Add(Me.pnlPatternOptions)
        Me.tabPatternControl.Controls.Add(Me.pnlPowerDisplays)
        Me.tabPatternControl.Controls.Add(Me.txtDebugLog)
        Me.tabPatternControl.Location = New System.Drawing.Point(4, 34)
        Me.tabPatternControl.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tabPatternControl.Name = "tabPatternControl"
        Me.tabPatternControl.Padding = New System.Windows.Forms.Padding(7, 8, 7, 8)
        Me.tabPatternControl.Size = New System.Drawing.Size(1269, 972)
        Me.tabPatternControl.TabIndex = 0
        Me.tabPatternControl.Text = "Pattern Control"
        '
        'cmbPatterns
        '
        Me.cmbPatterns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPatterns.Location = New System.Drawing.Point(14, 17)
        Me.cmbPatterns.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cmbPatterns.Name = "cmbPatterns"
        Me.cmbPatterns.Size = New System.Drawing.Size(284, 33)
        Me.cmbPatterns.TabIndex = 0
        '
        'btnStartPattern
        '
        Me.btnStartPattern.Location = New System.Drawing.Point(314, 15)
        Me.btnStartPattern.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnStartPattern.Name = "btnStartPattern"
        Me.btnStartPattern.Size = New System.Drawing.Size(86, 43)
        Me.btnStartPattern.TabIndex = 1
        Me.btnStartPattern.Text = "Start"
        '
        'btnStopPattern
        '
        Me.btnStopPattern.Location = New System.Drawing.Point(407, 15)
        Me.btnStopPattern.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnStopPattern.Name = "btnStopPattern"
        Me.btnStopPattern.Size = New System.Drawing.Size(86, 43)
        Me.btnStopPattern.TabIndex = 2
        Me.btnStopPattern.Text = "Stop"
        '
        'btnSoftButton
        '
        Me.btnSoftButton.Location = New System.Drawing.Point(507, 15)
        Me.btnSoftButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnSoftButton.Name = "btnSoftButton"
        Me.btnSoftButton.Size = New System.Drawing.Size(129, 43)
        Me.btnSoftButton.TabIndex = 3
        Me.btnSoftButton.Text = "Soft Button"
        Me.btnSoftButton.Visible = False
        '
        'pnlPatternOptions
        '
        Me.pnlPatternOptions.AutoScroll = True
        Me.pnlPatternOptions.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlPatternOptions.Location = New System.Drawing.Point(14, 75)
        Me.pnlPatternOptions.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlPatternOptions.Name = "pnlPatternOptions"
        Me.pnlPatternOptions.Size = New System.Drawing.Size(642, 777)
        Me.pnlPatternOptions.TabIndex = 4
        '
        'pnlPowerDisplays
        '
        Me.pnlPowerDisplays.Location = New System.Drawing.Point(671, 17)
        Me.pnlPowerDisplays.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlPowerDisplays.Name = "pnlPowerDisplays"
        Me.pnlPowerDisplays.Size = New System.Drawing.Size(543, 942)
        Me.pnlPowerDisplays.TabIndex = 5
        '
        'txtDebugLog
        '
        Me.txtDebugLog.Font = New System.Drawing.Font("Consolas", 8.0!)
        Me.txtDebugLog.Location = New System.Drawing.Point(14, 862)
        Me.txtDebugLog.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtDebugLog.Multiline = True
        Me.txtDebugLog.Name = "txtDebugLog"
        Me.txtDebugLog.ReadOnly = True
        Me.txtDebugLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDebugLog.Size = New System.Drawing.Size(641, 97)
        Me.txtDebugLog.TabIndex = 6
        '
        'tabLuaScripts
        '
        Me.tabLuaScripts.Controls.Add(Me.lstLuaScripts)
        Me.tabLuaScripts.Controls.Add(Me.btnRefreshScripts)
        Me.tabLuaScripts.Controls.Add(Me.lblSlot)
        Me.tabLuaScripts.Controls.Add(Me.cmbSlot)
        Me.tabLuaScripts.Controls.Add(Me.btnUploadScript)
        Me.tabLuaScripts.Controls.Add(Me.btnDeleteScript)
        Me.tabLuaScripts.Controls.Add(Me.progUpload)
        Me.tabLuaScripts.Location = New System.Drawing.Point(4, 34)
        Me.tabLuaScripts.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tabLuaScripts.Name = "tabLuaScripts"
        Me.tabLuaScripts.Padding = New System.Windows.Forms.Padding(7, 8, 7, 8)
        Me.tabLuaScripts.Size = New System.Drawing.Size(1278, 630)
        Me.tabLuaScripts.TabIndex = 1
        Me.tabLuaScripts.Text = "Lua Scripts"
        '
        'lstLuaScripts
        '
        Me.lstLuaScripts.ItemHeight = 25
        Me.lstLuaScripts.Location = New System.Drawing.Point(14, 17)
        Me.lstLuaScripts.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lstLuaScripts.Name = "lstLuaScripts"
        Me.lstLuaScripts.Size = New System.Drawing.Size(427, 329)
        Me.lstLuaScripts.TabIndex = 0
        '
        'btnRefreshScripts
        '
        Me.btnRefreshScripts.Location = New System.Drawing.Point(457, 17)
        Me.btnRefreshScripts.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefreshScripts.Name = "btnRefreshScripts"
        Me.btnRefreshScripts.Size = New System.Drawing.Size(114, 47)
        Me.btnRefreshScripts.TabIndex = 1
        Me.btnRefreshScripts.Text = "Refresh"
        '
        'lblSlot
        '
        Me.lblSlot.AutoSize = True
        Me.lblSlot.Location = New System.Drawing.Point(457, 100)
        Me.lblSlot.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSlot.Name = "lblSlot"
        Me.lblSlot.Size = New System.Drawing.Size(110, 25)
        Me.lblSlot.TabIndex = 2
        Me.lblSlot.Text = "Upload Slot:"
        '
        'cmbSlot
        '
        Me.cmbSlot.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSlot.Items.AddRange(New Object() {"0", "1", "2", "3", "4"})
        Me.cmbSlot.Location = New System.Drawing.Point(571, 95)
        Me.cmbSlot.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cmbSlot.Name = "cmbSlot"
        Me.cmbSlot.Size = New System.Drawing.Size(70, 33)
        Me.cmbSlot.TabIndex = 3
        '
        'btnUploadScript
        '
        Me.btnUploadScript.Location = New System.Drawing.Point(457, 150)
        Me.btnUploadScript.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnUploadScript.Name = "btnUploadScript"
        Me.btnUploadScript.Size = New System.Drawing.Size(186, 47)
        Me.btnUploadScript.TabIndex = 4
        Me.btnUploadScript.Text = "Upload Script..."
        '
        'btnDeleteScript
        '
        Me.btnDeleteScript.Location = New System.Drawing.Point(457, 208)
        Me.btnDeleteScript.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnDeleteScript.Name = "btnDeleteScript"
        Me.btnDeleteScript.Size = New System.Drawing.Size(186, 47)
        Me.btnDeleteScript.TabIndex = 5
        Me.btnDeleteScript.Text = "Delete Selected"
        '
        'progUpload
        '
        Me.progUpload.Location = New System.Drawing.Point(14, 367)
        Me.progUpload.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.progUpload.Name = "progUpload"
        Me.progUpload.Size = New System.Drawing.Size(429, 33)
        Me.progUpload.TabIndex = 6
        Me.progUpload.Visible = False
        '
        'tabPatternList
        '
        Me.tabPatternList.Controls.Add(Me.lvPatterns)
        Me.tabPatternList.Controls.Add(Me.btnRefreshPatterns)
        Me.tabPatternList.Location = New System.Drawing.Point(4, 34)
        Me.tabPatternList.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tabPatternList.Name = "tabPatternList"
        Me.tabPatternList.Padding = New System.Windows.Forms.Padding(7, 8, 7, 8)
        Me.tabPatternList.Size = New System.Drawing.Size(1278, 630)
        Me.tabPatternList.TabIndex = 2
        Me.tabPatternList.Text = "Pattern List"
        '
        'lvPatterns
        '
        Me.lvPatterns.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colPatternId, Me.colPatternName})
        Me.lvPatterns.FullRowSelect = True
        Me.lvPatterns.Location = New System.Drawing.Point(14, 17)
        Me.lvPatterns.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lvPatterns.Name = "lvPatterns"
        Me.lvPatterns.Size = New System.Drawing.Size(570, 497)
        Me.lvPatterns.TabIndex = 0
        Me.lvPatterns.UseCompatibleStateImageBehavior = False
        Me.lvPatterns.View = System.Windows.Forms.View.Details
        '
        'colPatternId
        '
        Me.colPatternId.Text = "Id"
        Me.colPatternId.Width = 120
        '
        'colPatternName
        '
        Me.colPatternName.Text = "Name"
        Me.colPatternName.Width = 400
        '
        'btnRefreshPatterns
        '
        Me.btnRefreshPatterns.Location = New System.Drawing.Point(600, 17)
        Me.btnRefreshPatterns.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefreshPatterns.Name = "btnRefreshPatterns"
        Me.btnRefreshPatterns.Size = New System.Drawing.Size(114, 47)
        Me.btnRefreshPatterns.TabIndex = 1
        Me.btnRefreshPatterns.Text = "Refresh"
        '
        'tmrPowerUpdate
        '
        Me.tmrPowerUpdate.Interval = 250
        '
        'tmrQueueProcess
        '
        Me.tmrQueueProcess.Interval = 20
        '
        'menuStrip
        '
        Me.menuStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.menuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettings})
        Me.menuStrip.Location = New System.Drawing.Point(0, 0)
        Me.menuStrip.Name = "menuStrip"
        Me.menuStrip.Size = New System.Drawing.Size(1277, 33)
        Me.menuStrip.TabIndex = 2
        '
        'mnuSettings
        '
        Me.mnuSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLockCh1, Me.mnuLockCh2, Me.mnuLockCh3, Me.mnuLockCh4, Me.mnuLockRoutine})
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Size = New System.Drawing.Size(92, 29)
        Me.mnuSettings.Text = "Settings"
        '
        'mnuLockCh1
        '
        Me.mnuLockCh1.CheckOnClick = True
        Me.mnuLockCh1.Name = "mnuLockCh1"
        Me.mnuLockCh1.Size = New System.Drawing.Size(284, 34)
        Me.mnuLockCh1.Tag = 0
        Me.mnuLockCh1.Text = "Lock Channel 1"
        '
        'mnuLockCh2
        '
        Me.mnuLockCh2.CheckOnClick = True
        Me.mnuLockCh2.Name = "mnuLockCh2"
        Me.mnuLockCh2.Size = New System.Drawing.Size(284, 34)
        Me.mnuLockCh2.Tag = 1
        Me.mnuLockCh2.Text = "Lock Channel 2"
        '
        'mnuLockCh3
        '
        Me.mnuLockCh3.CheckOnClick = True
        Me.mnuLockCh3.Name = "mnuLockCh3"
        Me.mnuLockCh3.Size = New System.Drawing.Size(284, 34)
        Me.mnuLockCh3.Tag = 2
        Me.mnuLockCh3.Text = "Lock Channel 3"
        '
        'mnuLockCh4
        '
        Me.mnuLockCh4.CheckOnClick = True
        Me.mnuLockCh4.Name = "mnuLockCh4"
        Me.mnuLockCh4.Size = New System.Drawing.Size(284, 34)
        Me.mnuLockCh4.Tag = 3
        Me.mnuLockCh4.Text = "Lock Channel 4"
        '
        'mnuLockRoutine
        '
        Me.mnuLockRoutine.CheckOnClick = True
        Me.mnuLockRoutine.Name = "mnuLockRoutine"
        Me.mnuLockRoutine.Size = New System.Drawing.Size(284, 34)
        Me.mnuLockRoutine.Text = "Lock Routine Settings"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(10.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1277, 1142)
        Me.Controls.Add(Me.tabControl)
        Me.Controls.Add(Me.pnlConnection)
        Me.Controls.Add(Me.menuStrip)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.MainMenuStrip = Me.menuStrip
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MinimumSize = New System.Drawing.Size(1299, 794)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZC95 Remote Access"
        Me.pnlConnection.ResumeLayout(False)
        Me.pnlConnection.PerformLayout()
        Me.tabControl.ResumeLayout(False)
        Me.tabPatternControl.ResumeLayout(False)
        Me.tabPatternControl.PerformLayout()
        Me.tabLuaScripts.ResumeLayout(False)
        Me.tabLuaScripts.PerformLayout()
        Me.tabPatternList.ResumeLayout(False)
        Me.menuStrip.ResumeLayout(False)
        Me.menuStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlConnection As Panel
    Friend WithEvents lblIp As Label
    Friend WithEvents txtIp As TextBox
    Friend WithEvents lblSerial As Label
    Friend WithEvents cmbSerial As ComboBox
    Friend WithEvents btnRefreshPorts As Button
    Friend WithEvents rbWebSocket As RadioButton
    Friend WithEvents rbSerial As RadioButton
    Friend WithEvents btnConnect As Button
    Friend WithEvents btnDisconnect As Button
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnWebRemote As Button
    Friend WithEvents lblWebRemoteUrl As Label
    Friend WithEvents tabControl As TabControl
    Friend WithEvents tabPatternControl As TabPage
    Friend WithEvents tabLuaScripts As TabPage
    Friend WithEvents tabPatternList As TabPage
    Friend WithEvents cmbPatterns As ComboBox
    Friend WithEvents btnStartPattern As Button
    Friend WithEvents btnStopPattern As Button
    Friend WithEvents btnSoftButton As Button
    Friend WithEvents pnlPatternOptions As Panel
    Friend WithEvents pnlPowerDisplays As Panel
    Friend WithEvents txtDebugLog As TextBox
    Friend WithEvents lstLuaScripts As ListBox
    Friend WithEvents btnRefreshScripts As Button
    Friend WithEvents btnUploadScript As Button
    Friend WithEvents btnDeleteScript As Button
    Friend WithEvents cmbSlot As ComboBox
    Friend WithEvents lblSlot As Label
    Friend WithEvents progUpload As ProgressBar
    Friend WithEvents lvPatterns As ListView
    Friend WithEvents colPatternId As ColumnHeader
    Friend WithEvents colPatternName As ColumnHeader
    Friend WithEvents btnRefreshPatterns As Button
    Friend WithEvents tmrPowerUpdate As Timer
    Friend WithEvents tmrQueueProcess As Timer
    Friend WithEvents menuStrip As MenuStrip
    Friend WithEvents mnuSettings As ToolStripMenuItem
    Friend WithEvents mnuLockCh1 As ToolStripMenuItem
    Friend WithEvents mnuLockCh2 As ToolStripMenuItem
    Friend WithEvents mnuLockCh3 As ToolStripMenuItem
    Friend WithEvents mnuLockCh4 As ToolStripMenuItem
    Friend WithEvents mnuLockRoutine As ToolStripMenuItem
End Class
