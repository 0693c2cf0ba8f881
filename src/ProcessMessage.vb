' Handles one incoming MQTT publish per instance. The constructor decodes the payload and updates
' the receive statistics. It then either flattens a JSON payload into colon-joined sub-topics
' through ParseJSON or hands the raw payload to SetDeviceValueString. ParseJSON calls itself for
' nested objects and arrays, and calls SetDeviceValueString for each scalar. That method updates
' or creates the MqttReport for the key in the shared receive and send dictionaries and writes
' accepted values to a device. The color and history fields are filled as a side effect of those
' calls and read afterwards by the constructor, so parsing must finish before the color conversion
' and the history decision.
Imports System.Text
Imports System.Data
Imports HomeSeerAPI
Imports uPLibrary.Networking.M2Mqtt.Messages
Public Class ProcessMessage
    Dim bJSONPayload As Boolean = False
    Dim iParentRef As Integer
    ''' <summary>
    ''' Becomes True once any updated report has History set while gRetainCheckedHistory is on, and
    ''' then forces this message into history even when the general retain settings are off.
    ''' </summary>
    Private bSaveParentHistory As Boolean = False
    ''' <summary>
    ''' -999 marks a component not seen in this payload; the RGB conversion runs only after
    ''' SetDeviceValueString has replaced all three.
    ''' </summary>
    Dim ColorX As Double = -999
    Dim ColorY As Double = -999
    Dim ColorBrightness As Double = -999
    Public Sub New(ByVal eventArg As MqttMsgPublishEventArgs)
        Dim bAccepted As Boolean = False
        Dim sTopic As String
        Dim sPayload As String = Encoding.UTF8.GetString(eventArg.Message)
        ' An empty payload returns before any counter changes, so it never shows in the
        ' statistics.
        If sPayload = "" Then
            Exit Sub
        End If
        sTopic = eventArg.Topic
        gReceiveMessageCount += 1
        gReceiveMessageCountToday += 1
        gLastReceiveTopic = sTopic
        gLastReceivePayload = sPayload
        gLastReceiveTime = Now
        If gUpdateStatistics Then
            ' Not-accepted counts are total minus accepted; here the current message still counts
            ' as not accepted, and only the accepted counters move later if it is applied.
            hs.SetDeviceValueByRef(gStatusRef(Statistics.ReceiveNotAcceptedCount), gReceiveMessageCount - gReceiveAcceptedCount, True)
            hs.SetDeviceValueByRef(gStatusRef(Statistics.ReceiveNotAcceptedCountToday), gReceiveMessageCountToday - gReceiveAcceptedCountToday, True)
            hs.SetDeviceString(gStatusRef(Statistics.LastReceiveTopic), sTopic, True)
            hs.SetDeviceString(gStatusRef(Statistics.LastReceivePayload), sPayload, True)
            hs.SetDeviceString(gStatusRef(Statistics.LastReceiveTime), Now.ToString("yyyy-MM-dd HH:mm:ss"), True)
        End If
        Try
            ' Single-element topic array; ParseJSON appends one slot per nesting level, so key a
            ' under topic t becomes t:a.
            Dim sTopicSplit() As String = {sTopic}
            ' gNoJSON of 1 turns flattening off; any other value parses payloads whose first
            ' non-blank character is an opening brace.
            If gNoJSON <> 1 AndAlso sPayload.Trim.Substring(0, 1) = "{" Then
                iParentRef = ParseJSON(sTopicSplit, sPayload)
                bAccepted = bAccepted Or iParentRef <> 0
                ' In mode 2 the raw payload also becomes the string of the device ParseJSON
                ' returned. When the payload supplied color x, color y and brightness keys, the
                ' derived hex color is stored under the topic plus :color:rgb.
                If gNoJSON = 2 Then
                    If iParentRef > 0 Then
                        hs.SetDeviceString(iParentRef, sPayload, True)
                        If ColorX <> -999 AndAlso ColorY <> -999 AndAlso ColorBrightness <> -999 Then
                            Dim sColorTopic As String = sTopic & ":color:rgb"
                            SetDeviceValueString(sColorTopic, XY_RGB(ColorX, ColorY, ColorBrightness))
                        End If
                    End If
                End If
            Else
                Dim bEchoEnabled As Boolean = False
                ' With gEcho off, a topic this plugin also publishes to is applied only when its
                ' receive record points at a send record; every other topic, and any topic with
                ' gEcho on, is applied.
                If gEcho = False AndAlso MQTTSendTopicList.Contains(sTopic) = True Then
                    If MQTTReceiveDictionary.ContainsKey(sTopic) Then
                        If MQTTSendDictionary.ContainsKey(MQTTReceiveDictionary(sTopic).Ref) = True Then
                            bEchoEnabled = True
                        End If
                    End If
                Else
                    bEchoEnabled = True
                End If
                If bEchoEnabled Then
                    iParentRef = SetDeviceValueString(sTopic, sPayload)
                    bAccepted = bAccepted Or iParentRef <> 0
                End If
            End If
            ' Every topic not yet known gets its own child receive record, including a JSON parent
            ' whose sub-keys were just added; the non-JSON path above may already have added it.
            If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
                Dim oReceiveReport As New MqttReport
                With oReceiveReport
                    .Source = sTopic
                    .PluginDevice = RecordType.Child
                    .Express = gExpressModeDefault
                End With
                MQTTReceiveDictionary.Add(sTopic, oReceiveReport)
                SaveReceive(oReceiveReport)
            End If
            ' Triggers are checked for every non-empty message, accepted or not.
            ActOnMessageForTrigger(sTopic, sPayload)
            If bAccepted Then
                gReceiveAcceptedCount += 1
                gReceiveAcceptedCountToday += 1
                gLastReceiveAcceptedTopic = sTopic
                gLastReceiveAcceptedPayload = sPayload
                If gUpdateStatistics Then
                    hs.SetDeviceValueByRef(gStatusRef(Statistics.ReceiveAcceptedCount), gReceiveAcceptedCount, True)
                    hs.SetDeviceValueByRef(gStatusRef(Statistics.ReceiveAcceptedCountToday), gReceiveAcceptedCountToday, True)
                    hs.SetDeviceString(gStatusRef(Statistics.LastReceiveAcceptedTopic), sTopic, True)
                    hs.SetDeviceString(gStatusRef(Statistics.LastReceiveAcceptedPayload), sPayload, True)
                End If
                ' Accepted messages follow gRetainAcceptedSubscribeHistory and the rest follow
                ' gRetainSubscribeHistory; bSaveParentHistory overrides both, and a gDaysOfHistory
                ' of 0 stores nothing.
                If gDaysOfHistory > 0 AndAlso (gRetainAcceptedSubscribeHistory OrElse bSaveParentHistory) Then
                    SaveHistory("0", sTopic, sPayload)
                End If
            Else
                If gDaysOfHistory > 0 AndAlso (gRetainSubscribeHistory OrElse bSaveParentHistory) Then
                    SaveHistory("0", sTopic, sPayload)
                End If
            End If
            ' Each callback script whose topic matches per IsMatch is run with the topic and
            ' payload as arguments.
            For Each rc As ReceivedScriptsClass In ReceivedScripts
                If IsMatch(sTopic, rc.Topic) Then
                    If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "Running callback script " & rc.Name & "(" & rc.Name & ")")
                    hs.RunScriptFunc(rc.Name, rc.Func, {sTopic, sPayload}, False, True)
                End If
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ProcessMessage New " & sTopic & "=" & sPayload, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the text by position rather than with a JSON library. Each scalar goes to
    ''' SetDeviceValueString under arrTopic joined with colons plus its key. InStr is 1-based and
    ''' Substring 0-based, so a colon's InStr position used as a Substring index lands on the
    ''' character after it. Trace for topic t and {"a":1,"b":"x"}: the colon at 5 gives value start
    ''' 5 and the comma at 7 ends value 1, stored as t:a. The value of b starts with a quote and no
    ''' comma follows its closing quote, so the brace at 15 ends it, and x is stored as t:b.
    ''' </summary>
    Public Function ParseJSON(ByVal arrTopic() As String, ByVal sValueIn As String) As Integer
        Dim iFoundAt As Integer
        Dim iNextPointer As Integer
        ' Starting at 2 skips the opening brace.
        Dim iStartPointer As Integer = 2
        Dim iSubscribeParentRef As Integer
        Dim iStartOfValue As Integer
        Dim sNextTopic As String
        Dim iEndOfValue As Integer
        Dim iArraySize As Integer = arrTopic.Length
        Dim iReturnRef As Integer
        Dim sValue As String
        Dim iCommaAt As Integer
        Dim iArrayNext As Integer
        Dim bJSONFound As Boolean
        ' ReDim Preserve builds a new array one slot longer, held only by this call's parameter.
        ' The caller's array keeps its length, and sibling keys overwrite the same last slot.
        ReDim Preserve arrTopic(iArraySize)
        Dim sValueWork As String = sValueIn.Trim
        iSubscribeParentRef = 0
        Dim bJSONDetected As Boolean = False
        ' Numbers consecutive objects of one array; keys are zero-padded to two digits, so 2 gives
        ' "02" and 10 gives "10".
        Dim iArrayNum As Integer = 1
        Dim iEndOfArrayValue As Integer = 0
        Dim sNewValue As String
        Try
            While iStartPointer < sValueWork.Length
                ' After a nested object, a brace at the very next scan position is taken as the
                ' next array element and keyed by iArrayNum instead of a quoted name.
                If bJSONDetected AndAlso sValueWork.Substring(iStartPointer, 1) = "{" Then
                    iStartOfValue = iStartPointer
                    iArrayNum += 1
                    If iArrayNum < 10 Then
                        sNextTopic = "0" & iArrayNum.ToString
                    Else
                        sNextTopic = iArrayNum.ToString
                    End If
                    bJSONDetected = False
                Else
                    iStartOfValue = InStr(iStartPointer, sValueWork, ":")
                    If iStartOfValue = 0 Then
                        Exit While
                    End If
                    iStartPointer = InStr(iStartPointer, sValueWork, """")
                    If iStartPointer = 0 Then Exit While
                    ' The key's opening quote must come before the colon; otherwise the rest is
                    ' not a key:value pair and scanning stops.
                    If iStartOfValue < iStartPointer Then
                        Exit While
                    End If
                    sNextTopic = Replace(sValueWork.Substring(iStartPointer - 1, iStartOfValue - iStartPointer), """", "").Trim
                    ' "[{" right after the colon marks an array of objects. The value start moves
                    ' onto the brace, and iEndOfArrayValue records it so the object branch can
                    ' find the closing bracket.
                    If sValueWork.Length > iStartOfValue + 1 AndAlso sValueWork.Substring(iStartOfValue, 2) = "[{" Then
                        iStartOfValue += 1
                        iEndOfArrayValue = iStartOfValue
                    End If
                End If
                If sValueWork.Substring(iStartOfValue, 1) <> "{" Then
                    bJSONFound = False
                    If sValueWork.Substring(iStartOfValue, 1) = """" Then
                        ' For a quoted value the comma search starts after the closing quote, so
                        ' commas inside the string do not end it.
                        iCommaAt = InStr(iStartOfValue + 2, sValueWork, """")
                        If iCommaAt <> 0 Then
                            iNextPointer = InStr(iCommaAt, sValueWork, ",")
                        Else
                            iNextPointer = 0
                        End If
                    Else
                        iNextPointer = InStr(iStartOfValue + 1, sValueWork, ",")
                        ' A digit right after the comma is taken as part of the value: in
                        ' "c":[1,2],"d":3 the value runs to the second comma and becomes [1,2].
                        If IsNumeric(sValueWork.Substring(iNextPointer, 1)) Then
                            iNextPointer = InStr(iNextPointer + 1, sValueWork, ",")
                        End If
                    End If
                    ' The last value of an object has no comma, so the closing brace ends it.
                    If iNextPointer = 0 Then
                        iNextPointer = InStr(iStartOfValue + 1, sValueWork, "}")
                    End If
                Else
                    bJSONFound = True
                    ' Each time a { appears before the next }, the search resumes past that }. For
                    ' {"b":{"c":1},"d":2} the inner pair is skipped and iNextPointer lands on the
                    ' outer closing brace.
                    Dim iBracketAt As Integer = iStartOfValue + 2
                    While True

                        iNextPointer = InStr(iBracketAt, sValueWork, "}")
                        iFoundAt = InStr(iBracketAt, sValueWork, "{")
                        If iFoundAt = 0 OrElse iNextPointer < iFoundAt Then
                            Exit While
                        End If
                        iBracketAt = iNextPointer + 1
                    End While
                End If
                ' With no terminator found, the value runs to the end of the text.
                If iNextPointer = 0 Then iNextPointer = sValueWork.Length + 1
                ' For an object the substring stops before its closing brace, so the recursive
                ' call gets the text without its last }, and its final value ends through the
                ' fallback above.
                sValue = sValueWork.Substring(iStartOfValue, iNextPointer - iStartOfValue - 1).Trim
                arrTopic(iArraySize) = sNextTopic
                Dim sJSONTopic As String = Join(arrTopic, ":")
                If bJSONFound = False Then
                    iReturnRef = SetDeviceValueString(sJSONTopic, Replace(sValue, """", ""))
                    ' The held ref is replaced when nothing is held yet or a positive ref arrives,
                    ' so returns of 0, 5 and -1 leave 5.
                    If iSubscribeParentRef = 0 OrElse iReturnRef > 0 Then
                        iSubscribeParentRef = iReturnRef
                    End If
                Else
                    ' Finds the closing ] while skipping nested [...] pairs. It wraps the array
                    ' contents as {"01":...} and parses that, so later objects become key:02,
                    ' key:03 through the brace path above. Scanning then resumes after the ].
                    If iEndOfArrayValue > 0 Then
                        Dim iMoreBracket As Integer = iEndOfArrayValue + 1
                        While True
                            iEndOfArrayValue = InStr(iMoreBracket, sValueWork, "]")
                            If iEndOfArrayValue = 0 Then
                                iEndOfArrayValue = sValueWork.Length + 1
                                Exit While
                            End If
                            iArrayNext = InStr(iMoreBracket, sValueWork, "[")
                            If iArrayNext = 0 OrElse iEndOfArrayValue < iArrayNext Then
                                Exit While
                            End If
                            iMoreBracket = iEndOfArrayValue + 1
                        End While
                        If iEndOfArrayValue > 0 Then
                            Dim sArrayNum As String
                            If iArrayNum < 10 Then
                                sArrayNum = "0" & iArrayNum.ToString
                            Else
                                sArrayNum = iArrayNum.ToString
                            End If
                            sNewValue = "{""" & sArrayNum & """:" & sValueWork.Substring(iStartOfValue, iEndOfArrayValue - iStartOfValue - 1) & "}"
                            iNextPointer = iEndOfArrayValue
                            iArrayNum = 1
                            iSubscribeParentRef = ParseJSON(arrTopic, sNewValue)
                        End If
                        iEndOfArrayValue = 0
                    End If
                    ' The object text itself is also parsed directly under its key.
                    iReturnRef = ParseJSON(arrTopic, sValue)
                    If iSubscribeParentRef = 0 OrElse iReturnRef > 0 Then
                        iSubscribeParentRef = iReturnRef
                    End If
                    bJSONDetected = True
                End If
                ' Resume one past the terminator, which skips a following comma.
                iStartPointer = iNextPointer + 1
            End While
            arrTopic = Nothing
            Return iSubscribeParentRef
        Catch ex As Exception
            ' After logging, the function falls through and returns 0, the Integer default.
            hsCommon.hsWritelogEx("zalreVex", "ParseJSON " & Join(arrTopic, ":") & "=" & sValueWork, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the device ref from MqttAppModule.SetDeviceValueString, or 0 when the key or value
    ''' is empty or nothing was written to a device.
    ''' </summary>
    Function SetDeviceValueString(ByVal sSourceKey As String, ByVal sValue As String) As Integer
        Dim iRetValue As Integer = 0
        Dim iDeviceRef As Integer = 0
        Try
            ' Color parts are captured for any key containing these texts, ignoring case, before
            ' the empty-value check.
            If InStr(sSourceKey, ":color:x", CompareMethod.Text) > 0 Then
                ColorX = Val(sValue)
            ElseIf InStr(sSourceKey, ":color:y", CompareMethod.Text) > 0 Then
                ColorY = Val(sValue)
            ElseIf InStr(sSourceKey, ":brightness", CompareMethod.Text) > 0 Then
                ColorBrightness = Val(sValue)
            End If
            If sSourceKey = "" OrElse sValue = "" Then
                Return iRetValue
            End If
            If MQTTReceiveDictionary.ContainsKey(sSourceKey) Then
                Dim oReport As MqttReport = MQTTReceiveDictionary(sSourceKey)
                ' A receive record linked to a send record is swapped for that send record, so
                ' both directions update one report.
                If MQTTSendDictionary.ContainsKey(oReport.Ref) = True Then
                    oReport = MQTTSendDictionary(oReport.Ref)
                End If
                With oReport
                    bSaveParentHistory = gRetainCheckedHistory And (bSaveParentHistory Or .History)
                    .LastDate = Now
                    .Payload = sValue
                    ' Ref -1 means no device yet. A button or list report then collects each new
                    ' payload text as a value pair and queues its key in VSPUpdateList.
                    If .Ref = -1 AndAlso (.StatusType = StatusTypes.Button OrElse .StatusType = StatusTypes.List) Then
                        If .VGPValue(sValue) = -1 Then
                            .AddVGPNew(sValue)
                            If Not VSPUpdateList.Contains(sSourceKey) Then VSPUpdateList.Add(sSourceKey)
                        End If
                    Else
                        If .StatusType = StatusTypes.List Then
                            If Not IsNumeric(sValue) Then
                                ' A list on an existing device grows only by non-numeric texts,
                                ' and only while it holds fewer than 12 pairs.
                                If .VGPValue(sValue) = -1 AndAlso .GetVGP.Count < 12 Then
                                    .AddVGPNew(sValue)
                                    If Not VSPUpdateList.Contains(sSourceKey) Then VSPUpdateList.Add(sSourceKey)
                                End If
                            End If
                        End If
                    End If
                    ' Only reports with Accept set reach a device; the others still record payload
                    ' and date.
                    If .Accept Then
                        iDeviceRef = .Ref
                        iRetValue = MqttAppModule.SetDeviceValueString(iDeviceRef, oReport)
                    End If
                End With
                CollectBeaconInfo(sSourceKey, sValue)
                AddToReceiveRefreshQueue(oReport)
            Else
                If Not gDisableNewDevices Then
                    Dim oReport As New MqttReport
                    With oReport
                        .Source = sSourceKey
                        .LastDate = Now
                        .PluginDevice = RecordType.Child
                        .Ref = -1
                        .Payload = sValue
                        .Express = gExpressModeDefault
                        ' Express mode is inherited from the base topic before the first colon, so
                        ' t:a takes it from t when t is known.
                        Dim iPosition As Integer = InStr(sSourceKey, ":")
                        Dim sNonJsonSource As String
                        If iPosition > 0 Then
                            sNonJsonSource = sSourceKey.Substring(0, iPosition - 1)
                            If MQTTReceiveDictionary.ContainsKey(sNonJsonSource) Then
                                .Express = MQTTReceiveDictionary(sNonJsonSource).Express
                            End If
                        End If
                        ' With a wildcard template set, only keys in gWildcardTopicList whose ref
                        ' is a send record are bound. The new report replaces that send record
                        ' with the default topic, QOS, retain and payload template as a list, and
                        ' gValueCallback is raised before the device write.
                        If gWildcardTemplate <> "" Then
                            If gWildcardTopicList.ContainsKey(sSourceKey) Then
                                Dim iWildCardRef As Integer = gWildcardTopicList(sSourceKey)
                                If MQTTSendDictionary.ContainsKey(iWildCardRef) Then
                                    .Ref = iWildCardRef
                                    .PluginDevice = RecordType.NonPlugin
                                    .Topic = gDefaultTopicTemplate
                                    .StatusType = StatusTypes.List
                                    .QOS = gDefaultQOS
                                    .Retain = gDefaultRetain
                                    .Template = gDefaultPayloadTemplate
                                    .Accept = True
                                    gValueCallback = True
                                    iRetValue = MqttAppModule.SetDeviceValueString(iWildCardRef, oReport)
                                    MQTTSendDictionary.Remove(iWildCardRef)
                                    MQTTSendDictionary.Add(iWildCardRef, oReport)
                                End If
                            End If
                        Else
                            If .Ref <> -1 AndAlso (.StatusType = StatusTypes.Button OrElse .StatusType = StatusTypes.List) Then
                                If .VGPValue(sValue) = -1 Then
                                    .AddVGPNew(sValue)
                                    If Not VSPUpdateList.Contains(sSourceKey) Then VSPUpdateList.Add(sSourceKey)
                                End If
                            Else
                                ' A new list report takes a new value pair only while it holds
                                ' fewer than 12.
                                If .StatusType = StatusTypes.List Then
                                    If .GetVGP.Count < 12 Then
                                        If .VGPValue(sValue) = -1 Then
                                            .AddVGPNew(sValue)
                                            If Not VSPUpdateList.Contains(sSourceKey) Then VSPUpdateList.Add(sSourceKey)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End With
                    Dim iRetry As Integer = 0
                    Dim bReceiveConflict As Boolean = False
                    gDictionaryChangedBy = "ProcessMessage"
                    ' Polls every 10 ms while MQTTReceiveDictionary_Busy is above zero, for at
                    ' most SYNCTIMEOUT tries (SYNCTIMEOUT × 10 ms), then adds the record
                    ' regardless.
                    If MQTTReceiveDictionary_Busy > 0 Then
                        bReceiveConflict = True
                        hsCommon.hsWritelog("zalreVex Debug", "ProcessMessage Wait")
                        While MQTTReceiveDictionary_Busy > 0 AndAlso iRetry < SYNCTIMEOUT
                            iRetry += 1
                            System.Threading.Thread.Sleep(10)
                        End While
                    End If
                    MQTTReceiveDictionary.Add(sSourceKey, oReport)
                    ' The key must be longer than gBeaconTopic and start with it. It joins
                    ' BLEScanList when the character one past the prefix end is a digit. The save,
                    ' refresh queue and segment rebuild below run only for these beacon-prefixed
                    ' keys.
                    If gBeaconTopic <> "" AndAlso sSourceKey.Length > gBeaconTopic.Length AndAlso gBeaconTopic = sSourceKey.Substring(0, gBeaconTopic.Length) Then
                        If IsNumeric(sSourceKey.Substring(gBeaconTopic.Length + 1, 1)) Then
                            If Not BLEScanList.Contains(sSourceKey) Then BLEScanList.Add(sSourceKey)
                        End If
                        SaveReceive(oReport)
                        If bReceiveConflict Then
                            hsCommon.hsWritelog("zalreVex Debug", "ProcessMessage Resume " & iRetry.ToString)
                        End If
                        AddToReceiveRefreshQueue(oReport)
                        gSegmentRebuildNeeded = True
                    End If
                End If
            End If
            Return iRetValue
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ProcessMessage " & sSourceKey & "=" & sValue & ", Ref=" & iDeviceRef.ToString, ex.Message)
            Return iRetValue
        End Try
    End Function

    ''' <summary>
    ''' Converts x, y and a brightness where 100 gives Y of 1 into a six-digit hex color. Trace for
    ''' 0.3127, 0.329 and 100: X, Y and Z scale to 0.9505, 1 and 1.089, and the matrix gives r
    ''' 0.908, g 1.025 and b 1.339. Gamma raises r to 0.958, which times 255 is 244, so the result
    ''' is F4FFFF.
    ''' </summary>
    Private Function XY_RGB(ByVal x As Double, ByVal y As Double, ByVal nBrightness As Double) As String
        Dim dInverseGamma As Double = 1.0 / 2.4
        Dim dY As Double = nBrightness
        Dim dX As Double = (dY / y) * x
        Dim dZ As Double = (1.0F - x - y) * (dY / y)

        dX = dX * 0.01
        dY = dY * 0.01
        dZ = dZ * 0.01

        Dim r As Double = dX * 1.4628067 - dY * 0.1840623 - dZ * 0.2743606
        Dim g As Double = -dX * 0.5217933 + dY * 1.44723809 + dZ * 0.0677227
        Dim b As Double = dX * 0.0349342 - dY * 0.096893 + dZ * 1.28841
        ' Standard sRGB gamma: linear below 0.0031308, power 1/2.4 above.
        If (r > 0.0031308) Then
            r = 1.055 * Math.Pow(r, dInverseGamma) - 0.055
        Else
            r = (12.92 * r)
        End If
        If (g > 0.0031308) Then
            g = 1.055 * Math.Pow(g, dInverseGamma) - 0.055
        Else
            g = (12.92 * g)
        End If
        If (b > 0.0031308) Then
            b = 1.055 * Math.Pow(b, dInverseGamma) - 0.055
        Else
            b = (12.92 * b)
        End If
        Dim strHexR As String
        Dim strHexG As String
        Dim strHexB As String
        ' Channels are clamped to 0–1 before scaling to 0–255.
        If r >= 1.0F Then
            strHexR = "FF"
        ElseIf r <= 0.0F Then
            strHexR = "00"
        Else
            ' Pads single hex digits, so 10 becomes "0A".
            strHexR = Right("0" & Hex(CInt(r * 255)), 2)
        End If
        If g >= 1.0F Then
            strHexG = "FF"
        ElseIf g <= 0.0F Then
            strHexG = "00"
        Else
            strHexG = Right("0" & Hex(CInt(g * 255)), 2)
        End If
        If b >= 1.0F Then
            strHexB = "FF"
        ElseIf b <= 0.0F Then
            strHexB = "00"
        Else
            strHexB = Right("0" & Hex(CInt(b * 255)), 2)
        End If

        Return strHexR & strHexG & strHexB
    End Function

End Class
