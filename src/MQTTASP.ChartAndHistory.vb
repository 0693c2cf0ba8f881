' Renders a time-history chart of MQTT payload values to a PNG and builds the HTML for the history
' filter page. MakeChart reads points, date spans and value ranges from the shared Line1info and
' Line2Info. It styles the Line1 and Line2 series on Chart1, adds one chart area and one title,
' and saves the image under the html folder of gHomeseerPath. It then either hands off to
' DisplayChart for an image tag plus value table or returns the bare file name. ResetChart runs on
' every render that gets past the early checks, success or failure, so the next render starts from
' an empty area and title list. AddHistory writes filter controls, paging buttons and empty target
' divs into the caller's builder for later updates to fill.
#Region "Imports"
Imports System.IO
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

#End Region
Partial Class MQTTASP
    Inherits clsPageBuilder
#Region "Varables and Constants"
    'for charting

#End Region
#Region "Charting"
    ''' <summary>
    ''' Builds the chart from the module-level Line1info and Line2Info data. Y1Info and Y2Info
    ''' supply only the topic names, the title and optional fixed Y limits. It returns an HTML
    ''' message on an early exit or error, and otherwise either the DisplayChart HTML or the PNG
    ''' file name, depending on iReturn.
    ''' </summary>
    Private Function MakeChart(ByVal Y1Info As ChartInfo, ByVal Y2Info As ChartInfo, iReturn As ReturnTypes) As String
        Dim sChartFile As String
        Dim sL1Name As String = ""
        Dim sL2Name As String = ""
        Dim sDataFileName As String
        Dim bOneAxisChart As Boolean
        Dim dFirstDateTime As Date
        Dim dLastDateTime As Date
        Dim i1start As Integer
        Dim iL1Count As Integer
        Dim iL2Count As Integer
        Dim iWidth As Integer
        Dim MinTime As Double
        Dim L1Min As Double
        Dim L1Max As Double
        Dim L2Max As Double
        Dim L2Min As Double
        Dim L1VSPairs As Dictionary(Of String, Integer)
        Dim L2VSPairs As Dictionary(Of String, Integer)
        Dim iTimeSpan As Integer
        Dim YRange As Double
        Dim CYName As String
        Dim CY2Name As String
        Dim ThisChartArea As System.Web.UI.DataVisualization.Charting.ChartArea
        Try
            ' Point counts and payload value maps come from the shared line data, not from the
            ' ChartInfo arguments, so that data must be filled before this call.
            iL1Count = Line1info.Count
            iL2Count = Line2Info.Count
            L1VSPairs = Line1info.VSP
            L2VSPairs = Line2Info.VSP
            sL1Name = GetName(Y1Info.Name)
            sL2Name = GetName(Y2Info.Name)
            ' An empty first name leaves CYName empty, so the check below returns the no-topic
            ' message before anything is drawn; only the else branch goes on to the chart code.
            If sL1Name = "" Then
                CYName = sL1Name           'Topic name we are charting  
                CY2Name = ""
                bOneAxisChart = True
                sDataFileName = GNUDataPath & "Line2.dat"
                i1start = iL1Count - 1
            Else
                CYName = sL1Name           'Topic name we are charting  
                CY2Name = sL2Name
                bOneAxisChart = False
                sDataFileName = GNUDataPath & "Line1.dat"
                i1start = iL1Count - 1
            End If

            ' These early returns happen before Chart1 is touched, so no ResetChart is needed on
            ' these paths. Topic names are HTML-encoded because they go into markup.
            If CYName = "" Then MakeChart = "<center>No Topic selected for charting</center>" : Exit Function
            If ((bOneAxisChart = False) AndAlso (iL1Count <= 1)) Then MakeChart = "<center>Insufficient data collected for " & HttpUtility.HtmlEncode(sL1Name) & "</center>" : Exit Function
            If (bOneAxisChart AndAlso (iL2Count <= 1)) Then MakeChart = "<center>Insufficient data collected for " & HttpUtility.HtmlEncode(sL2Name) & "</center>" : Exit Function
            ' The second line is charted only when it has at least two points. Otherwise CY2Name
            ' is cleared, and every later Line2 step (date range, series style, Y2 axis) is
            ' skipped because each one tests CY2Name.
            If ((bOneAxisChart = False) AndAlso (iL2Count > 1)) Then
                i1start = iL2Count - 1
            Else
                i1start = 0
                CY2Name = ""
            End If

            iWidth = 700

            MinTime = Double.MaxValue
            ' The X range starts as the first line's span and is widened to cover the second line
            ' when that line is charted. Example: Line1 from 10:00 to 12:00 and Line2 from 09:30
            ' to 11:00 give 09:30 to 12:00.
            dFirstDateTime = Line1info.FirstDate
            dLastDateTime = Line1info.LastDate
            L1Min = Line1info.MinValue
            L1Max = Line1info.MaxValue
            L2Min = Line2Info.MinValue
            L2Max = Line2Info.MaxValue
            If CY2Name <> "" Then
                If Line2Info.FirstDate < dFirstDateTime Then dFirstDateTime = Line2Info.FirstDate
                If Line2Info.LastDate > dLastDateTime Then dLastDateTime = Line2Info.LastDate
            End If

            'Style the Line1 series
            With Chart1.Series("Line1")
                ' Line1 is drawn as a black, solid-bordered step line on the primary Y axis.
                ' Chart1 must already hold a series named Line1 for this lookup to succeed.
                .YAxisType = System.Web.UI.DataVisualization.Charting.AxisType.Primary
                .XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.DateTime
                .YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double
                .ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.StepLine
                .BackSecondaryColor = System.Drawing.Color.WhiteSmoke
                .BackGradientStyle = System.Web.UI.DataVisualization.Charting.GradientStyle.None
                .Color = System.Drawing.Color.WhiteSmoke
                .BorderColor = System.Drawing.Color.Black
                .BorderWidth = 1
                .BorderDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
                .EmptyPointStyle.BorderWidth = 0
                .EmptyPointStyle.MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.None
                .SmartLabelStyle.Enabled = False
                .SmartLabelStyle.AllowOutsidePlotArea = System.Web.UI.DataVisualization.Charting.LabelOutsidePlotAreaStyle.No
            End With
            If CY2Name <> "" Then
                With Chart1.Series("Line2")
                    ' Line2 goes on the secondary axis with a dashed border so the two traces stay
                    ' distinguishable, and its yellow matches the Y2 axis colors set below.
                    .YAxisType = System.Web.UI.DataVisualization.Charting.AxisType.Secondary
                    .XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.DateTime
                    .YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double
                    .ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.StepLine
                    .BackSecondaryColor = System.Drawing.Color.Yellow
                    .BackGradientStyle = System.Web.UI.DataVisualization.Charting.GradientStyle.None
                    .Color = System.Drawing.Color.Yellow
                    .BorderColor = System.Drawing.Color.Black
                    .BorderWidth = 1
                    .BorderDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Dash
                    .EmptyPointStyle.BorderWidth = 0
                    .EmptyPointStyle.MarkerStyle = System.Web.UI.DataVisualization.Charting.MarkerStyle.None
                    .SmartLabelStyle.Enabled = False
                    .SmartLabelStyle.AllowOutsidePlotArea = System.Web.UI.DataVisualization.Charting.LabelOutsidePlotAreaStyle.No
                End With
            End If
            hsCommon.hsWritelog("zalreVex Debug", "MakeChart Y1=" & CYName & ", Y2=" & CY2Name)
            'setup chart area
            ThisChartArea = Chart1.ChartAreas.Add("Default")
            With ThisChartArea
                .BackColor = System.Drawing.Color.RoyalBlue
                .BackSecondaryColor = System.Drawing.Color.MidnightBlue
                .BackGradientStyle = System.Web.UI.DataVisualization.Charting.GradientStyle.TopBottom
                .BorderColor = System.Drawing.Color.RoyalBlue
                .BorderDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
                .ShadowOffset = 0
                ' The whole-minute span picks the X label granularity. Example: a 3-day span is
                ' 4320 minutes, which is at least 600 but under 14400, so labels use hourly
                ' intervals in HH:mm format. A span of 10 days or more switches to days with the
                ' month-day pattern.
                iTimeSpan = DateDiff(DateInterval.Minute, dFirstDateTime, dLastDateTime)
                If iTimeSpan < 10 Then
                    .AxisX.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Minutes
                    .AxisX.LabelStyle.Format = "t"
                Else
                    If iTimeSpan < (10 * 60) Then
                        .AxisX.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Hours
                        .AxisX.LabelStyle.Format = "t"
                    Else
                        If iTimeSpan < (10 * 60 * 24) Then
                            .AxisX.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Hours
                            .AxisX.LabelStyle.Format = "HH:mm"
                        Else
                            .AxisX.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Days
                            .AxisX.LabelStyle.Format = "m"
                        End If
                    End If
                End If
                hsCommon.hsWritelog("zalreVex Debug", "Chart X range " & iTimeSpan.ToString & ", Min=" & dFirstDateTime.ToString & ", Max=" & dLastDateTime.ToString)
                ' An interval of 0 with VariableCount lets the chart library choose how many
                ' labels fit, using the interval type picked above.
                .AxisX.Interval = 0
                .AxisX.IntervalAutoMode = System.Web.UI.DataVisualization.Charting.IntervalAutoMode.VariableCount
                .AxisX.LabelStyle.ForeColor = System.Drawing.Color.WhiteSmoke
                .AxisX.LabelStyle.Font = New System.Drawing.Font("Verdana", 8, System.Drawing.FontStyle.Regular)
                .AxisX.Enabled = System.Web.UI.DataVisualization.Charting.AxisEnabled.Auto
                .AxisX.MinorGrid.Enabled = False
                .AxisX.MajorGrid.Enabled = True
                .AxisX.MinorTickMark.Enabled = True
                .AxisX.MajorTickMark.Enabled = True
                .AxisX.LineColor = System.Drawing.Color.WhiteSmoke
                ' The axis title shows the full span covered, using the current culture's short
                ' date and time formats.
                .AxisX.Title = "Time (" & dFirstDateTime.ToShortDateString & " " & dFirstDateTime.ToShortTimeString & " - " & dLastDateTime.ToShortDateString & " " & dLastDateTime.ToShortTimeString & ")"
                .AxisX.TitleAlignment = System.Drawing.StringAlignment.Near
                .AxisX.TitleFont = New System.Drawing.Font("Verdana", 8, System.Drawing.FontStyle.Regular)
                .AxisX.TitleForeColor = System.Drawing.Color.WhiteSmoke
                ' This later assignment is the alignment that takes effect.
                .AxisX.TitleAlignment = System.Drawing.StringAlignment.Center

                'Y1 Axis
                YRange = (L1Max - L1Min) * 0.1
                hsCommon.hsWritelog("zalreVex Debug", "MakeChart Y1 RawRange " & YRange.ToString & ", Min=" & L1Min.ToString & ", Max=" & L1Max.ToString)
                ' Pads the axis by 10% of the data span on each side, except that a minimum of
                ' exactly zero stays at zero. When the padding exceeds 0.5, the limits are also
                ' rounded out to whole numbers. Example: min 20 and max 30 give padding 1 and
                ' limits 19 and 31. Min 1.2 and max 2.0 give padding 0.08 and unrounded limits
                ' 1.12 and 2.08.
                If L1Min <> 0 Then L1Min = L1Min - YRange
                L1Max = L1Max + YRange
                If YRange > 0.5 Then
                    L1Min = Math.Floor(L1Min)
                    L1Max = Math.Ceiling(L1Max)
                End If
                ' Numeric YMax and YMin from the ChartInfo override the computed limits, and they
                ' are applied after rounding, so they are used exactly as given.
                If IsNumeric(Y1Info.YMax) Then L1Max = Y1Info.YMax
                If IsNumeric(Y1Info.YMin) Then L1Min = Y1Info.YMin
                hsCommon.hsWritelog("zalreVex Debug", "MakeChart Y1 range " & YRange.ToString & ", Min=" & L1Min.ToString & ", Max=" & L1Max.ToString)

                .AxisY.Enabled = System.Web.UI.DataVisualization.Charting.AxisEnabled.Auto
                .AxisY.MinorGrid.Enabled = False
                .AxisY.MajorGrid.Enabled = True
                .AxisY.MinorTickMark.Enabled = True
                .AxisY.MajorTickMark.Enabled = True
                .AxisY.MajorTickMark.LineColor = System.Drawing.Color.WhiteSmoke
                .AxisY.MinorTickMark.LineColor = System.Drawing.Color.WhiteSmoke
                .AxisY.LineColor = System.Drawing.Color.WhiteSmoke
                ' A padding of zero means the data's minimum equals its maximum. NaN then hands
                ' scaling back to the library, and in that case any YMin or YMax override is not
                ' applied either.
                If YRange = 0 Then
                    .AxisY.Minimum = Double.NaN
                    .AxisY.Maximum = Double.NaN
                Else
                    .AxisY.Minimum = L1Min
                    .AxisY.Maximum = L1Max
                End If
                .AxisY.Title = CYName
                .AxisY.TitleFont = New System.Drawing.Font("Verdana", 9, System.Drawing.FontStyle.Regular)
                .AxisY.TitleForeColor = System.Drawing.Color.WhiteSmoke
                .AxisY.LabelStyle.ForeColor = System.Drawing.Color.WhiteSmoke
                .AxisY.LabelStyle.Font = New System.Drawing.Font("Verdana", 9, System.Drawing.FontStyle.Regular)

                If CY2Name <> "" Then
                    'Y2 Axis
                    YRange = (L2Max - L2Min) * 0.1
                    ' The second axis follows the same padding, rounding and override rules,
                    ' applied to the second line's range. Example: min 0 and max 50 give padding
                    ' 5, so the minimum stays 0 and the maximum becomes 55.
                    If L2Min <> 0 Then L2Min = L2Min - YRange
                    L2Max = L2Max + YRange
                    If YRange > 0.5 Then
                        L2Min = Math.Floor(L2Min)
                        L2Max = Math.Ceiling(L2Max)
                    End If
                    If IsNumeric(Y2Info.YMax) Then L2Max = Y2Info.YMax
                    If IsNumeric(Y2Info.YMin) Then L2Min = Y2Info.YMin
                    hsCommon.hsWritelog("zalreVex Debug", "MakeChart Y2 range " & YRange.ToString & ", Min=" & L2Min.ToString & ", Max=" & L2Max.ToString)

                    .AxisY2.Enabled = System.Web.UI.DataVisualization.Charting.AxisEnabled.Auto
                    .AxisY2.MinorGrid.Enabled = False
                    ' Only the primary axis draws major grid lines, so the two scales do not
                    ' produce overlapping grids.
                    .AxisY2.MajorGrid.Enabled = False
                    .AxisY2.MinorTickMark.Enabled = True
                    .AxisY2.MajorTickMark.Enabled = True
                    .AxisY2.MajorTickMark.LineColor = System.Drawing.Color.Yellow
                    .AxisY2.MinorTickMark.LineColor = System.Drawing.Color.Yellow
                    .AxisY2.LineColor = System.Drawing.Color.Yellow
                    ' As with the first axis, a flat second line leaves this axis auto-scaled and
                    ' ignores its overrides.
                    If YRange = 0 Then
                        .AxisY2.Minimum = Double.NaN
                        .AxisY2.Maximum = Double.NaN
                    Else
                        .AxisY2.Minimum = L2Min
                        .AxisY2.Maximum = L2Max
                    End If
                    .AxisY2.Title = CY2Name
                    .AxisY2.TitleFont = New System.Drawing.Font("Verdana", 9, System.Drawing.FontStyle.Regular)
                    .AxisY2.TitleForeColor = System.Drawing.Color.Yellow
                    .AxisY2.LabelStyle.ForeColor = System.Drawing.Color.Yellow
                    .AxisY2.LabelStyle.Font = New System.Drawing.Font("Verdana", 9, System.Drawing.FontStyle.Regular)
                End If


            End With
            'Set Chart Style
            With Chart1
                .BackColor = System.Drawing.Color.MidnightBlue
                .BackSecondaryColor = System.Drawing.Color.MidnightBlue
                .BackHatchStyle = System.Web.UI.DataVisualization.Charting.ChartHatchStyle.None
                .BackGradientStyle = System.Web.UI.DataVisualization.Charting.GradientStyle.None
                .BorderColor = System.Drawing.Color.SlateBlue
                .BorderWidth = 1
                .AntiAliasing = System.Web.UI.DataVisualization.Charting.AntiAliasingStyles.All

                ' One title is added per render, and ResetChart removes it afterwards.
                Dim ThisChartTitle As System.Web.UI.DataVisualization.Charting.Title = .Titles.Add("T")
                ThisChartTitle.Alignment = System.Drawing.ContentAlignment.TopCenter
                ThisChartTitle.Font = New System.Drawing.Font("Verdana", 12, System.Drawing.FontStyle.Regular)
                ThisChartTitle.ForeColor = System.Drawing.Color.WhiteSmoke
                ' An empty title falls back to the fixed default, a numeric title is replaced by
                ' the first topic name, and any other text is used as given.
                If Y1Info.Title = "" Then
                    ThisChartTitle.Text = "MQTT Payload Time History"
                ElseIf IsNumeric(Y1Info.Title) Then
                    ThisChartTitle.Text = CYName
                Else
                    ThisChartTitle.Text = Y1Info.Title
                End If

                .Width = iWidth
                .Height = 400
                ' The file name is built from gChartModulo under the html folder, and DisplayChart
                ' points its img tag at the same name under the zalreVex web path. Any old file is
                ' deleted before the new image is saved.
                sChartFile = gHomeseerPath & slash & "html" & slash & "zalreVex" & slash & "plot" & gChartModulo.ToString & ".png"
                If System.IO.File.Exists(sChartFile) Then
                    System.IO.File.Delete(sChartFile)
                End If
                .SaveImage(sChartFile, System.Web.UI.DataVisualization.Charting.ChartImageFormat.Png)

                ThisChartTitle = Nothing
            End With

            ' ResetChart runs before DisplayChart, which reads only the line data and
            ' gChartModulo, so clearing the chart first does not change the summary table.
            If iReturn = ReturnTypes.HTML Then
                ResetChart()
                Return DisplayChart()
            Else
                ResetChart()
                ' Non-HTML callers get only the image file name and must build their own reference
                ' to it.
                Return "plot" & gChartModulo & ".png"
            End If
        Catch ex As Exception
            ' Any failure is logged and turned into an HTML message. The chart is still reset, so
            ' a half-built area or title does not carry into the next render.
            hsCommon.hsWritelogEx("zalreVex Debug", "MakeChart " & sL1Name & " " & sL2Name, ex.Message)
            ResetChart()
            Return "<center>Error Generating Chart: Line " & ex.Message & "</center>"
        End Try
    End Function

    ''' <summary>
    ''' Undoes what a render left on Chart1: every series, the first chart area and the first title.
    ''' Series are removed from the last index down, so each removal targets a valid index. Because
    ''' the series are removed too, MakeChart's Line1 and Line2 lookups need those series placed on
    ''' Chart1 again before the next render. Errors are logged and swallowed.
    ''' </summary>
    Private Sub ResetChart()
        'Reset Chart
        Try
            Do While Chart1.Series.Count > 0
                Chart1.Series.Remove(Chart1.Series(Chart1.Series.Count - 1))
            Loop
            If Chart1.ChartAreas.Count > 0 Then
                Chart1.ChartAreas.Remove(Chart1.ChartAreas(0))
            End If
            If Chart1.Titles.Count > 0 Then
                Chart1.Titles.Remove(Chart1.Titles(0))
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "ResetChart", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the chart image tag followed by a table of each topic's text payload values and the
    ''' numbers they are plotted at.
    ''' </summary>
    Private Function DisplayChart() As String
        ' A single sorted map is reused for both tables and cleared between them. Its keys are the
        ' plotted numbers and its values are the payload texts.
        Dim SortedValueList As New SortedDictionary(Of Integer, String)
        Dim sHTML As StringBuilder
        'returns HTML of chart from png and a summary of plotted data
        'Display Chart
        sHTML = New StringBuilder
        sHTML.Append("<center><p><img src='zalreVex/plot" & gChartModulo.ToString & ".png'></center>")
        'now add the table of values we are charting
        If (Line1info.VSP IsNot Nothing) OrElse (Line2Info.VSP IsNot Nothing) Then
            sHTML.Append("<p><table  align='center' frame='void'><tr>")
            If Line1info.VSP IsNot Nothing AndAlso Line1info.VSP.Count > 0 Then
                ' The first row holds the topic header, and each plotted value then gets its own
                ' row.
                sHTML.Append(FormatCell(HttpUtility.HtmlEncode(Line1info.Topic), "tableheader", "1", "Left"))
                For Each CountPair As KeyValuePair(Of String, Integer) In Line1info.VSP
                    ' The plotted number becomes the key, so the rows are listed in ascending
                    ' order of it. Texts that share a number are listed on its one row.
                    If SortedValueList.ContainsKey(CountPair.Value) Then
                        SortedValueList(CountPair.Value) &= ", " & CountPair.Key
                    Else
                        SortedValueList.Add(CountPair.Value, CountPair.Key)
                    End If
                Next
                For Each CountPair As KeyValuePair(Of Integer, String) In SortedValueList
                    sHTML.Append("</tr><tr>")
                    ' Each row shows the plotted number, a non-breaking space, then the encoded
                    ' payload texts.
                    sHTML.Append(FormatCell(CountPair.Key.ToString & "&nbsp;" & HttpUtility.HtmlEncode(CountPair.Value), "tablecell", "1", "Left"))
                Next
                sHTML.Append("</tr>")
            End If
            If Line2Info.VSP IsNot Nothing AndAlso Line2Info.VSP.Count > 0 Then
                SortedValueList.Clear()
                ' Example: a map of ON to 1, OFF to 0 and on to 1 gives a row for 0 with OFF, then
                ' a row for 1 with ON and on joined by a comma.
                For Each CountPair As KeyValuePair(Of String, Integer) In Line2Info.VSP
                    If SortedValueList.ContainsKey(CountPair.Value) Then
                        SortedValueList(CountPair.Value) &= ", " & CountPair.Key
                    Else
                        SortedValueList.Add(CountPair.Value, CountPair.Key)
                    End If
                Next
                sHTML.Append(FormatCell(HttpUtility.HtmlEncode(Line2Info.Topic), "tableheader", "1", "Left"))
                For Each CountPair As KeyValuePair(Of Integer, String) In SortedValueList
                    sHTML.Append("</tr><tr>")
                    sHTML.Append(FormatCell(CountPair.Key.ToString & "&nbsp;" & HttpUtility.HtmlEncode(CountPair.Value), "tablecell", "1", "Left"))
                Next
                sHTML.Append("</tr>")
            End If
            sHTML.Append("</tr></table>")
        End If
        ' Setting the builder to Nothing only drops the local reference, and the string has
        ' already been taken.
        DisplayChart = sHTML.ToString
        sHTML = Nothing
    End Function
