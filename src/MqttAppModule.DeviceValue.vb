' Applies an incoming MQTT report to a HomeSeer device and builds per-level lists of topic
' segments. SetDeviceValueString extracts a value from the payload with ApplyRegEx. For devices
' whose interface is this plugin, it writes a number, text, colour or VGP value, with optional
' expression, smoothing, rate and accumulator devices and history saves. For other devices it
' hands the value to CAPIControl, which triggers a matching control. BuildSegmentDictionaries and
' BuildHistoryDictionaries rebuild arrays of string lists from the receive and send dictionaries
' through BuildSegmentDictionary, raising and lowering busy counters around each walk and retrying
' from empty lists after a failure.
Imports HomeSeerAPI

Partial Module MqttAppModule




#Region "Set Homeseer Device"


    ''' <summary>
    ''' Returns the reference of the single associated device when the device is a plugin device
    ''' with exactly one association and a Child relationship. Other plugin devices return -1. Every
    ''' other path returns 0: a negative iRef, a device that is not found, or a device of another
    ''' interface.
    ''' </summary>
    Public Function SetDeviceValueString(iRef As Integer, oMQTT As MqttReport) As Integer

        Dim iChildRef As Integer = 0

        Dim sPayload As String = oMQTT.Payload
        Dim parts() As String = oMQTT.Regex

        ' Runs before the Try, so an exception raised while extracting the value is not handled by
        ' this method's Catch.
        Dim sValue As String = ApplyRegEx(parts, sPayload)


        Try

            ' The parsed number is the default numeric value for the Number case, and it is what
            ' CAPIControl compares against control values and ranges.
            Dim nValue As Double = hsCommon.InternationalDecimal(sValue)

            Dim bDeviceChanged As Boolean = False

            ' DeviceAccessed and bDeviceChanged are ORed at the end to decide whether the device's
            ' last-change time is stamped. ValueChanged starts True and is only cleared when
            ' CAPIControl finds no matching control.
            Dim DeviceAccessed As Boolean = False
            Dim ValueChanged As Boolean = True


            If gDebugLog Then

                hsCommon.hsWritelog(PLUGIN_DEBUG, "Update Accepted " & iRef.ToString & " to " & sValue & " StatusType=" & oMQTT.StatusType.ToString)

            End If

            If iRef > -1 Then

                Dim oDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)


                If Not oDev Is Nothing Then

                    ' True unless the device is flagged so that a set must not change its
                    ' last-change time.
                    DeviceAccessed = (Not oDev.MISC_Check(Nothing, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE))

                    ' Captured before any write. It is the previous value used by the smoothing
                    ' filter, the rate delta and the change tests, and it is the fallback value in
                    ' the Text case.
                    Dim dSourceValue As Double = oDev.devValue(Nothing)

                    If oDev.Interface(Nothing) = PLUGIN_NAME Then

                        If gDebugLog Then
                            hsCommon.hsWritelog(PLUGIN_DEBUG, "Updating Device from " & dSourceValue.ToString & " PayloadNumeric=" & IsNumeric(sValue))

                        End If

                        ' Only a device with exactly one associated device and a Child
                        ' relationship yields a child reference.
                        If oDev.AssociatedDevices_Count(Nothing) = 1 AndAlso oDev.Relationship(Nothing) = Enums.eRelationship.Child Then

                            Dim rAry() As Integer = oDev.AssociatedDevices(Nothing)

                            iChildRef = rAry(0)
                        End If

                        ' Separates plugin devices without a single child (-1) from the paths that
                        ' never reach this branch (0).
                        If iChildRef = 0 Then iChildRef = -1

                        Select Case oMQTT.StatusType

                            Case MqttAppModule.StatusTypes.Number

                                Dim oTransform As MqttAppModule.Transform = oMQTT.Transform

                                If oTransform.Expression <> "" Then

                                    ' The whole expression is upper-cased before $$PAYLOAD: is
                                    ' replaced with the extracted value, so the token matches in
                                    ' any case, but every other literal in the expression is
                                    ' upper-cased too. A non-numeric result becomes 0.
                                    Dim oValue As Object = ApplyExpression(ExpandedPayload(Replace(oTransform.Expression.ToUpper, "$$PAYLOAD:", sValue), oMQTT, False, ""))

                                    If IsNumeric(oValue) Then
                                        nValue = oValue
                                    Else
                                        nValue = 0
                                    End If

                                Else

                                    ' The filter is skipped when an expression is set. A
                                    ' sensitivity below 1 blends the old and new values: previous
                                    ' 20, new reading 30 and sensitivity 0.25 give 20*0.75 +
                                    ' 30*0.25 = 22.5. A sensitivity of 1 or more keeps the raw
                                    ' reading.
                                    Dim Sensitivity = oTransform.FilterSensitivity

                                    If Sensitivity < 1 Then
                                        nValue = dSourceValue * (1 - Sensitivity) + nValue * Sensitivity

                                    End If

                                End If


                                Dim dAccumValue As Double

                                Dim keepHistory As Boolean = oMQTT.Chart

                                ' A RateDevice of -1 disables the rate calculation.
                                If oTransform.RateDevice <> -1 Then

                                    Dim iRateRef As Integer = oTransform.RateDevice

                                    ' The rate is the change from the stored value divided by the
                                    ' whole seconds since the device last changed. Both inputs are
                                    ' read before this method writes the new value and stamps the
                                    ' last-change time further down, so that order must be kept.
                                    Dim RateAmount = nValue - dSourceValue
                                    Dim RateTime = DateDiff(DateInterval.Second, hs.DeviceLastChangeRef(iRef), Now)

                                    ' A report in the same second as the last change gives a
                                    ' RateTime of 0, and the rate step is then skipped entirely
                                    ' rather than dividing by zero.
                                    If RateTime > 0 Then

                                        RateAmount /= RateTime

                                        Dim oRateDev As Scheduler.Classes.DeviceClass
                                        oRateDev = hs.GetDeviceByRef(iRateRef)

                                        Dim rValue As Double

                                        If Not oRateDev Is Nothing Then

                                            Dim dRateSource As Double = oRateDev.devValue(Nothing)

                                            Dim RateSensitivity = oTransform.RateSensitivity

                                            ' The rate is per second. Interval 1 multiplies by 60
                                            ' and interval 2 by 3600; any other value keeps it per
                                            ' second. For example, 100 to 160 over 30 s is 2,
                                            ' which becomes 120 or 7200.
                                            Select Case oTransform.RateInterval
                                                Case RateIntervals.PerMinute
                                                    RateAmount *= 60
                                                Case RateIntervals.PerHour
                                                    RateAmount *= (60 * 60)

                                            End Select

                                            ' The rate device is smoothed with the same blend as
                                            ' the main value. A current rate of 100, a new rate of
                                            ' 120 and sensitivity 0.5 give 110.
                                            rValue = dRateSource * (1 - RateSensitivity) + RateAmount * RateSensitivity

                                            hs.SetDeviceValueByRef(iRateRef, rValue, True)

                                        Else
                                            ' When the rate device cannot be found, the raw rate
                                            ' is not written to any device but can still be saved
                                            ' to history below.
                                            rValue = RateAmount

                                        End If

                                        If keepHistory Then
                                            Database.SaveRef(iRateRef, Math.Round(rValue, 2))
                                        End If
                                    End If

                                End If

                                If oTransform.AccumDevice <> -1 Then

                                    Dim iAccumRef As Integer = oTransform.AccumDevice

                                    ' In ResetDelta mode the accumulator holds the reading minus
                                    ' the stored midnight baseline: a meter reading of 1520
                                    ' against a baseline of 1500 gives 20. In the other mode each
                                    ' report adds its value to the accumulator's current value, so
                                    ' 40 plus a report of 5 gives 45.
                                    If oTransform.AccumReset = AccumTypes.ResetDelta Then
                                        dAccumValue = nValue - oTransform.AccumMidnight
                                        hs.SetDeviceValueByRef(iAccumRef, dAccumValue, True)

                                    Else

                                        Dim oAccumDev As Scheduler.Classes.DeviceClass
                                        oAccumDev = hs.GetDeviceByRef(iAccumRef)

                                        If Not oAccumDev Is Nothing Then

                                            dAccumValue = nValue + oAccumDev.devValue(Nothing)
                                            hs.SetDeviceValueByRef(iAccumRef, dAccumValue, True)

                                        End If
                                    End If

                                    If keepHistory Then
                                        Database.SaveRef(iAccumRef, dAccumValue)
                                    End If

                                End If


                                'Save value even if same in case last update failed
                                bDeviceChanged = (nValue <> dSourceValue)
                                ' Rate and accumulator are computed first, because they depend on
                                ' the old value and old last-change time that this write replaces.
                                hs.SetDeviceValueByRef(iRef, nValue, True)
                                If keepHistory Then
                                    Database.SaveRef(iRef, nValue)
                                End If

                            ' Text reports update the device string and also rewrite the numeric
                            ' value.
                            Case MqttAppModule.StatusTypes.Text


                                Dim oTransform As MqttAppModule.Transform = oMQTT.Transform

                                Dim sTextValue As String

                                If oTransform.Expression <> "" Then

                                    ' Unlike the Number case, the expression result is taken as
                                    ' text without any numeric check.
                                    sTextValue = ApplyExpression(ExpandedPayload(Replace(oTransform.Expression.ToUpper, "$$PAYLOAD:", sValue), oMQTT, False, "")).ToString

                                Else

                                    sTextValue = sValue

                                End If

                                Dim sDeviceString As String = hs.DeviceString(iRef)

                                ' The device string is only written when it differs, and that same
                                ' comparison drives the last-change stamp.
                                bDeviceChanged = (sDeviceString <> sTextValue)
                                If bDeviceChanged Then hs.SetDeviceString(iRef, sTextValue, False)

                                ' A numeric text such as "21.5" also sets the device value.
                                ' Non-numeric text rewrites the previous value unchanged.
                                If IsNumeric(sTextValue) Then
                                    hs.SetDeviceValueByRef(iRef, CDbl(sTextValue), True)
                                Else
                                    hs.SetDeviceValueByRef(iRef, dSourceValue, True)
                                End If


                            Case MqttAppModule.StatusTypes.ColorPicker, MqttAppModule.StatusTypes.ColorXY

                                ' Only exactly six-character values are parsed. Empty or other
                                ' lengths leave the device untouched, and in that case
                                ' bDeviceChanged stays False.
                                If sValue <> "" Then

                                    If sValue.Length = 6 Then

                                        ' Extract the last 6 characters of the string
                                        Dim hexValue As String = sValue.Substring(sValue.Length - 6, 6)

                                        ' Each two-character pair is read as base-16 and packed as
                                        ' red<<16 + green<<8 + blue. For example "FF8000" gives
                                        ' 255*65536 + 128*256 + 0 = 16744448. A non-hex character
                                        ' throws here, and the error is logged without writing.
                                        Try

                                            ' Parse each byte from the hex string
                                            Dim redByte As Integer = Convert.ToInt32(hexValue.Substring(0, 2), 16)
                                            Dim greenByte As Integer = Convert.ToInt32(hexValue.Substring(2, 2), 16)
                                            Dim blueByte As Integer = Convert.ToInt32(hexValue.Substring(4, 2), 16)

                                            ' Combine the bytes into an integer
                                            Dim rgbValue As Int32 = (redByte << 16) + (greenByte << 8) + blueByte

                                            ' Output the RGB integer
                                            If gDebugLog Then hsCommon.hsWritelog(PLUGIN_DEBUG, "RGB " & sValue & " saved as " & rgbValue.ToString)

                                            hs.SetDeviceValueByRef(iRef, rgbValue, True)

                                        Catch ex As System.Exception

                                            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "SetDeviceValueString RGB " & sValue, ex.Message)

                                        End Try

                                    Else
                                        If gDebugLog Then hsCommon.hsWritelog(PLUGIN_DEBUG, "RGB " & sValue & " is not valid format and ignored")

                                    End If

                                End If


                            Case Else
                                ' VGPValue turns the text into the number written to the device.
                                nValue = oMQTT.VGPValue(sValue)
                                bDeviceChanged = (nValue <> dSourceValue)
                                hs.SetDeviceValueByRef(iRef, nValue, True)

                        End Select

                    Else


                        ' Devices of other interfaces use a different expression route: the
                        ' expression is not upper-cased, no $$PAYLOAD: replacement is done here,
                        ' and it is evaluated directly with the Eval3 VB-syntax evaluator extended
                        ' with EvalFunctions.
                        Dim oTransform As MqttAppModule.Transform = oMQTT.Transform

                        If oTransform.Expression <> "" Then

                            Dim oEval As New Eval3.Evaluator(Eval3.eParserSyntax.Vb, False)
                            oEval.AddEnvironmentFunctions(New EvalFunctions)

                            Dim op As Eval3.opCode = Nothing

                            Dim expanded As String = ExpandedPayload(oTransform.Expression, oMQTT, False, "")

                            op = oEval.Parse(expanded)

                            Dim oResult As Object = op.value

                            ' When evaluation yields Nothing, this is logged and the
                            ' regex-extracted value and number are kept.
                            If oResult Is Nothing Then
                                hsCommon.hsWritelog(PLUGIN_DEBUG, "Expression " & oTransform.Expression & " does not evaluate with input " & expanded)
                            Else
                                sValue = oResult.ToString
                                nValue = hsCommon.InternationalDecimal(sValue)
                            End If

                        End If

                        ' The first element reports whether a control matched and was triggered.
                        ' The second is CAPIControl's accessed flag, which is used here as the
                        ' change flag.
                        Dim rlt As Boolean() = CAPIControl(iRef, sValue, nValue)
                        ValueChanged = rlt(0)
                        bDeviceChanged = rlt(1)

                        ' Read after the control handler ran, so a value changed by the control is
                        ' detected against the value captured at the start.
                        Dim dTargetValue As Double = oDev.devValue(Nothing)

                        If Not ValueChanged Then
                            hsCommon.hsWritelog(PLUGIN_NAME, "Unable to find CAPI control " & sValue & " for device " & iRef.ToString)

                        Else

                            bDeviceChanged = bDeviceChanged Or (dTargetValue <> dSourceValue)

                        End If


                    End If

                End If

            End If

            ' Either a value or string change, or a device without the no-last-change flag, stamps
            ' the last-change time with the current time.
            If DeviceAccessed = True Or bDeviceChanged = True Then
                hs.SetDeviceLastChange(iRef, Now)
            End If

            SetDeviceValueString = iChildRef

        Catch ex As Exception

            ' Logs the payload, the regex pattern parts and the extracted value, then returns
            ' whatever child reference had been found before the failure.
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "SetDevcieValueString2 RegEx on " & sPayload & ", Pattern=" & parts(0) & ", Replace=" & parts(1) & ", Match=" & parts(2) & ", sValue=" & sValue, ex.Message)

            SetDeviceValueString = iChildRef

        End Try

    End Function

