Imports Newtonsoft.Json.Linq

''' <summary>
''' Each helper builds one JSON request, tags it with a fresh MsgId and waits for the matching reply
''' over the shared connection.
''' </summary>
Public Class ZcMessages
    Private _connection As IZcConnection
    ''' <summary>
    ''' The counter is incremented before use, so the first request carries 2 and ids stay above
    ''' zero.
    ''' </summary>
    Private _msgId As Integer = 1
    Private _debug As Boolean

    Public Sub New(connection As IZcConnection, debug As Boolean)
        _connection = connection
        _debug = debug
    End Sub


    ''' <summary>
    ''' The lock covers the increment, the send and the receive together, so each id is paired with
    ''' its own reply even when the relay thread is also using the connection.
    ''' </summary>
    Private Function SendAndGet(message As JObject, expectedType As String) As JObject
        SyncLock _connection
            _msgId += 1
            message("MsgId") = _msgId

            _connection.Send(message.ToString(Newtonsoft.Json.Formatting.None))

            Return GetResponse(_msgId, expectedType)
        End SyncLock
    End Function

    Private Function GetResponse(expectedMsgId As Integer, expectedType As String) As JObject
        ' Recv returns Nothing when no reply arrives in time, and that Nothing is passed straight
        ' on.
        Dim response = _connection.Recv(expectedMsgId)
        If response Is Nothing Then
            Return Nothing
        End If
        ' Malformed reply text makes Parse throw, and the exception reaches the caller.
        Dim obj As JObject = JObject.Parse(response)

        ' Check message type
        If obj("Type")?.ToString() <> expectedType Then
            Return Nothing
        End If

        ' Check message id
        If CInt(obj("MsgId")) <> expectedMsgId Then
            Return Nothing
        End If

        ' Check result
        If obj("Result") Is Nothing OrElse obj("Result").ToString() <> "OK" Then
            Return Nothing
        End If

        Return obj
    End Function


    ''' <summary>
    ''' Returns an empty array when the request fails, so callers can loop over the result without a
    ''' null check.
    ''' </summary>
    Public Function GetPatterns() As JArray
        Dim message = New JObject From {
            {"Type", "GetPatterns"}
        }
        Dim response = SendAndGet(message, "PatternList")
        If response Is Nothing Then
            Return New JArray()
        End If
        Return CType(response("Patterns"), JArray)
    End Function

    Public Function GetPatternDetails(patternId As String) As JObject

        Dim message = New JObject From {
            {"Type", "GetPatternDetail"},
            {"Id", patternId}
        }
        Return SendAndGet(message, "PatternDetail")
    End Function

    ''' <summary>
    ''' The pattern id string goes into the Index field. The reply is discarded, so a failure goes
    ''' unnoticed.
    ''' </summary>
    Public Sub PatternStart(patternId As String)
        Dim message = New JObject From {
            {"Type", "PatternStart"},
            {"Index", patternId}
        }
        SendAndGet(message, "Ack")
    End Sub

    Public Sub PatternStop()
        Dim message = New JObject From {
            {"Type", "PatternStop"}
        }
        SendAndGet(message, "Ack")
    End Sub

    Public Sub PatternMinMaxChange(menuId As Integer, newValue As Integer)
        Dim message = New JObject From {
            {"Type", "PatternMinMaxChange"},
            {"MenuId", menuId},
            {"NewValue", newValue}
        }
        SendAndGet(message, "Ack")
    End Sub

    Public Sub PatternMultiChoiceChange(menuId As Integer, choiceId As Integer)
        Dim message = New JObject From {
            {"Type", "PatternMultiChoiceChange"},
            {"MenuId", menuId},
            {"ChoiceId", choiceId}
        }
        SendAndGet(message, "Ack")
    End Sub

    Public Sub PatternSoftButton(pressed As Integer)
        Dim message = New JObject From {
            {"Type", "PatternSoftButton"},
            {"Pressed", pressed}
        }
        SendAndGet(message, "Ack")
    End Sub

    ''' <summary>
    ''' The four channel values are sent as given, with no range check here.
    ''' </summary>
    Public Sub SendSetPower(chan1 As Integer, chan2 As Integer, chan3 As Integer, chan4 As Integer)
        Dim message = New JObject From {
            {"Type", "SetPower"},
            {"Chan1", chan1},
            {"Chan2", chan2},
            {"Chan3", chan3},
            {"Chan4", chan4}
        }
        SendAndGet(message, "Ack")
    End Sub

    ''' <summary>
    ''' Returns True only for an Ack whose Result is OK.
    ''' </summary>
    Public Function SendLuaStart(index As Integer) As Boolean
        Dim message = New JObject From {
            {"Type", "LuaStart"},
            {"Index", index}
        }
        Return SendAndGet(message, "Ack") IsNot Nothing
    End Function

    ''' <summary>
    ''' A script upload is LuaStart, then one LuaLine per line, then LuaEnd, each waiting for its
    ''' own Ack. Trailing whitespace is trimmed from each line, and a null text throws.
    ''' </summary>
    Public Function SendLuaLine(lineNumber As Integer, text As String) As Boolean
        Dim message = New JObject From {
            {"Type", "LuaLine"},
            {"LineNumber", lineNumber},
            {"Text", text.TrimEnd()}
        }
        Return SendAndGet(message, "Ack") IsNot Nothing
    End Function

    Public Function SendLuaEnd() As Boolean
        Dim message = New JObject From {
            {"Type", "LuaEnd"}
        }
        Return SendAndGet(message, "Ack") IsNot Nothing
    End Function

    Public Function GetLuaScripts() As JArray
        Dim message = New JObject From {
            {"Type", "GetLuaScripts"}
        }
        Dim response = SendAndGet(message, "LuaScripts")
        If response Is Nothing Then
            Return New JArray()
        End If
        Return CType(response("Scripts"), JArray)
    End Function

    Public Function DeleteLuaScript(index As Integer) As Boolean
        Dim message = New JObject From {
            {"Type", "DeleteLuaScript"},
            {"Index", index}
        }
        Return SendAndGet(message, "Ack") IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing on timeout or on any failed check in GetResponse.
    ''' </summary>
    Public Function GetVersion() As JObject
        Dim message = New JObject From {
            {"Type", "GetVersion"}
        }
        Return SendAndGet(message, "VersionDetails")
    End Function

End Class
