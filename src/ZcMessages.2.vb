Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class ZcMessages
    Private ReadOnly _connection As IZcConnection
    Private _blackBox As Boolean

    Public Sub New(connection As IZcConnection, blackBox As Boolean)
        Me._connection = connection
        Me._blackBox = blackBox
    End Sub
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Lua Script Delete
    ' <<< {"Type":"luaScriptDelResp","Slot":1,"Status":0} >>>
    ' >>> {"Type":"luaScriptDel", "Slot": 1 }
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function DeleteLuaScript(ByVal slot As Integer) As Boolean

        ' Send command - get reply from script
        If Not _connection.SendReceive(String.Format("{{""Type"":""luaScriptDel"",""Slot"":{0}}}", slot)) Then
            Return False
        End If

        Return True
    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Lua Script Start
    ' <<< {"Type":"luaScriptUplResp","Slot":0,"Status":0} >>>
    ' >>> {"Type":"luaScriptUpl","Slot":0}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function SendLuaStart(ByVal slot As Integer) As Boolean

        ' Send command - get reply from script
        If Not _connection.SendReceive(
        String.Format("{{""Type"":""luaScriptUPL"",""Slot"":{0}}}",
        slot)) Then
            Return False
        End If

        Return True
    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' LUA Send Line
    ' <<< {"Type":"luaScriptUplRespLine","Line":1,"Status":0} >>>
    ' >>> {"Type":"luaScriptUplLine","Line":1,"LineOfCode":"Hallo Welt"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function SendLuaLine(ByVal LineNr As Integer, ByVal LineCode As String) As Boolean

        ' Send command
        If Not _connection.SendReceive(
               String.Format("{{""Type"":""luaScriptUPLLine"",""Line"":{0},""LineOfCode"":""{1}""}}",
                          LineNr, LineCode)) Then
            Return False
        End If

        Return True
    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Lua Send End
    ' <<< {"Type":"luaScriptUplRespEnd","Status":0}
    ' >>> {"Type":"luaScriptUplEnd"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function SendLuaEnd() As Boolean

        ' Send command - get reply from script
        If Not _connection.SendReceive("{""Type"":""luaScriptUPLEnd""}") Then
            Return False
        End If

        Return True
    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' LUA Script Start
    ' <<< {"Type":"luaScriptStartResp","Slot":0,"Status":0}
    ' >>> {"Type":"luaScriptStart","Slot":0}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Sub LuaScriptStart(ByVal slot As Integer)

        ' Send command - get reply from script
        If Not _connection.SendReceive("{""Type"":""luaScriptStart"",""Slot"":" & slot & "}") Then
            Exit Sub
        End If
    End Sub
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' LUA Script Stop
    ' <<< {"Type":"luaScriptStopResp","Slot":0,"Status":0}
    ' >>> {"Type":"luaScriptStop","Slot":0}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Sub LuaScriptStop(ByVal slot As Integer)
        ' Send command - get reply from script
        If Not _connection.SendReceive("{""Type"":""luaScriptStop"",""Slot"":" & slot & "}") Then
            Exit Sub
        End If
    End Sub
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' LUA Scrit Directory
    ' <<< {"Type":"luaScriptDirResp","Slot":0,"Name":"A sqaure wave","Size":45}
    ' <<< {"Type":"luaScriptDirRespEnd"}
    ' >>> {"Type":"luaScriptDir"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function GetLuaScripts() As JArray
        ' Send command - get reply from script
        If Not _connection.SendReceive("{""Type"":""luaScriptDir""}") Then
            Return Nothing
        End If

        Dim json As JObject = JObject.Parse(_connection.RcvQueue(0))

        ' get all entries until Type = luaScriptDir.End
        Return json("String")

    End Function

    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' LUA Write to Log
    ' <<< {"Type":"luaScriptOutput","TextType":"String","String":"Hello"}
    ' <<< {"Type":"luaScriptOutput","TextType":"Error","String":"Hello World!"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Sub LuaOnOutput(ByVal json As JObject)

        ' Process Output Type
        Select Case CStr(json("TextType"))
            Case "String"
            Case "Error"	' display error message
                MessageBox.Show(CStr(json("String")))

            Case Else
        End Select
    End Sub
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Pattern List
    ' <<< {"Type":"patternListResp","Id":"5090","Name":"Pink Noise"}
    ' <<< {"Type":"patternListRespEnd"}
    ' >>> {"Type":"patternList"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function GetPatterns() As JArray

        ' Send command - get reply from script
        If Not _connection.SendReceive("{""Type"":""patternList""}") Then
            Return Nothing
        End If

        Dim json As JObject = JObject.Parse(_connection.RcvQueue(0))

        ' get all entries until Type = luaScriptDir.End   
        Return json("Strings")

    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Pattern Details
    ' <<< {"Type":"patternDetailsResp","Details":{"Name":"Theta Waves","MenuItems":[{"Type": "MULTI_CHOICE","Title":"Pattern","Id":801,"Choices":[{"Name":"Full EEG Range","Id":500},{"Name":"Delta Waves","Id":501}...],"Default":500},{"Type":"MIN_MAX","Title":"Stimulation Frequency","Id":803,"UoM":"Hz","Min":0,"Max":40,"IncrementStep":1,"Default":4},{"Type":"MIN_MAX","Title":"Stimulation Pulsewidth","Id":804,"UoM":"?s","Min":70,"Max":100,"IncrementStep":5,"Default":90}]}}
    ' >>> {"Type":"patternDetails","Id":"6427"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function GetPatternDetails(ByVal PatternId As String) As JObject
        ' Send command - get reply from script
        If Not _connection.SendReceive(String.Format("{{""Type"":""patternDetails"",""Id"":""{0}""}}", PatternId)) Then
            Return Nothing
        End If

        Return JObject.Parse(_connection.RcvQueue(0))

    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Pattern Start
    ' >>> {"Type": "patternStart", "Id": "6427 " }
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Sub PatternStart(ByVal PatternId As String)

        ' Send command - get reply from script
        If Not _connection.SendReceive(String.Format("{{""Type"":""patternStart"",""Id"":""{0}""}}", PatternId)) Then
            Exit Sub
        End If
    End Sub
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Pattern min Max change
    ' >>> {"Type": "patternMinMaxChg","MenuId":803,"Value":87}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function PatternMinMaxChange(ByVal ID As Integer, ByVal val As Integer) As Boolean
        ' Send command - all callback are done in main loop
        If Not _connection.SendReceive(String.Format("{{""Type"":""patternMinMaxChg"",""MenuId"":{0},""Value"":{1}}}", ID, val)) Then
            Return False
        End If

        Return True

    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Pattern multichoice change
    ' >>> {"Type": "patternMultiChoiceChg","MenuId":803,"Value":87}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function PatternMultiChoiceChange(ByVal ID As Integer, ByVal val As Integer) As Boolean

        ' Send command - all callback are done in main loop
        If Not _connection.SendReceive(String.Format("{{""Type"":""patternMultiChoiceChg"",""MenuId"":{0},""Value"":{1}}}", ID, val)) Then
            Return False
        End If

        Return True
    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Pattern soft Button
    ' >>> {"Type": "patternSoftButChg","State":1}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function PatternSoftButton(ByVal State As Integer) As Boolean
        ' Send command - all callback are done in main loop
        If Not _connection.SendReceive(String.Format("{{""Type"":""patternSoftButChg"",""State"":{0}}}", State)) Then
            Return False
        End If

        Return True

    End Function
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Pattern Stop and return to home menu
    ' >>> {"Type":"patternStop"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Sub PatternStop()


    End Sub
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' LUA Script Directory - List of all saved scripts
    ' <<< {"Type":"luaScriptDir","Slot":0,"Name":"A sqaure wave"}
    ' <<< {"Type":"luaScriptDirRespEnd"}
    ' >>> {"Type":"luaScriptDir"}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Sub LuaScriptDir()


    End Sub
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Set Power Channel 1 and 2 Phase, can be done over Raw in Script Window
    ' >>> {"Type": "setPower","Chan1","n1":High word,"n2":Low Word,...,"Chan4"...}
    ' +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Sub SendSetPower(ByVal nCh1 As Integer, nCh2 As Integer, nCh3 As Integer, nCh4 As Integer)
        ' Send command
        _connection.Send(String.Format("{{""Type"":""setPower"",""Chan1"":{0},""Chan2"":{1},""Chan3"":{2},""Chan4"":{3}}}", nCh1, nCh2, nCh3, nCh4))
    End Sub

End Class
