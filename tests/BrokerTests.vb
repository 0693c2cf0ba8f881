Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Receiving through the running plug-in and the broker: the receive table, JSON flattening, the
''' connection (reconnect, will, CONNACK refusal) and what shutdown keeps.
''' </summary>
Public Class BrokerTests
    ''' <summary>A plug-in with a client id of its own whose association table shows only the
    ''' topics under sPrefix.</summary>
    Friend Shared Function NewPlugin(sPrefix As String, Optional sIni As String = "") As PluginProcess
        Return New PluginProcess("MQTTCLIENTID=" & sPrefix & vbLf & "SegmentFilter1=" & sPrefix & vbLf & sIni)
    End Function

    Friend Shared Function NewPrefix() As String
        Return "h9" & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    Friend Shared Sub Publish(sTopic As String, sPayload As String)
        Dim c = PluginProcess.BrokerClient()
        c.Publish(sTopic, Encoding.UTF8.GetBytes(sPayload), 0, False)
        c.Disconnect()
    End Sub

    ''' <summary>The receive table as the Associations tab shows it: key to payload.</summary>
    Friend Shared Function Rows(p As PluginProcess) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(p.Get("MQTT%20Setup"), "\?Payload=([^']*)'\); return false;"">([^<]*)<")
            d(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return d
    End Function

    ''' <summary>Publishes until the receive table has sKey (the plug-in subscribes some seconds
    ''' after its start). A page built before the first topic under the prefix arrived drops the
    ''' segment filter, and the table then lists every test's topics, 20 rows a page; so the filter
    ''' is set again until the key shows.</summary>
    Friend Shared Sub PublishUntil(p As PluginProcess, sTopic As String, sPayload As String, sKey As String)
        PluginProcess.WaitFor(Function()
                                  Publish(sTopic, sPayload)
                                  Threading.Thread.Sleep(300)
                                  If Rows(p).ContainsKey(sKey) Then Return True
                                  p.Post("MQTT Setup", p.PageId("MQTT Setup") & "SegmentFilter1=" & sKey.Split("/"c)(0))
                                  Return False
                              End Function, 40, sKey & " did not reach the receive table")
    End Sub

    Friend Shared Function DebugLog(p As PluginProcess) As String
        Using f As New FileStream(Path.Combine(p.AppPath, "Data", "zalreVex", "zalreVex Debug.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
              r As New StreamReader(f)
            Return r.ReadToEnd
        End Using
    End Function

    Private Shared Sub SetBrokerPort(p As PluginProcess, iPort As Integer, Optional sMore As String = "")
        Dim sIni As String = Path.Combine(p.AppPath, "Config", "zalreVex.ini")
        File.WriteAllText(sIni, File.ReadAllText(sIni).Replace("MQTTBrokerPort=1883", "MQTTBrokerPort=" & iPort & sMore))
        File.Delete(Path.Combine(p.AppPath, "Data", "zalreVex", "zalreVex Debug.txt"))
    End Sub

    <Fact>
    Public Sub ReceivedMessagesAreRecordedInTheReceiveTable()
        Dim sPrefix As String = NewPrefix()
        Using p As PluginProcess = NewPlugin(sPrefix)
            PublishUntil(p, sPrefix & "/plain", "21.5", sPrefix & "/plain")
            Assert.Equal("21.5", Rows(p)(sPrefix & "/plain"))
        End Using
    End Sub

    ''' <summary>Nested objects add a key level, an array of objects numbers its elements, a quoted
    ''' value keeps its commas and a comma before a digit is a decimal comma.</summary>
    <Fact>
    Public Sub JsonPayloadsAreFlattenedToTopicKeys()
        Dim sPrefix As String = NewPrefix()
        Using p As PluginProcess = NewPlugin(sPrefix)
            PublishUntil(p, sPrefix & "/j", "{""a"":{""b"":1,""c"":""x, y""},""arr"":[{""v"":1},{""v"":2}],""arr2"":[{""v"":3},{""v"":4}],""d"":21,5,""e"":true}", sPrefix & "/j:e")
            Dim d = Rows(p)
            Assert.Equal("1", d(sPrefix & "/j:a:b"))
            Assert.Equal("x, y", d(sPrefix & "/j:a:c"))
            Assert.Equal("1", d(sPrefix & "/j:arr:01:v"))
            Assert.Equal("2", d(sPrefix & "/j:arr:02:v"))
            Assert.Equal("3", d(sPrefix & "/j:arr2:01:v"))
            Assert.Equal("4", d(sPrefix & "/j:arr2:02:v"))
            Assert.Equal("21,5", d(sPrefix & "/j:d"))
            Assert.Equal("true", d(sPrefix & "/j:e"))
        End Using
    End Sub

    ''' <summary>After the broker restarts the plug-in connects again and receives; stopped as
    ''' HomeSeer stops it, it leaves its will "Offline" on the LWT topic.</summary>
    <Fact>
    Public Sub BrokerRestartReconnectsAndAStoppedPluginLeavesItsWill()
        Dim sPrefix As String = NewPrefix()
        Dim iPort As Integer = PluginProcess.FreePort()
        Dim sConf As String = Path.Combine(Path.GetTempPath(), sPrefix & ".conf")
        File.WriteAllText(sConf, "listener " & iPort & " 127.0.0.1" & vbLf & "allow_anonymous true" & vbLf & "log_dest none" & vbLf)
        Dim oBroker As Process = Process.Start("mosquitto", "-c " & sConf)
        Try
            Dim sWill As String = ""
            Using p As PluginProcess = NewPlugin(sPrefix)
                p.Stop()
                SetBrokerPort(p, iPort)
                p.Start()
                PluginProcess.WaitFor(Function() DebugLog(p).Contains("Accepted, Connected=True"), 30, "no connect")
                oBroker.Kill()
                oBroker.WaitForExit()
                oBroker = Process.Start("mosquitto", "-c " & sConf)
                Threading.Thread.Sleep(500)
                Dim c As New uPLibrary.Networking.M2Mqtt.MqttClient("127.0.0.1", iPort, False, Nothing, Nothing, 0, Nothing)
                c.Connect(sPrefix & "t", "", "", False, 0, False, "", "", True, 60)
                AddHandler c.MqttMsgPublishReceived, Sub(s, e) sWill = Encoding.UTF8.GetString(e.Message)
                c.Subscribe({"+/zalreVex/LWT"}, {CByte(0)})
                PluginProcess.WaitFor(Function()
                                          c.Publish(sPrefix & "/back", Encoding.UTF8.GetBytes("1"), 0, False)
                                          Threading.Thread.Sleep(500)
                                          Return Rows(p).ContainsKey(sPrefix & "/back")
                                      End Function, 40, "no message after the broker restart")
                Assert.True(p.Stop())
            End Using
            PluginProcess.WaitFor(Function() sWill = "Offline", 20, "no will")
        Finally
            oBroker.Kill()
        End Try
    End Sub

    ''' <summary>A broker refusing the connection: its CONNACK code is logged with its reason.</summary>
    <Fact>
    Public Sub ConnackRefusalIsLogged()
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Do
                                                  Using s As TcpClient = oListener.AcceptTcpClient()
                                                      s.GetStream().Read(New Byte(1023) {}, 0, 1024)
                                                      s.GetStream().Write({&H20, 2, 0, 4}, 0, 4)
                                                      Threading.Thread.Sleep(200)
                                                  End Using
                                              Loop
                                          Catch
                                          End Try
                                      End Sub) With {.IsBackground = True}
        t.Start()
        Using p As PluginProcess = NewPlugin(NewPrefix())
            p.Stop()
            SetBrokerPort(p, CType(oListener.LocalEndpoint, IPEndPoint).Port)
            p.Start()
            PluginProcess.WaitFor(Function() DebugLog(p).Contains("Refused, bad username/password, Connected=False"), 30, "the refusal was not logged")
        End Using
        oListener.Stop()
    End Sub
    ''' <summary>With TLS set and its CA file missing, the plug-in does not connect in clear.</summary>
    <Fact>
    Public Sub TlsWithAMissingCertificateDoesNotConnectInClear()
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Using p As PluginProcess = NewPlugin(NewPrefix())
            p.Stop()
            SetBrokerPort(p, CType(oListener.LocalEndpoint, IPEndPoint).Port, vbLf & "MQTTBrokerSSL=4" & vbLf & "MQTTBrokerCACert=" & Path.Combine(p.AppPath, "none.crt"))
            p.Start()
            PluginProcess.WaitFor(Function() DebugLog(p).Contains("Calling MQTT Connect"), 30, "no connect attempt")
            Threading.Thread.Sleep(1000)
            Assert.False(oListener.Pending(), "the plug-in connected without TLS")
        End Using
        oListener.Stop()
    End Sub

    ''' <summary>Received-script topics match as MQTT filters: "+" is one level, "#" the rest and
    ''' the level above it.</summary>
    <Fact>
    Public Sub ScriptTopicsMatchWithPlusAndHash()
        Dim sPrefix As String = NewPrefix()
        Using p As PluginProcess = NewPlugin(sPrefix)
            Directory.CreateDirectory(Path.Combine(p.AppPath, "Scripts"))
            File.WriteAllText(Path.Combine(p.AppPath, "Scripts", "s.vb"), "")
            p.Get("PluginFunction?name=RegisterTopicReceivedScript&args=" & Uri.EscapeDataString("s|plus|" & sPrefix & "/+/t"))
            p.Get("PluginFunction?name=RegisterTopicReceivedScript&args=" & Uri.EscapeDataString("s|hash|" & sPrefix & "/a/#"))
            For Each sTopic As String In {"/a/t", "/a", "/b/t/x"}
                PublishUntil(p, sPrefix & sTopic, "1", sPrefix & sTopic)
            Next
            Dim sCalls As String = String.Join(vbLf, Regex.Matches(p.Output, "function '(\w+)' parameters \{" & sPrefix & "(\S*),").Cast(Of Match).Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).Distinct)
            Assert.Equal("plus/a/t" & vbLf & "hash/a/t" & vbLf & "hash/a", sCalls)
        End Using
    End Sub

    ''' <summary>Shutdown saves the receive table (JSON keys are kept only in memory until then)
    ''' and the last payloads of "change" triggers; a start restores both, and the event made
    ''' before the stop runs.</summary>
    <Fact>
    Public Sub ShutdownSavesTheReceiveTableAndLastTriggersAndAStartRestoresThem()
        Dim sPrefix As String = NewPrefix()
        Using p As PluginProcess = NewPlugin(sPrefix)
            EventTests.MakeEvent(p, 1, New Dictionary(Of String, String) From {{"MqttTopic", sPrefix & "/t"}, {"MqttPayload", "change"}}, sPrefix & "/out=changed")
            PublishUntil(p, sPrefix & "/t", "on", sPrefix & "/t")
            PublishUntil(p, sPrefix & "/j", "{""k"":7}", sPrefix & "/j:k")
            Assert.True(p.Stop())
            Assert.Contains("LASTTRIGGERS=" & sPrefix & "/t=on", File.ReadAllText(Path.Combine(p.AppPath, "Config", "zalreVex.ini")))
            p.Start()
            PluginProcess.WaitFor(Function() Rows(p).ContainsKey(sPrefix & "/j:k"), 20, "the receive table was not restored")
            Assert.Equal("7", Rows(p)(sPrefix & "/j:k"))
            Dim q = EventTests.Listen(sPrefix & "/out")
            PluginProcess.WaitFor(Function()
                                      Publish(sPrefix & "/t", "off")
                                      Threading.Thread.Sleep(300)
                                      Return q.Count > 0
                                  End Function, 40, "the first payload after the start was not compared with the saved one")
        End Using
    End Sub
End Class
