Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>The pages as a browser uses them: the BLE page (job 14) and the MQTT Doc page (job 18).</summary>
Public Class WebFrontTests
    Implements IDisposable
    Private ReadOnly oClients As New List(Of uPLibrary.Networking.M2Mqtt.MqttClient)
    Private ReadOnly sRoot As String = "bleroot" & Guid.NewGuid.ToString("N").Substring(0, 8)
    Private ReadOnly sGroup As String = "blegroup" & Guid.NewGuid.ToString("N").Substring(0, 8)
    Private oVendors As Process

    Private Function BleIni(Optional sMore As String = "") As String
        Return "BeaconTopic=" & sRoot & vbLf & "BeaconGroup=" & sGroup & vbLf & sMore
    End Function

    ''' <summary>"topic payload" of each message on the topics, from the time of the call.</summary>
    Private Function Listen(sTopic As String) As ConcurrentQueue(Of String)
        Dim q As New ConcurrentQueue(Of String)
        Dim c = PluginProcess.BrokerClient()
        oClients.Add(c)
        AddHandler c.MqttMsgPublishReceived, Sub(s, e) q.Enqueue(e.Topic & " " & Encoding.UTF8.GetString(e.Message))
        c.Subscribe({sTopic}, {1})
        Threading.Thread.Sleep(500)
        Return q
    End Function

    Private Shared Sub Publish(sTopic As String, sPayload As String)
        Dim c = PluginProcess.BrokerClient()
        c.Publish(sTopic, Encoding.UTF8.GetBytes(sPayload), 1, False)
        Threading.Thread.Sleep(300)
        c.Disconnect()
    End Sub

    ''' <summary>A beacon report as the scanners send it (gaps.md section 7).</summary>
    Private Sub Report(sName As String, sAddress As String, sZone As String)
        Publish(sRoot & "/1/" & sName, "{""Location"":{""BeaconX"":30,""BeaconY"":40,""BeaconDistance"":12,""BeaconFOM"":80,""Zone"":""" & sZone & """}," &
                """Status"":{""Address"":""" & sAddress & """},""Characteristics"":{""TxPower_1"":-59,""TxPower_10"":-75,""Blacklist"":0}," &
                """RSSI"":{""RawRSSI"":-70,""FilteredRSSI"":-68}}")
    End Sub

    ''' <summary>Repeats the publishing until the BLE page shows the text: the plug-in subscribes a
    ''' moment after it has started.</summary>
    Private Shared Sub PublishUntilShown(p As PluginProcess, aPublish As Action, sText As String)
        PluginProcess.WaitFor(Function()
                                  aPublish()
                                  Return p.Get("BLE").Contains(sText)
                              End Function, 20, sText & " not on the BLE page")
    End Sub

    <Fact>
    Public Sub BleSettingPostedThroughThePageIsSavedAndPublishedToTheGroup()
        Using p As New PluginProcess(BleIni())
            Dim q = Listen(sGroup & "/cmnd/#")
            p.Post("BLE", p.PageId("BLE") & "BeaconZone=7")
            PluginProcess.WaitFor(Function() q.Contains(sGroup & "/cmnd/BeaconZone 7"), 10, "BeaconZone not published")
            Assert.Contains("BeaconZone=""7""", File.ReadAllText(Path.Combine(p.AppPath, "Config", "zalreVex.ini")))
            Assert.True(p.Stop())
        End Using
    End Sub

    <Fact>
    Public Sub BeaconReportFillsTheTablesAndAZoneChangeRedrawsTheChartOnThePoll()
        Dim iVendors As Integer = PluginProcess.FreePort()
        oVendors = PluginProcess.StartMacVendors(iVendors)
        Using p As New PluginProcess(BleIni("BeaconAutoUpdate=1" & vbLf & "BeaconTableVerbosity=1" & vbLf & "BeaconVendorURL=http://127.0.0.1:" & iVendors & "/"))
            ' The scanner's location in the scanner table, then the beacon in the beacon table.
            PublishUntilShown(p, Sub() Publish(sRoot & "/1/CONFIG", "{""Location"":{""X"":10,""Y"":20}}"), "value=""10,20""")
            PublishUntilShown(p, Sub() Report("Kitchen", "12:34:56:78:9A:BC", "Hall"), "12:34:56:78:9A:BC")
            ' A new address's vendor is looked up: a registered OUI gives its organization, any other "Unknown".
            PublishUntilShown(p, Sub() Report("Garden", "B8:27:EB:12:34:56", "Hall"), "Raspberry Pi Foun")
            Assert.Contains("Unknown", p.Get("BLE"))
            Dim sIni As String = File.ReadAllText(Path.Combine(p.AppPath, "Config", "zalreVex.ini"))
            Assert.Contains("B8:27:EB:12:34:56=0,Raspberry Pi Foundation,", sIni)
            Assert.Contains("12:34:56:78:9A:BC=0,Unknown,", sIni)
            Assert.Contains("Kitchen", p.Get("BLE"))
            Dim sId As String = p.PageId("BLE")
            Report("Kitchen", "12:34:56:78:9A:BC", "Hall")
            Report("Kitchen", "12:34:56:78:9A:BC", "Den")
            PluginProcess.WaitFor(Function() p.Post("BLE", sId & "updatecounts=").Contains("BeaconWindowDiv"), 10, "zone change did not redraw the chart")
            ' A scanner location is published only when both parts are numbers; bad ones are ignored.
            Dim q = Listen(sRoot & "/1/cmnd/#")
            For Each sXY As String In {"abc,5", "5,abc", "3,4"}
                p.Post("BLE", sId & "F81=" & sXY)
            Next
            PluginProcess.WaitFor(Function() q.Contains(sRoot & "/1/cmnd/ScannerLocation 1,3,4"), 10, "scanner location not published")
            Assert.Single(q)
            Assert.DoesNotContain("PostBack", p.Output)
            Assert.True(p.Stop())
        End Using
    End Sub

    ''' <summary>Names shorter than the address shape: kept over a restart and republished by the
    ''' "Publish all" button without ending the plug-in.</summary>
    <Fact>
    Public Sub ShortBeaconNamesStayAfterRestartAndArePublishedByPublishAll()
        Using p As New PluginProcess(BleIni())
            PublishUntilShown(p, Sub() Report("T1", "AA:BB:CC:DD:EE:01", "Hall"), "AA:BB:CC:DD:EE:01")
            Assert.True(p.Stop())
            p.Start()
            Assert.Contains("AA:BB:CC:DD:EE:01", p.Get("BLE"))
            Dim q = Listen(sGroup & "/cmnd/#")
            Dim sId As String = p.PageId("BLE")
            p.Post("BLE", sId & "ScannerConfigButton=Publish")
            PluginProcess.WaitFor(Function() q.Contains(sGroup & "/cmnd/BeaconName AA:BB:CC:DD:EE:01,T1"), 15, "beacon name not published")
            ' The dropout and the master scanner set on the page are read again at start.
            p.Post("BLE", sId & "BeaconDropout=3")
            p.Post("BLE", sId & "ScannerMasterRadio=0")
            Assert.True(p.Stop())
            p.Start()
            Dim sPage As String = p.Get("BLE")
            Assert.Matches("BeaconDropout""[^>]*value=""3""", sPage)
            Assert.Contains("value=""0"" checked", sPage)
            Assert.True(p.Stop())
        End Using
    End Sub

    ''' <summary>"Publish all" goes on over the rows it started with while another scanner is picked.</summary>
    <Fact>
    Public Sub PublishAllFinishesWhenTheBeaconTableShrinksMeanwhile()
        Using p As New PluginProcess(BleIni())
            PublishUntilShown(p, Sub() Report("T1", "AA:BB:CC:DD:EE:01", "Hall"), "AA:BB:CC:DD:EE:01")
            PublishUntilShown(p, Sub() Report("T2", "AA:BB:CC:DD:EE:02", "Hall"), "AA:BB:CC:DD:EE:02")
            Dim q = Listen(sGroup & "/cmnd/#")
            Dim sId As String = p.PageId("BLE")
            p.Post("BLE", sId & "ScannerConfigButton=Publish")
            PluginProcess.WaitFor(Function() q.Any(Function(s) s.Contains("/cmnd/BeaconName ")), 10, "no beacon name published")
            p.Post("BLE", sId & "ScannerMasterRadio=0")
            PluginProcess.WaitFor(Function() p.Post("BLE", sId & "updatecounts=").Contains("ScannerConfigDiv"), 15, "publish all did not finish")
            Assert.Equal(2, q.Where(Function(s) s.Contains("/cmnd/BeaconName ")).Count)
            Assert.True(p.Stop())
        End Using
    End Sub

    ''' <summary>The doc page is the setup page with the help form; its first poll answers with the
    ''' script that submits the form, and the form's PDF is served.</summary>
    <Fact>
    Public Sub MqttDocPageComesUpAndTheNextPollOpensTheHelp()
        Using p As New PluginProcess
            Dim sDoc As String = p.Get("MQTT%20Doc")
            Assert.Contains("<form id='help' target = '_blank' action='zalreVex/zalreVex.pdf'>", sDoc)
            Assert.Contains("General", sDoc)
            Dim sId As String = Text.RegularExpressions.Regex.Match(sDoc, "name=""(I\d{9})").Groups(1).Value
            Dim sAnswer As String = p.Post("MQTT Setup", sId & "updatecounts=")
            Assert.Contains("[""executefunction"",""document.getElementById('help').submit();""]", sAnswer)
            Assert.StartsWith("%PDF", p.Get("zalreVex/zalreVex.pdf"))
            Assert.True(p.Stop())
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If oVendors IsNot Nothing Then oVendors.Kill()
        For Each c In oClients
            If c.IsConnected Then c.Disconnect()
        Next
    End Sub
End Class
