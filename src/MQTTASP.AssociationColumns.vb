' Builds the HTML for single cells of the MQTT association table, one row at a time. Each Column
' method wraps the markup from a matching Entry helper, or from a jQuery checkbox, in a div. The
' div's id is a letter or named prefix followed by the row index, so any cell can be found from
' its prefix and row. Checkbox names also carry MyPageId, but their ids keep only the prefix and
' index. Report text that goes into script arguments passes through ScriptArgument, and payload
' text through HtmlEncode.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Class MQTTASP
    Inherits clsPageBuilder

    ''' <summary>
    ''' The row index itself becomes the link text, and HRefEntry makes it open the edit popup for
    ''' that row.
    ''' </summary>
    Private Function SequenceColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("Z" & sIndex, ""))
        stb.Append(HRefEntry(oMQTT, sIndex))
        stb.Append(clsPageBuilder.DivEnd)

        SequenceColumn = stb.ToString
        stb = Nothing

    End Function

    ''' <summary>
    ''' Unlike the other checkboxes, the checked state and enablement come from the caller rather
    ''' than from the report, so the caller decides when a row may be marked obsolete.
    ''' </summary>
    Private Function ObsoleteColumn(ByVal sIndex As String, ByVal bState As Boolean, ByVal bEnable As Boolean) As String
        Dim stb As New StringBuilder
        Dim o As clsJQuery.jqCheckBox

        stb.Append(clsPageBuilder.DivStart("U" & sIndex, ""))

        ' The constructor's name includes MyPageId, but the id set below is only "M" plus the
        ' index, so the element's name and id differ.
        o = New clsJQuery.jqCheckBox(MyPageId & "M" & sIndex, "", "MQTT Setup", True, False)
        o.checked = bState

        o.id = "M" & sIndex
        o.enabled = bEnable
        o.toolTip = "Check to remove obsolete topic from Association table and database"

        stb.Append(o.Build)

        stb.Append(clsPageBuilder.DivEnd)

        ObsoleteColumn = stb.ToString

        stb = Nothing

        o = Nothing

    End Function

    Private Function RejectColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        Dim o As clsJQuery.jqCheckBox

        stb.Append(clsPageBuilder.DivStart("P" & sIndex, ""))

        o = New clsJQuery.jqCheckBox(MyPageId & "R" & sIndex, "", "MQTT Setup", True, False)
        ' The checked state mirrors the report's Reject flag.
        o.checked = oMQTT.Reject
        o.id = "R" & sIndex
        o.toolTip = "Check to remove topic row from page unless overridden by show rejected checkbox"

        stb.Append(o.Build)

        stb.Append(clsPageBuilder.DivEnd)

        RejectColumn = stb.ToString

        stb = Nothing

        o = Nothing
    End Function

    Private Function ExpressColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport) As String
        Dim stb As New StringBuilder

        stb.Append(clsPageBuilder.DivStart("J" & sIndex, ""))
        ' A report with an empty Source gets a non-breaking space instead of an express entry, so
        ' the cell still holds content.
        If oMQTT.Source = "" Then
            stb.Append("&nbsp;")
        Else
            stb.Append(ExpressEntry(oMQTT.Express, sIndex))
        End If
        stb.Append(clsPageBuilder.DivEnd)

        ExpressColumn = stb.ToString
        stb = Nothing


    End Function

    Private Function AcceptColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport, ByVal sToolTip As String) As String
        Dim stb As New StringBuilder

        stb.Append(clsPageBuilder.DivStart("B" & sIndex, ""))
        ' The tooltip text is passed through unchanged from the caller.
        stb.Append(AcceptEntry(oMQTT.Accept, sIndex, sToolTip))
        stb.Append(clsPageBuilder.DivEnd)

        AcceptColumn = stb.ToString
        stb = Nothing

    End Function

    Private Function RefColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim stb As New StringBuilder

        stb.Append(clsPageBuilder.DivStart("I" & sIndex, ""))
        stb.Append(RefEntry(oMQTT, sIndex))
        stb.Append(clsPageBuilder.DivEnd)

        RefColumn = stb.ToString
        stb = Nothing

    End Function

    Private Function TopicColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("K" & sIndex, ""))
        stb.Append(TopicEntry(oMQTT, sIndex))
        stb.Append(clsPageBuilder.DivEnd)

        TopicColumn = stb.ToString
        stb = Nothing

    End Function

    ''' <summary>
    ''' This uses the same "K" prefix as TopicColumn, so rendering both in one row would give two
    ''' divs the same id.
    ''' </summary>
    Private Function HSTopicColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("K" & sIndex, ""))
        stb.Append(HSTopicEntry(oMQTT, sIndex))
        stb.Append(clsPageBuilder.DivEnd)

        HSTopicColumn = stb.ToString
        stb = Nothing

    End Function

    Private Function PayloadColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("O" & sIndex, ""))
        stb.Append(PayloadEntry(oMQTT))
        stb.Append(clsPageBuilder.DivEnd)

        PayloadColumn = stb.ToString
        stb = Nothing

    End Function
    Private Function HistoryColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        ' These divs use full-word prefixes instead of single letters, with the row index still
        ' appended.
        stb.Append(clsPageBuilder.DivStart("HistoryCellDiv" & sIndex, ""))
        stb.Append(HistoryCellEntry(oMQTT, sIndex))
        stb.Append(clsPageBuilder.DivEnd)

        HistoryColumn = stb.ToString
        stb = Nothing
    End Function


    Private Function ChartColumn(ByVal sIndex As String, ByVal oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("ChartCellDiv" & sIndex, ""))
        stb.Append(ChartCellEntry(oMQTT, sIndex))
        stb.Append(clsPageBuilder.DivEnd)

        ChartColumn = stb.ToString
        stb = Nothing
    End Function

    Private Function DateColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim stb As New StringBuilder
        Dim sDate As String

        ' Invalid dates render as &nbsp; so the cell still holds content.
        If IsDate(oMQTT.LastDate) Then
            sDate = oMQTT.LastDate.ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sDate = "&nbsp;"
        End If

        stb.Clear()

        stb.Append(clsPageBuilder.DivStart("G" & sIndex, ""))

        ' DateEntry turns the formatted date into a chart link only when this row's Ref is in the
        ' chart list.
        stb.Append(DateEntry(oMQTT.Ref, sDate))

        stb.Append(clsPageBuilder.DivEnd)

        DateColumn = stb.ToString

        stb = Nothing
    End Function
    ''' <summary>
    ''' Plugin devices are keyed by their Source string, which ScriptArgument encodes. Other devices
    ''' are keyed by the integer Ref. For example, sIndex "7" with Ref 42 on a non-plugin row gives
    ''' a link whose onClick calls NonPluginPopup('MQTT Setup?Edit=42') and whose text is 7.
    ''' </summary>
    Private Function HRefEntry(oMQTTReport As MqttReport, ByVal sIndex As String) As String
        Dim sRef As String
        HRefEntry = "<a href=""#"" onClick="""
        With oMQTTReport
            If .PluginDevice Then
                sRef = .Source
                HRefEntry &= "PluginPopup('MQTT Setup?Edit=" & ScriptArgument(sRef) & "'); return false;"">"
            Else
                sRef = .Ref.ToString
                HRefEntry &= "NonPluginPopup('MQTT Setup?Edit=" & sRef & "'); return false;"">"
            End If
            HRefEntry &= sIndex & "</a>"

        End With

    End Function

    Private Function ChartCellEntry(oMQTTReport As MqttReport, ByVal sIndex As String) As String
        Dim oChart As clsJQuery.jqCheckBox

        ' A row whose Ref is -1 gets a placeholder instead of a chart checkbox.
        If oMQTTReport.Ref = -1 Then
            Return "&nbsp;"
        End If
        oChart = New clsJQuery.jqCheckBox(MyPageId & "Y" & sIndex, "", "MQTT Setup", True, False)
        oChart.checked = oMQTTReport.Chart

        oChart.id = "Y" & sIndex
        oChart.toolTip = "Check to include device in HS Device recording"
        ChartCellEntry = oChart.Build
        oChart = Nothing
    End Function

    Private Function HistoryCellEntry(oMQTTReport As MqttReport, ByVal sIndex As String) As String
        Dim oHistory As clsJQuery.jqCheckBox
        Dim bShow As Boolean
        With oMQTTReport
            ' The history checkbox appears only when Source or Topic is non-empty. When both are
            ' empty, the cell gets a non-breaking space.
            If .Source = "" AndAlso .Topic = "" Then
                bShow = False
            Else
                bShow = True
            End If
        End With

        If Not bShow Then
            Return "&nbsp;"
        End If
        oHistory = New clsJQuery.jqCheckBox(MyPageId & "H" & sIndex, "", "MQTT Setup", True, False)
        oHistory.checked = oMQTTReport.History

        oHistory.id = "H" & sIndex
        oHistory.toolTip = "Check to include topic in History recording"
        HistoryCellEntry = oHistory.Build
        oHistory = Nothing

    End Function

    Private Function DateEntry(ByVal iRef As Integer, ByVal sDate As String) As String
        ' ChartRefList may be Nothing, and then the date is returned as plain text. With iRef 42
        ' in the list, the date becomes a link calling ChartPopup('MQTT Setup?Payload=42').
        If MqttAppModule.ChartRefList IsNot Nothing AndAlso MqttAppModule.ChartRefList.Contains(iRef) Then
            Return "<a href=""#"" onClick=""ChartPopup('MQTT Setup?Payload=" & iRef.ToString & "'); return false;"">" & sDate & "</a>"
        End If
        Return sDate
    End Function

    Private Function PayloadEntry(ByVal oMQTT As MqttReport) As String
        ' The payload link is keyed by the encoded Source, while DateEntry keys its chart link by
        ' Ref. The payload text is HTML-encoded, so any markup in it shows as text.
        Return "<a href=""#"" onClick=""ChartPopup('MQTT Setup?Payload=" & ScriptArgument(oMQTT.Source) & "'); return false;"">" & HttpUtility.HtmlEncode(oMQTT.Payload) & "</a>"

    End Function

    Private Function ScriptArgument(ByVal sValue As String) As String
        ' The order matters: JavaScriptStringEncode first escapes the value for the single-quoted
        ' script string. HtmlAttributeEncode then escapes the result for the double-quoted onClick
        ' attribute, so a quote in the value cannot end either one early.
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sValue))
    End Function

End Class
