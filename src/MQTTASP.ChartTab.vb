' Builds the chart tab of the MQTTASP page and writes the gnuplot script that draws the chosen
' history. AddChart lays out a two-column table of controls, each wrapped in a named div, filled
' by ChartSelect (saved definitions from the CHART section of zalreVex.ini) and TopicSelect
' (topics from ChartList, devices from ChartRefList). A selection held as a numeric string is read
' as a device reference, anything else as a topic, and GetName turns such a value into a display
' label. MakePlotScript uses two axis definitions to derive time format and axis ranges, then
' writes zalreVex.plt to plot Line1.dat and optionally Line2.dat into a PNG.
Imports System.Text
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery
Imports Scheduler.Classes

Partial Friend Class MQTTASP
    Inherits clsPageBuilder

    ''' <summary>
    ''' Appends the chart tab markup to fsg: an outer table whose first row holds the selection
    ''' table, second row the Show button and third row an empty ChartWindowDiv that receives
    ''' nothing here.
    ''' </summary>
    Private Sub AddChart(fsg As StringBuilder)

        ' Scratch builder for each control cell; it is cleared before every row so one control's
        ' markup never leaks into the next cell.
        Dim s As StringBuilder = New StringBuilder
        ' Charting is offered only when history is kept for at least one day; with zero or a
        ' negative value the tab shows a message instead.
        If gDaysOfHistory > 0 Then
            With fsg
                .Append("<p><table  width='1000'  align='left' frame='void'><tr>")
                .Append("<td>")
                .Append("<p><table  width='700'  align='center' frame='void'><tr>")
                .Append(FormatCell("Chart Selections", "tableheader", "2", "Center"))
                .Append("</tr><tr>")
                .Append(FormatCell("Load Defined Chart", "tablecell", "1", "Left"))

                s.Clear()
                s.Append(DivStart("ChartSelectDiv", ""))
                ' The saved chart named by gChartSelect is preselected; an empty value selects the
                ' blank entry.
                s.Append(ChartSelect("ChartSelected", gChartSelect))
                s.Append(DivEnd)

                .Append(FormatCell(s.ToString, "tablecell", "1", "Left"))


                .Append("</tr><tr>")
                ' Start/end or single-day entries go into ChartDateDiv, kept apart from the time
                ' and relative-duration controls in the following rows.
                .Append(FormatCell("Absolute Date Range (Start,End) or (SingleDay)", "tablecell", "1", "Left"))
                With s
                    .Clear()
                    s.Append(DivStart("ChartDateDiv", ""))
                    .Append(ChartDateEntry())
                    s.Append(DivEnd)
                    fsg.Append(FormatCell(s.ToString, "tablecell", "1", "Left"))
                End With
                fsg.Append("</tr><tr>")
                fsg.Append(FormatCell("Absolute Start and End Times", "tablecell", "1", "Left"))
                s.Clear()
                With s
                    .Append(DivStart("ChartTimeDiv", ""))
                    .Append(ChartTimeEntry())
                    .Append(DivEnd)
                    fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
                fsg.Append("</tr><tr>")
                fsg.Append(FormatCell("Relative Start Date-Time", "tablecell", "1", "Left"))
                s.Clear()
                With s
                    s.Append(DivStart("ChartDurationDiv", ""))
                    s.Append(ChartDurationEntry())
                    s.Append(DivEnd)
                    fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
                With fsg
                    .Append("</tr><tr>")
                    .Append(FormatCell("Topic Selector", "tablecell", "1", "Left"))
                    ' The checkbox state comes from gIncludeNonAccepted, so the page reflects the
                    ' stored setting on each build.
                    Dim chIncludeNonAccepted As New jqCheckBox(MyPageId & "IncludeNonAccepted", "Include Non-Associated Messages", "MQTT Setup", True, False)
                    chIncludeNonAccepted.checked = gIncludeNonAccepted
                    chIncludeNonAccepted.toolTip = "Check to include Topics that have not been associated in Topic selectors for charting"
                    .Append(FormatCell(chIncludeNonAccepted.Build, "tablecell", "1", "Left"))
                    .Append("</tr><tr>")
                    .Append(FormatCell("Left Axis Topic/Item<br>(Select Topic or Device)", "tablecell", "1", "Left"))
                End With
                s.Clear()
                With s
                    s.Append(DivStart("ChartTopic1Div", ""))
                    ' TopicSelect emits both a topic list and a device list for the left axis;
                    ' gChartTopic1 picks which entry starts selected.
                    s.Append(TopicSelect("ChartTopic1", gChartTopic1))
                    s.Append(DivEnd)
                    fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
                fsg.Append("</tr><tr>")
                fsg.Append(FormatCell("Right Axis Topic/Item<br>(Select Topic or Device)", "tablecell", "1", "Left"))
                s.Clear()
                With s
                    s.Append(DivStart("ChartTopic2Div", ""))
                    ' Same pair of lists for the right axis, using the ChartTopic2 ids so the two
                    ' axes can be read separately.
                    s.Append(TopicSelect("ChartTopic2", gChartTopic2))
                    s.Append(DivEnd)
                    fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
                With fsg
                    .Append("</tr><tr>")
                    .Append(FormatCell("Left Axis Min & Max", "tablecell", "1", "Left"))
                End With

                s.Clear()
                With s
                    s.Append(DivStart("ChartMinMaxDiv1", ""))
                    ' Min and max entries per axis feed the YMin/YMax values that MakePlotScript
                    ' uses to override its computed range.
                    s.Append(ChartLeftMinMaxEntry())
                    s.Append(DivEnd)
                    fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
                fsg.Append("</tr><tr>")
                fsg.Append(FormatCell("Right Axis Min & Max", "tablecell", "1", "Left"))
                s.Clear()
                With s
                    s.Append(DivStart("ChartMinMaxDiv2", ""))
                    s.Append(ChartRightMinMaxEntry())
                    s.Append(DivEnd)
                    fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
                fsg.Append("</tr><tr>")
                fsg.Append(FormatCell("Save Chart Definition", "tablecell", "1", "Left"))

                s.Clear()
                With s
                    s.Append(DivStart("ChartSaveDiv", ""))
                    s.Append(ChartSaveEntry())
                    s.Append(DivEnd)
                    ' The save entry takes the second column, as in the rows above.
                    fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
                fsg.Append("</tr></table>")
                fsg.Append("</td></tr><tr><td>")
                fsg.Append("<p><table  align='center' frame='void'><tr>")
                ' The button id is prefixed with MyPageId like every other control on the page.
                Dim btnShowChart As New jqButton(MyPageId & "ShowChart", "Show Selected Chart", "MQTT Setup", False)
                btnShowChart.toolTip = "Press to show Chart of one or two topics or devices selected"
                fsg.Append(FormatCell(btnShowChart.Build, "tableheader", "1", "Center"))
                fsg.Append("</tr></table>")
                fsg.Append("</td></tr><tr><td>")
                fsg.Append(DivStart("ChartWindowDiv", ""))
                fsg.Append(DivEnd)
                fsg.Append("</td>")
                fsg.Append("</tr></table>")

            End With
            s = Nothing
        Else
            ' Shown in place of the whole chart form when gDaysOfHistory is not positive.
            fsg.Append("History can only be displaed when data has been collected.<br>This is controlled by 'Pub-Sub Message History' setting on General Tab under zalreVex Management")
        End If
    End Sub

    ''' <summary>
    ''' Returns two drop lists, one of topics with id MyPageId &amp; sName and one of devices with
    ''' the suffix "B"; at most one of them starts with a non-blank choice.
    ''' </summary>
    Private Function TopicSelect(ByVal sName As String, sSelected As String) As String
        Dim s As StringBuilder
        Dim ret As String
        Dim ThisTopic As String
        Dim sRef As String
        Dim selectText As String
        Dim idRef As Integer
        Dim d As DeviceClass
        Dim sSelectedTopic As String
        Dim sSelectedDevice As String
        ' A numeric value such as "123" is a device reference and clears the topic choice; any
        ' other text, including empty, is taken as a topic.
        If IsNumeric(sSelected) Then
            sSelectedDevice = sSelected
            sSelectedTopic = ""
        Else
            sSelectedDevice = ""
            sSelectedTopic = sSelected
        End If

        s = New StringBuilder()
        Dim DropListA As New jqDropList(MyPageId & sName, "MQTT Setup", False)
        ' Each list starts with a blank entry, selected when that list has no current choice, so
        ' the user can clear it.
        If sSelectedTopic = "" Then
            DropListA.AddItem("", "", True)
        Else
            DropListA.AddItem("", "", False)
        End If

        ' A Nothing ChartList leaves the topic list with only its blank entry.
        If Not ChartList Is Nothing Then
            For Each ThisTopic In ChartList
                If sSelectedTopic = ThisTopic Then
                    DropListA.AddItem(ThisTopic, ThisTopic, True)
                Else
                    DropListA.AddItem(ThisTopic, ThisTopic, False)
                End If
            Next
        End If
        DropListA.toolTip = "Select Topic to be charted"
        s.Append(DropListA.Build)
        s.Append("<br>")
        Dim DropListB As New jqDropList(MyPageId & sName & "B", "MQTT Setup", False)
        If sSelectedDevice = "" Then
            DropListB.AddItem("", "", True)
        Else
            DropListB.AddItem("", "", False)
        End If


        If Not ChartRefList Is Nothing Then
            For Each sRef In ChartRefList

                ' Each ChartRefList entry must convert with CInt; the raw string stays as the
                ' option value and as the fallback label.
                idRef = CInt(sRef)
                selectText = sRef
                ' When DeviceExistsRef confirms the reference and a device comes back, the label
                ' becomes its name with the reference in parentheses; otherwise the bare reference
                ' is shown.
                If hs.DeviceExistsRef(idRef) Then
                    d = hs.GetDeviceByRef(idRef)
                    If Not d Is Nothing Then
                        selectText = d.Name(hs) & " (" & sRef & ")"
                    End If
                End If

                ' Matching is by exact string, so "0123" would not select an entry stored as
                ' "123".
                If sSelectedDevice = sRef Then
                    DropListB.AddItem(selectText, sRef, True)
                Else
                    DropListB.AddItem(selectText, sRef, False)
                End If
            Next
        End If

        DropListB.toolTip = "Select Device to be charted"
        s.Append(DropListB.Build)

        ret = s.ToString
        s = Nothing
        Return ret
    End Function
    ''' <summary>
    ''' Rebuilds oSortedChartDictionary from the INI on every call and returns a drop list of the
    ''' saved chart names in key order, or an empty string if anything fails.
    ''' </summary>
    Private Function ChartSelect(ByVal sName As String, sSelected As String) As String
        oSortedChartDictionary = New SortedDictionary(Of String, String)
        Dim s As StringBuilder
        Dim i As Integer
        Dim x As String
        Dim eqPos As Integer
        Try
            Dim INIdata As String = hs.GetINISection("CHART", "zalreVex.ini") 'GetINISection() reads sections from any INI file
            If INIdata <> "" Then
                ' The section comes back as name=value entries separated by null characters.
                Dim sChartItems As String() = Split(INIdata, vbNullChar) 'split it at the vbNullChar to get a name=value string
                For i = 0 To sChartItems.Length - 1 'loop through the potential names and pull out the values
                    ' InStr is 1-based, so for "MyChart=abc" eqPos is 8, Substring(0, 7) gives
                    ' "MyChart" and Substring(8) gives "abc"; entries without "=" are skipped.
                    eqPos = InStr(sChartItems(i), "=")
                    If eqPos > 0 Then
                        ' Add throws on a repeated name, which lands in the Catch and makes the
                        ' whole list come back empty.
                        oSortedChartDictionary.Add(sChartItems(i).Substring(0, eqPos - 1), sChartItems(i).Substring(eqPos))
                    End If
                Next
            End If
            s = New StringBuilder()
            Dim DropListCh As New jqDropList(MyPageId & sName, "MQTT Setup", False)
            If sSelected = "" Then
                DropListCh.AddItem("", "", True)
            Else
                DropListCh.AddItem("", "", False)
            End If
            ' Only the keys are shown and used as values; the stored definitions stay in
            ' oSortedChartDictionary for other code to read.
            For Each KeyValuePair As KeyValuePair(Of String, String) In oSortedChartDictionary
                x = KeyValuePair.Key
                If sSelected = x Then
                    DropListCh.AddItem(x, x, True)
                Else
                    DropListCh.AddItem(x, x, False)
                End If
            Next
            DropListCh.toolTip = "Select previously saved chart setup to be used"
            s.Append(DropListCh.Build)
            x = s.ToString
            s = Nothing
            Return x
        Catch ex As Exception
            ' The failure is logged with the control name and the selection that was asked for.
            hsWritelogEx("zalreVex", "ChartSelect " & sName & ", Selected=" & sSelected, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Rewrites zalreVex.plt from scratch each call; the date range and auto-scaled limits come
    ''' from Line1info and Line2Info, while axis overrides and the title come from Y1Info and
    ''' Y2Info.
    ''' </summary>
    Public Sub MakePlotScript(Y1Info As MqttAppModule.ChartInfo, Y2Info As MqttAppModule.ChartInfo)
        Dim ConfigFile As String = GNUDataPath & "zalreVex.plt"
        ' The script is written as UTF-8 without a byte-order mark, so its first line starts with
        ' plain script text.
        Dim UTF8NoBOM As New System.Text.UTF8Encoding(False)
        Dim Line1Name As String = GetName(Y1Info.Name)
        Dim Line2Name As String = GetName(Y2Info.Name)
        Dim StartDate As Date
        Dim EndDate As Date
        Dim diff As Integer
        Dim max As Double
        Dim min As Double
        Dim delta As Double
        Dim sTitle As String
        Dim Temp As Double

        If System.IO.File.Exists(ConfigFile) Then
            System.IO.File.Delete(ConfigFile)
        End If

        ' Appending is off, so the writer truncates the file even if the earlier delete had not
        ' run.
        Dim objWriter As New System.IO.StreamWriter(ConfigFile, False, UTF8NoBOM)

        Try
            objWriter.WriteLine("# Gnuplot script file for plotting zalreVex data")
            objWriter.WriteLine("unset multiplot  # do no abort from shell")
            objWriter.WriteLine("set   autoscale  # scale axes automatically")
            objWriter.WriteLine("unset log        # remove any log-scaling")
            objWriter.WriteLine("unset label      # remove any previous labels")
            objWriter.WriteLine("set key off #bottom right")

            objWriter.WriteLine("set xdata time")
            ' The separator and timefmt must match the "yyyy-mm-dd hh:mm:ss|value" layout of the
            ' .dat files read by the plot command.
            objWriter.WriteLine("set datafile separator " & Chr(34) & "|" & Chr(34))
            objWriter.WriteLine("set timefmt '%Y-%m-%d %H:%M:%S'")

            ' With no second line only the first line's dates count; otherwise the range runs from
            ' the earlier first date to the later last date.
            If Line2Name = "" OrElse Line1info.FirstDate < Line2Info.FirstDate Then
                StartDate = Line1info.FirstDate
            Else
                StartDate = Line2Info.FirstDate
            End If
            If Line2Name = "" OrElse Line1info.LastDate > Line2Info.LastDate Then
                EndDate = Line1info.LastDate
            Else
                EndDate = Line2Info.LastDate
            End If

            ' Span in whole minutes picks tick labels: 8 gives minutes:seconds, 600 gives
            ' hours:minutes, and 4320 (three days) or more gives month-day.
            diff = CInt(DateDiff(DateInterval.Minute, StartDate, EndDate))
            If diff < 10 Then
                objWriter.WriteLine("set format x '%M:%S'")
            ElseIf diff < 4320 Then
                objWriter.WriteLine("set format x '%H:%M'")
            Else
                objWriter.WriteLine("set format x '%m-%d'")
            End If

            'Calculate minimum and maximum values with a 10% margin
            max = Line1info.MaxValue
            min = Line1info.MinValue
            ' Pads by 10% of the span: min 20 and max 30 give delta 1, so the range becomes 19 to
            ' 31; a min of exactly 0 is not lowered so the axis stays at zero.
            delta = (max - min) * 0.1
            If min <> 0.0 Then
                min = min - delta
            End If
            max = max + delta
            ' Whole-number limits are used only when the padding exceeds 0.5, so small spans such
            ' as 0 to 5 (delta 0.5) keep the fractional top of 5.5.
            If delta > 0.5 Then
                min = Math.Floor(min)
                max = Math.Ceiling(max)
            End If
            ' A user-entered max or min replaces the computed one; Val reads leading digits, so
            ' "12abc" gives 12.
            If Y1Info.YMax <> "" Then
                max = Val(Y1Info.YMax)
            End If
            If Y1Info.YMin <> "" Then
                min = Val(Y1Info.YMin)
            End If
            ' Reversed entries are swapped, so YMin "50" with YMax "10" still yields the range
            ' [10:50].
            If max < min Then
                Temp = max
                max = min
                min = Temp
            End If
            objWriter.WriteLine("set yrange [" & min.ToString & ":" & max.ToString & "]")

            objWriter.WriteLine("set border lw 2 lc rgb '#808080'")
            objWriter.WriteLine("set xtics tc rgb 'white'")
            objWriter.WriteLine("set ytics tc rgb 'white'")

            objWriter.WriteLine("set style line 81 lt 0 lc rgb '#191970' lw 0.5") 'grid lines color
            objWriter.WriteLine("set style line 11 lw 1 lt 1 lc rgb 'white'")
            objWriter.WriteLine("set grid xtics")
            objWriter.WriteLine("set grid ytics")

            ' Larger values need wider tick labels, so the left margin widens from 10 to 12 above
            ' 100 and to 14 from 1000.
            If Line1info.MaxValue >= 1000.0 Then
                objWriter.WriteLine("set lmargin 14")
            ElseIf Line1info.MaxValue > 100.0 Then
                objWriter.WriteLine("set lmargin 12")
            Else
                objWriter.WriteLine("set lmargin 10")
            End If


            objWriter.WriteLine("set rmargin 10")

            objWriter.WriteLine("set grid back ls 81")
            objWriter.WriteLine("set object 1 rect from screen 0,0 to screen 1,1 behind fc rgb '#191970' fillstyle solid noborder") 'background color
            objWriter.WriteLine("set object 2 rect from graph 0, graph 0 to graph 1, graph 1 behind")
            objWriter.WriteLine("set object 2 rect fc rgb '#2B3CA1' fillstyle solid 1.0") 'plot area color

            objWriter.WriteLine("set terminal png nocrop enhanced font 'verdana,9' size 700,400")
            ' An empty title falls back to a fixed caption; a numeric title is shown as the first
            ' line's resolved name instead of the bare number.
            If Y1Info.Title = "" Then
                sTitle = "MQTT Payload Time History"
            ElseIf IsNumeric(Y1Info.Title) Then
                sTitle = Line1Name
            Else
                sTitle = Y1Info.Title
            End If
            objWriter.WriteLine("set title " & Chr(34) & sTitle & Chr(34) & " tc rgb 'white' font 'verdana,12'")
            objWriter.WriteLine("set xlabel " & Chr(34) & "Time (" & StartDate.ToShortDateString & " " & StartDate.ToShortTimeString & " - " & EndDate.ToShortDateString & " " & EndDate.ToShortTimeString & ")" & Chr(34) & " tc rgb 'white'")
            objWriter.WriteLine("set ylabel " & Chr(34) & Line1Name & Chr(34) & " tc rgb 'white' offset -1,0")

            ' The PNG name carries gChartModulo, so different values of it produce different image
            ' files in the html folder.
            objWriter.WriteLine("set output '" & gHomeseerPath & slash & "html" & slash & "zalreVex" & slash & "plot" & gChartModulo.ToString & ".png" & "'")

            ' The second line gets its own padded range on the right axis, computed the same way
            ' as the left, with yellow styling to tell it apart.
            If Line2Name <> "" Then
                max = Line2Info.MaxValue
                min = Line2Info.MinValue
                delta = (max - min) * 0.1
                If min <> 0.0 Then
                    min = min - delta
                End If
                max = max + delta
                If delta > 0.5 Then
                    min = Math.Floor(min)
                    max = Math.Ceiling(max)
                End If
                If Y2Info.YMax <> "" Then
                    max = Val(Y2Info.YMax)
                End If
                If Y2Info.YMin <> "" Then
                    min = Val(Y2Info.YMin)
                End If
                If max < min Then
                    Temp = min
                    min = max
                    max = Temp
                End If

                objWriter.WriteLine("set y2range [" & min.ToString & ":" & max.ToString & "]")
                objWriter.WriteLine("set style line 12 lw 1 lt 1 lc rgb 'yellow'")
                objWriter.WriteLine("set y2tics tc rgb 'yellow'")
                objWriter.WriteLine("set y2label " & Chr(34) & Line2Name & Chr(34) & " tc rgb 'yellow' ")
                ' Both series are drawn as histeps; the second is bound to axes x1y2 so it uses
                ' the right-hand range.
                objWriter.WriteLine("plot " & Chr(34) & GNUDataPath & "Line1.dat" & Chr(34) & " using 1:2 ls 11 title '" & Line1Name & "' with histeps," & Chr(34) & GNUDataPath & "Line2.dat" & Chr(34) & " using 1:2 ls 12 title '" & Line2Name & "' with histeps axes x1y2")

            Else
                objWriter.WriteLine("plot " & Chr(34) & GNUDataPath & "Line1.dat" & Chr(34) & " using 1:2 ls 11 title '" & Line1Name & "' with histeps")
            End If
            If Line2Name <> "" Then
                objWriter.WriteLine()
            End If
            ' Output is released before the writer closes so the image is finished when gnuplot
            ' reaches the end of the script.
            objWriter.WriteLine("unset output")
            objWriter.Close()
        Catch ex As Exception
            ' Errors are logged and the writer is still closed so the file handle is not left
            ' open.
            hsWritelogEx("zalreVex Debug", "MakePlotScript", ex.Message)
            objWriter.Close()
        End Try
        objWriter = Nothing

    End Sub
    Private Function GetName(sRef As String) As String
        'Returns the device name with its reference if sRef is a valid device ID, otherwise sRef
        Dim d As DeviceClass
        Dim idRef As Integer
        GetName = sRef
        ' Non-numeric input such as a topic string is returned unchanged; a numeric reference with
        ' no matching device also comes back as the bare number.
        If IsNumeric(sRef) Then
            idRef = CInt(sRef)
            If hs.DeviceExistsRef(idRef) Then
                d = hs.GetDeviceByRef(idRef)
                If Not d Is Nothing Then
                    GetName = d.Name(hs) & " (" & sRef & ")"
                End If
                d = Nothing
            End If
        End If
    End Function
End Class
