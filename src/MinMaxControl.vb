Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A stepper for one integer setting identified by menuId. The bar shows where the value sits
''' between minVal and maxVal, and the buttons move it by stepSize.
''' </summary>
Public Class MinMaxControl
    Inherits UserControl

    ' Private fields
    Private _minVal As Integer
    Private _maxVal As Integer
    Private _stepSize As Integer
    Private _currentVal As Integer
    Private _menuId As Integer
    Private _progressBar As ProgressBar
    Private _minLabel As Label
    Private _maxLabel As Label
    Private _currentLabel As Label
    Private _btnMinus As Button
    Private _btnPlus As Button

    ' Event raised when the value changes
    Public Event ValueChanged(menuId As Integer, newValue As Integer)

    ' Constructor
    Public Sub New(menuId As Integer, minVal As Integer, maxVal As Integer, stepSize As Integer, defaultVal As Integer)
        MyBase.New()

        _menuId = menuId
        _minVal = minVal
        _maxVal = maxVal
        _stepSize = stepSize
        ' defaultVal is stored unclamped, so it must lie within minVal..maxVal. The initial
        ' bar value is clamped only from below, and a ProgressBar rejects a Value above its
        ' Maximum.
        _currentVal = defaultVal
        ' Initialize controls
        InitializeControls()
    End Sub

    ' Public properties
    Public ReadOnly Property CurrentValue As Integer
        Get
            Return _currentVal
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer
        Get
            Return _menuId
        End Get
    End Property

    ' Public method to update the control externally (called when a web viewer changes this setting)
    Public Sub SetValueExternal(newValue As Integer)
        ' Clamp the value within min and max bounds
        _currentVal = Math.Max(_minVal, Math.Min(_maxVal, newValue))
        ' Unlike the buttons, this raises no ValueChanged, so a viewer's value, which the relay
        ' has already sent to the unit, is not sent again as a host change.
        UpdateDisplay()
    End Sub

    ' Private method: Initialize controls
    Private Sub InitializeControls()
        ' Set control size
        Me.Width = 220
        Me.Height = 70

        ' ProgressBar - Value range: [0, MaxValue - MinValue]
        _progressBar = New ProgressBar()
        _progressBar.Minimum = 0
        ' The bar works in offsets from minVal. For example, min -10 and max 40 give a range
        ' of 0..50, and a value of 15 shows as 25.
        _progressBar.Maximum = _maxVal - _minVal
        _progressBar.Value = Math.Max(0, _currentVal - _minVal)
        _progressBar.Location = New Point(5, 5)
        _progressBar.Width = 210
        _progressBar.Height = 20
        Me.Controls.Add(_progressBar)

        ' Minimum value label (bottom-left)
        _minLabel = New Label()
        _minLabel.Text = _minVal.ToString()
        _minLabel.Location = New Point(5, 28)
        _minLabel.AutoSize = True
        Me.Controls.Add(_minLabel)

        ' Current value label (bottom-center)
        _currentLabel = New Label()
        _currentLabel.Text = _currentVal.ToString()
        _currentLabel.TextAlign = ContentAlignment.MiddleCenter
        _currentLabel.Location = New Point(85, 28)
        _currentLabel.Width = 50
        Me.Controls.Add(_currentLabel)

        ' Maximum value label (bottom-right)
        _maxLabel = New Label()
        _maxLabel.Text = _maxVal.ToString()
        _maxLabel.Location = New Point(180, 28)
        _maxLabel.AutoSize = True
        Me.Controls.Add(_maxLabel)

        ' MINUS button (left)
        _btnMinus = New Button()
        _btnMinus.Text = "-"
        _btnMinus.Location = New Point(5, 48)
        _btnMinus.Width = 30
        _btnMinus.Height = 22
        AddHandler _btnMinus.Click, AddressOf BtnMinusClick
        Me.Controls.Add(_btnMinus)

        ' PLUS button (right)
        _btnPlus = New Button()
        _btnPlus.Text = "+"
        _btnPlus.Location = New Point(185, 48)
        _btnPlus.Width = 30
        _btnPlus.Height = 22
        AddHandler _btnPlus.Click, AddressOf BtnPlusClick
        Me.Controls.Add(_btnPlus)
    End Sub

    ' Private method: MINUS button click event
    Private Sub BtnMinusClick(sender As Object, e As EventArgs)
        ' The value is clamped to the bound rather than rejected; for example, min 0, step 15
        ' and value 10 give 0. ValueChanged is raised even when the value was already at the
        ' bound and did not change.
        _currentVal -= _stepSize

        If _currentVal < _minVal Then
            _currentVal = _minVal
        End If

        ' Update UI
        UpdateDisplay()

        ' Raise an event to notify the external container
        RaiseEvent ValueChanged(_menuId, _currentVal)
    End Sub

    ' Private method: PLUS button click event
    Private Sub BtnPlusClick(sender As Object, e As EventArgs)
        ' For example, max 100, step 15 and value 90 give 100.
        _currentVal += _stepSize

        If _currentVal > _maxVal Then
            _currentVal = _maxVal
        End If

        ' Update UI
        UpdateDisplay()

        ' Raise an event to notify the external container
        RaiseEvent ValueChanged(_menuId, _currentVal)
    End Sub

    ' Private method: Update UI display
    Private Sub UpdateDisplay()
        ' Update current value label
        _currentLabel.Text = _currentVal.ToString()

        ' Update progress bar value
        ' Progress bar range is [0, MaxValue - MinValue]
        _progressBar.Value = Math.Max(0, Math.Min(_progressBar.Maximum, _currentVal - _minVal))
    End Sub

End Class
