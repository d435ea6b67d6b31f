Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' PowerDisplayControl displays power level and power percentage, 
''' and allows the user to select the power level using a slider.
''' It also shows the actual power level and the power limit.
''' </summary>
Public Class PowerDisplayControl
    Inherits UserControl

    ' Private fields
    Private _channel As Integer
    ''' <summary>
    ''' Power values here use a 0..1000 scale, where 1000 is the full bar height and 100%.
    ''' </summary>
    Private _maxPowerLevel As Integer = 0
    Private _actualPowerLevel As Integer = 0
    Private _powerLimit As Integer = 1000
    ''' <summary>
    ''' Set by the three setters and cleared only by UpdateDisplayIfRequired, the only place the
    ''' canvas is invalidated.
    ''' </summary>
    Private _updateRequired As Boolean = False
    ''' <summary>
    ''' Starts at -1, outside the slider range, so the first check always reports a change and
    ''' the initial slider value is reported once.
    ''' </summary>
    Private _setPowerLevelAtLastCheck As Integer = -1
    Private _canvas As PictureBox
    Private _slider As TrackBar
    Private _percentLabel As Label
    Private _titleLabel As Label

    ' Canvas layout constants
    Private Const BAR_WIDTH As Integer = 30
    Private Const BAR_HEIGHT As Integer = 200

    ' Constructor
    Public Sub New(channel As Integer)
        MyBase.New()
        _channel = channel
        InitializeControls()
    End Sub
    Private Sub InitializeControls()
        ' Set control size
        Me.Width = 80
        Me.Height = 340
        Me.BorderStyle = BorderStyle.FixedSingle

        ' Title label: "Channel <N>" at the top
        _titleLabel = New Label()
        _titleLabel.Text = "Channel " & _channel
        _titleLabel.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        _titleLabel.TextAlign = ContentAlignment.MiddleCenter
        _titleLabel.Dock = DockStyle.Top
        _titleLabel.Height = 25
        Me.Controls.Add(_titleLabel)

        ' Canvas: colored block area in the middle
        _canvas = New PictureBox()
        _canvas.Width = BAR_WIDTH + 4
        _canvas.Height = BAR_HEIGHT + 4
        ' Centres the canvas horizontally: (80 - 30 - 4) \ 2 = 23.
        _canvas.Location = New Point((Me.Width - BAR_WIDTH - 4) \ 2, BAR_WIDTH)
        _canvas.BorderStyle = BorderStyle.FixedSingle
        _canvas.BackColor = Color.Black
        AddHandler _canvas.Paint, AddressOf CanvasPaint
        Me.Controls.Add(_canvas)

        ' Power percentage label
        _percentLabel = New Label()
        _percentLabel.Text = "0.00%"
        _percentLabel.Font = New Font("Segoe UI", 8, FontStyle.Bold)
        _percentLabel.TextAlign = ContentAlignment.MiddleCenter
        _percentLabel.Location = New Point(0, 240)
        _percentLabel.Width = Me.Width
        _percentLabel.Height = 20
        Me.Controls.Add(_percentLabel)

        ' Power level slider (vertical)
        _slider = New TrackBar()
        _slider.Orientation = Orientation.Vertical
        _slider.Minimum = 0
        _slider.Maximum = 1000
        _slider.Value = 0
        _slider.TickFrequency = 100
        _slider.Location = New Point((Me.Width - 45) \ 2, 265)
        _slider.Height = 70
        _slider.Width = 45
        Me.Controls.Add(_slider)
    End Sub

    ' Sets the actual power level and marks the control for a refresh.
    Public Sub SetActualPowerLevel(level As Integer)
        If _actualPowerLevel <> level Then
            _actualPowerLevel = level
            _updateRequired = True
        End If
    End Sub

    ' Sets the max power level and marks the control for a full repaint.
    Public Sub SetMaxPowerLevel(level As Integer)
        If _maxPowerLevel <> level Then
            _maxPowerLevel = level
            _updateRequired = True
            ' Compute the percentage as 100 - (1000 - maxPowerLevel) / 1000 * 100.
            Dim result As Double = 100.0 - ((1000.0 - _maxPowerLevel) / 1000.0 * 100)
            ' This equals _maxPowerLevel / 10; for example, 250 gives "25.00%". The label updates
            ' immediately, but the bar waits for UpdateDisplayIfRequired.
            _percentLabel.Text = (result.ToString("F2") & "%")
        End If
    End Sub

    ' Sets the power limit without triggering an immediate repaint.
    Public Sub SetPowerLimit(level As Integer)
        If _powerLimit <> level Then
            _powerLimit = level
            _updateRequired = True
        End If
    End Sub
    ''' <summary>
    ''' Callers must invoke this repeatedly, because the setters alone never repaint the canvas.
    ''' </summary>
    Public Sub UpdateDisplayIfRequired()
        If _updateRequired Then
            _canvas.Invalidate()
            _updateRequired = False
        End If
    End Sub

    ' Return true if the setpowerLevel has changed since the last time it was called.
    Public Function HasSetPowerLevelChangedSinceLastCheck() As Boolean
        Dim changed As Boolean = (_setPowerLevelAtLastCheck <> _slider.Value)
        ' The value is stored only when it differs, so each change is reported once, including
        ' values set through SetSetPowerLevel.
        If changed Then _setPowerLevelAtLastCheck = _slider.Value
        Return changed
    End Function

    ' Access the setpowerLevel 
    Public Function GetSetPowerLevel() As Integer
        Return _slider.Value
    End Function

    Public Sub SetSetPowerLevel(level As Integer)
        ' TrackBar.Value throws outside Minimum..Maximum, so the level is first clamped to
        ' 0..1000.
        _slider.Value = Math.Max(_slider.Minimum, Math.Min(_slider.Maximum, level))
    End Sub

    Private Sub CanvasPaint(sender As Object, e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim w As Integer = _canvas.ClientSize.Width
        Dim h As Integer = _canvas.ClientSize.Height

        ' Draw max power level bar (blue)
        Dim bluePortion As Integer = CInt((h / 1000.0) * _maxPowerLevel)
        ' The level is scaled to the client height. For example, h = 200 and level 500 give
        ' 100 px drawn up from the bottom; zero or negative results draw nothing.
        If bluePortion > 0 Then
            g.FillRectangle(Brushes.Blue, 0, h - bluePortion, w, bluePortion)
        End If

        ' Draw actual power level indicator (yellow narrow bar)
        Dim yellowPortion As Integer = CInt((h / 1000.0) * _actualPowerLevel)
        Dim yellowBarWidth As Integer = 12
        Dim yellowBarX As Integer = (w - yellowBarWidth) \ 2
        If yellowPortion > 0 Then
            g.FillRectangle(Brushes.Yellow, yellowBarX, h - yellowPortion, yellowBarWidth, yellowPortion)
        End If

        ' Overlay power limit with green from the top down to (1000 - powerLimit)
        If _powerLimit < 1000 Then
            ' Painted last so it covers the blue and yellow bars above the limit. For example,
            ' h = 200 and limit 800 give a 40 px green band at the top; a limit of 1000 or
            ' more draws no band.
            Dim limitPortion As Integer = CInt((h / 1000.0) * (1000 - _powerLimit))
            g.FillRectangle(Brushes.Green, 0, 0, w, limitPortion)
        End If
    End Sub
End Class
