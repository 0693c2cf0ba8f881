' Stand-in for HomeSeer's HomeSeerAPI library (not the real library): value/status pairs,
' value/graphic pairs and device controls.

Imports System.Runtime.CompilerServices

<Assembly: InternalsVisibleTo("HSCF")>

Namespace HomeSeerAPI

    Public Class VSVGPairs

        Public Enum VSVGPairType
            SingleValue = 1
            Range = 2
        End Enum

        ''' <summary>Where a control is drawn: row and column.</summary>
        <Serializable>
        Public Structure RenderLocation
            Public Row As Integer
            Public Column As Integer
        End Structure

        ''' <summary>A value/status pair: a single value or a range of values, with its status text
        ''' and, when it is a control pair, how its control is drawn and used.</summary>
        <Serializable>
        Public Class VSPair
            Friend ReadOnly StatusControl As ePairStatusControl

            Public Sub New(statusControl As ePairStatusControl)
                Me.StatusControl = statusControl
            End Sub

            Public Property PairType As VSVGPairType = VSVGPairType.SingleValue
            Public Property Value As Double
            Public Property Status As String = ""
            Public Property ControlUse As ePairControlUse = ePairControlUse.Not_Specified
            Public Property Render As Enums.CAPIControlType = Enums.CAPIControlType.Not_Specified
            Public Render_Location As RenderLocation
            Public Property RangeStart As Double
            Public Property RangeEnd As Double
            Public Property IncludeValues As Boolean = True
            Public Property ValueOffset As Double
            Public Property RangeStatusPrefix As String = ""
            Public Property RangeStatusSuffix As String = ""
            Public Property RangeStatusDecimals As Integer

            Friend ReadOnly Property IsStatus As Boolean
                Get
                    Return StatusControl = ePairStatusControl.Status OrElse StatusControl = ePairStatusControl.Both
                End Get
            End Property

            Friend ReadOnly Property IsControl As Boolean
                Get
                    Return StatusControl = ePairStatusControl.Control OrElse StatusControl = ePairStatusControl.Both
                End Get
            End Property

            Friend Function Matches(v As Double) As Boolean
                If PairType = VSVGPairType.Range Then Return v >= RangeStart AndAlso v <= RangeEnd
                Return v = Value
            End Function

            ''' <summary>The status text for a value this pair matches. A range gives prefix, the value
            ''' plus ValueOffset with RangeStatusDecimals decimals (when IncludeValues), and suffix.</summary>
            Friend Function StatusText(v As Double) As String
                If PairType <> VSVGPairType.Range Then Return If(Status, "")
                Dim s As String = If(RangeStatusPrefix, "")
                If IncludeValues Then
                    s &= (v + ValueOffset).ToString("F" & Math.Max(0, RangeStatusDecimals).ToString, Globalization.CultureInfo.InvariantCulture)
                End If
                Return s & If(RangeStatusSuffix, "")
            End Function
        End Class

        ''' <summary>A value/graphic pair: the image shown for a value.</summary>
        <Serializable>
        Public Class VGPair
            Public Property PairType As VSVGPairType = VSVGPairType.SingleValue
            Public Property Set_Value As Double
            Public Property Graphic As String = ""
        End Class

    End Class

    Public Class CAPI

        ''' <summary>The range of values a range control accepts.</summary>
        <Serializable>
        Public Class ValueRange
            Public Property RangeStart As Double
            Public Property RangeEnd As Double
        End Class

        ''' <summary>One control of a device, as CAPIGetControl gives it and CAPIControlHandler takes it.
        ''' Range is Nothing for a single-value control.</summary>
        <Serializable>
        Public Class CAPIControl
            Public Property Ref As Integer
            Public Property Label As String = ""
            Public Property ControlType As Enums.CAPIControlType = Enums.CAPIControlType.Not_Specified
            Public Property ControlValue As Double
            Public Property ControlString As String = ""
            Public Property ControlUse As ePairControlUse = ePairControlUse.Not_Specified
            Public Property Range As ValueRange
        End Class

    End Class

    ''' <summary>A link to a plug-in page, registered with RegisterLink or RegisterConfigLink.</summary>
    <Serializable>
    Public Class WebPageDesc
        Public plugInName As String = ""
        Public plugInInstance As String = ""
        Public link As String = ""
        Public linktext As String = ""
        Public page_title As String = ""
    End Class

    ''' <summary>One search hit a plug-in returns from Search.</summary>
    <Serializable>
    Public Class SearchReturn
    End Class

End Namespace
