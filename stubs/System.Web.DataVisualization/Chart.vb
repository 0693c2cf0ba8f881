' Stands in for System.Web.UI.DataVisualization.Charting.Chart, the ASP.NET chart control,
' which Mono does not ship. It holds the series, areas and titles the plug-in sets up, and
' SaveImage draws them with System.Drawing (libgdiplus under Mono) into a PNG: background,
' titles, one plot area with its axes, grid, labels and axis titles, and each series as a step
' line, line, points or bubbles. Plain, not a faithful copy of the real rendering.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace System.Web.UI.DataVisualization.Charting

    Public Class Chart
        ' Colours for series that were given none.
        Private Shared ReadOnly Palette As Color() = {Color.SteelBlue, Color.OrangeRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple}

        ' Only plain objects are made here: every page object creates a Chart.
        Public ReadOnly Property Series As New ChartNamedElementCollection(Of Series)
        Public ReadOnly Property ChartAreas As New ChartNamedElementCollection(Of ChartArea)
        Public ReadOnly Property Titles As New ChartNamedElementCollection(Of Title)
        Public Property AntiAliasing As AntiAliasingStyles = AntiAliasingStyles.All
        Public Property BackColor As Color = Color.White
        Public Property BackGradientStyle As GradientStyle = GradientStyle.None
        Public Property BackHatchStyle As ChartHatchStyle = ChartHatchStyle.None
        Public Property BackSecondaryColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Empty
        Public Property BorderWidth As Integer = 1
        Public Property Width As Integer = 300
        Public Property Height As Integer = 300

        ''' <summary>Draws the chart and writes it to path as a PNG.</summary>
        Public Sub SaveImage(path As String, format As ChartImageFormat)
            Using bmp As New Bitmap(Math.Max(Width, 1), Math.Max(Height, 1), PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(bmp), defaultFont As New Font(FontFamily.GenericSansSerif, 8)
                    Draw(g, defaultFont)
                End Using
                ' The format argument is ignored, so the file is always written as PNG, unlike the
                ' real Chart, which saves in the ChartImageFormat it is given.
                bmp.Save(path, ImageFormat.Png)
            End Using
        End Sub

        Private Sub Draw(g As Graphics, defaultFont As Font)
            ' Only All turns on smoothing here, so Text or Graphics alone gives no anti-aliasing
            ' at all, unlike the real Chart, which smooths text and graphics separately as the
            ' flags ask.
            If AntiAliasing = AntiAliasingStyles.All Then
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = Global.System.Drawing.Text.TextRenderingHint.AntiAlias
            End If
            Dim whole As New Rectangle(0, 0, Width, Height)
            FillBack(g, whole, BackColor, BackSecondaryColor, BackGradientStyle)

            ' Titles, one under the other at the top.
            Dim top As Single = 5
            For Each t As Title In Titles
                Dim f As Font = If(t.Font, defaultFont)
                Dim size As SizeF = g.MeasureString(t.Text, f)
                Dim x As Single
                Select Case t.Alignment
                    Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                        x = 5
                    Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                        x = Width - size.Width - 5
                    Case Else
                        x = (Width - size.Width) / 2
                End Select
                Using b As New SolidBrush(t.ForeColor)
                    g.DrawString(t.Text, f, b, x, top)
                End Using
                top += size.Height + 2
            Next

            ' Only the first chart area is drawn, and every series is plotted in it whatever area
            ' it names, unlike the real Chart, which lays out each chart area and draws each
            ' series in its own area.
            If ChartAreas.Count > 0 Then DrawArea(g, ChartAreas(0), defaultFont, top)

            If BorderWidth > 0 AndAlso Not BorderColor.IsEmpty Then
                Using p As New Pen(BorderColor, BorderWidth)
                    g.DrawRectangle(p, 0, 0, Width - BorderWidth, Height - BorderWidth)
                End Using
            End If
        End Sub

        ''' <summary>The plot area: every series is drawn in the first area.</summary>
        Private Sub DrawArea(g As Graphics, area As ChartArea, defaultFont As Font, top As Single)
            Dim all As New List(Of Series)(Series)
            Dim hasY2 As Boolean = all.Exists(Function(s) s.YAxisType = AxisType.Secondary)
            Dim xIsDate As Boolean = all.Exists(Function(s) s.XValueType = ChartValueType.DateTime)
            Dim padMarkers As Boolean = all.Exists(Function(s) s.ChartType = SeriesChartType.Bubble OrElse s.ChartType = SeriesChartType.Point)

            ' Ranges: from the axis when set, otherwise from the data of the series on that axis.
            Dim xr = AxisRange(area.AxisX, all, Function(p) p.XValue, Function(s) True, False, padMarkers)
            Dim yr = AxisRange(area.AxisY, all, Function(p) p.YValues(0), Function(s) s.YAxisType = AxisType.Primary, True, padMarkers)
            Dim y2r = AxisRange(area.AxisY2, all, Function(p) p.YValues(0), Function(s) s.YAxisType = AxisType.Secondary, True, padMarkers)
            Dim xTicks = Ticks(xr.Item1, xr.Item2, area.AxisX.Interval)
            Dim yTicks = Ticks(yr.Item1, yr.Item2, area.AxisY.Interval)
            Dim y2Ticks = Ticks(y2r.Item1, y2r.Item2, area.AxisY2.Interval)

            ' Room for labels and axis titles around the plot rectangle.
            Dim xFont As Font = If(area.AxisX.LabelStyle.Font, defaultFont)
            Dim yFont As Font = If(area.AxisY.LabelStyle.Font, defaultFont)
            Dim y2Font As Font = If(area.AxisY2.LabelStyle.Font, defaultFont)
            Dim labelH As Single = g.MeasureString("0", xFont).Height
            Dim yLabelW As Single = MaxLabelWidth(g, yTicks, area.AxisY, False, yFont)
            Dim y2LabelW As Single = If(hasY2, MaxLabelWidth(g, y2Ticks, area.AxisY2, False, y2Font), 0)
            Dim xTitleH As Single = TitleHeight(g, area.AxisX, defaultFont)
            Dim yTitleH As Single = TitleHeight(g, area.AxisY, defaultFont)
            Dim y2TitleH As Single = If(hasY2, TitleHeight(g, area.AxisY2, defaultFont), 0)
            Dim firstXLabel As Single = g.MeasureString(FormatValue(xTicks(0), area.AxisX, xIsDate), xFont).Width
            Dim lastXLabel As Single = g.MeasureString(FormatValue(xTicks(xTicks.Count - 1), area.AxisX, xIsDate), xFont).Width
            Dim left As Single = 8 + yTitleH + yLabelW + 6
            left = Math.Max(left, 5 + firstXLabel / 2)
            Dim right As Single = Width - 8 - If(hasY2, y2LabelW + y2TitleH + 6, 0)
            right = Math.Min(right, Width - 5 - lastXLabel / 2)
            Dim plotTop As Single = top + 8
            Dim bottom As Single = Height - 8 - xTitleH - labelH - 6
            If right - left < 10 OrElse bottom - plotTop < 10 Then Return
            Dim plot As New RectangleF(left, plotTop, right - left, bottom - plotTop)

            FillBack(g, Rectangle.Round(plot), area.BackColor, area.BackSecondaryColor, area.BackGradientStyle)

            Dim px = Function(v As Double) CSng(plot.Left + (v - xr.Item1) / (xr.Item2 - xr.Item1) * plot.Width)
            Dim py = Function(v As Double) CSng(plot.Bottom - (v - yr.Item1) / (yr.Item2 - yr.Item1) * plot.Height)
            Dim py2 = Function(v As Double) CSng(plot.Bottom - (v - y2r.Item1) / (y2r.Item2 - y2r.Item1) * plot.Height)

            ' Grid lines, tick marks and labels.
            For Each v As Double In xTicks
                Dim x As Single = px(v)
                If area.AxisX.MajorGrid.Enabled Then DrawLine(g, area.AxisX.MajorGrid.LineColor, x, plot.Top, x, plot.Bottom)
                If area.AxisX.MajorTickMark.Enabled Then DrawLine(g, area.AxisX.MajorTickMark.LineColor, x, plot.Bottom, x, plot.Bottom + 4)
                Dim s As String = FormatValue(v, area.AxisX, xIsDate)
                DrawText(g, s, xFont, area.AxisX.LabelStyle.ForeColor, x - g.MeasureString(s, xFont).Width / 2, plot.Bottom + 5)
            Next
            For Each v As Double In yTicks
                Dim y As Single = py(v)
                If area.AxisY.MajorGrid.Enabled Then DrawLine(g, area.AxisY.MajorGrid.LineColor, plot.Left, y, plot.Right, y)
                If area.AxisY.MajorTickMark.Enabled Then DrawLine(g, area.AxisY.MajorTickMark.LineColor, plot.Left - 4, y, plot.Left, y)
                Dim s As String = FormatValue(v, area.AxisY, False)
                DrawText(g, s, yFont, area.AxisY.LabelStyle.ForeColor, plot.Left - 5 - g.MeasureString(s, yFont).Width, y - labelH / 2)
            Next
            If hasY2 Then
                For Each v As Double In y2Ticks
                    Dim y As Single = py2(v)
                    If area.AxisY2.MajorGrid.Enabled Then DrawLine(g, area.AxisY2.MajorGrid.LineColor, plot.Left, y, plot.Right, y)
                    If area.AxisY2.MajorTickMark.Enabled Then DrawLine(g, area.AxisY2.MajorTickMark.LineColor, plot.Right, y, plot.Right + 4, y)
                    DrawText(g, FormatValue(v, area.AxisY2, False), y2Font, area.AxisY2.LabelStyle.ForeColor, plot.Right + 5, y - labelH / 2)
                Next
            End If

            ' Axis titles: X below its labels, Y turned on the left, Y2 turned on the right.
            If area.AxisX.Title <> "" Then
                Dim f As Font = If(area.AxisX.TitleFont, defaultFont)
                Dim w As Single = g.MeasureString(area.AxisX.Title, f).Width
                Dim x As Single
                Select Case area.AxisX.TitleAlignment
                    Case StringAlignment.Near : x = plot.Left
                    Case StringAlignment.Far : x = plot.Right - w
                    Case Else : x = plot.Left + (plot.Width - w) / 2
                End Select
                DrawText(g, area.AxisX.Title, f, area.AxisX.TitleForeColor, x, plot.Bottom + 6 + labelH)
            End If
            DrawAxisTitle(g, area.AxisY, defaultFont, 6 + yTitleH / 2, plot, -90)
            If hasY2 Then DrawAxisTitle(g, area.AxisY2, defaultFont, Width - 6 - y2TitleH / 2, plot, 90)

            ' Series, clipped to the plot rectangle.
            Dim maxBubble As Double = 0
            For Each s As Series In all
                If s.ChartType = SeriesChartType.Bubble Then
                    For Each p As DataPoint In s.Points
                        If p.YValues.Length > 1 Then maxBubble = Math.Max(maxBubble, Math.Abs(p.YValues(1)))
                    Next
                End If
            Next
            g.SetClip(plot)
            Dim index As Integer = 0
            For Each s As Series In all
                Dim seriesColor As Color = If(s.Color.IsEmpty, Palette(index Mod Palette.Length), s.Color)
                Dim toY = If(s.YAxisType = AxisType.Secondary, py2, py)
                Dim pts As New List(Of PointF)
                For Each p As DataPoint In s.Points
                    pts.Add(New PointF(px(p.XValue), toY(p.YValues(0))))
                Next
                Using pen As New Pen(seriesColor, Math.Max(1, s.BorderWidth))
                    ' Only Dash changes the pen, so Dot, DashDot and the other dash styles draw as
                    ' solid lines here, unlike the real Chart, which draws each dash style.
                    If s.BorderDashStyle = ChartDashStyle.Dash Then pen.DashStyle = DashStyle.Dash
                    ' Only Line and StepLine get connecting lines. Other chart types, such as
                    ' Column or Area, get no bars or fills here, only the markers drawn below,
                    ' unlike the real Chart, which renders each chart type.
                    Select Case s.ChartType
                        Case SeriesChartType.Line
                            If pts.Count > 1 Then g.DrawLines(pen, pts.ToArray)
                        Case SeriesChartType.StepLine
                            If pts.Count > 1 Then
                                Dim steps As New List(Of PointF) From {pts(0)}
                                For i As Integer = 1 To pts.Count - 1
                                    steps.Add(New PointF(pts(i).X, pts(i - 1).Y))
                                    steps.Add(pts(i))
                                Next
                                g.DrawLines(pen, steps.ToArray)
                            End If
                    End Select
                End Using
                For i As Integer = 0 To pts.Count - 1
                    Dim p As DataPoint = s.Points(i)
                    Dim pColor As Color = If(p.Color.IsEmpty, seriesColor, p.Color)
                    Dim marker As MarkerStyle = If(p.MarkerStyle <> MarkerStyle.None, p.MarkerStyle, s.MarkerStyle)
                    Dim diameter As Single = 0
                    If s.ChartType = SeriesChartType.Bubble Then
                        Dim size As Double = If(p.YValues.Length > 1, Math.Abs(p.YValues(1)), 1)
                        diameter = CSng(Math.Max(4, If(maxBubble > 0, size / maxBubble, 1) * 0.15 * Math.Min(plot.Width, plot.Height)))
                    ElseIf s.ChartType = SeriesChartType.Point OrElse marker <> MarkerStyle.None Then
                        diameter = 7
                    End If
                    If diameter > 0 Then
                        Dim r As New RectangleF(pts(i).X - diameter / 2, pts(i).Y - diameter / 2, diameter, diameter)
                        Dim border As Color = If(p.BorderColor.IsEmpty, s.BorderColor, p.BorderColor)
                        Using b As New SolidBrush(pColor)
                            ' Square is the only marker shape besides the filled ellipse used for
                            ' every other style, unlike the real Chart, which also draws diamonds,
                            ' triangles, crosses and stars.
                            If marker = MarkerStyle.Square Then g.FillRectangle(b, r) Else g.FillEllipse(b, r)
                        End Using
                        If Not border.IsEmpty AndAlso s.BorderWidth > 0 Then
                            Using pen As New Pen(border, s.BorderWidth)
                                If marker = MarkerStyle.Square Then g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height) Else g.DrawEllipse(pen, r)
                            End Using
                        End If
                    End If
                    ' Point label: its Label text, or the Y value when asked for.
                    Dim text As String = If(p.Label <> "", p.Label, s.Label)
                    If text = "" AndAlso (p.IsValueShownAsLabel OrElse s.IsValueShownAsLabel) Then text = FormatValue(p.YValues(0), New Axis, False)
                    If text <> "" Then
                        Dim f As Font = If(p.Font, If(s.Font, defaultFont))
                        Dim labelColor As Color = If(p.LabelForeColor.IsEmpty, If(s.LabelForeColor.IsEmpty, Color.Black, s.LabelForeColor), p.LabelForeColor)
                        Dim size As SizeF = g.MeasureString(text, f)
                        Dim y As Single = If(s.ChartType = SeriesChartType.Bubble, pts(i).Y - size.Height / 2, pts(i).Y - diameter / 2 - size.Height)
                        DrawText(g, text, f, labelColor, pts(i).X - size.Width / 2, y)
                    End If
                Next
                index += 1
            Next
            g.ResetClip()

            ' Axis lines and the area border.
            DrawLine(g, area.AxisX.LineColor, plot.Left, plot.Bottom, plot.Right, plot.Bottom)
            DrawLine(g, area.AxisY.LineColor, plot.Left, plot.Top, plot.Left, plot.Bottom)
            If hasY2 Then DrawLine(g, area.AxisY2.LineColor, plot.Right, plot.Top, plot.Right, plot.Bottom)
            If Not area.BorderColor.IsEmpty Then
                Using pen As New Pen(area.BorderColor)
                    If area.BorderDashStyle = ChartDashStyle.Dash Then pen.DashStyle = DashStyle.Dash
                    g.DrawRectangle(pen, plot.X, plot.Y, plot.Width, plot.Height)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Minimum and maximum of an axis: Minimum/Maximum when set, else the data of the chosen
        ''' series (Y axes include 0 when IsStartedFromZero; markers get some margin). A range
        ''' of zero width is widened.
        ''' </summary>
        Private Shared Function AxisRange(axis As Axis, all As List(Of Series), value As Func(Of DataPoint, Double),
                                          uses As Func(Of Series, Boolean), isY As Boolean, padMarkers As Boolean) As Tuple(Of Double, Double)
            Dim lo As Double = Double.MaxValue
            Dim hi As Double = Double.MinValue
            For Each s As Series In all
                If uses(s) Then
                    For Each p As DataPoint In s.Points
                        Dim v As Double = value(p)
                        If Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v) Then
                            lo = Math.Min(lo, v)
                            hi = Math.Max(hi, v)
                        End If
                    Next
                End If
            Next
            If lo > hi Then
                lo = 0
                hi = 1
            End If
            If isY AndAlso axis.IsStartedFromZero Then
                lo = Math.Min(lo, 0)
                hi = Math.Max(hi, 0)
            End If
            If padMarkers Then
                Dim pad As Double = (hi - lo) * 0.05
                lo -= pad
                hi += pad
            End If
            If Not Double.IsNaN(axis.Minimum) Then lo = axis.Minimum
            If Not Double.IsNaN(axis.Maximum) Then hi = axis.Maximum
            If hi <= lo Then
                Dim half As Double = If(lo = 0, 1, Math.Abs(lo) * 0.1)
                lo -= half
                hi += half
            End If
            Return Tuple.Create(lo, hi)
        End Function

        ''' <summary>Label positions: min, then every Interval, then max; or 5 even steps.</summary>
        Private Shared Function Ticks(lo As Double, hi As Double, interval As Double) As List(Of Double)
            Dim list As New List(Of Double) From {lo}
            ' A set Interval that would give more than 20 steps is dropped in favour of five even
            ' steps, and both range ends are always labelled, unlike the real Chart, which follows
            ' a set Interval.
            If interval > 0 AndAlso (hi - lo) / interval <= 20 Then
                Dim v As Double = Math.Floor(lo / interval) * interval + interval
                While v < hi - interval * 0.3
                    If v > lo + interval * 0.3 Then list.Add(v)
                    v += interval
                End While
            Else
                For i As Integer = 1 To 4
                    list.Add(lo + (hi - lo) * i / 5)
                Next
            End If
            list.Add(hi)
            Return list
        End Function

        Private Shared Function FormatValue(v As Double, axis As Axis, isDate As Boolean) As String
            Dim fmt As String = axis.LabelStyle.Format
            If isDate Then
                Return Date.FromOADate(v).ToString(If(fmt = "", "g", fmt))
            End If
            If fmt <> "" Then Return v.ToString(fmt)
            Return Math.Round(v, 4).ToString()
        End Function

        Private Shared Function MaxLabelWidth(g As Graphics, ticks As List(Of Double), axis As Axis, isDate As Boolean, f As Font) As Single
            Dim w As Single = 0
            For Each v As Double In ticks
                w = Math.Max(w, g.MeasureString(FormatValue(v, axis, isDate), f).Width)
            Next
            Return w
        End Function

        Private Shared Function TitleHeight(g As Graphics, axis As Axis, defaultFont As Font) As Single
            If axis.Title = "" Then Return 0
            Return g.MeasureString(axis.Title, If(axis.TitleFont, defaultFont)).Height
        End Function

        Private Shared Sub DrawAxisTitle(g As Graphics, axis As Axis, defaultFont As Font, centreX As Single, plot As RectangleF, angle As Single)
            If axis.Title = "" Then Return
            Dim f As Font = If(axis.TitleFont, defaultFont)
            Dim size As SizeF = g.MeasureString(axis.Title, f)
            Dim state As GraphicsState = g.Save()
            g.TranslateTransform(centreX, plot.Top + plot.Height / 2)
            g.RotateTransform(angle)
            DrawText(g, axis.Title, f, axis.TitleForeColor, -size.Width / 2, -size.Height / 2)
            g.Restore(state)
        End Sub

        Private Shared Sub FillBack(g As Graphics, r As Rectangle, color As Color, secondary As Color, style As GradientStyle)
            If color.IsEmpty OrElse r.Width <= 0 OrElse r.Height <= 0 Then Return
            ' Only TopBottom gives a gradient, and every other gradient style fills solid, unlike
            ' the real Chart, which draws each gradient style. BackHatchStyle is never used, so
            ' hatching is not drawn either.
            If style = GradientStyle.TopBottom AndAlso Not secondary.IsEmpty Then
                Using b As New LinearGradientBrush(r, color, secondary, LinearGradientMode.Vertical)
                    g.FillRectangle(b, r)
                End Using
            Else
                Using b As New SolidBrush(color)
                    g.FillRectangle(b, r)
                End Using
            End If
        End Sub

        Private Shared Sub DrawLine(g As Graphics, color As Color, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
            If color.IsEmpty Then Return
            Using p As New Pen(color)
                g.DrawLine(p, x1, y1, x2, y2)
            End Using
        End Sub

        Private Shared Sub DrawText(g As Graphics, s As String, f As Font, color As Color, x As Single, y As Single)
            Using b As New SolidBrush(If(color.IsEmpty, Color.Black, color))
                g.DrawString(s, f, b, x, y)
            End Using
        End Sub
    End Class

End Namespace
