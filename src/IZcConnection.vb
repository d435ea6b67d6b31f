Imports System.Collections.Concurrent

''' <summary>
''' One link to the unit, over a WebSocket (ZcWebSocket) or a serial port (ZcSerial). Replies
''' come through Recv by MsgId; every other message goes to RcvQueue.
''' </summary>
Public Interface IZcConnection
    ReadOnly Property IsConnected As Boolean
    Property RcvQueue As ConcurrentQueue(Of String)
    Property Debug As Boolean

    Event Connected()
    Event Disconnected()

    Sub Connect()
    Sub Send(message As String)
    Function Recv(msgId As Integer) As String
    Sub StopConnection()
End Interface
