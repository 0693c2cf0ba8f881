Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports uPLibrary.Networking.M2Mqtt
Imports Xunit

''' <summary>Events made on the stand-in's Events page as a person makes them, and the script calls
''' through its PluginFunction page, against the broker.</summary>
Public Class EventTests

    ''' <summary>A plug-in with a client id of its own, so parallel tests do not take each other's
    ''' broker session.</summary>
    Friend Shared Function NewPlugin(ByRef sClientId As String) As PluginProcess
        sClientId = "h8-test-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Return New PluginProcess("MQTTCLIENTID=" & sClientId & vbLf)
    End Function

    ''' <summary>Makes an event from trigger number iTrigger and the "send MQTT message" action:
    ''' posts the trigger's fields (by name prefix, e.g. "MqttTopic") together, as the page's form
    ''' does (none for dFields Nothing: the trigger kept as first shown), and then the action's
    ''' topic=payload text. Returns the event's ref.</summary>
    Friend Shared Function MakeEvent(p As PluginProcess, iTrigger As Integer, dFields As Dictionary(Of String, String), sAction As String) As Integer
        Dim sPage As String = p.Get("Events?new=1&trigger=" & iTrigger & "&action=1")
        Dim iEvent As Integer = CInt(Regex.Match(sPage, "<h1>Event (\d+)</h1>").Groups(1).Value)
        Dim lTrig As New List(Of String)
        Dim sAct As String = ""
        For Each m As Match In Regex.Matches(sPage, "name=""((Mqtt\w+)_\d+_ev\d+_([ta]))""")
            If m.Groups(3).Value = "a" Then
                sAct = m.Groups(1).Value & "=" & Uri.EscapeDataString(sAction)
            ElseIf dFields IsNot Nothing AndAlso Not lTrig.Exists(Function(s) s.StartsWith(m.Groups(1).Value & "=")) Then
                lTrig.Add(m.Groups(1).Value & "=" & Uri.EscapeDataString(dFields(m.Groups(2).Value)))
            End If
        Next
        If lTrig.Count > 0 Then Assert.DoesNotContain("popmessage", p.Post("Events", String.Join("&", lTrig)))
        Assert.DoesNotContain("popmessage", p.Post("Events", sAct))
        Return iEvent
    End Function

    ''' <summary>Payloads arriving on the topic, from a client of the test's own.</summary>
    Friend Shared Function Listen(sTopic As String) As ConcurrentQueue(Of String)
        Dim q As New ConcurrentQueue(Of String)
        Dim c As MqttClient = PluginProcess.BrokerClient()
        AddHandler c.MqttMsgPublishReceived, Sub(s, e) q.Enqueue(Encoding.UTF8.GetString(e.Message))
        c.Subscribe({sTopic}, {CByte(1)})
        Return q
    End Function

    Friend Shared Sub Publish(sTopic As String, sPayload As String)
        Dim c As MqttClient = PluginProcess.BrokerClient()
        c.Publish(sTopic, Encoding.UTF8.GetBytes(sPayload), 1, False)
        Threading.Thread.Sleep(300)
        c.Disconnect()
    End Sub

    Private Shared Function Answer(p As PluginProcess, sName As String, sArgs As String) As String
        Return Regex.Match(p.Get("PluginFunction?name=" & sName & "&args=" & Uri.EscapeDataString(sArgs)), "id=""answer"">([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub ReceiveTriggerRunsTheSendActionOnlyForAMatchingPayload()
        Dim sId As String = Nothing
        Using p As PluginProcess = NewPlugin(sId)
            Dim sBase As String = "h8t/" & sId
            Dim q = Listen(sBase & "/out")
            Dim iEvent As Integer = MakeEvent(p, 1, New Dictionary(Of String, String) From {{"MqttTopic", sBase & "/+/state"}, {"MqttPayload", "ON"}}, sBase & "/out=lamp at $$TIME")
            ' Two "change" triggers on one topic both run on the second payload.
            Dim qChange = Listen(sBase & "/chg")
            For Each s As String In {"1", "2"}
                MakeEvent(p, 1, New Dictionary(Of String, String) From {{"MqttTopic", sBase & "/lamp/state"}, {"MqttPayload", "change"}}, sBase & "/chg=" & s)
            Next
            Publish(sBase & "/lamp/state", "OFF")
            Publish(sBase & "/lamp/state", "turned ON")
            PluginProcess.WaitFor(Function() q.Count > 0, 20, "the action's message did not arrive")
            PluginProcess.WaitFor(Function() qChange.Contains("1") AndAlso qChange.Contains("2"), 20, "not every change trigger ran")
            Threading.Thread.Sleep(1500)
            Assert.Equal(1, q.Count)
            Dim sPayload As String = Nothing
            q.TryPeek(sPayload)
            Assert.Matches("^lamp at \S+", sPayload)
            Assert.DoesNotContain("$$", sPayload)
            Assert.Contains("of event " & iEvent, p.Output)
            Assert.True(p.Stop())
        End Using
    End Sub

    <Fact>
    Public Sub ConnectTriggersRunTheirEventsWhenTheBrokerConnectionIsLostAndMade()
        Dim sId As String = Nothing
        Using p As PluginProcess = NewPlugin(sId)
            Dim q = Listen("h8t/" & sId & "/conn")
            MakeEvent(p, 3, New Dictionary(Of String, String) From {{"MqttConnect", "1"}}, "h8t/" & sId & "/conn=made")
            ' Left at "Disconnects from Broker", as first shown.
            Dim iLost As Integer = MakeEvent(p, 3, Nothing, "h8t/" & sId & "/conn=lost")
            ' A client with the plug-in's id takes its session; the plug-in connects again.
            Dim c As New MqttClient("127.0.0.1", 1883, False, Nothing, Nothing, MqttSslProtocols.None, Nothing)
            c.Connect(sId, "", "", False, 0, False, "", "", True, 60)
            PluginProcess.WaitFor(Function() q.Contains("made"), 40, "the connect event did not run")
            Assert.Matches("fired trigger 3\.-1 \(UID \d+\) of event " & iLost & "\r?\n", p.Output)
            Assert.True(p.Stop())
        End Using
    End Sub

    <Fact>
    Public Sub SendMqttMessagePublishesAndReturnsTheIdOrMinusOneForBadArguments()
        Dim sId As String = Nothing
        Using p As PluginProcess = NewPlugin(sId)
            Dim q = Listen("h8t/" & sId & "/send")
            Assert.True(CInt(Answer(p, "SendMqttMessage", "h8t/" & sId & "/send|hello|AT_LEAST_ONCE|false")) > 0)
            PluginProcess.WaitFor(Function() q.Contains("hello"), 10, "the message did not arrive")
            Assert.Equal("-1", Answer(p, "SendMqttMessage", "h8t/" & sId & "/send|hello|AT_LEAST_ONCE"))
            Assert.Equal("-1", Answer(p, "SendMqttMessage", "|hello|AT_LEAST_ONCE|false"))
            Assert.True(p.Stop())
        End Using
    End Sub

    <Fact>
    Public Sub RegisterTopicReceivedScriptRunsTheScriptForEachMessageOnTheTopic()
        Dim sId As String = Nothing
        Using p As PluginProcess = NewPlugin(sId)
            Dim sArgs As String = "OnMessage|Main|h8t/" & sId & "/sensor/t1"
            Assert.Equal("-1", Answer(p, "RegisterTopicReceivedScript", sArgs))
            Directory.CreateDirectory(Path.Combine(p.AppPath, "Scripts"))
            File.WriteAllText(Path.Combine(p.AppPath, "Scripts", "onmessage.vb"), "Sub Main(parm As Object)" & vbLf & "End Sub" & vbLf)
            Assert.Equal("1", Answer(p, "RegisterTopicReceivedScript", sArgs))
            Publish("h8t/" & sId & "/sensor/t1", "21.5")
            PluginProcess.WaitFor(Function() p.Output.Contains("RunScriptFunc script 'onmessage.vb' function 'Main' parameters {h8t/" & sId & "/sensor/t1, 21.5}"), 20, "the script was not called")
            Assert.True(p.Stop())
        End Using
    End Sub
End Class

''' <summary>Apart from EventTests so that its minute and more runs beside them.</summary>
Public Class TimeoutEventTests
    <Fact>
    Public Sub TimeoutTriggerRunsOnceWhenNoMessageCameForTheMinutesAndAMessageRestartsTheCount()
        Dim sId As String = Nothing
        Using p As PluginProcess = EventTests.NewPlugin(sId)
            Dim sBase As String = "h8t/" & sId
            Dim q = EventTests.Listen(sBase & "/out")
            EventTests.MakeEvent(p, 2, New Dictionary(Of String, String) From {{"MqttTopic", sBase & "/heartbeat"}, {"MqttTimeout", "1"}}, sBase & "/out=silent")
            ' A non-numeric timeout is stored as 0: no countdown, so a message does not fire it.
            EventTests.MakeEvent(p, 2, New Dictionary(Of String, String) From {{"MqttTopic", sBase & "/heartbeat"}, {"MqttTimeout", "abc"}}, sBase & "/out=unset")
            Dim dMade As Date = Now
            Threading.Thread.Sleep(20000)
            EventTests.Publish(sBase & "/heartbeat", "alive")
            PluginProcess.WaitFor(Function() q.Count > 0, 75, "the timeout event did not run")
            Assert.True((Now - dMade).TotalSeconds > 75, "the message did not restart the count")
            Threading.Thread.Sleep(1000)
            Assert.Equal({"silent"}, q.ToArray)
            Assert.True(p.Stop())
        End Using
    End Sub
End Class
