' Stands in for the element classes of the ASP.NET chart control
' (System.Web.UI.DataVisualization.Charting): named collections, series and their points,
' chart areas with their axes, and titles. They only hold what the plug-in sets; Chart.SaveImage
' draws from them. Nothing here touches GDI+ until SaveImage.
Imports System.Drawing

Namespace System.Web.UI.DataVisualization.Charting

    Public MustInherit Class ChartNamedElement
        Public Property Name As String = ""
    End Class

    ''' <summary>Series, ChartAreas and Titles: names are unique, as in the real control.</summary>
    Public Class ChartNamedElementCollection(Of T As {ChartNamedElement, New})
        Implements IEnumerable(Of T)

        Private ReadOnly mItems As New List(Of T)

        Public Function Add(name As String) As T
            If IndexOf(name) >= 0 Then
                Throw New ArgumentException("A chart element with the name '" & name & "' already exists in the '" & GetType(T).Name & "' collection.")
            End If
            Dim item As New T
            item.Name = name
            mItems.Add(item)
            Return item
        End Function

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return mItems(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As T
            Get
                Dim i As Integer = IndexOf(name)
                If i < 0 Then
                    Throw New ArgumentException("A chart element with the name '" & name & "' could not be found in the '" & GetType(T).Name & "' collection.")
                End If
                Return mItems(i)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public Function Remove(item As T) As Boolean
            Return mItems.Remove(item)
        End Function

        Private Function IndexOf(name As String) As Integer
            Return mItems.FindIndex(Function(x) x.Name = name)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    ''' <summary>Style of a series or of one point; empty values on a point mean "as the series".</summary>
    Public Class DataPointCustomProperties
        Inherits ChartNamedElement
        Public Property BackGradientStyle As GradientStyle = GradientStyle.None
        Public Property BackSecondaryColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Empty
        Public Property BorderDashStyle As ChartDashStyle = ChartDashStyle.Solid
        Public Property BorderWidth As Integer = 1
        Public Property Color As Color = Color.Empty
        Public Property Font As Font
        Public Property IsValueShownAsLabel As Boolean
        Public Property Label As String = ""
        Public Property LabelForeColor As Color = Color.Empty
        Public Property MarkerStyle As MarkerStyle = MarkerStyle.None
    End Class

    ''' <summary>One point: X as Double (dates as OLE Automation dates), Y and, for bubbles, size.</summary>
    Public Class DataPoint
        Inherits DataPointCustomProperties
        Public Property XValue As Double
        Public Property YValues As Double() = {0.0}
    End Class

    Public Class DataPointCollection
        Implements IEnumerable(Of DataPoint)

        Private ReadOnly mSeries As Series
        Private ReadOnly mPoints As New List(Of DataPoint)

        Friend Sub New(series As Series)
            mSeries = series
        End Sub

        Public Function AddXY(xValue As Double, yValue As Double) As Integer
            mPoints.Add(New DataPoint With {.XValue = xValue, .YValues = {yValue}})
            Return mPoints.Count - 1
        End Function

        ''' <summary>
        ''' X may be a Date (kept as ToOADate) or a number; the Y values may be numbers or arrays
        ''' of numbers ({y, size} arrives as one array). The first is Y, the second a bubble size.
        ''' </summary>
        Public Function AddXY(xValue As Object, ParamArray yValue As Object()) As Integer
            Dim x As Double
            If TypeOf xValue Is Date Then
                x = CDate(xValue).ToOADate
                If mSeries.XValueType = ChartValueType.Auto Then mSeries.XValueType = ChartValueType.DateTime
            Else
                x = CDbl(xValue)
            End If
            Dim ys As New List(Of Double)
            For Each v As Object In yValue
                If TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    For Each w As Object In CType(v, IEnumerable)
                        ys.Add(CDbl(w))
                    Next
                Else
                    ys.Add(CDbl(v))
                End If
            Next
            If ys.Count = 0 Then ys.Add(0)
            mPoints.Add(New DataPoint With {.XValue = x, .YValues = ys.ToArray})
            Return mPoints.Count - 1
        End Function

        Default Public ReadOnly Property Item(index As Integer) As DataPoint
            Get
                Return mPoints(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mPoints.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of DataPoint) Implements IEnumerable(Of DataPoint).GetEnumerator
            Return mPoints.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mPoints.GetEnumerator()
        End Function
    End Class

    Public Class SmartLabelStyle
        Public Property Enabled As Boolean = True
        Public Property AllowOutsidePlotArea As LabelOutsidePlotAreaStyle = LabelOutsidePlotAreaStyle.No
    End Class

    Public Class Series
        Inherits DataPointCustomProperties

        Public Sub New()
            Points = New DataPointCollection(Me)
        End Sub

        Public ReadOnly Property Points As DataPointCollection
        Public ReadOnly Property EmptyPointStyle As New DataPointCustomProperties
        Public ReadOnly Property SmartLabelStyle As New SmartLabelStyle
        ''' <summary>
        ''' The real Series starts as a Column chart, but this stub starts as Line, and its
        ''' SeriesChartType has no Column member.
        ''' </summary>
        Public Property ChartType As SeriesChartType = SeriesChartType.Line
        Public Property XValueType As ChartValueType = ChartValueType.Auto
        Public Property YValueType As ChartValueType = ChartValueType.Auto
        Public Property YAxisType As AxisType = AxisType.Primary
    End Class

    Public Class LabelStyle
        Public Property Font As Font
        Public Property ForeColor As Color = Color.Black
        ''' <summary>.NET format string for the axis values (dates: "t", "HH:mm", "m" ...).</summary>
        Public Property Format As String = ""
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property LineColor As Color = Color.Black
    End Class

    Public Class TickMark
        Inherits Grid
    End Class

    Public Class Axis
        Public ReadOnly Property LabelStyle As New LabelStyle
        Public ReadOnly Property MajorGrid As New Grid
        Public ReadOnly Property MinorGrid As New Grid With {.Enabled = False}
        Public ReadOnly Property MajorTickMark As New TickMark
        Public ReadOnly Property MinorTickMark As New TickMark With {.Enabled = False}
        Public Property Enabled As AxisEnabled = AxisEnabled.Auto
        ''' <summary>Distance between grid lines; 0 (or too small) lets the drawing pick 5 steps.</summary>
        Public Property Interval As Double
        Public Property IntervalAutoMode As IntervalAutoMode = IntervalAutoMode.FixedCount
        Public Property IntervalType As DateTimeIntervalType = DateTimeIntervalType.Auto
        ''' <summary>For Y axes: an automatic range includes 0.</summary>
        Public Property IsStartedFromZero As Boolean = True
        Public Property LineColor As Color = Color.Black
        ''' <summary>NaN (the default) takes the bound from the data.</summary>
        Public Property Maximum As Double = Double.NaN
        Public Property Minimum As Double = Double.NaN
        Public Property Title As String = ""
        Public Property TitleAlignment As StringAlignment = StringAlignment.Center
        Public Property TitleFont As Font
        Public Property TitleForeColor As Color = Color.Black
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
        Public ReadOnly Property AxisY2 As New Axis
        Public Property BackColor As Color = Color.Empty
        Public Property BackGradientStyle As GradientStyle = GradientStyle.None
        Public Property BackSecondaryColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Black
        ''' <summary>
        ''' The real ChartArea defaults to NotSet, which draws no border, but this stub defaults to
        ''' Solid, and its ChartDashStyle has no NotSet member.
        ''' </summary>
        Public Property BorderDashStyle As ChartDashStyle = ChartDashStyle.Solid
        Public Property ShadowOffset As Integer
    End Class

    Public Class Title
        Inherits ChartNamedElement
        Public Property Alignment As ContentAlignment = ContentAlignment.MiddleCenter
        Public Property Font As Font
        Public Property ForeColor As Color = Color.Black
        Public Property Text As String = ""
    End Class

End Namespace
