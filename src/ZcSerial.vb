Imports System.IO.Ports
Imports Newtonsoft.Json.Linq

''' <summary>
''' Frames each JSON message between an STX byte (2) and an ETX byte (3). A reply whose MsgId
''' matches the one Recv is waiting for goes to Recv, and every other message goes to RcvQueue.
''' </summary>
Public Class ZcSerial
    Implements IZcConnection

    Private _serialPort As SerialPort
    Private _portName As String
    ''' <summary>
    ''' These fields are shared between the thread blocked in Recv and the serial event thread that
    ''' runs ProcessReceivedMessage.
    ''' </summary>
    Private _recvWaiting As Boolean = False
    Private _pendingRecvMessage As String = ""
    Private _recvEvent As New System.Threading.ManualResetEventSlim(False)
    Private _waitingForMsgId As Integer = 0
    Private _connectionEvent As New Threading.ManualResetEventSlim(False)
    Private _connected As Boolean = False
    Private _debug As Boolean = False

    ''' <summary>
    ''' Receives unsolicited messages and replies that no pending Recv claims. It is settable so the
    ''' owner can supply its own queue.
    ''' </summary>
    Private _rcvQueue As System.Collections.Concurrent.ConcurrentQueue(Of String)

    Public Sub New(portName As String)
        _portName = portName
        _rcvQueue = New System.Collections.Concurrent.ConcurrentQueue(Of String)()
    End Sub

    Public Property RcvQueue As System.Collections.Concurrent.ConcurrentQueue(Of String) Implements IZcConnection.RcvQueue
        Get
            Return _rcvQueue
        End Get
        Set(value As System.Collections.Concurrent.ConcurrentQueue(Of String))
            _rcvQueue = value
        End Set
    End Property

    Public Property Debug As Boolean Implements IZcConnection.Debug
        Get
            Return _debug
        End Get
        Set(value As Boolean)
            _debug = value
        End Set
    End Property

    ''' <summary>
    ''' The parser state is "IDLE" or "RECV". It persists across DataReceived calls, so a frame
    ''' split over several reads is reassembled.
    ''' </summary>
    Private _state As String = "IDLE"
    Private _messageBuffer As New System.Text.StringBuilder()
    Public ReadOnly Property IsConnected As Boolean Implements IZcConnection.IsConnected
        Get
            Return _connected
        End Get
    End Property

    Public Event Connected() Implements IZcConnection.Connected
    Public Event Disconnected() Implements IZcConnection.Disconnected

    Public Sub Connect() Implements IZcConnection.Connect
        ' Opens the port at 115200 baud with 8 data bits, no parity and one stop bit. Reads and
        ' writes time out after 500 ms.
        _serialPort = New SerialPort(_portName, 115200, Parity.None, 8, StopBits.One)
        _serialPort.ReadTimeout = 500
        _serialPort.WriteTimeout = 500
        AddHandler _serialPort.DataReceived, AddressOf DataReceived
        _serialPort.Open()
        _connected = True
        _connectionEvent.Set()
        RaiseEvent Connected()
    End Sub

    ''' <summary>
    ''' Writes the three parts as separate calls with no lock here. Callers lock the connection
    ''' around Send and Recv.
    ''' </summary>
    Public Sub Send(message As String) Implements IZcConnection.Send
        Dim stx As Byte() = {2}
        Dim etx As Byte() = {3}

        _serialPort.Write(stx, 0, 1)
        _serialPort.Write(message)
        _serialPort.Write(etx, 0, 1)
    End Sub

    ''' <summary>
    ''' Records the wanted id, then waits up to six seconds and returns Nothing on timeout. There is
    ''' only one id slot, so only one Recv can wait at a time.
    ''' </summary>
    Public Function Recv(msgId As Integer) As String Implements IZcConnection.Recv
        _waitingForMsgId = msgId
        _recvWaiting = True
        _recvEvent.Reset()

        Dim timeout As TimeSpan = TimeSpan.FromSeconds(6)
        Dim result As String = Nothing

        If _recvEvent.Wait(timeout) Then
            result = _pendingRecvMessage
        End If

        _recvWaiting = False
        _waitingForMsgId = 0

        Return result
    End Function

    Public Sub StopConnection() Implements IZcConnection.StopConnection

        If _serialPort IsNot Nothing AndAlso _serialPort.IsOpen Then
            Dim eotByte() As Byte = {4} ' EOT (End of Transmission)
            _serialPort.Write(eotByte, 0, 1)

            ' The 100 ms pause gives the EOT byte time to leave before the port closes.
            System.Threading.Thread.Sleep(100)
            _serialPort.Close()
        End If
        _connected = False
        RaiseEvent Disconnected()
    End Sub

    Private Sub DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        Dim bytesToRead As Integer = _serialPort.BytesToRead
        Dim buffer(bytesToRead - 1) As Byte
        _serialPort.Read(buffer, 0, bytesToRead)

        For Each bt As Byte In buffer
            Select Case _state
                Case "IDLE"
                    ' Bytes that arrive before an STX are discarded. Inside a frame, each byte
                    ' other than ETX is appended as one character.
                    If bt = 2 Then ' STX (Start of Text)
                        _state = "RECV"
                        _messageBuffer.Clear()
                    End If
                Case "RECV"
                    If bt = 3 Then ' ETX (End of Text)
                        Dim receivedMessage As String = _messageBuffer.ToString()
                        ProcessReceivedMessage(receivedMessage)
                        _state = "IDLE"
                    Else
                        _messageBuffer.Append(Chr(bt))
                    End If
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Frames that are not valid JSON are dropped. For example, while Recv waits for id 5, a reply
    ''' carrying MsgId 5 releases it, while MsgId 4 or a message with no MsgId goes to the queue.
    ''' </summary>
    Private Sub ProcessReceivedMessage(message As String)
        ' Check MsgId field
        Dim jsonObj As JObject
        Try
            jsonObj = JObject.Parse(message)
        Catch ex As Newtonsoft.Json.JsonReaderException
            Return
        End Try
        Dim hasMsgId As Boolean = (jsonObj("MsgId") IsNot Nothing)

        If _recvWaiting Then
            If hasMsgId AndAlso CInt(jsonObj("MsgId")) = _waitingForMsgId Then
                _pendingRecvMessage = message
                _recvEvent.Set()
                Return
            End If
        End If

        ' No pending Recv, or MsgId mismatch -> add to queue
        _rcvQueue.Enqueue(message)

    End Sub

End Class
