' Stands in for the enumerations of the ASP.NET chart control
' (System.Web.UI.DataVisualization.Charting), which Mono does not ship. Only the names the
' plug-in uses are here (plus Line and Point, which the drawing also knows).
Namespace System.Web.UI.DataVisualization.Charting

    Public Enum SeriesChartType
        Point
        Line
        StepLine
        Bubble
    End Enum

    Public Enum AxisType
        Primary
        Secondary
    End Enum

    ''' <summary>Auto means "as added": a Date given to AddXY turns it into DateTime.</summary>
    Public Enum ChartValueType
        Auto
        [Double]
        DateTime
    End Enum

    Public Enum GradientStyle
        None
        TopBottom
    End Enum

    Public Enum ChartDashStyle
        Solid
        Dash
    End Enum

    Public Enum MarkerStyle
        None
        Square
        Circle
    End Enum

    Public Enum LabelOutsidePlotAreaStyle
        No
    End Enum

    Public Enum DateTimeIntervalType
        Auto
        Minutes
        Hours
        Days
    End Enum

    Public Enum IntervalAutoMode
        FixedCount
        VariableCount
    End Enum

    Public Enum AxisEnabled
        Auto
    End Enum

    Public Enum ChartHatchStyle
        None
    End Enum

    <Flags>
    Public Enum AntiAliasingStyles
        None = 0
        All = 3
    End Enum

    Public Enum ChartImageFormat
        Png
    End Enum

End Namespace
