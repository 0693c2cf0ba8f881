Imports Scheduler
Imports uPLibrary.Networking.M2Mqtt.Messages
''' <summary>
''' Handles one received broker message entirely inside the constructor. The body is split into
''' topic:key values that update devices, then callback scripts and triggers run against the
''' original topic.
''' </summary>
Public Class ExpressProcessMessage
    Private bJSONPayload As Boolean = False

    Dim iParentRef As Integer
    Dim bSaveParentHistory As Boolean = False
    Dim iPluginDevice As Integer
    Dim UniqueTopicList As New List(Of String)

    Dim iUnique() As Integer = {2, 2, 2, 2, 2, 2, 2, 2, 2, 2}
    Dim iRef As Integer
    Public Sub New(ByVal oEventArg As MqttMsgPublishEventArgs, ByVal arrAddresses() As Integer)

        Dim sValue As String
        Dim sTopic As String
        ' The payload is decoded as UTF-8 and trimmed. A blank payload returns here, so it updates
        ' no device and runs no script or trigger.
        sValue = System.Text.Encoding.UTF8.GetString(oEventArg.Message).Trim

        If sValue = "" Then Return

        ' arrAddresses must hold at least two items: the device ref first, then the plug-in device
        ' flag. A plug-in device flag of 0 makes ProcessExpressMessage use CAPI control.
        iRef = arrAddresses(0)
        iPluginDevice = arrAddresses(1)
        sTopic = oEventArg.Topic
        ' The topic goes in as a one-element array. Each parse level adds one key, and the parts
        ' are joined with ":".
        ParseExpressJSON(New String() {sTopic}, sValue)

        ' Scripts and triggers get the full topic and the raw payload, and only after every key
        ' has been parsed.
        If gExpressTriggers Then
            For Each ScriptItem As ReceivedScriptsClass In ReceivedScripts
                If IsMatch(sTopic, ScriptItem.Topic) Then
                    If gDebugLog Then
                        hsCommon.hsWritelog("zalreVex Debug", "Running callback script " & ScriptItem.Name & "(" & ScriptItem.Func & ")")
                    End If
                    hs.RunScriptFunc(ScriptItem.Name, ScriptItem.Func, New String() {sTopic, sValue}, False, True)
                End If
            Next

            ActOnMessageForTrigger(sTopic, sValue)

        End If

    End Sub
    Public Sub ParseExpressJSON(ByVal arrTopic() As String, ByVal sValueIn As String)

        'Need to catch the JSON string and turn it into key values pairs to update devices.
        'The string should have key/value pairs with the value being a string or a number starting with $
        'Similar to the GUI string for Denon and possibly Pioneer Amplifiers but with two " combinations (key value pairs) on a single line.
        Dim iNext As Integer
        Dim iStartOfValue As Integer
        Dim iStart As Integer
        Dim iStart2 As Integer
        Dim iArraySize As Integer
        ' As a 1-based InStr start, 2 skips the opening "{".
        Dim iStartPointer As Integer = 2
        Dim sKey As String
        Dim sTempValue As String
        Dim sValue As String
        Dim bJSONArray As Boolean
        Dim bIsObject As Boolean
        Dim sTopic As String
        Dim iEndBracket As Integer
        Dim iNextBracket As Integer
        Dim sJSONArray As String
        Dim iCnt As Integer
        'subscription with wildcard(s), topic in format : <topic>/leaf name
        iArraySize = arrTopic.Length
        ' ReDim Preserve gives this call its own array one element longer, so the caller's topic
        ' parts are unchanged. Each recursion level adds one more key slot.
        ReDim Preserve arrTopic(iArraySize) 'increase the array size by one to make room for topic 

        sValue = sValueIn.Trim
        bJSONArray = False
        iCnt = 1
        iEndBracket = 0
        Try
            While True
                'Key search starting at current start position to first colon
                If iStartPointer >= sValue.Length Then Exit While
                ' Set only after an object value. A "{" here is the next array element, keyed by a
                ' two-digit counter. The first such element is "02", and 12 gives "12".
                If bJSONArray AndAlso sValue.Substring(iStartPointer, 1) = "{" Then
                    iStartOfValue = iStartPointer
                    iCnt = iCnt + 1
                    If iCnt < 10 Then
                        sKey = "0" & iCnt.ToString
                    Else
                        sKey = iCnt.ToString
                    End If
                    bJSONArray = False
                Else
                    ' InStr is 1-based, so iStartOfValue used as a 0-based Substring index points at
                    ' the character just after the colon.
                    iStartOfValue = InStr(iStartPointer, sValue, ":") '   find the next colon which denotes the end of the key
                    If iStartOfValue = 0 Then Exit While
                    iStart = InStr(iStartPointer, sValue, """")  ' Find the start of the key
                    If iStart = 0 Then Exit While
                    If iStartOfValue < iStart Then Exit While
                    'Save parent key value.  If array send the parent topic, then the json array string
                    sKey = Replace(sValue.Substring(iStart - 1, iStartOfValue - iStart), """", "").Trim
                    ' "[{" marks an array of objects. Stepping iStartOfValue by one makes the value
                    ' start at "{", and iEndBracket keeps the 1-based position of "[".
                    If sValue.Length > iStartOfValue + 1 AndAlso sValue.Substring(iStartOfValue, 2) = "[{" Then
                        'Parent key, with array value
                        iStartOfValue += 1
                        iEndBracket = iStartOfValue
                    End If
                End If
                If sValue.Substring(iStartOfValue, 1) <> "{" Then
                    'Non object 
                    bIsObject = False
                    If sValue.Substring(iStartOfValue, 1) = """" Then
                        ' A quoted value ends at the first comma after its closing quote, so
                        ' commas inside the string do not split it.
                        iNext = InStr(iStartOfValue + 2, sValue, """")   ' Look for the end of the string
                        If iNext <> 0 Then iNext = InStr(iNext, sValue, ",")
                    Else
                        iNext = InStr(iStartOfValue + 1, sValue, ",")   ' Look for the end of the number string
                        ' A digit right after the comma means the comma is a decimal separator, so
                        ' "21,5" stays one value.
                        If IsNumeric(sValue.Substring(iNext, 1)) Then iNext = InStr(iNext + 1, sValue, ",")
                    End If
                    If iNext = 0 Then iNext = InStr(iStartOfValue + 1, sValue, "}")   ' this must be the last value before the final bracket, so look for the end of the object
                Else
                    'Start of an object  (value starts with {)
                    bIsObject = True
                    ' Each time a "{" comes before the next "}", one nested block is skipped.
                    iStart2 = iStartOfValue + 2
                    While True
                        iNext = InStr(iStart2, sValue, "}")
                        iNextBracket = InStr(iStart2, sValue, "{")
                        If iNextBracket = 0 OrElse iNext < iNextBracket Then Exit While
                        iStart2 = iNext + 1
                    End While
                End If
                If iNext = 0 Then iNext = sValue.Length + 1
                ' For {"temp":21}, iStartOfValue is 8 and the "}" is at 11, so Substring(8, 2) gives
                ' "21".
                sTempValue = sValue.Substring(iStartOfValue, iNext - iStartOfValue - 1).Trim

                arrTopic(iArraySize) = sKey
                ' Subscription "home/sensor" with key "temp" gives "home/sensor:temp", the key
                ' looked up in MQTTReceiveDictionary.
                sTopic = Join(arrTopic, ":")

                'If topic  is object (sTempValue = "{" Then,  then it saves the topic and the next key followed by the processing the values will be the value for that topic:nextkey
                If Not bIsObject Then
                    ProcessExpressMessage(sTopic, Replace(sTempValue, """", ""))
                Else
                    If iEndBracket > 0 Then
                        iStart2 = iEndBracket + 1
                        While True
                            ' A "[" before the next "]" means a nested array, so its "]" is
                            ' skipped.
                            iEndBracket = InStr(iStart2, sValue, "]")
                            If iEndBracket = 0 Then
                                'bad formatting
                                iEndBracket = sValue.Length + 1
                                Exit While
                            End If
                            iNextBracket = InStr(iStart2, sValue, "[")
                            If iNextBracket = 0 OrElse iEndBracket < iNextBracket Then Exit While
                            iStart2 = iEndBracket + 1
                        End While
                        If iEndBracket > 0 Then
                            If iCnt < 10 Then
                                sJSONArray = "0" & iCnt.ToString
                            Else
                                sJSONArray = iCnt.ToString
                            End If
                            'Process all fields in the array as a {ord:value} reset iNext and the iCount
                            sJSONArray = "{""" & sJSONArray & """:" & sValue.Substring(iStartOfValue, iEndBracket - iStartOfValue - 1) & "}"
                            ' Scanning resumes after the array's closing "]".
                            iNext = iEndBracket
                            iCnt = 1
                            ParseExpressJSON(arrTopic, sJSONArray)
                        End If
                        iEndBracket = 0
                    End If
                    ParseExpressJSON(arrTopic, sTempValue)
                    ' A "{" that immediately follows this object is read as an array element.
                    bJSONArray = True
                End If
                'Process the value (sTempValue) need to handle JSON within JSON string  (Denon) 
                iStartPointer = iNext + 1
            End While
            arrTopic = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ParseExpressJSON " & Join(arrTopic, ":") & "=" & sValue, ex.Message)
        End Try

    End Sub

    Public Sub ProcessExpressMessage(ByVal sTopic As String, ByVal sValue As String)
        'Processes express type subscriptions
        Dim sValueMapped As String = ""
        Dim bStatus As Boolean
        Try
            If sTopic = "" OrElse sValue = "" Then
                Exit Sub
            End If
            ' Topics with no entry in MQTTReceiveDictionary are skipped, apart from a debug log
            ' line.
            If Not MQTTReceiveDictionary.ContainsKey(sTopic) Then
                If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "ProcessExpressMessage Topic " & sTopic & " not recognized, no update performed")
                Exit Sub
            End If
            Dim RepDevice As MqttReport = MQTTReceiveDictionary(sTopic)
            ' A send entry with the same ref replaces the receive entry, and its settings are used
            ' from here on.
            If MQTTSendDictionary.ContainsKey(RepDevice.Ref) Then
                RepDevice = MQTTSendDictionary(RepDevice.Ref)
            End If
            With RepDevice
                ' When Accept is false, no device is changed, but Payload, LastDate and the beacon
                ' data are still updated.
                If .Accept Then
                    iRef = .Ref
                    If gExpressExpressions Then
                        'Apply regex...
                        sValueMapped = ApplyRegEx(.Regex, sValue)
                    Else
                        sValueMapped = sValue
                    End If

                    If iPluginDevice = RecordType.NonPlugin Then
                        bStatus = CAPIControl(iRef, sValueMapped, InternationalDecimal(sValueMapped))(0)
                        If Not bStatus Then hsCommon.hsWritelog("zalreVex", "Unable to find CAPI control " & sValueMapped & " for device " & iRef.ToString)
                    ElseIf .StatusType = MqttAppModule.StatusTypes.Number Then
                        If gExpressExpressions Then
                            Dim Trans As Transform = .Transform
                            If Trans.Expression <> "" Then
                                ' The expression is uppercased before the "$$PAYLOAD:" marker is
                                ' replaced, so the marker matches in any case.
                                Dim sReplace As String = Replace(Trans.Expression.ToUpper, "$$PAYLOAD:", sValueMapped)  'Add Topics
                                Dim oValue As Object = MqttAppModule.ApplyExpression(ExpandedPayload(sReplace, RepDevice, False, ""))
                                Dim dRet As Double = 0.0
                                ' A non-numeric result sets the device value to 0.
                                If IsNumeric(oValue) Then
                                    dRet = CDbl(oValue)
                                End If
                                MqttAppModule.hs.SetDeviceValueByRef(iRef, dRet, True)

                            Else
                                ' A non-numeric payload leaves the device value unchanged.
                                If IsNumeric(sValueMapped) Then MqttAppModule.hs.SetDeviceValueByRef(iRef, CDbl(sValueMapped), True)
                            End If
                        Else
                            'Default behavior replace device
                            If IsNumeric(sValueMapped) Then MqttAppModule.hs.SetDeviceValueByRef(iRef, CDbl(sValueMapped), True)
                        End If
                    ElseIf gExpressType Then
                        'Set value based upon device types 
                        Select Case .StatusType
                            Case StatusTypes.List, StatusTypes.Button
                                Dim dValue As Double = .VGPValue(sValueMapped)
                                MqttAppModule.hs.SetDeviceValueByRef(iRef, dValue, True)
                            Case StatusTypes.ColorPicker, StatusTypes.ColorXY
                                ' Only a six-character RRGGBB hex value is used. "FF8000" gives
                                ' 255<<16 + 128<<8 + 0 = 16744448. Bad hex is logged and the value
                                ' is left unchanged.
                                If sValueMapped.Length = 6 Then
                                    'If it is a RGB color set using the mapper script (Must already have had the regex applied)
                                    'Regex may also need to be applied to strip off other values (If necessary)
                                    Dim sRGB As String = sValueMapped.Substring(sValueMapped.Length - 6, 6)
                                    Try
                                        Dim r As Int32 = Convert.ToInt32(sRGB.Substring(0, 2), 16)
                                        Dim g As Int32 = Convert.ToInt32(sRGB.Substring(2, 2), 16)
                                        Dim b As Int32 = Convert.ToInt32(sRGB.Substring(4, 2), 16)
                                        Dim iColor As Integer
                                        iColor = (r << 16) + (g << 8) + b
                                        MqttAppModule.hs.SetDeviceValueByRef(iRef, CDbl(iColor), True)
                                    Catch ex As Exception
                                        hsCommon.hsWritelogEx("zalreVex Debug", "ExpressValueString RGB " & sValueMapped, ex.Message)
                                    End Try
                                End If
                            Case Else
                                'Default Behave
                                Dim Trans As Transform = .Transform
                                Dim sValueFormatted As String
                                If Trans.Expression <> "" Then
                                    sValueFormatted = ApplyExpression(ExpandedPayload(Replace(Trans.Expression.ToUpper, "$$PAYLOAD:", sValueMapped), RepDevice, False, "")).ToString
                                Else
                                    sValueFormatted = sValueMapped
                                End If
                                MqttAppModule.hs.SetDeviceString(iRef, sValueFormatted, True)
                        End Select
                    Else
                        MqttAppModule.hs.SetDeviceString(iRef, sValueMapped, True)
                    End If
                Else
                    'New add for beacon code later
                    sValueMapped = sValue
                End If


                If InStr(sTopic, "BLEScan/1/CONFIG") > 0 Then
                    sTopic = sTopic
                End If

                ' Payload stores the mapped value, while CollectBeaconInfo receives the raw value.
                .Payload = sValueMapped
                .LastDate = Now
                CollectBeaconInfo(sTopic, sValue)
            End With

        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ProcessExpressMessage " & sTopic & "=" & sValueMapped, ex.Message)
        End Try


    End Sub

End Class
