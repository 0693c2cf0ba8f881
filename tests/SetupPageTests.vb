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

    ''' <summary>A plug-in with a client id of its own, so runs side by side keep their broker
    ''' connection.</summary>
    Private Shared Function NewPlugin(Optional sIni As String = "") As PluginProcess
        Return New PluginProcess("MQTTCLIENTID=test-" & Guid.NewGuid.ToString("N").Substring(0, 8) & vbLf & sIni)
    End Function

    Private Shared Function Post(p As PluginProcess, sId As String, sSuffix As String, sValue As String) As String
        Return p.Post(PAGE, sId & sSuffix & "=" & Uri.EscapeDataString(sValue))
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
    ''' first segment, lists it; returns its row number (the text of the row's Edit link).</summary>
    Private Shared Function RowOf(p As PluginProcess, sId As String, sTopic As String, sPayload As String) As String
        Dim sRow As String = ""
        Post(p, sId, "SegmentFilter1", sTopic.Split("/"c)(0))
        PluginProcess.WaitFor(Function()
                                  Publish(sTopic, sPayload)
                                  Threading.Thread.Sleep(500)
                                  Dim sAnswer As String = Post(p, sId, "ShowAssociations", "x")
                                  sRow = Regex.Match(sAnswer, "Edit=" & Regex.Escape(sTopic) & "'\); return false;\\""\\u003e(\d+)").Groups(1).Value
                                  Return sRow <> ""
                              End Function, 60, "the topic did not reach the association table")
        Return sRow
    End Function

    Private Shared Function Ini(p As PluginProcess) As String
        Return File.ReadAllText(Path.Combine(p.AppPath, "Config", "zalreVex.ini"))
    End Function

    <Fact>
    Public Sub AcceptingAReceivedTopicMakesADeviceThatTakesTheNextPayload()
        Dim sTopic As String = NewTopic("temp")
        Using p As PluginProcess = NewPlugin()
            Dim sId As String = p.PageId(PAGE)
            Dim sRow As String = RowOf(p, sId, sTopic, "21.5")
            Assert.Contains("id=\""A" & sRow & "\"" checked", Post(p, sId, "A" & sRow, "checked"))
            Dim sDevice As String = "<td>temp</td><td>" & sTopic.Split("/"c)(0) & "</td><td>"
            Assert.Contains(sDevice, p.Get(""))
            Publish(sTopic, "23.25")
            PluginProcess.WaitFor(Function() p.Get("").Contains(sDevice & "23.25<"), 20, "the device did not take the payload")
        End Using
    End Sub
End Class
