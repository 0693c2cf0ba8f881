Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Chart jobs: payload popup, saved charts and the BLE charts, as PNGs under html/zalreVex.</summary>
Public Class ChartTests
    ' Own client id: the broker drops a client when another connects with the same id.
    Private Shared ReadOnly HISTORY As String = "DaysOfHistory=1" & vbLf & "RetainSubscribeHistory=1" & vbLf &
        "MQTTCLIENTID=charttest-" & Guid.NewGuid.ToString("N") & vbLf

    <Fact>
    Public Sub PayloadPopupShowsThePngOfTheReceivedValues()
        Dim sTopic As String = "charttest/" & Guid.NewGuid.ToString("N").Substring(0, 8) & "/temp"
        Using p As New PluginProcess(HISTORY)
            WaitSubscribed(p)
            Publish(sTopic, {"20", "24", "21", "25"})
            Dim sPage As String = ""
            PluginProcess.WaitFor(Function()
                                      sPage = p.Get("MQTT%20Setup?Payload=" & Uri.EscapeDataString(sTopic))
                                      Return sPage.Contains("<img")
                                  End Function, 20, "no chart: " & sPage)
            ' The <img> names the file just saved, and the stand-in serves it.
            Dim sFile As String = Regex.Match(sPage, "<img src='zalreVex/(plot\d\.png)'>").Groups(1).Value
            AssertLineDrawn(p, sFile, New Rectangle(100, 40, 500, 310))
            Assert.True(p.Stop())
        End Using
    End Sub

    <Fact>
    Public Sub SavedChartRendersAndAChartWithoutNameTakesItsTopicsFromTheQuery()
        Dim sTopic As String = "charttest/" & Guid.NewGuid.ToString("N").Substring(0, 8) & "/hum"
        Dim sChart As String = "[CHART]" & vbLf & "hum={ChartDates:,ChartStartTime:00:00,ChartEndTime:23:59,Duration:,ChartTopic1:" & sTopic &
            ",ChartTopic2:,ChartMin1:,ChartMax1:,ChartMin2:,ChartMax2:}" & vbLf
        Using p As New PluginProcess(HISTORY & sChart)
            WaitSubscribed(p)
            Publish(sTopic, {"50", "55", "53"})
            Dim sFile As String = ""
            PluginProcess.WaitFor(Function()
                                      sFile = p.Get("MQTT%20Setup?Chart=hum")
                                      Return sFile.EndsWith(".png")
                                  End Function, 20, "no chart: " & sFile)
            AssertLineDrawn(p, sFile, New Rectangle(100, 40, 500, 310))
            ' No chart name: Y1 names the topic (the query parameters of BuildChart).
            sFile = p.Get("MQTT%20Setup?Chart=&Y1=" & Uri.EscapeDataString(sTopic))
            AssertLineDrawn(p, sFile, New Rectangle(100, 40, 500, 310))
            ' On the Chart tab a chart after an empty one draws; a chart saved for a past day
            ' reloads that day, which has no data.
            Dim sId As String = p.PageId("MQTT Setup")
            Dim Post = Function(sSuffix As String, sValue As String) p.Post("MQTT Setup", sId & sSuffix & "=" & Uri.EscapeDataString(sValue))
            Post("ChartTopic1", sTopic & "/none")
            Assert.Contains("No Data to Plot", Post("ShowChart", "x"))
            Post("ChartTopic1", sTopic)
            Assert.Matches("plot\d\.png", Post("ShowChart", "x"))
            Post("ChartDates", "2020-01-01")
            Post("ChartSaveName", "old")
            Post("ChartSave", "x")
            Assert.Contains("No Data to Plot", p.Get("MQTT%20Setup?Chart=old"))
            Assert.True(p.Stop())
        End Using
    End Sub

    ''' <summary>Two status texts of a topic that share a number, as swapping one's number gives,
    ''' are listed on that number's row under the chart.</summary>
    <Fact>
    Public Sub TextsSharingANumberShareTheirRowUnderTheChart()
        Dim sTopic As String = "charttest/" & Guid.NewGuid.ToString("N").Substring(0, 8) & "/mode"
        Using p As New PluginProcess(HISTORY)
            WaitSubscribed(p)
            Publish(sTopic, {"on", "off"})
            Dim sId As String = Regex.Match(p.Get("MQTT%20Setup?Edit=" & Uri.EscapeDataString(sTopic)), "name=""(I\d{9})").Groups(1).Value
            p.Post("MQTT Setup", sId & "SubVGP=on%3D1")
            Dim sPage As String = ""
            PluginProcess.WaitFor(Function()
                                      sPage = p.Get("MQTT%20Setup?Payload=" & Uri.EscapeDataString(sTopic))
                                      Return Not sPage.Contains("No Data")
                                  End Function, 20, "no chart")
            Assert.Matches("1&nbsp;(on, off|off, on)<", sPage)
        End Using
    End Sub

    <Fact>
    Public Sub BleChartsAreDrawnFromBeaconAndScannerMessages()
        Dim sRoot As String = "bletest" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Using p As New PluginProcess(HISTORY & "BeaconTopic=" & sRoot & vbLf)
            WaitSubscribed(p)
            Publish(sRoot & "/1/CONFIG", {"{""Location"":{""X"":0,""Y"":0}}"})
            Publish(sRoot & "/2/CONFIG", {"{""Location"":{""X"":40,""Y"":30}}"})
            For Each sXY As String In {"10,5", "18,12"}
                Dim a() As String = sXY.Split(","c)
                Publish(sRoot & "/1/a1b2c3d4e5f6", {"{""Location"":{""BeaconX"":" & a(0) & ",""BeaconY"":" & a(1) &
                    ",""BeaconDistance"":4,""BeaconFOM"":7,""Zone"":""Hall""},""RSSI"":{""RawRSSI"":-60,""FilteredRSSI"":-61}}"})
            Next
            ' The page picks scanner 1 when it is built; then its Current tab's button draws.
            Dim sId As String = p.PageId("BLE")
            Dim sCurrent As String = ""
            PluginProcess.WaitFor(Function()
                                      sCurrent = Regex.Match(p.Post("BLE", sId & "ShowBeacon=1"), "plot\d\.png").Value
                                      Return CountWhite(PngPath(p, sCurrent), New Rectangle(150, 150, 300, 300)) > 20
                                  End Function, 20, "no beacon in the Current chart " & sCurrent)
            AssertLineDrawn(p, sCurrent, New Rectangle(150, 150, 300, 300))
            ' The scanner-ID popup draws the scanners as (yellow) squares sized from the beacons.
            Dim sPopup As String = Regex.Match(p.Get("BLE?Beacon=current"), "plot\d\.png").Value
            Assert.True(CountWhite(PngPath(p, sPopup), New Rectangle(0, 0, 600, 600), True) > 200, "no scanner squares in " & sPopup)
            ' 24 hours of the beacon's history from the selected scanner.
            Dim s24 As String = p.Get("BLE?Chart=a1b2c3d4e5f6")
            AssertLineDrawn(p, Regex.Match(s24, "plot\d\.png").Value, New Rectangle(100, 100, 400, 400))
            ' A non-numeric scanner location fails the chart drawn then; the page's next chart draws again.
            For Each sPosts As String() In {({"ShowBeacon=1", "BeaconSelected=a1b2c3d4e5f6"}), ({"BeaconSelected=a1b2c3d4e5f6", "ShowBeacon=1"})}
                Publish(sRoot & "/2/CONFIG", {"{""Location"":{""X"":""abc"",""Y"":30}}"})
                Assert.DoesNotMatch("plot\d", p.Post("BLE", sId & sPosts(0)))
                Publish(sRoot & "/2/CONFIG", {"{""Location"":{""X"":40,""Y"":30}}"})
                Assert.Matches("plot\d", p.Post("BLE", sId & sPosts(1)))
            Next
            Assert.True(p.Stop())
        End Using
    End Sub

    ''' <summary>Messages sent before the plug-in subscribes are lost: wait until a probe reaches its history.</summary>
    Private Shared Sub WaitSubscribed(p As PluginProcess)
        Dim sProbe As String = "charttest/probe" & Guid.NewGuid.ToString("N")
        Dim c = PluginProcess.BrokerClient()
        PluginProcess.WaitFor(Function()
                                  c.Publish(sProbe, {49}, 0, False)
                                  Threading.Thread.Sleep(300)
                                  Return Not p.Get("MQTT%20Setup?Payload=" & sProbe).Contains("No Data to Plot")
                              End Function, 30, "the plug-in did not subscribe")
        c.Disconnect()
    End Sub

    Private Shared Sub Publish(sTopic As String, sPayloads As String())
        Dim c = PluginProcess.BrokerClient()
        For Each s As String In sPayloads
            c.Publish(sTopic, System.Text.Encoding.UTF8.GetBytes(s), 0, False)
            Threading.Thread.Sleep(1100)
        Next
        c.Disconnect()
    End Sub

    Private Shared Function PngPath(p As PluginProcess, sFile As String) As String
        Return Path.Combine(p.AppPath, "html", "zalreVex", sFile)
    End Function

    ''' <summary>The file exists, is served as a PNG and has series pixels (WhiteSmoke) inside the plot.</summary>
    Private Shared Sub AssertLineDrawn(p As PluginProcess, sFile As String, rPlot As Rectangle)
        Assert.Matches("^plot\d\.png$", sFile)
        Assert.True(File.Exists(PngPath(p, sFile)), sFile)
        Using wc As New Net.WebClient
            Dim b() As Byte = wc.DownloadData("http://127.0.0.1:" & p.WebPort & "/zalreVex/" & sFile)
            Assert.Equal({&H89, &H50, &H4E, &H47}, b.Take(4).Select(Function(x) CInt(x)).ToArray)
        End Using
        Assert.True(CountWhite(PngPath(p, sFile), rPlot) > 20, sFile & " shows no series")
    End Sub

    Private Shared Function CountWhite(sPath As String, r As Rectangle, Optional bYellow As Boolean = False) As Integer
        Using bmp As New Bitmap(sPath)
            Dim n As Integer = 0
            For x As Integer = r.Left To r.Right - 1
                For y As Integer = r.Top To r.Bottom - 1
                    Dim c As Color = bmp.GetPixel(x, y)
                    If c.R > 200 AndAlso c.G > 200 AndAlso (c.B > 200) <> bYellow Then n += 1
                Next
            Next
            Return n
        End Using
    End Function
End Class
