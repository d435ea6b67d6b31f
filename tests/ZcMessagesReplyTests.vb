Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq

''' <summary>
''' ZcMessages' checks of the unit's reply, through a connection of the test's own that answers
''' each request with the reply the case asks for.
''' </summary>
Public Class ZcMessagesReplyTests

    ''' <summary>
    ''' Send keeps only the last message parsed. Recv asserts that the requested id equals that
    ''' message's MsgId and answers with Reply, so each request gets exactly the reply its case
    ''' builds. IsConnected is always True, and Connect and StopConnection do nothing.
    ''' </summary>
    Private Class ScriptedConnection
        Implements IZcConnection

        Public Reply As Func(Of JObject, String)
        Private _sent As JObject

        Public ReadOnly Property IsConnected As Boolean = True Implements IZcConnection.IsConnected
        Public Property RcvQueue As New ConcurrentQueue(Of String) Implements IZcConnection.RcvQueue
        Public Property Debug As Boolean Implements IZcConnection.Debug
        Public Event Connected() Implements IZcConnection.Connected
        Public Event Disconnected() Implements IZcConnection.Disconnected

        Public Sub Connect() Implements IZcConnection.Connect
        End Sub

        Public Sub Send(message As String) Implements IZcConnection.Send
            _sent = JObject.Parse(message)
        End Sub

        Public Function Recv(msgId As Integer) As String Implements IZcConnection.Recv
            Assert.Equal(msgId, CInt(_sent("MsgId")))
            Return Reply(_sent)
        End Function

        Public Sub StopConnection() Implements IZcConnection.StopConnection
        End Sub
    End Class

    ''' <summary>
    ''' This maps each request type used here to its correct reply type. Any other request type
    ''' throws KeyNotFoundException, except under the "no reply" and "other Type" faults, which
    ''' never look it up.
    ''' </summary>
    Private Shared ReadOnly ReplyTypes As New Dictionary(Of String, String) From {
        {"GetPatterns", "PatternList"}, {"GetPatternDetail", "PatternDetail"}, {"DeleteLuaScript", "Ack"}}

    ' Builds the reply to a request: right or wrong in the one way the case names.
    Private Shared Function ReplyFor(request As JObject, fault As String) As String
        ' Returning Nothing makes Recv give the caller no reply at all.
        If fault = "no reply" Then Return Nothing
        ' The one reply carries both Patterns and Name, so the same shape serves all three
        ' requests. Under "other MsgId", a request with MsgId 5 gets a reply with MsgId 6.
        Dim reply As New JObject From {
            {"Type", If(fault = "other Type", "Ack2", ReplyTypes(request("Type").ToString()))},
            {"MsgId", CInt(request("MsgId")) + If(fault = "other MsgId", 1, 0)},
            {"Result", If(fault = "Result Error", "Error", "OK")},
            {"Patterns", New JArray(New JObject From {{"Id", "7"}, {"Name", "Wave"}})},
            {"Name", "Wave"}
        }
        Return reply.ToString()
    End Function

    <Theory>
    <InlineData("no reply")>
    <InlineData("other Type")>
    <InlineData("other MsgId")>
    <InlineData("Result Error")>
    Public Sub A_faulty_reply_gives_the_callers_nothing(fault As String)
        Dim conn As New ScriptedConnection With {.Reply = Function(r) ReplyFor(r, fault)}
        Dim messages As New ZcMessages(conn, False)

        ' Whatever the fault, GetPatterns must return an empty collection rather than Nothing,
        ' GetPatternDetails must return Nothing, and DeleteLuaScript must return False.
        Dim patterns = messages.GetPatterns()
        Assert.NotNull(patterns)
        Assert.Empty(patterns)
        Assert.Null(messages.GetPatternDetails("7"))
        Assert.False(messages.DeleteLuaScript(1))
    End Sub

    <Fact>
    Public Sub A_matching_reply_reaches_the_callers()
        ' An empty fault string takes none of the fault branches, so every reply matches its
        ' request.
        Dim conn As New ScriptedConnection With {.Reply = Function(r) ReplyFor(r, "")}
        Dim messages As New ZcMessages(conn, False)

        Assert.Equal("Wave", messages.GetPatterns()(0)("Name").ToString())
        Assert.Equal("Wave", messages.GetPatternDetails("7")("Name").ToString())
        Assert.True(messages.DeleteLuaScript(1))
    End Sub
End Class
