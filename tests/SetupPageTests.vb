Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The MQTT Setup page through the running plug-in: each control posts
''' "&lt;page id&gt;&lt;suffix&gt;=&lt;value&gt;" to the page, as the page's script does.
''' </summary>
Public Class SetupPageTests
    Private Const PAGE As String = "MQTT Setup"
    Private Const EMPTY_ANSWER As String = "{""divs"":{},""commands"":[]}"

    ''' <summary>A plug-in with a client id of its own, so runs side by side keep their broker
    ''' connection.</summary>
    Private Shared Function NewPlugin(Optional sIni As String = "") As PluginProcess
        Return New PluginProcess("MQTTCLIENTID=test-" & Guid.NewGuid.ToString("N").Substring(0, 8) & vbLf & sIni)
    End Function

    Private Shared Function Post(p As PluginProcess, sId As String, sSuffix As String, sValue As String) As String
        Return p.Post(PAGE, sId & sSuffix & "=" & Uri.EscapeDataString(sValue))
    End Function

    ''' <summary>Opens the page (with an optional query) and returns its page id.</summary>
    Private Shared Function Open(p As PluginProcess, Optional sQuery As String = "") As String
        Return Regex.Match(p.Get("MQTT%20Setup" & sQuery), "name=""(I\d{9})").Groups(1).Value
    End Function

    Private Shared Function NewTopic(sLeaf As String) As String
        Return "h7" & Guid.NewGuid.ToString("N").Substring(0, 8) & "/" & sLeaf
    End Function

    Private Shared Sub Publish(sTopic As String, sPayload As String)
        Dim c = PluginProcess.BrokerClient()
        c.Publish(sTopic, Encoding.UTF8.GetBytes(sPayload), 0, False)
        c.Disconnect()
    End Sub

    ''' <summary>Publishes the topic until the page's association table, filtered on the topic's
    ''' first segment, lists it; returns the row's HTML in the answer and its row number (the text
    ''' of the row's Edit link).</summary>
    Private Shared Function RowOf(p As PluginProcess, sId As String, sTopic As String, ByRef sRowHtml As String) As String
        Dim sRow As String = "", sAnswer As String = ""
        Post(p, sId, "SegmentFilter1", sTopic.Split("/"c)(0))
        PluginProcess.WaitFor(Function()
                                  Publish(sTopic, "21.5")
                                  Threading.Thread.Sleep(500)
                                  sAnswer = Post(p, sId, "ShowAssociations", "x")
                                  sRow = RowIn(sAnswer, sTopic)
                                  Return sRow <> ""
                              End Function, 60, "the topic did not reach the association table")
        sRowHtml = sAnswer
        Return sRow
    End Function

    ''' <summary>The row number the association table gives the topic, or "".</summary>
    Private Shared Function RowIn(sAnswer As String, sTopic As String) As String
        Return Regex.Match(sAnswer, "Edit=" & Regex.Escape(sTopic) & "'\); return false;\\""\\u003e(\d+)").Groups(1).Value
    End Function

    Private Shared Function Ini(p As PluginProcess) As String
        Return File.ReadAllText(Path.Combine(p.AppPath, "Config", "zalreVex.ini"))
    End Function

    ''' <summary>The inner HTML the answer gives for one div (JSON-escaped).</summary>
    Private Shared Function DivOf(sAnswer As String, sDiv As String) As String
        Return Regex.Match(sAnswer, """" & sDiv & """:""((?:[^""\\]|\\.)*)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub AcceptingAReceivedTopicMakesADeviceThatTakesTheNextPayloadAndFlagsAreKept()
        Dim sTopic As String = NewTopic("temp")
        Using p As PluginProcess = NewPlugin()
            Dim sId As String = p.PageId(PAGE)
            Dim sHtml As String = ""
            Dim sRow As String = RowOf(p, sId, sTopic, sHtml)
            Assert.Contains("id=\""A" & sRow & "\"" checked", Post(p, sId, "A" & sRow, "checked"))
            Post(p, sId, "Next", "x")
            Dim sPage As String = Post(p, sId, "Prev", "x")
            Assert.Contains("id=\""A" & sRow & "\"" checked", sPage)
            Assert.Matches("S" & sRow & "\\""[^>]*value=", sPage)
            Post(p, sId, "H" & sRow, "checked")
            Assert.Contains("id=\""H" & sRow & "\"" checked", Post(p, sId, "Next", "x"))
            Post(p, sId, "S" & sRow, sTopic & "/set")
            Dim sDevice As String = "<td>temp</td><td>" & sTopic.Split("/"c)(0) & "</td><td>"
            Assert.Contains(sDevice, p.Get(""))
            Publish(sTopic, "23.25")
            PluginProcess.WaitFor(Function() p.Get("").Contains(sDevice & "23.25<"), 20, "the device did not take the payload")

            p.Stop()
            p.Start()
            sId = p.PageId(PAGE)
            sRow = RowOf(p, sId, sTopic, sHtml)
            Assert.Contains("id=\""H" & sRow & "\"" checked", sHtml)
            Assert.Contains("id=\""A" & sRow & "\"" checked", sHtml)
            Assert.Matches("S" & sRow & "\\""[^>]*value=\\""" & Regex.Escape(sTopic & "/set"), sHtml)
        End Using
    End Sub

    ''' <summary>Removing one of two topics that share a device keeps the device for the other.</summary>
    <Fact>
    Public Sub ObsoleteRemovalKeepsADeviceAnotherTopicUses()
        Dim sTopic As String = NewTopic("x1"), sHtml As String = ""
        Using p As PluginProcess = NewPlugin()
            Dim sId As String = p.PageId(PAGE)
            Post(p, sId, "ManSource", sTopic)
            Dim sDevice As String = Regex.Match(p.Get(""), "<td>\d+</td><td>x1</td>").Value
            Post(p, sId, "N" & RowOf(p, sId, sTopic & "b", sHtml), Regex.Match(sDevice, "\d+").Value)
            Post(p, sId, "ObsoleteTopic", sTopic)
            Assert.Contains(sDevice, p.Get(""))
        End Using
    End Sub

    ''' <summary>Devices without a subscribe topic are all listed in the topic sort, both ways,
    ''' also after one had a subscribe topic and was unticked.</summary>
    <Fact>
    Public Sub EveryEnumeratedDeviceHasItsRowInTheTopicSort()
        Using p As PluginProcess = NewPlugin("ShowMQTTSourced=0")
            Dim sId As String = p.PageId(PAGE)
            p.Post("", "add=1&name=d1&location=h12")
            p.Post("", "add=1&name=d2&location=h12")
            Post(p, sId, "PopulateMQTT", "checked")
            Assert.EndsWith("of 2", DivOf(Post(p, sId, "ShowHomeseerSourced", "checked"), "PageNumDiv"))
            Post(p, sId, "SortTopic", "x")
            Assert.EndsWith("of 2", DivOf(Post(p, sId, "SortTopic", "x"), "PageNumDiv"))
            ' A device unticked after it had a subscribe topic is one accepted row again when ticked.
            Post(p, sId, "A0", "checked")
            Post(p, sId, "C0", "h12/cmd")
            Dim sRow As String = Regex.Match(Post(p, sId, "ShowAssociations", "x"), "C(\d+)\\""[^>]*value=\\""h12/cmd").Groups(1).Value
            Post(p, sId, "A" & sRow, "unchecked")
            Post(p, sId, "A" & sRow, "checked")
            Assert.EndsWith("of 1", DivOf(Post(p, sId, "ShowOnlyAccepted", "checked"), "PageNumDiv"))
        End Using
    End Sub

    ''' <summary>In JSON express mode, unticking express on sensor1 gives its messages back to its
    ''' own device, not to the express entry of sensor10.</summary>
    <Fact>
    Public Sub UntickedExpressTopicIsNotTakenOverByATopicItPrefixes()
        Dim sTopic As String = NewTopic("sensor1")
        Using p As PluginProcess = NewPlugin()
            Dim sId As String = p.PageId(PAGE)
            Dim sHtml As String = ""
            RowOf(p, sId, sTopic & "0", sHtml)
            Dim sRow1 As String = RowOf(p, sId, sTopic, sHtml)
            Dim sRow10 As String = RowIn(sHtml, sTopic & "0")
            For Each sRow As String In {sRow1, sRow10}
                Post(p, sId, "A" & sRow, "checked")
                Post(p, sId, "L" & sRow, "checked")
            Next
            Post(p, sId, "L" & sRow1, "unchecked")
            Publish(sTopic, "77")
            Dim sDevice As String = "<td>sensor1</td><td>" & sTopic.Split("/"c)(0) & "</td><td>77<"
            PluginProcess.WaitFor(Function() p.Get("").Contains(sDevice), 20, "sensor1 did not take its payload")
        End Using
    End Sub

    ''' <summary>A row whose topic fails the filters passes on its subscribe topic (S box), JSON
    ''' key included; a Ref no publish entry or other row uses links to the row.</summary>
    <Fact>
    Public Sub FiltersPassOnTheSubscribeTopicAndAFreeRefLinks()
        Dim sTopic As String = NewTopic("temp"), sCmd As String = NewTopic("set")
        Using p As PluginProcess = NewPlugin()
            Dim sId As String = p.PageId(PAGE)
            p.Post("", "add=1&name=h7free&location=h7")
            Dim sRef As String = Regex.Match(p.Get(""), "<td>(\d+)</td><td>h7free</td>").Groups(1).Value
            Dim sHtml As String = ""
            Dim sRow As String = RowOf(p, sId, sTopic, sHtml)
            Assert.Contains("data-value=\""" & sRef & "\""", DivOf(Post(p, sId, "N" & sRow, sRef), "I" & sRow))
            Post(p, sId, "S" & sRow, sCmd & ":k")
            Post(p, sId, "SegmentFilter1", sCmd.Split("/"c)(0))
            Assert.Contains("Edit=" & sTopic & "'", Post(p, sId, "ShowAssociations", "x"))
            Post(p, sId, "SegmentFilter7", "k")
            Assert.Contains("Edit=" & sTopic & "'", Post(p, sId, "ShowAssociations", "x"))
        End Using
    End Sub

    ''' <summary>Ticking A on a JSON key row makes the key's own parent device, also when another
    ''' topic starting with the same characters already has one.</summary>
    <Fact>
    Public Sub AJsonKeyGetsItsOwnParentBesideALongerTopic()
        Dim sTopic As String = NewTopic("a")
        Using p As PluginProcess = NewPlugin("NoJSON=2")
            Dim sId As String = p.PageId(PAGE)
            Post(p, sId, "SegmentFilter1", sTopic.Split("/"c)(0))
            Dim sTable As String = ""
            PluginProcess.WaitFor(Function()
                                      Publish(sTopic & "b", "{""t"":1}")
                                      Publish(sTopic, "{""t"":2}")
                                      Threading.Thread.Sleep(500)
                                      sTable = Post(p, sId, "ShowAssociations", "x")
                                      Return RowIn(sTable, sTopic & ":t") <> "" AndAlso RowIn(sTable, sTopic & "b:t") <> ""
                                  End Function, 60, "the keys did not reach the association table")
            Post(p, sId, "A" & RowIn(sTable, sTopic & "b:t"), "checked")
            Post(p, sId, "A" & RowIn(sTable, sTopic & ":t"), "checked")
            Assert.Contains("<td>a</td><td>" & sTopic.Split("/"c)(0) & "</td>", p.Get(""))
        End Using
    End Sub

    ''' <summary>Status texts taken from payloads show as text in the edit popup.</summary>
    <Fact>
    Public Sub StatusTextsFromPayloadsAreShownAsText()
        Dim sTopic As String = NewTopic("mode")
        Using p As PluginProcess = NewPlugin()
            Post(p, Open(p), "ManSource", sTopic)
            Dim sEdit As String = "?Edit=" & Uri.EscapeDataString(sTopic)
            Post(p, Open(p, sEdit), "SubType", "4")
            PluginProcess.WaitFor(Function()
                                      Publish(sTopic, "<b>on</b>")
                                      Threading.Thread.Sleep(500)
                                      Return p.Get("MQTT%20Setup" & sEdit).Contains("0&nbsp;&lt;b&gt;on&lt;/b&gt;<br>")
                                  End Function, 20, "the status text was not shown as text")
        End Using
    End Sub

    <Fact>
    Public Sub BrokerPortIsSavedAndANonNumericPortIsRefused()
        Using p As PluginProcess = NewPlugin("DebugLog=1")
            Dim sId As String = p.PageId(PAGE)
            Assert.Contains("[""popmessage"",""abc is not a number""]", Post(p, sId, "MQTTBrokerPort", "abc"))
            Assert.Contains("MQTTBrokerPort=1883", Ini(p))
            Post(p, sId, "MQTTBrokerPort", "1884")
            Assert.Contains("MQTTBrokerPort=""1884""", Ini(p))
            ' The client is dropped and the connection thread tries the new port.
            Dim sDebug As String = Path.Combine(p.AppPath, "Data", "zalreVex", "zalreVex Debug.txt")
            PluginProcess.WaitFor(Function() File.ReadAllText(sDebug).Contains("127.0.0.1:1884"), 30, "no connect to the new port")
        End Using
    End Sub

    <Fact>
    Public Sub EditTabAndPopupChangesAreSavedAndShownAfterRestart()
        Dim sTopic As String = NewTopic("level")
        Using p As PluginProcess = NewPlugin("ShowMQTTSourced=0" & vbLf & "ShowHomeseerSourced=1")
            Dim sTab As String = Open(p)
            ' A device row with A ticked and no subscribe topic.
            Post(p, sTab, "PubRef", Regex.Match(p.Post("", "add=1&name=lamp&location=h7"), "Device (\d+) added").Groups(1).Value)
            Assert.Contains("id=\""A0\"" checked", Post(p, sTab, "ShowAssociations", "x"))
            Assert.Contains("SubPayload", DivOf(Post(p, sTab, "ManSource", sTopic), "EditPage"))
            Post(p, sTab, "SubPayload", "{""v"":$$VALUE:}")
            Dim sEdit As String = "?Edit=" & Uri.EscapeDataString(sTopic)
            Dim sId As String = Open(p, sEdit)
            Post(p, sId, "SubType", "2")
            Post(p, sId, "SubRetain", "1")
            Post(p, sId, "SubQOS", "2")
            Post(p, sId, "SubExtract", "1")
            p.Stop()
            p.Start()
            sTab = Open(p)
            Assert.Contains("|h7|lamp", Post(p, sTab, "A0", "unchecked"))
            Assert.Contains("id=\""A0\""\u003e", Post(p, sTab, "ShowAssociations", "x"))
            Dim sPage As String = p.Get("MQTT%20Setup" & sEdit)
            Assert.Matches("SubPayload""[^>]*value=""\{&quot;v&quot;:\$\$VALUE:\}""", sPage)
            For Each sChecked As String In {"SubType_2", "SubRetain_1", "SubQOS_2", "SubExtract_1"}
                Assert.Matches(sChecked & """ value=""\d"" checked", sPage)
            Next
            ' A single value entry without a number only removes the name.
            sId = Open(p, sEdit)
            Post(p, sId, "SubVGP", "off,on")
            Assert.Contains("0\u0026nbsp;off\u003cbr\u003e\u003cinput", DivOf(Post(p, sId, "SubVGP", "on="), "SubVGPEntry"))
            ' A name given another name's number moves that name to a number no name holds.
            Post(p, sId, "SubVGP", "off,on")
            Assert.Contains("2\u0026nbsp;on\u003cbr\u003e", DivOf(Post(p, sId, "SubVGP", "off=1"), "SubVGPEntry"))
        End Using
    End Sub

    <Fact>
    Public Sub ExecutedPubListPublishesItsRows()
        Dim sTopic As String = NewTopic("out")
        Dim lReceived As New List(Of String)
        Dim c = PluginProcess.BrokerClient()
        AddHandler c.MqttMsgPublishReceived, Sub(s, e)
                                                 SyncLock lReceived
                                                     lReceived.Add(e.Topic & "=" & Encoding.UTF8.GetString(e.Message))
                                                 End SyncLock
                                             End Sub
        c.Subscribe({sTopic}, {CByte(0)})
        Using p As PluginProcess = NewPlugin()
            Dim sId As String = p.PageId(PAGE)
            Post(p, sId, "PublistNew", "h7list")
            Post(p, sId, "PublistSubstitution1", "on")
            Post(p, sId, "Q0", sTopic & "=$$1:")
            Assert.Contains("Q1", Post(p, sId, "Q1", sTopic & "=b=2"))
            Post(p, sId, "ExecutePublist", "Execute")
            PluginProcess.WaitFor(Function() lReceived.Count >= 2, 10, "the list was not published")
            Assert.Equal({sTopic & "=on", sTopic & "=b=2"}, lReceived.ToArray)
        End Using
        c.Disconnect()
    End Sub

    <Fact>
    Public Sub StatisticsCountOnThePollAndResetZeroesThem()
        Dim sTopic As String = NewTopic("count")
        ' Only associated topics are subscribed, so no other traffic is counted.
        Using p As PluginProcess = NewPlugin("NoDiscovery=1")
            Dim sId As String = p.PageId(PAGE)
            Post(p, sId, "ManSource", sTopic)
            PluginProcess.WaitFor(Function()
                                      Publish(sTopic, "1")
                                      Threading.Thread.Sleep(500)
                                      Return DivOf(Post(p, sId, "updatecounts", ""), "ReceiveAcceptCount") <> "0"
                                  End Function, 40, "the poll did not count the message")
            Post(p, sId, "ResetStatistics", "Reset")
            Dim sAnswer As String = Post(p, sId, "updatecounts", "")
            Assert.Equal("0", DivOf(sAnswer, "ReceiveAcceptCount"))
            Assert.Equal("0", DivOf(sAnswer, "MaxQueueDepthDiv"))
        End Using
    End Sub

    <Fact>
    Public Sub HistoryShowsStoredMessagesWhenHistoryIsKept()
        Dim sTopic As String = NewTopic("hist")
        Using p As PluginProcess = NewPlugin("DaysOfHistory=1" & vbLf & "RetainSubscribeHistory=1")
            Dim sId As String = p.PageId(PAGE)
            Assert.Contains("HistoryDates", p.Get("MQTT%20Setup"))
            Post(p, sId, "HistoryFilter1", sTopic.Split("/"c)(0))
            PluginProcess.WaitFor(Function()
                                      Publish(sTopic, "stored1")
                                      Threading.Thread.Sleep(500)
                                      Return DivOf(Post(p, sId, "ShowHistory", "x"), "HistWindowDiv").Contains("stored1")
                                  End Function, 40, "the message did not show in the history")
        End Using
    End Sub

    ''' <summary>Only the first key with the page id counts; a post without one, or with an
    ''' unknown suffix, changes nothing; a row number outside the table is logged.</summary>
    <Fact>
    Public Sub PostsAreDecodedByPageIdSuffixAndRow()
        Using p As PluginProcess = NewPlugin()
            Dim sId As String = p.PageId(PAGE)
            Assert.Equal(EMPTY_ANSWER, p.Post(PAGE, sId & "="))
            Assert.Equal(EMPTY_ANSWER, Post(p, sId, "NoSuchControl", "1"))
            Assert.Equal("", Post(p, sId, "A99999", "checked"))
            Assert.Contains("PostBack " & sId & "A99999", p.Output)
            p.Post(PAGE, sId & "DaysOfHistory=3&" & sId & "PeriodicStatusMinutes=7")
            Assert.Contains("DaysOfHistory=""3""", Ini(p))
            Assert.DoesNotContain("PeriodicStatusMinutes", Ini(p))
        End Using
    End Sub
End Class