#End Region
#Region "History"
    ''' <summary>
    ''' Writes the history page into fsg: a filter table, the output of FilterHistoryTable, a Show
    ''' button, Prev/Next paging around a page-number div, and an empty HistWindowDiv. When no days
    ''' of history are configured, it writes only a message and returns.
    ''' </summary>
    Private Sub AddHistory(ByVal fsg As System.Text.StringBuilder)
        If gDaysOfHistory <= 0 Then fsg.Append("History can only be displaed when data has been collected.<br>This is controlled by 'Pub-Sub Message History' setting on General Tab under zalreVex Management") : Exit Sub
        ' sHTML refers to the same builder as fsg, so appends through either name land in the same
        ' output, in order.
        Dim sHTML As StringBuilder = fsg
        Dim jbtn As clsJQuery.jqButton
        Dim jct As clsJQuery.jqCheckBox
        Dim jdp As clsJQuery.jqDatePicker
        Dim sbHistPageNumDiv As Text.StringBuilder

        sHTML.Append("<p><table  width='1000'  align='left' frame='void'><tr>")
        sHTML.Append("<td>")
        sHTML.Append("<p><table  width='700'  align='center' frame='void'><tr>")
        sHTML.Append(FormatCell("Filter History by Category", "tableheader", "2", "Center"))
        'filtering by date range
        sHTML.Append("</tr><tr>")
        sHTML.Append(FormatCell("Date Range (Start,End) or (SingleDay)", "tablecell", "1", "Left"))
        ' Control ids are prefixed with MyPageId. The picker accepts several dates separated by
        ' commas and starts from the stored gHistoryDates value.
        jdp = New clsJQuery.jqDatePicker(MyPageId & "HistoryDates", "", "MQTT Setup", False, ",")
        jdp.multipleDates = True
        jdp.allowWildcards = False
        jdp.defaultDate = gHistoryDates
        jdp.size = 20
        jdp.toolTip = "Pick one or two dates that will mark the start and end dates of displayed messages"
        sHTML.Append(FormatCell(jdp.Build, "tablecell", "1", "Left"))
        'check boxes
        'filtering by outbound
        sHTML.Append("</tr><tr>")
        sHTML.Append(FormatCell("Outbound Messages", "tablecell", "1", "Left"))
        jct = New clsJQuery.jqCheckBox(MyPageId & "IncludeOutbound", "Include Published Messages", "MQTT Setup", True, False)
        ' Each checkbox starts from its stored setting, gIncludeOutbound here and gIncludeInbound
        ' below.
        jct.checked = gIncludeOutbound
        jct.toolTip = "Check to include messages published by HS"
        sHTML.Append(FormatCell(jct.Build, "tablecell", "1", "Left"))
        'filtering by inbound
        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Inbound Messages", "tablecell", "1", "Left"))
        jct = New clsJQuery.jqCheckBox(MyPageId & "IncludeInbound", "Include Received Messages", "MQTT Setup", True, False)
        jct.checked = gIncludeInbound
        jct.toolTip = "Check to include messages received via subscription"
        sHTML.Append(FormatCell(jct.Build, "tablecell", "1", "Left"))
        sHTML.Append("</tr></table>")
        sHTML.Append("</td></tr><tr><td>")
        sHTML.Append(clsPageBuilder.DivStart("FilterHistoryDiv", ""))
        ' FilterHistoryTable writes straight into the same builder, so its output lands inside
        ' FilterHistoryDiv.
        FilterHistoryTable(fsg)
        sHTML.Append(clsPageBuilder.DivEnd)
        'Navigation table
        sHTML.Append("</td></tr><tr><td>")
        sHTML.Append("<p><table  align='center' frame='void'><tr>")
        jbtn = New clsJQuery.jqButton(MyPageId & "ShowHistory", "Show Selected History", "MQTT Setup", False)
        jbtn.toolTip = "Press to show message history based upon filters that have been setup"
        sHTML.Append(FormatCell(jbtn.Build, "tableheader", "1", "Center"))
        sHTML.Append("</tr></table>")
        sHTML.Append("</td></tr><tr><td>")
        'Previous Page Button
        sHTML.Append("<p><table  align='center' frame='void'><tr>")
        jbtn = New clsJQuery.jqButton(MyPageId & "HistPrev", "Prev", "MQTT Setup", False)
        jbtn.toolTip = "Click to display previous " & iRowPerPage.ToString & " rows in History Table"
        fsg.Append(FormatCell(jbtn.Build, "tableheader", "1", "Center"))
        'Page number entry
        sbHistPageNumDiv = New Text.StringBuilder
        sbHistPageNumDiv.Append(clsPageBuilder.DivStart("HistPageNumDiv", ""))
        ' The display row is reset to zero before HistDisplayRowEntry renders, so the page-number
        ' entry is built from row zero on each fresh page.
        iHistDisplayRow = 0
        sbHistPageNumDiv.Append(HistDisplayRowEntry)
        sbHistPageNumDiv.Append(clsPageBuilder.DivEnd)
        sHTML.Append(FormatCell(sbHistPageNumDiv.ToString, "tableheader", "1", "Center"))
        sbHistPageNumDiv = Nothing
        jbtn = New clsJQuery.jqButton(MyPageId & "HistNext", "Next", "MQTT Setup", False)
        jbtn.toolTip = "Click to display next " & iRowPerPage.ToString & " rows in History Table"
        sHTML.Append(FormatCell(jbtn.Build, "tableheader", "1", "Center"))
        sHTML.Append("</tr></table>")
        'table will start with first tr before first td data entry
        sHTML.Append("</td></tr><tr><td>")
        'Create. table header
        sHistoryTableHeader = HistoryTableHeader()
        'Empty div is target for history update
        sHTML.Append(clsPageBuilder.DivStart("HistWindowDiv", ""))
        ' The div is left empty here, and the header cached in sHistoryTableHeader is kept for the
        ' later update that fills it.
        sHTML.Append(clsPageBuilder.DivEnd)
        sHTML.Append("</td>")
        sHTML.Append("</tr></table>")

        jct = Nothing
        jbtn = Nothing
        jdp = Nothing
        ' Clearing these locals does not affect fsg, which still holds everything written.
        sHTML = Nothing

    End Sub


#End Region
End Class
