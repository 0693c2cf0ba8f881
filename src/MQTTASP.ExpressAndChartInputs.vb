' Keeps an express map in step with the received-topic list, saves publication lists, creates
' supporting devices, and builds the chart inputs and the chart data query for an MQTT settings
' page. Express mode links a topic prefix (the text before the first colon) to a ref and
' plugin-device pair in ExpressDictionary. CheckExpressDuplicate, UpdateExpress and ManageExpress
' keep that map consistent with MQTTReceiveDictionary. The chart builders read shared chart
' settings, which LoadSelectedChart refills from a saved INI entry. Most generated HTML is queued
' in divToUpdate or pageCommands rather than returned to the page.
Option Strict Off
Imports System.Text
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports System.Web
Imports uPLibrary.Networking.M2Mqtt
Imports Scheduler.clsJQuery
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI
Imports HomeSeerAPI

Partial Class MQTTASP

    Inherits clsPageBuilder    'the base class, must include

    ''' <summary>
    ''' Returns the key of another accepted, express entry that shares sSource's prefix, or "" if
    ''' there is none. For "kitchen:temp", InStr gives 8 and the prefix is "kitchen". An entry
    ''' "kitchen:hum" with a different Ref is then returned. A source with no colon is never checked
    ''' and gets "".
    ''' </summary>
    Private Function CheckExpressDuplicate(ByVal sSource As String, ByVal oMQTT As MqttReport) As String
        CheckExpressDuplicate = ""
        ' With gExpressJSON set, no duplicate is ever reported, because UpdateExpress can
        ' re-express a remaining topic that shares the prefix.
        If gExpressJSON Then Return ""
        Dim sKey As String, i As Integer
        i = InStr(sSource, ":")
        If i > 0 Then
            ' InStr is 1-based, so subtracting 1 turns the colon position into the prefix length
            ' used by the Substring calls below.
            i -= 1
            sKey = sSource.Substring(0, i)
            For Each de As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary
                ' Only a key whose own prefix is sKey matches: "sensor10:x" is no duplicate of "sensor1:x".
                If de.Key.Length >= i AndAlso de.Key.Substring(0, i) = sKey AndAlso (de.Key.Length = i OrElse de.Key(i) = ":"c) Then
                    ' Skips the entry for the same device. Only entries that are both accepted and
                    ' express count, and the first one met in enumeration order is returned.
                    If de.Value.Ref <> oMQTT.Ref AndAlso de.Value.Accept AndAlso de.Value.Express Then
                        Return de.Key
                    End If
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Moves the express registration from the prefix of sOldTopic to the prefix of sNewTopic. The
    ''' old prefix is always released first. The new one is claimed only if it is still free, so an
    ''' existing owner keeps it.
    ''' </summary>
    Private Sub UpdateExpress(ByVal sOldTopic As String, ByVal sNewTopic As String, ByVal oMQTT As MqttReport)
        Dim i As Integer, sKey As String, j As Integer, sSource As String
        If sOldTopic <> "" Then
            sKey = sOldTopic
            i = InStr(sKey, ":")
            If i > 0 Then sKey = sKey.Substring(0, i - 1)
            ' j is the prefix length, used below to compare each source's leading characters with
            ' sKey.
            j = sKey.Length
            If ExpressDictionary.ContainsKey(sKey) Then
                ExpressDictionary.Remove(sKey)
            End If
            ' In JSON mode, the first remaining accepted express source with the same prefix takes
            ' over the key just removed.
            If gExpressJSON Then   're-express remaining dupplicated topics
                Try
                    For Each mq As MqttReport In MQTTReceiveDictionary.Values
                        sSource = mq.Source
                        ' The source's own prefix must be sKey, so "sensor10" does not take over "sensor1".
                        If sSource.Length >= j AndAlso sSource.Substring(0, j) = sKey AndAlso (sSource.Length = j OrElse sSource(j) = ":"c) AndAlso mq.Express AndAlso mq.Accept Then
                            ExpressDictionary.Add(sKey, {mq.Ref, mq.PluginDevice})
                            ' Leaving after the first match keeps a single Add per prefix, since a
                            ' second Add with the same key would throw.
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ' Errors while re-expressing are logged only when debug logging is on;
                    ' otherwise they are dropped and the method carries on with the new topic.
                    If gDebugLog Then hsCommon.hsWritelogEx("zalreVex Debug", "UpdateExpress", ex.Message)
                End Try
            End If
        End If
        ' The new prefix is registered only when oMQTT is in express mode and a new topic was
        ' given.
        If oMQTT.Express AndAlso sNewTopic <> "" Then
            sKey = sNewTopic
            i = InStr(sKey, ":")
            If i > 0 Then sKey = sKey.Substring(0, i - 1)
            If Not ExpressDictionary.ContainsKey(sKey) Then
                ExpressDictionary.Add(sKey, {oMQTT.Ref, oMQTT.PluginDevice})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks the topic as accepted and redraws its express cell in the receive table if the topic
    ''' has a row there. When express mode is the default and a device ref exists, it also claims
    ''' the topic's prefix.
    ''' </summary>
    Private Sub ManageExpress(ByVal oMQTT As MqttReport)
        Dim sSource As String, i As Integer, sKey As String, sRow As String
        sSource = oMQTT.Source

        Dim ref As Integer = oMQTT.Ref

        oMQTT.Accept = True
        If ReceiveRowDictionary.ContainsKey(sSource) Then
            sRow = ReceiveRowDictionary(sSource)
            ' The cell id is "J" followed by the row key, so row "12" refreshes div "J12".
            divToUpdate.Add("J" & sRow, ExpressEntry(oMQTT.Express, sRow))
        End If
        ' A ref of -1 is never registered, so topics without a device do not take a prefix.
        If gExpressModeDefault AndAlso ref <> -1 Then
            sKey = sSource
            i = InStr(sSource, ":")
            If i > 0 Then sKey = sSource.Substring(0, i - 1)

            ' The first topic to claim a prefix keeps it, and later topics with the same prefix
            ' are not added.
            If Not ExpressDictionary.ContainsKey(sKey) Then
                ExpressDictionary.Add(sKey, {ref, oMQTT.PluginDevice})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the selected publication list to gDataPath plus the list name plus ".pub". The file
    ''' begins with four substitution lines, "$$1:=" through "$$4:=", taken from
    ''' arrPublistSubstitution(0) to (3), followed by the non-empty list entries.
    ''' </summary>
    Private Sub SavePublist()
        Dim sPublistFile As String = gDataPath & gPublistSelect & ".pub"
        ' UTF8Encoding(False) writes no byte-order mark, so the first line starts directly with
        ' "$$1:=".
        Dim encoding As New System.Text.UTF8Encoding(False)
        If IO.File.Exists(sPublistFile) Then
            IO.File.Delete(sPublistFile)
        End If
        Dim writeStream As New IO.StreamWriter(sPublistFile, False, encoding)
        ' Array index i is written as $$(i+1), so arrPublistSubstitution must hold at least four
        ' elements.
        For i As Integer = 0 To 3
            writeStream.WriteLine("$$" & (i + 1).ToString & ":=" & arrPublistSubstitution(i))
        Next
        For i As Integer = 0 To arrPubList.Length - 1
            ' Blank slots in arrPubList are skipped, so gaps left by removed entries are not
            ' saved.
            If arrPubList(i) <> "" Then
                writeStream.WriteLine(arrPubList(i))
            End If
        Next
        writeStream.Close()
        writeStream = Nothing
    End Sub

    Private Function PublistNewEntry() As String
        Dim sbuttonLine As String
        ' The control id is MyPageId & "PublistNew", which is the key the posted name arrives
        ' under.
        Dim oParamTxt As New clsJQuery.jqTextBox(MyPageId & "PublistNew", "text", "", "MQTT Setup", 20, False)
        oParamTxt.dialogCaption = "Enter name of new publication list"
        oParamTxt.toolTip = "Publication list file contains a list of topics and payloads that can be published on command"
        sbuttonLine = oParamTxt.Build

        oParamTxt = Nothing
        PublistNewEntry = sbuttonLine
    End Function

    ''' <summary>
    ''' The caption shows i unchanged, so it matches the "$$n" lines SavePublist writes only when i
    ''' is the 1-based substitution number.
    ''' </summary>
    Private Function PublistSubstitutionEntry(ByVal i As Integer, ByVal sSubstitution As String) As String
        Dim sbuttonLine As String
        Dim oParamTxt As New clsJQuery.jqTextBox(MyPageId & "PublistSubstitution" & i.ToString, "text", sSubstitution, "MQTT Setup", 20, False)
        oParamTxt.dialogCaption = "Enter substitution text for $$" & i.ToString & ":"
        oParamTxt.toolTip = "Topics and payloads can have substitution variables that are replaced prior to publication"
        sbuttonLine = oParamTxt.Build

        oParamTxt = Nothing
        PublistSubstitutionEntry = sbuttonLine
    End Function

    ''' <summary>
    ''' Only devices whose interface is "zalreVex" are touched. Each associated device first
    ''' drops its link to this one, and becomes Not_Set once it has no links left. Only then is the
    ''' device itself deleted.
    ''' </summary>
    Private Sub DeleteSupportingDevice(ByVal iSupportingRef As Integer)
        Dim i As Integer, dvBase As DeviceClass, dvTmp As DeviceClass, iList() As Integer
        dvBase = hs.GetDeviceByRef(iSupportingRef)
        ' Nothing happens for a missing ref or for a device whose interface name differs, so other
        ' plugins' devices are never touched.
        If dvBase Is Nothing OrElse dvBase.Interface(hs) <> "zalreVex" Then Exit Sub
        iList = dvBase.AssociatedDevices(hs)
        For i = 0 To iList.Length - 1
            dvTmp = hs.GetDeviceByRef(iList(i))
            ' Associated refs that no longer resolve to a device are skipped.
            If Not dvTmp Is Nothing Then
                dvTmp.AssociatedDevice_Remove(hs, iSupportingRef)
                If dvTmp.AssociatedDevices_Count(hs) = 0 Then
                    dvTmp.Relationship(hs) = Enums.eRelationship.Not_Set
                End If
            End If
        Next i
        ' Deletion comes last, after every remaining associated device has dropped its link to
        ' this ref.
        hs.DeleteDevice(iSupportingRef)
    End Sub

    ' associated device lookup is not possible here since suporting device not yet created
    ' localization of MQTT device must be first associated device that is a "top" device
    Private Function SupportingDevice(ByVal oMQTT As MqttReport, ByVal sName As String) As Integer
        ' Returns the ref of the new supporting device, or -1 when the base device is missing or
        ' an exception occurs.
        SupportingDevice = -1
        Try
            Dim iRef As Integer = oMQTT.Ref
            Dim dv As DeviceClass, iRelated As Integer, dvTmp As DeviceClass, bFound As Boolean = False

            If hs.DeviceExistsRef(iRef) Then
                dv = hs.GetDeviceByRef(iRef)
                If Not dv Is Nothing Then
                    bFound = True
                    Dim bRelated As Boolean = False
                    ' A base device with no associations becomes the root itself, so the new
                    ' device is related to it.
                    If dv.AssociatedDevices_Count(hs) = 0 Then
                        dv.Relationship(hs) = Enums.eRelationship.Parent_Root
                        iRelated = iRef
                        bRelated = True
                    Else
                        ' A base device that is already a root is the parent directly.
                        If dv.Relationship(hs) = Enums.eRelationship.Parent_Root Then
                            iRelated = iRef
                            bRelated = True
                        Else
                            ' Otherwise, the first associated device that is a root becomes the
                            ' parent. iRelated is reset to -1 below if none is found.
                            For Each i As Integer In dv.AssociatedDevices(hs)
                                iRelated = i
                                dvTmp = hs.GetDeviceByRef(iRelated)
                                If Not dvTmp Is Nothing Then
                                    If dvTmp.Relationship(hs) = Enums.eRelationship.Parent_Root Then
                                        bRelated = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                    If Not bRelated Then iRelated = -1
                    ' The new device name joins the base device's two locations, its name and
                    ' sName, for example "Kitchen/First/Sensor Humidity".
                    SupportingDevice = UseNextVirtualDevice(dv.Location(hs) & "/" & dv.Location2(hs) & "/" & dv.Name(hs) & " " & sName, "", "MQTT_Receive", iRelated, False)
                    NumberType(SupportingDevice, False, oMQTT)
                    ' The new device is given a value of 0 right after its number type is set.
                    hs.SetDeviceValueByRef(SupportingDevice, 0, False)
                End If
            End If
            If Not bFound Then
                hsCommon.hsWritelog("zalreVex", "Unable to add " & sName & "device because base device " & iRef.ToString & " does not exist")
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "SupportingDevice " & oMQTT.Source, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns picked dates and two times into a start/end pair. One date becomes both start and end.
    ''' A missing, invalid or over-long list falls back to gDaysOfHistory days ago through today.
    ''' </summary>
    Private Function MakeDateRange(ByVal sDates As String, ByVal sStartTime As String, ByVal sEndTime As String) As Date()
        Dim ds() As String, sd() As String, dStart As Date, dEnd As Date, dt As Date, ts As TimeSpan
        Dim da(1) As Date
        ds = Split(sDates, ",")
        If ds.Length = 1 Then
            ' ReDim Preserve grows the array to two elements so that a single date serves as both
            ' ends.
            ReDim Preserve ds(1)
            ds(1) = ds(0)
        End If
        If ds.Length <> 2 OrElse Not IsDate(ds(0)) OrElse Not IsDate(ds(1)) Then
            ds(0) = DateAdd(DateInterval.Day, -gDaysOfHistory, Date.Now).ToShortDateString
            ds(1) = Date.Now.ToString("yyyy-MM-dd")
        End If
        dStart = CDate(ds(0))
        dEnd = CDate(ds(1))
        ' Reversed dates are swapped, so with 08:00 and 17:30 the start time always goes on the
        ' earlier date.
        If dStart > dEnd Then
            dt = dStart
            dStart = dEnd
            dEnd = dt
        End If
        sd = Split(sStartTime, ":")
        ' Each time must be "h:m" text. The strings become the TimeSpan's hours and minutes by
        ' implicit conversion under Option Strict Off, and a time without a colon throws here.
        ts = New TimeSpan(sd(0), sd(1), 0)
        da(0) = dStart.Add(ts)
        sd = Split(sEndTime, ":")
        ts = New TimeSpan(sd(0), sd(1), 0)
        da(1) = dEnd.Add(ts)
        Return da
    End Function

    ''' <summary>
    ''' Returns a start/end pair. With no duration, valid absolute dates are used, falling back to
    ''' gDaysOfHistory days ago and to now. With a duration, the range ends now and starts that far
    ''' back.
    ''' </summary>
    Private Function GetChartDates(ByVal sStart As String, ByVal sEnd As String, ByVal sDuration As String) As Date()
        Dim da(1) As Date, sd() As String, dStart As Date, dEnd As Date, dur As Date, dt As Date, ts As TimeSpan
        If sDuration = "" Then
            If IsDate(sStart) Then
                da(0) = CDate(sStart)
            Else
                ' The fallback start goes through ToShortDateString, so it lands at midnight of
                ' that day.
                da(0) = CDate(DateAdd(DateInterval.Day, -gDaysOfHistory, Date.Now).ToShortDateString)
            End If
            If IsDate(sEnd) Then
                da(1) = CDate(sEnd)
            Else
                da(1) = Date.Now
            End If
        Else
            ' "2 03:30:00" splits into a day count and a time, giving a start 2 days, 3 hours and
            ' 30 minutes before now. A value with no space is a time only.
            sd = Split(sDuration, " ")
            If sd.Length = 1 Then
                ' Only the hour, minute and second of the parsed time are used, so the time part
                ' must be a valid clock time below 24 hours.
                dur = Date.Parse(sDuration)
                ts = New TimeSpan(-dur.Hour, -dur.Minute, -dur.Second)
                dStart = Date.Now.Add(ts)
            Else
                dur = Date.Parse(sd(1))
                ts = New TimeSpan(-dur.Hour, -dur.Minute, -dur.Second)
                dStart = Date.Now.Add(ts)
                dStart = DateAdd(DateInterval.Day, -CInt(sd(0)), dStart)
            End If
            da(0) = dStart
            da(1) = Date.Now
        End If
        ' Any pair that ends up reversed is swapped, so element 0 is never later than element 1.
        If da(0) > da(1) Then
            dt = da(0)
            da(0) = da(1)
            da(1) = dt
        End If
        Return da
    End Function

    Private Sub LoadSelectedChart()
        Dim sChartInfo As String = hs.GetINISetting("CHART", gChartSelect, "", "zalreVex.ini")
        If sChartInfo = "" Then Exit Sub
        ' The stored value loses its first and last characters, and the rest is split into
        ' comma-separated name:value pairs.
        Dim args() As String = Split(sChartInfo.Substring(1, sChartInfo.Length - 2), ",")
        Dim nam As String, val As String, i As Integer
        For Each ss As String In args
            i = InStr(ss, ":")
            ' Each pair splits at its first colon, so values such as "08:00" keep their own
            ' colons. An empty name (i = 1) is skipped.
            If i > 1 Then
                nam = ss.Substring(0, i - 1)
                ' A colon at the end gives an empty value, and names not listed below are ignored.
                If i < ss.Length Then
                    val = ss.Substring(i)
                Else
                    val = ""
                End If
                Select Case nam
                    Case "ChartDates"
                        ' Every "-" in the stored dates becomes ",", the separator the date picker
                        ' is built with in ChartDateEntry.
                        gChartDates = Replace(val, "-", ",")
                    Case "ChartStartTime"
                        gChartStartTime = val
                    Case "ChartEndTime"
                        gChartEndTime = val
                    Case "Duration"
                        gChartDuration = val
                    Case "ChartTopic1"
                        gChartTopic1 = val
                    Case "ChartTopic2"
                        gChartTopic2 = val
                    Case "ChartMin1"
                        sChartMin1 = val
                    Case "ChartMax1"
                        sChartMax1 = val
                    Case "ChartMin2"
                        sChartMin2 = val
                    Case "ChartMax2"
                        sChartMax2 = val
                End Select
            End If
        Next
        ' Once the settings are reloaded, every chart control is rebuilt from them and queued for
        ' the page to redraw.
        divToUpdate.Add("ChartDateDiv", ChartDateEntry)
        divToUpdate.Add("ChartTimeDiv", ChartTimeEntry)
        divToUpdate.Add("ChartDurationDiv", ChartDurationEntry)
        divToUpdate.Add("ChartTopic1Div", TopicSelect("ChartTopic1", gChartTopic1))
        divToUpdate.Add("ChartTopic2Div", TopicSelect("ChartTopic2", gChartTopic2))
        divToUpdate.Add("ChartMinMaxDiv1", ChartLeftMinMaxEntry)
        divToUpdate.Add("ChartMinMaxDiv2", ChartRightMinMaxEntry)
        divToUpdate.Add("ChartSaveDiv", ChartSaveEntry)
    End Sub

    Private Function ChartDateEntry() As String
        Dim sbuttonLine As String
        ' The "," argument matches the separator DateValidate and MakeDateRange split on, and
        ' gChartDates fills in the picked dates.
        Dim oParamTxt As New clsJQuery.jqDatePicker(MyPageId & "ChartDates", "", "MQTT Setup", False, ",")
        oParamTxt.multipleDates = True
        oParamTxt.allowWildcards = False
        oParamTxt.defaultDate = gChartDates
        oParamTxt.size = 20
        oParamTxt.toolTip = "Pick one or two dates that will mark the start and end dates of displayed messages"
        sbuttonLine = oParamTxt.Build

        oParamTxt = Nothing
        ChartDateEntry = sbuttonLine
    End Function

    Private Function ChartSaveEntry() As String
        Dim sbuttonLine As String
        ' The name box is filled with the current chart name, so saving again without editing it
        ' reuses that name.
        Dim oParamTxt As New clsJQuery.jqTextBox(MyPageId & "ChartSaveName", "text", gChartSelect, "MQTT Setup", 30, False)
        oParamTxt.dialogCaption = "Enter name of chart"
        oParamTxt.toolTip = "Name of chart that can later be loaded with defined setup parameters"

        Dim sb As New StringBuilder
        sb.Append(oParamTxt.Build())
        sb.Append("&nbsp;")
        sb.Append("&nbsp;")
        Dim oButton As New jqButton(MyPageId & "ChartSave", "Save", "MQTT Setup", False)
        oButton.toolTip = "Press to save setup parameters for this chart"
        sb.Append(oButton.Build)
        sbuttonLine = sb.ToString

        oButton = Nothing
        sb = Nothing
        oParamTxt = Nothing
        ChartSaveEntry = sbuttonLine
    End Function

    Private Function ChartTimeEntry() As String
        Dim sb As New System.Text.StringBuilder, sbuttonLine As String

        ' Both pickers get their defaults from gChartStartTime and gChartEndTime, which
        ' LoadSelectedChart sets.
        sb.Append(DivStart("ChartTimeDiv", ""))
        sb.Append("Start: ")
        Dim oParamTime As New clsJQuery.jqTimePicker(MyPageId & "ChartStartTime", "", "MQTT Setup", False)
        oParamTime.defaultValue = gChartStartTime
        oParamTime.toolTip = "Pick time of the chart start date"
        sb.Append(oParamTime.Build())
        sb.Append("&nbsp;")
        sb.Append("&nbsp;")
        sb.Append("End: ")
        oParamTime = New clsJQuery.jqTimePicker(MyPageId & "ChartEndTime", "", "MQTT Setup", False)
        oParamTime.defaultValue = gChartEndTime
        oParamTime.toolTip = "Pick time of the chart end date"
        sb.Append(oParamTime.Build())
        oParamTime = Nothing

        sbuttonLine = sb.ToString
        sb = Nothing
        ChartTimeEntry = sbuttonLine
    End Function

    Private Function ChartLeftMinMaxEntry() As String
        Dim sb As New System.Text.StringBuilder, sbuttonLine As String

        sb.Append("Left Min:")
        ' Ids ending in 1 belong to the left axis and those ending in 2 to the right; each box is
        ' four characters wide.
        Dim oParamTxt As New clsJQuery.jqTextBox(MyPageId & "ChartMin1", "text", sChartMin1, "MQTT Setup", 4, False)
        oParamTxt.dialogCaption = "Enter Left Axis Minimum"
        oParamTxt.toolTip = "Minimum value to be used on Left Y axis. Blank is autoscale."
        sb.Append(oParamTxt.Build())
        sb.Append("&nbsp;")
        sb.Append("&nbsp;")
        sb.Append("Left Max: ")
        oParamTxt = New clsJQuery.jqTextBox(MyPageId & "ChartMax1", "text", sChartMax1, "MQTT Setup", 4, False)
        oParamTxt.dialogCaption = "Enter Left Axis Maximum"
        oParamTxt.toolTip = "Maximum value to be used on Left Y axis. Blank is autoscale."
        sb.Append(oParamTxt.Build())
        oParamTxt = Nothing

        sbuttonLine = sb.ToString
        sb = Nothing
        ChartLeftMinMaxEntry = sbuttonLine
    End Function

    Private Function ChartRightMinMaxEntry() As String
        Dim sb As New System.Text.StringBuilder, sbuttonLine As String

        sb.Append("Right Min:")
        ' Same layout as the left-axis entry, bound to sChartMin2 and sChartMax2.
        Dim oParamTxt As New clsJQuery.jqTextBox(MyPageId & "ChartMin2", "text", sChartMin2, "MQTT Setup", 4, False)
        oParamTxt.dialogCaption = "Enter Right Axis Minimum"
        oParamTxt.toolTip = "Minimum value to be used on Right Y axis. Blank is autoscale."
        sb.Append(oParamTxt.Build())
        sb.Append("&nbsp;")
        sb.Append("&nbsp;")
        sb.Append("Right Max: ")
        oParamTxt = New clsJQuery.jqTextBox(MyPageId & "ChartMax2", "text", sChartMax2, "MQTT Setup", 4, False)
        oParamTxt.dialogCaption = "Enter Right Axis Maximum"
        oParamTxt.toolTip = "Maximum value to be used on Right Y axis. Blank is autoscale."
        sb.Append(oParamTxt.Build())
        oParamTxt = Nothing

        sbuttonLine = sb.ToString
        sb = Nothing
        ChartRightMinMaxEntry = sbuttonLine
    End Function

    Private Function ChartDurationEntry() As String
        Dim sbuttonLine As String
        ' The box is filled with gChartDuration, whose "dd hh:mm:ss" text GetChartDates parses.
        Dim oParamTxt As New clsJQuery.jqTextBox(MyPageId & "Duration", "text", gChartDuration, "MQTT Setup", 10, False)
        oParamTxt.dialogCaption = "Enter duration in format dd hh:mm:ss"
        oParamTxt.toolTip = "Number of dd hh:mm:ss in past to start chart.  Blank to use absolute start and end date-time."
        sbuttonLine = oParamTxt.Build & "&nbsp;(format dd hh:mm:ss)"

        oParamTxt = Nothing
        ChartDurationEntry = sbuttonLine
    End Function

    ''' <summary>
    ''' Rebuilds only the two topic selectors from the current selections, leaving the other chart
    ''' controls as they are.
    ''' </summary>
    Private Sub UpdateChartListUI()
        divToUpdate.Add("ChartTopic1Div", TopicSelect("ChartTopic1", gChartTopic1))
        divToUpdate.Add("ChartTopic2Div", TopicSelect("ChartTopic2", gChartTopic2))
    End Sub

    Private Function DateValidate(ByVal sValue As String) As String
        Dim ss() As String, sMsg As String = ""
        ss = Split(sValue, ",")
        ' "a,b,c" splits into three parts, so it is rejected with a popup, and "" is returned in
        ' place of new dates.
        If ss.Length > 2 Then sMsg = "Only two dates can be selected for a range of dates."
        If sMsg <> "" Then
            pageCommands.Add("popmessage", sMsg & "Range remains unchanged")
            Return ""
        Else
            Return GoodHistoryDates(sValue)
        End If
    End Function

    ''' <summary>
    ''' Builds the query for one chart series and hands it to Database to fill Chart1. A numeric
    ''' name is a device ref read from tblRef (LastDate, Value). Any other name is a topic read from
    ''' MQTT_HISTORY (LastDate, Payload), matching the prefix before its first colon.
    ''' </summary>
    Public Function GetSelectedData(ByVal YInfo As ChartInfo, ByVal sLine As String) As DataInfo
        Dim bIsRef As Boolean, bHasTopic As Boolean, dStart As Date, dEnd As Date, sWhere As StringBuilder
        Dim sTopic As String = YInfo.Name
        bIsRef = IsNumeric(sTopic)
        ' These defaults (Topic set, Count 0) are what an empty name or an exception returns.
        GetSelectedData.VSP = Nothing

        GetSelectedData.Topic = sTopic
        GetSelectedData.Count = 0
        If sTopic = "" Then Return GetSelectedData

        Dim sSQL As StringBuilder, sb As StringBuilder
        sWhere = New StringBuilder
        sb = New StringBuilder
        Dim i As Integer, sKey As String
        i = InStr(sTopic, ":")
        bHasTopic = i > 0
        If bHasTopic Then
            sKey = sTopic.Substring(0, i - 1)
        Else
            sKey = sTopic
        End If
        Try
            sWhere.Append(" WHERE ")

            sWhere.Append("(")
            ' Rows fall in the half-open window from XMin up to but not including XMax.
            dStart = CDate(YInfo.XMin)
            dEnd = CDate(YInfo.XMax)
            sWhere.Append("(")
            sWhere.Append(Database.SQLDateWhereGE(dStart))
            sWhere.Append(" AND ")
            sWhere.Append(Database.SQLDateWhereLT(dEnd))
            sWhere.Append(")")

            sWhere.Append(" AND (")
            If bIsRef Then
                sWhere.Append("Ref=")
                ' The ref goes into the SQL unquoted, since IsNumeric has already accepted it.
                sWhere.Append(sTopic)
                sWhere.Append(")")
            Else
                ' For "kitchen:temp" the filter is Topic ='kitchen'. Quotes in the prefix are
                ' doubled, keeping it one SQL string literal.
                sWhere.Append("Topic ='")
                sWhere.Append(sKey.Replace("'", "''"))
                sWhere.Append("')")
            End If
            sSQL = New StringBuilder
            If bIsRef Then
                sSQL.Append("SELECT LastDate,Value  FROM ")
                sSQL.Append("tblRef")
            Else
                sSQL.Append("SELECT LastDate, Payload FROM ")
                sSQL.Append("MQTT_HISTORY")
            End If
            ' The where text always holds the date clause at this point, so it is appended, and
            ' the extra ")" closes the parenthesis opened right after WHERE.
            If sWhere.Length <> " WHERE (".Length Then
                sSQL.Append(sWhere.ToString)
                sSQL.Append(")")
            End If
            sWhere = Nothing
            sSQL.Append(" ORDER BY ")
            sSQL.Append("LastDate")
            Dim sql As String = sSQL.ToString
            If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "GetSelectedData " & sql)
            sSQL = Nothing
            sb = Nothing
            If bIsRef Then
                Return Database.PopulateRefChartFile(sql, Chart1, sLine, False)
            Else
                ' The full topic, not just its prefix, is passed on with the query.
                Return Database.PopulateChartFile(sql, Chart1, sLine, sTopic)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "GetSelectedData", ex.Message)
            Return GetSelectedData
        End Try
    End Function

End Class
