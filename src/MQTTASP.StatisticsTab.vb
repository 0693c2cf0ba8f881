' Renders the statistics section of the MQTT setup page as HTML and appends it to a StringBuilder
' supplied by the caller. AddStatistics only reads shared global counters, last-message fields and
' queue figures, and never changes them. The counters come in two sets, totals since powerup and
' totals for today, and both are shown. Each row is a pair of FormatCell calls, a label and a
' value, and rows are separated by "</tr><tr>". Each value sits in a div with its own id, so every
' figure has a stable element id on the page.
Imports Scheduler
Imports System.Net.Sockets
Imports System.Text
Imports System.Collections.Generic
Imports System.Web.UI.DataVisualization
Imports System.Web
Imports uPLibrary.Networking.M2Mqtt.Messages
Imports System.Net.Mail
Imports HomeSeerAPI

Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Builds a two-column table inside the single cell of an outer table. The caller owns fsg and
    ''' must place this fragment where a block element is allowed.
    ''' </summary>
    Private Sub AddStatistics(ByVal fsg As StringBuilder)
        ' Sentinel meaning no message has been received yet. gLastReceiveTime is compared against
        ' it for exact equality further down, so both must use this same value.
        Dim NoLastReceivedTime As DateTime = New DateTime(2000, 1, 1)
        ' The outer table is fixed at 1000 pixels and holds one cell. The inner table then fills
        ' that cell at 100% width.
        fsg.Append("<p><table  width='1000'  align='left' frame='void'><tr>")


        ' Opens the inner table. The header cell spans both columns because its colspan argument
        ' is "2".
        fsg.Append("<td><Table align='center' frame='void' width='100%'><tr>")
        fsg.Append(FormatCell("zalreVex Statistics", "tableheader", "2", "Center"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("MQTT Broker Online Stats", "tablecell", "1", "Left"))
        ' ConnectTime() supplies the broker connection text and is inserted without HTML encoding.
        fsg.Append(FormatCell("<b><div id='Online'>" & ConnectTime() & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        ' A pair of blank cells forms a spacer row between groups. The same pattern separates each
        ' later group.
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))


        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("<b>Totals Since Powerup</b>", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("MQTT Messages Published by zalreVex", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='PublishCount'>" & gPublishCount.ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("MQTT Received & Accepted by zalreVex", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='ReceiveAcceptCount'>" & gReceiveAcceptedCount.ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("MQTT Received & not Accepted by zalreVex", "tablecell", "1", "Left"))
        ' The rejected count is derived rather than stored. For example, 120 received and 100
        ' accepted gives 20.
        fsg.Append(FormatCell("<b><div id='ReceiveCount'>" & (gReceiveMessageCount - gReceiveAcceptedCount).ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("<b>Totals for Today</b>", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("MQTT Messages Published by zalreVex", "tablecell", "1", "Left"))
        ' The today counters follow the same derivation as the powerup totals, using the separate
        ' today globals.
        fsg.Append(FormatCell("<b><div id='PublishCountToday'>" & gPublishCountToday.ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("MQTT Received & Accepted by zalreVex", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='ReceiveAcceptCountToday'>" & gReceiveAcceptedCountToday.ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("MQTT Received & not Accepted by zalreVex", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='ReceiveCountToday'>" & (gReceiveMessageCountToday - gReceiveAcceptedCountToday).ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("<b>Last Published and Received</b>", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))


        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Last Published Topic", "tablecell", "1", "Left"))
        ' Topics and payloads come from message traffic and are HTML-encoded before insertion. A
        ' payload containing "<" is therefore shown as text instead of being parsed as markup.
        fsg.Append(FormatCell("<b><div id='LastPublishTopic'>" & HttpUtility.HtmlEncode(gLastPublishTopic) & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Last Published Payload", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='LastPublishPayload'>" & HttpUtility.HtmlEncode(gLastPublishPayload) & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Last Received Topic", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='LastReceivedTopic'>" & HttpUtility.HtmlEncode(gLastReceiveTopic) & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Last Received Payload", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='LastReceivedPayload'>" & HttpUtility.HtmlEncode(gLastReceivePayload) & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Last Received Topic Accepted", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='LastReceiveAcceptedTopic'>" & HttpUtility.HtmlEncode(gLastReceiveAcceptedTopic) & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Last Received Payload Accepted", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='LastReceiveAcceptedPayload'>" & HttpUtility.HtmlEncode(gLastReceiveAcceptedPayload) & "</div><b>", "tablecell", "1", "Left"))


        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Last Received Timestamp", "tablecell", "1", "Left"))
        Dim sLastReceiveTime As String
        ' If no message has arrived, the cell shows a non-breaking space rather than the sentinel
        ' date.
        If gLastReceiveTime = NoLastReceivedTime Then
            sLastReceiveTime = "&nbsp;"
        Else
            ' The timestamp uses a sortable 24-hour format with no time zone marker.
            sLastReceiveTime = gLastReceiveTime.ToString("yyyy-MM-dd HH:mm:ss")
        End If
        fsg.Append(FormatCell("<b><div id='LastReceiveTime'>" & sLastReceiveTime & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("&nbsp;", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("<b>Message Receive Queue</b>", "tablecell", "1", "Left"))

        ' The button id is prefixed with MyPageId, so it is unique to this page. Its caption and
        ' tooltip describe resetting the receive counters.
        Dim button As New clsJQuery.jqButton(MyPageId & "ResetStatistics", "Reset Receive Counters", "MQTT Setup", False)
        button.toolTip = "Use button to reinitialize receive statistics to facilitate specific time measurements"
        fsg.Append(FormatCell(button.Build(), "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Current Queue Depth", "tablecell", "1", "Left"))
        ' The current and maximum queue depths are read at render time. They can already be stale
        ' when the page is shown.
        fsg.Append(FormatCell("<b><div id='QueueDepthDiv'>" & gReceiveQueueSize.ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Max Queue Depth", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='MaxQueueDepthDiv'>" & gMaxReceiveQueueSize.ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Average Receive Processing Milliseconds", "tablecell", "1", "Left"))
        ' These are averages computed elsewhere and printed with their default ToString
        ' formatting, without rounding.
        fsg.Append(FormatCell("<b><div id='AverageReceiveTime'>" & gAverageReceiveMilliseconds.ToString & "</div><b>", "tablecell", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Average Receive Milliseconds", "tablecell", "1", "Left"))
        fsg.Append(FormatCell("<b><div id='AverageReceiveInterval'>" & gAverageReceiveInterval.ToString & "</div><b>", "tablecell", "1", "Left"))


        fsg.Append("</tr></table>")

        fsg.Append("</td>")

        fsg.Append("</tr></table>")

    End Sub

End Class
