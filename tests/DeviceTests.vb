Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' HomeSeer devices and the broker through the running plug-in: accepted topics set their devices
''' (the conversion rules), device control and changes publish, express topics, statistics devices
''' and periodic status.
''' </summary>
Public Class DeviceTests
    Private Const PAGE As String = "MQTT Setup"

    Private Shared Function Post(p As PluginProcess, sId As String, sSuffix As String, sValue As String) As String
        Return p.Post(PAGE, sId & sSuffix & "=" & Uri.EscapeDataString(sValue))
    End Function

    ''' <summary>Value and string of the device made for "prefix/leaf", from the home page.</summary>
    Private Shared Function Device(p As PluginProcess, sTopic As String) As String()
        Dim a() As String = sTopic.Split("/"c)
        Dim m As Match = Regex.Match(p.Get(""), "<td>" & Regex.Escape(a(1)) & "</td><td>" & Regex.Escape(a(0)) & "</td><td>([^<]*)</td><td>([^<]*)</td>")
        Return {m.Groups(1).Value, m.Groups(2).Value}
    End Function

    Private Shared Sub WaitValue(p As PluginProcess, sTopic As String, sValue As String, Optional iIndex As Integer = 0)
        PluginProcess.WaitFor(Function() Device(p, sTopic)(iIndex) = sValue, 20, sTopic & " did not become " & sValue)
    End Sub

    ''' <summary>A plug-in whose broker subscription is up, with its page id; a topic is accepted by
    ''' posting it to the Edit/Add tab's Sub box, and the posts after it edit that topic.</summary>
    Private Shared Function Ready(sPrefix As String, ByRef sId As String, Optional sIni As String = "") As PluginProcess
        Dim p As PluginProcess = BrokerTests.NewPlugin(sPrefix, sIni)
        BrokerTests.PublishUntil(p, sPrefix & "/probe", "1", sPrefix & "/probe")
        sId = p.PageId(PAGE)
        Return p
    End Function

    ''' <summary>Text sets the string; a button or list maps the payload to its pair's value; a
    ''' colour RRGGBB becomes R&lt;&lt;16 + G&lt;&lt;8 + B.</summary>
    <Fact>
    Public Sub TextListAndColourPayloadsAreConvertedByTheStatusType()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId)
            Post(p, sId, "ManSource", sPrefix & "/txt")
            Post(p, sId, "SubType", "3")
            Post(p, sId, "ManSource", sPrefix & "/sw")
            Post(p, sId, "SubVGP", "OFF,ON")
            Post(p, sId, "ManSource", sPrefix & "/col")
            Post(p, sId, "SubType", "5")
            BrokerTests.Publish(sPrefix & "/txt", "hello")
            BrokerTests.Publish(sPrefix & "/sw", "ON")
            BrokerTests.Publish(sPrefix & "/col", "FF8000")
            WaitValue(p, sPrefix & "/txt", "hello", 1)
            WaitValue(p, sPrefix & "/sw", "1")
            WaitValue(p, sPrefix & "/col", "16744448")
        End Using
    End Sub

    ''' <summary>Extract mode takes the n-th match; replace mode replaces every match.</summary>
    <Fact>
    Public Sub RegexExtractsOrReplacesBeforeTheValueIsSet()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId)
            Post(p, sId, "ManSource", sPrefix & "/ex")
            Post(p, sId, "SubPattern", "\d+\.?\d*")
            Post(p, sId, "SubReplace", "2")
            Post(p, sId, "SubExtract", "1")
            Post(p, sId, "ManSource", sPrefix & "/re")
            Post(p, sId, "SubType", "3")
            Post(p, sId, "SubPattern", "o")
            Post(p, sId, "SubReplace", "0")
            BrokerTests.Publish(sPrefix & "/ex", "a1 b22.5 c3")
            BrokerTests.Publish(sPrefix & "/re", "foo boo")
            WaitValue(p, sPrefix & "/ex", "22.5")
            WaitValue(p, sPrefix & "/re", "f00 b00", 1)
        End Using
    End Sub

    ''' <summary>An expression computes the value with operators and math functions.</summary>
    <Fact>
    Public Sub ExpressionComputesTheValueFromThePayload()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId)
            Post(p, sId, "ManSource", sPrefix & "/f")
            Post(p, sId, "Expression", "Round($$PAYLOAD: * 1.8 + 32, 1)")
            BrokerTests.Publish(sPrefix & "/f", "20.13")
            WaitValue(p, sPrefix & "/f", "68.2")
        End Using
    End Sub

    ''' <summary>An expression that does not parse is logged and the device value set to 0.</summary>
    <Fact>
    Public Sub BadExpressionIsLoggedAndSetsZero()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId)
            Post(p, sId, "ManSource", sPrefix & "/f")
            BrokerTests.Publish(sPrefix & "/f", "20")
            WaitValue(p, sPrefix & "/f", "20")
            Post(p, sId, "Expression", "$$PAYLOAD: * * 2")
            BrokerTests.Publish(sPrefix & "/f", "21")
            WaitValue(p, sPrefix & "/f", "0")
            Assert.Contains("ApplyExression 21 * * 2 SyntaxError", BrokerTests.DebugLog(p))
        End Using
    End Sub

    ''' <summary>The rate device gets the change per second times 3600 for "per hour"; the
    ''' accumulator without reset adds each reading.</summary>
    <Fact>
    Public Sub RateAndAccumulatorDevicesFollowTheReadings()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId)
            Post(p, sId, "ManSource", sPrefix & "/m")
            Post(p, sId, "RateDevice", "checked")
            Post(p, sId, "RateSensitivity", "1")
            Post(p, sId, "RateInt", "2")
            Post(p, sId, "AccumDevice", "checked")
            Post(p, sId, "AccumReset", "0")
            BrokerTests.Publish(sPrefix & "/m", "100")
            WaitValue(p, sPrefix & "/m", "100")
            Dim dFirst As Date = LastChange(p, sPrefix & "/m")
            Threading.Thread.Sleep(2000)
            BrokerTests.Publish(sPrefix & "/m", "106")
            WaitValue(p, sPrefix & "/m", "106")
            ' The plug-in counts whole seconds between its own clock readings, one fewer than the shown times may differ by.
            Dim iSeconds As Integer = CInt((LastChange(p, sPrefix & "/m") - dFirst).TotalSeconds)
            Dim aRates() As String = {(6 / iSeconds * 3600).ToString(Globalization.CultureInfo.InvariantCulture), (6 / (iSeconds - 1) * 3600).ToString(Globalization.CultureInfo.InvariantCulture)}
            PluginProcess.WaitFor(Function() Array.IndexOf(aRates, Device(p, sPrefix & "/m Rate")(0)) >= 0, 20, "the rate did not become " & aRates(0))
            WaitValue(p, sPrefix & "/m Accum", "206")
        End Using
    End Sub

    Private Shared Function LastChange(p As PluginProcess, sTopic As String) As Date
        Dim a() As String = sTopic.Split("/"c)
        Return CDate(Regex.Match(p.Get(""), "<td>" & a(1) & "</td><td>" & a(0) & "</td><td>[^<]*</td><td>[^<]*</td><td>([^<]*)</td>").Groups(1).Value)
    End Function

    ''' <summary>With sensitivity s the value becomes old × (1 − s) + new × s.</summary>
    <Fact>
    Public Sub LowPassFilterSmoothsTheValue()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId)
            Post(p, sId, "ManSource", sPrefix & "/lp")
            BrokerTests.Publish(sPrefix & "/lp", "20")
            WaitValue(p, sPrefix & "/lp", "20")
            Post(p, sId, "FilterSensitivity", "0.25")
            BrokerTests.Publish(sPrefix & "/lp", "40")
            WaitValue(p, sPrefix & "/lp", "25")
        End Using
    End Sub

    ''' <summary>With ExpressMode on an accepted topic takes the express path (not the full message
    ''' processing, which logs "Update Accepted") and its device ends the same.</summary>
    <Fact>
    Public Sub ExpressTopicsSetTheirDevicesOnTheFastPath()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId, "ExpressMode=1" & vbLf & "DebugLog=1")
            Post(p, sId, "ManSource", sPrefix & "/x")
            Post(p, sId, "Expression", "$$PAYLOAD: * 2")
            Post(p, sId, "ManSource", sPrefix & "/j:t")
            Post(p, sId, "ManSource", sPrefix & "/j:b:01:v")
            BrokerTests.Publish(sPrefix & "/x", "7")
            BrokerTests.Publish(sPrefix & "/j", "{""t"":4.5,""a"":[{""v"":1}],""b"":[{""v"":3},{""v"":4}]}")
            WaitValue(p, sPrefix & "/x", "14")
            WaitValue(p, sPrefix & "/j:t", "4.5")
            WaitValue(p, sPrefix & "/j:b:01:v", "3")
            Assert.DoesNotContain("Update Accepted", BrokerTests.DebugLog(p))
        End Using
    End Sub
    ''' <summary>Refs of the devices with this name and location, from the home page.</summary>
    Private Shared Function Refs(p As PluginProcess, sName As String, sLocation As String) As List(Of String)
        Return Regex.Matches(p.Get(""), "<td>(\d+)</td><td>" & Regex.Escape(sName) & "</td><td>" & sLocation & "</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
    End Function

    ''' <summary>Controlling a plug-in device publishes its command topic with the payload template;
    ''' a text device's control sends the typed text.</summary>
    <Fact>
    Public Sub ControlOfAPluginDevicePublishesItsCommand()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId)
            Post(p, sId, "ManSource", sPrefix & "/num")
            Post(p, sId, "SubTopic", sPrefix & "/cmd")
            Post(p, sId, "SubPayload", "{""set"":$$VALUE:}")
            Post(p, sId, "ManSource", sPrefix & "/txt")
            Post(p, sId, "SubTopic", sPrefix & "/cmd")
            Post(p, sId, "SubType", "3")
            Dim q = EventTests.Listen(sPrefix & "/cmd")
            p.Post("", "control=0&value=55&ref=" & Refs(p, "num", sPrefix)(0))
            PluginProcess.WaitFor(Function() q.Contains("{""set"":55}"), 10, "the command was not published")
            p.Post("", "control=0&string=hello&ref=" & Refs(p, "txt", sPrefix)(0))
            PluginProcess.WaitFor(Function() q.Contains("hello"), 10, "the text command was not published")
        End Using
    End Sub

    ''' <summary>An associated HomeSeer device publishes value, string and log changes under STAT/ with
    ''' its topic and payload templates (a token's _UNDERSCORE suffix holds for that token alone);
    ''' after a restart all three are registered again. The log
    ''' change comes from controlling a device logged under the same location and name.</summary>
    <Fact>
    Public Sub AssociatedDeviceChangesArePublishedAlsoAfterARestart()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId, "STAT=1")
            Dim sRef As String = Regex.Match(p.Post("", "add=1&name=lamp&location=" & sPrefix), "Device (\d+) added").Groups(1).Value
            Post(p, sId, "ManSource", sPrefix & "/lamp")
            Post(p, sId, "SubTopic", sPrefix & "/cmd")
            Post(p, sId, "PubRef", sRef)
            Post(p, sId, "PubTopic", sPrefix & "/$$NAME:/state")
            Post(p, sId, "PubTemplate", "$$VALUE_UNDERSCORE:;$$STRING:")
            Post(p, sId, "PubStringChange", "checked")
            Post(p, sId, "PubLogChange", "checked")
            Dim q = EventTests.Listen("STAT/" & sPrefix & "/lamp/state")
            Threading.Thread.Sleep(11000) ' the connection thread registers the value callback
            p.Post("", "setvalue=1&value=42&ref=" & sRef)
            PluginProcess.WaitFor(Function() q.Contains("42;"), 10, "the value change was not published")
            p.Post("", "setstring=1&string=bright%20day&ref=" & sRef)
            PluginProcess.WaitFor(Function() q.Contains("42;bright day"), 10, "the string change was not published")
            Assert.True(p.Stop())
            p.Start()
            Dim sOther As String = Refs(p, "lamp", sPrefix)(1)
            PluginProcess.WaitFor(Function()
                                      p.Post("", "control=0&value=7&ref=" & sOther)
                                      Threading.Thread.Sleep(300)
                                      Return q.Count > 2
                                  End Function, 30, "the log change was not published after the restart")
            p.Post("", "setvalue=1&value=43&ref=" & sRef)
            PluginProcess.WaitFor(Function() q.Contains("43;bright day"), 10, "the value change was not published after the restart")
        End Using
    End Sub

    ''' <summary>Statistics devices are made and count accepted messages; the parent's Suspend stops
    ''' the updates and Resume starts them.</summary>
    <Fact>
    Public Sub StatisticsDevicesUpdateUntilTheParentSuspendsThem()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId, "CreateStatusDevices=1")
            Post(p, sId, "ManSource", sPrefix & "/s")
            Dim sParent As String = Refs(p, "MQTT Statistics", "MQTT")(0)
            For Each sStep As String() In {({"1", "a", "a"}), ({"0", "b", "a"}), ({"1", "c", "c"})}
                p.Post("", "control=" & sStep(0) & "&ref=" & sParent)
                BrokerTests.Publish(sPrefix & "/s", sStep(1))
                Threading.Thread.Sleep(1500)
                Assert.Equal(sStep(2), Device(p, "MQTT/Last Received Accepted Payload")(1))
            Next
        End Using
    End Sub

    ''' <summary>PeriodicStatusMinutes republishes each accepted send entry under INFO/.</summary>
    <Fact>
    Public Sub PeriodicStatusRepublishesAcceptedSendEntries()
        Dim sPrefix As String = BrokerTests.NewPrefix(), sId As String = Nothing
        Using p As PluginProcess = Ready(sPrefix, sId, "PeriodicStatusMinutes=0.02" & vbLf & "INFO=1")
            Dim sRef As String = Regex.Match(p.Post("", "add=1&name=pump&location=" & sPrefix), "Device (\d+) added").Groups(1).Value
            p.Post("", "setvalue=1&value=5&ref=" & sRef)
            Post(p, sId, "PubRef", sRef)
            Post(p, sId, "PubTopic", sPrefix & "/pump")
            Dim q = EventTests.Listen("INFO/" & sPrefix & "/pump")
            PluginProcess.WaitFor(Function() q.Count >= 2, 10, "the status was not republished")
            Assert.Equal("5", q.First)
        End Using
    End Sub
End Class