#End Region

#Region "Array Dictionaries Setup"




    ''' <summary>
    ''' Makes two passes over the device's CAPI controls and triggers at most one of them. Returns
    ''' {matched, accessed}, where accessed is set only when a ControlString matches or a text-type
    ''' control is used in the fallback pass.
    ''' </summary>
    Public Function CAPIControl(iRef As Integer, sValue As String, nValue As Double) As Boolean()

        Dim bValueChanged As Boolean = False
        Dim bDeviceAccessed As Boolean = False

        ' Upper-cased once so Label and ControlString comparisons are case-insensitive.
        Dim EvaluatedCAPI = If(sValue <> "", sValue.ToUpper, "")

        Dim CI = hs.CAPIGetControl(iRef)

        If gDebugLog Then
            hsCommon.hsWritelog(PLUGIN_DEBUG, "Command nonPlugin Device " & iRef.ToString & " to " & sValue)
        End If

        '- Do an exact match to a VG value
        For Each CC As HomeSeerAPI.CAPI.CAPIControl In CI
            If Not CC Is Nothing Then

                If gDebugLog Then
                    Dim rg As String = "Nothing"
                    If Not CC.Range Is Nothing Then
                        rg = CC.Range.RangeStart.ToString & " to " & CC.Range.RangeEnd.ToString
                    End If

                    hsCommon.hsWritelog(PLUGIN_DEBUG, "Command " & iRef.ToString & " to " & sValue & ", nValue=" & nValue.ToString & ", ControlValue=" & CC.ControlValue.ToString & ", Range=" & rg & ", ControlType=" & CC.ControlType.ToString & ", ControlString=" & CC.ControlString & ", Label=" & CC.Label & ", ControlUse=" & CC.ControlUse.ToString)

                End If



                ' The numeric test is made on the text, but the comparisons use nValue. "75"
                ' triggers a control whose ControlValue is 75; "42" triggers a control whose range
                ' is 0 to 99 if no exact value matched first in list order.
                If IsNumeric(sValue) Then

                    If nValue = CC.ControlValue Then

                        hs.CAPIControlHandler(CC)
                        bValueChanged = True

                        Exit For

                    Else

                        If Not CC.Range Is Nothing Then

                            If nValue >= CC.Range.RangeStart AndAlso nValue <= CC.Range.RangeEnd Then
                                bValueChanged = True
                                hs.CAPIControlHandler(CC)
                                Exit For
                            End If
                        End If

                    End If

                    ' Logged for each numeric-input control that matches neither value nor range,
                    ' and the loop moves on to the next control.
                    If gDebugLog Then hsCommon.hsWritelog(PLUGIN_DEBUG, "Command numeric, but no CAPI matches value or range")

                Else

                    ' A text command matches a control label first, then its ControlString,
                    ' ignoring case.
                    If CC.Label.ToUpper = EvaluatedCAPI Then

                        bValueChanged = True
                        hs.CAPIControlHandler(CC)
                        Exit For

                    ElseIf CC.ControlString IsNot Nothing AndAlso CC.ControlString.ToUpper = EvaluatedCAPI Then

                        bValueChanged = True
                        hs.CAPIControlHandler(CC)
                        bDeviceAccessed = True
                        Exit For

                    End If

                End If

            End If

        Next

        'Does the label just begin with the command name and a dash
        If Not bValueChanged Then
            ' Fallback pass: the first control, in list order, whose type accepts the kind of
            ' input is triggered as it stands.
            For Each CC As HomeSeerAPI.CAPI.CAPIControl In CI

                If Not CC Is Nothing Then

                    If IsNumeric(sValue) Then

                        'Command is numeric
                        If CC.ControlType = Enums.CAPIControlType.TextBox_Number OrElse _
                            CC.ControlType = Enums.CAPIControlType.TextBox_String OrElse _
                            CC.ControlType = Enums.CAPIControlType.Values OrElse _
                            CC.ControlType = Enums.CAPIControlType.ValuesRange OrElse _
                            CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider OrElse _
                                CC.ControlType = Enums.CAPIControlType.Radio_Option Then

                            bValueChanged = True
                            hs.CAPIControlHandler(CC)

                            Exit For

                        End If


                    Else

                        'Command is text
                        If CC.ControlType = Enums.CAPIControlType.TextBox_String OrElse _
                            CC.ControlType = Enums.CAPIControlType.Single_Text_from_List OrElse _
                            CC.ControlType = Enums.CAPIControlType.Single_Text_from_List OrElse _
                            CC.ControlType = Enums.CAPIControlType.TextList Then

                            bValueChanged = True
                            hs.CAPIControlHandler(CC)
                            bDeviceAccessed = True

                            Exit For

                        End If
                    End If

                    ' Logged for each control whose type does not qualify in the fallback pass.
                    If gDebugLog Then hsCommon.hsWritelog(PLUGIN_DEBUG, "Command with CAPI control not text or number box")

                End If

            Next

        End If
        CAPIControl = {bValueChanged, bDeviceAccessed}

    End Function


    ''' <summary>
    ''' RootLevel = 0
    ''' Level1 = 1
    ''' Level2 = 2
    ''' Level3 = 3
    ''' Level4 = 4
    ''' Level5 = 5
    ''' </summary>
    Public Sub BuildSegmentDictionaries()

        ' The busy counter is raised for the whole rebuild and lowered at the end, then clamped so
        ' it never goes below zero.
        SegmentDictionary_Busy += 1

        ' Up to 11 attempts. Each attempt starts from empty lists, so a pass that
        ' throws while enumerating never leaves partial results behind.
        For iRetry As Integer = 0 To 10

            Try

                Dim bFailed As Boolean = False

                ' Each attempt starts from fresh lists, so results from a failed attempt are
                ' discarded.
                For i As Integer = 0 To SegmentDictionary.Length - 1

                    SegmentDictionary(i) = New List(Of String)

                Next

                If MQTTReceiveDictionary.Count > 0 Then

                    Try
                        MQTTReceiveDictionary_Busy += 1

                        For Each kvp As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary

                            ' An entry is included unless it is rejected (or rejected entries are
                            ' shown), and only when MQTT-sourced entries are shown or the entry is
                            ' accepted while only-accepted is on. Both the key and the entry's
                            ' Topic are split.
                            If (gShowRejected OrElse Not kvp.Value.Reject) AndAlso (gShowMQTTSourced OrElse (kvp.Value.Accept AndAlso gShowOnlyAccepted)) Then

                                BuildSegmentDictionary(kvp.Key, SegmentDictionary)

                                If kvp.Value.Topic <> "" Then BuildSegmentDictionary(kvp.Value.Topic, SegmentDictionary)

                            End If

                        Next

                    Catch ex As Exception
                        bFailed = True
                        hsCommon.hsWritelogEx(PLUGIN_DEBUG, "BuildSegmentDictionaries Receive", ex.Message)


                    End Try

                    ' Decremented after the Try so the counter drops even when enumeration throws.
                    ' It is then clamped at zero.
                    MQTTReceiveDictionary_Busy -= 1
                    If MQTTReceiveDictionary_Busy < 0 Then MQTTReceiveDictionary_Busy = 0

                End If

                ' After a receive failure the send pass is skipped and the next attempt rebuilds
                ' from scratch.
                If Not bFailed Then

                    If MQTTSendDictionary.Count > 0 Then

                        Try
                            MQTTSendDictionary_Busy += 1

                            For Each oMQTT As MqttReport In MQTTSendDictionary.Values
                                If (gShowRejected OrElse Not oMQTT.Reject) AndAlso (gShowHomeseerSourced OrElse (oMQTT.Accept AndAlso gShowOnlyAccepted)) Then
                                    ' Sent entries contribute both their Topic and their Source.
                                    If oMQTT.Topic <> "" Then BuildSegmentDictionary(oMQTT.Topic, SegmentDictionary)
                                    If oMQTT.Source <> "" Then BuildSegmentDictionary(oMQTT.Source, SegmentDictionary)

                                End If
                            Next

                        Catch ex As Exception
                            bFailed = True
                            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "BuildSegmentDictionaries Send", ex.Message)

                        End Try

                        MQTTSendDictionary_Busy -= 1
                        If MQTTSendDictionary_Busy < 0 Then MQTTSendDictionary_Busy = 0

                    End If

                    If Not bFailed Then

                        ' Clears a level's filter selection when the value no longer appears in
                        ' that rebuilt level list.
                        For i As Integer = 0 To gFilter.Length - 1

                            If gFilter(i) <> "" AndAlso Not SegmentDictionary(i).Contains(gFilter(i)) Then
                                gFilter(i) = ""
                            End If
                        Next

                        'commit results only if we did'nt fail
                        Exit For

                    End If

                End If

            Catch ex As Exception
                ' A failure outside the inner handlers is logged, and the loop goes on to the next
                ' attempt.
                hsCommon.hsWritelogEx(PLUGIN_DEBUG, "BuildSegmentDictionaries", ex.Message)
            End Try

        Next

        SegmentDictionary_Busy -= 1

        If SegmentDictionary_Busy < 0 Then SegmentDictionary_Busy = 0

    End Sub

    Public Sub BuildHistoryDictionaries()

        Try

            HistoryDictionary_Busy += 1

            For retry As Integer = 0 To 10

                Try
                    Dim bFailed = False

                    For i As Integer = 0 To HistoryDictionary.Length - 1

                        HistoryDictionary(i) = New List(Of String)

                    Next

                    ' History lists take every receive key without the accept/reject filtering
                    ' used by BuildSegmentDictionaries.
                    If MQTTReceiveDictionary.Count > 0 And gIncludeInbound Then

                        MQTTReceiveDictionary_Busy += 1

                        ' bFailed stays set once any inner attempt throws, so the outer loop
                        ' rebuilds from empty lists even if a later inner attempt succeeds.
                        For iTry = 0 To 10

                            Try
                                For Each sKey As String In MQTTReceiveDictionary.Keys

                                    BuildSegmentDictionary(sKey, HistoryDictionary)

                                Next

                                ' A clean enumeration ends the inner retry loop.
                                Exit For

                            Catch ex As Exception
                                bFailed = True

                            End Try

                        Next


                        MQTTReceiveDictionary_Busy -= 1
                        If MQTTReceiveDictionary_Busy < 0 Then MQTTReceiveDictionary_Busy = 0


                    End If

                    If Not bFailed Then

                        If MQTTSendDictionary.Count > 0 And gIncludeOutbound Then

                            MQTTSendDictionary_Busy += 1


                            For iTry As Integer = 0 To 10

                                Try
                                    For Each oMQTT As MqttReport In MQTTSendDictionary.Values

                                        ' Only the Topic of sent entries is split for history;
                                        ' Source is not used here.
                                        BuildSegmentDictionary(oMQTT.Topic, HistoryDictionary)

                                    Next

                                    Exit For

                                Catch ex As Exception
                                    bFailed = True
                                End Try

                            Next


                            MQTTSendDictionary_Busy -= 1
                            If MQTTSendDictionary_Busy < 0 Then MQTTSendDictionary_Busy = 0

                        End If


                        ' The outer retry loop stops only when neither pass ever failed during
                        ' this attempt.
                        If Not bFailed Then

                            Exit For
                        End If
                    End If

                Catch ex As Exception
                    hsCommon.hsWritelogEx(PLUGIN_DEBUG, "BuildHistoryDictionary", ex.Message)
                End Try

            Next

            HistoryDictionary_Busy -= 1
            If HistoryDictionary_Busy < 0 Then HistoryDictionary_Busy = 0


        Catch ex As Exception
            ' Errors that escape the retry loop are logged, and the busy counter is then left
            ' raised.
            hsCommon.hsWritelog(PLUGIN_DEBUG, "BuildHistoryDictionaries " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' RootLevel = 0
    ''' Level1 = 1
    ''' Level2 = 2
    ''' Level3 = 3
    ''' Level4 = 4
    ''' Level5 = 5
    ''' </summary>
    Private Sub BuildSegmentDictionary(sKey As String, SegmentDictionary() As List(Of String))

        Try

            Dim parts() As String

            ' InStr is 1-based and returns 0 when there is no colon. For
            ' "home/kitchen/temp:SENSORS:x", the Substring takes pos-1 characters and keeps
            ' "home/kitchen/temp" as the topic part.
            Dim pos as Integer = InStr(sKey, ":")

            If pos = 0 Then
                'Topic
                parts = Split(sKey, "/")
            Else
                'Payload
                parts = Split(sKey.Substring(0, pos - 1), "/")
            End If


            Dim lastIndex = SegmentDictionary.Length - 1
            Dim maxIndex As Integer

            ' At most six topic levels (lists 0 to 5) are filled, fewer when the array is shorter.
            If lastIndex < 5 Then maxIndex = lastIndex Else maxIndex = 5

            ' Pads or truncates to the level count. "a/b/c" becomes a, b, c followed by Nothing
            ' entries. Those compare equal to "" and are skipped below, and segments past the
            ' sixth are dropped.
            ReDim Preserve parts(maxIndex)
            'Break into segments

            For c As Short = 0 To maxIndex
                If parts(c) <> "" Then
                    ' Each list keeps a value only once, in first-seen order.
                    If Not SegmentDictionary(c).Contains(parts(c)) Then SegmentDictionary(c).Add(parts(c))
                End If

            Next

            ' Payload levels are only filled when the array has more than six lists.
            If lastIndex > 5 Then

                If pos > 0 Then

                    'Payload
                    'Condense the payload if the topic contains a ":" character
                    'This is required for ESPHome MQTT in which device level fields are concatenated in the payload SENSORS field
                    'If remaining levels available
                    Dim sText As String = sKey.Substring(pos)
                    ' Text after the first colon is split at further colons. "x/y:SENSORS:temp"
                    ' puts "SENSORS" in list 6 and "temp" in list 7.
                    parts = Split(sText, ":")
                    ' Keeps exactly two pieces. Missing ones are Nothing and are skipped, and
                    ' extra pieces are dropped.
                    ReDim Preserve parts(1) 'only two levels for ESPHome

                    For c As Short = 0 To 1
                        If parts(c) <> "" Then
                            If Not SegmentDictionary(c + 6).Contains(parts(c)) Then SegmentDictionary(c + 6).Add(parts(c))
                        End If

                    Next

                End If

            End If

        Catch ex As Exception
            ' A failure on one key is logged, and the caller's loop continues with the next key.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "BuildSegmentDictionary", ex.Message)
        End Try

    End Sub


#End Region

End Module
