' Builds the HTML fragments for the device-entry fields of the MQTT Setup page, decodes posted
' form data, and finds or creates the parent device for a topic's JSON children. Each Sub*Entry
' function wraps one or more clsJQuery controls whose ids are MyPageId plus a fixed suffix. Each
' of them logs any exception and returns an empty string, so a failing control is left off the
' page rather than breaking it. The type fields read the shared MQTTReceiveDictionary (topic to
' MqttReport) and MQTTReceiveRefDictionary (device ref to topic). CreateParent also updates
' ParentDictionary and the database, and queues page refreshes in divToUpdate for rows found
' through ReceiveRowDictionary. ParseQueryString splits a posted body into pairs and runs each
' value through Decode.
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text

Partial Friend Class MQTTASP
    Inherits clsPageBuilder

#Region "Common Page Segments"
    ''' <summary>
    ''' Builds the rate-device checkbox, the sensitivity text box and the per-second/minute/hour
    ''' radio set. "-1" in sRateDevice means no rate device, so the box is unchecked and no ref is
    ''' shown. Any other value checks the box and shows that value in parentheses, e.g. "123" gives
    ''' "(123)". sRateInterval preselects a radio button only when it is "0", "1" or "2".
    ''' </summary>
    Private Function SubRateEntry(sRateDevice As String, sRateFilter As String, sRateInterval As String) As String
        Try
            Dim stb As New StringBuilder
            Dim chkRateDevice As New clsJQuery.jqCheckBox(MyPageId & "RateDevice", "Create a HS Rate Device", "MQTT Setup", True, False)
            chkRateDevice.checked = (sRateDevice <> "-1")
            chkRateDevice.toolTip = "A device that contains rate of change of the payload can be created independent of the payload device"
            stb.Append(chkRateDevice.Build())
            If chkRateDevice.checked Then
                stb.Append("(")
                stb.Append(sRateDevice)
                stb.Append(")")
            End If
            chkRateDevice = Nothing
            stb.Append(" with rate sensitivity of ")
            Dim tb As New clsJQuery.jqTextBox(MyPageId & "RateSensitivity", "text", sRateFilter, "MQTT Setup", 4, False)
            tb.dialogCaption = "Enter Expression"
            tb.toolTip = "Set rate sensitivity with value between 0.00 for no rate change to 1.00 for change based only on last two samples"
            stb.Append(tb.Build())
            ' The 0.00 to 1.00 range is only shown as a hint. The text box does not enforce it.
            stb.Append(" (Range 0.00 to 1.00)")
            tb = Nothing
            stb.Append("&nbsp;")
            stb.Append("&nbsp;")
            stb.Append("&nbsp;")
            stb.Append("&nbsp;")

            Dim rb As New clsJQuery.jqRadioButton(MyPageId & "RateInt", "MQTT Setup", False)
            rb.values.Add("Per Second", "0")
            rb.values.Add("&nbsp;&nbsp;Per Minute", "1")
            rb.values.Add("&nbsp;&nbsp;Per Hour", "2")
            rb.buttonset = False
            rb.toolTip = "Select units for rate of change"
            rb.checked = sRateInterval
            stb.Append(rb.Build)
            rb = Nothing
            SubRateEntry = stb.ToString
            stb = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubRateEntry " & sRateDevice, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses the same "-1" convention as SubRateEntry for the accumulator device. sAccumType picks
    ''' the reset mode: "0" is no reset, "1" is accumulation since midnight and "2" is delta since
    ''' midnight.
    ''' </summary>
    Private Function SubAccumEntry(sAccumDevice As String, sAccumType As String) As String
        Try
            Dim stb As New StringBuilder

            Dim chkAccumDevice As New clsJQuery.jqCheckBox(MyPageId & "AccumDevice", "Create a HS Accum Device", "MQTT Setup", True, False)
            chkAccumDevice.checked = (sAccumDevice <> "-1")
            chkAccumDevice.toolTip = "A device that sums the payload can be created independent of the payload device"
            stb.Append(chkAccumDevice.Build())
            If chkAccumDevice.checked Then
                stb.Append("(")
                stb.Append(sAccumDevice)
                stb.Append(")")
            End If
            stb.Append("&nbsp;")
            stb.Append("&nbsp;")
            stb.Append("&nbsp;")
            stb.Append("&nbsp;")
            Dim rb As New clsJQuery.jqRadioButton(MyPageId & "AccumReset", "MQTT Setup", False)
            rb.values.Add("No Reset", "0")
            rb.values.Add("&nbsp;&nbsp;Accumulation Since Midnight", "1")
            rb.values.Add("&nbsp;&nbsp;Delta Since Midnight", "2")
            rb.buttonset = False
            rb.toolTip = "Select between no reset, accumulate totals since midnight, or accumulate change since midnight"
            rb.checked = sAccumType
            stb.Append(rb.Build)
            rb = Nothing
            SubAccumEntry = stb.ToString
            stb = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubAccumEntry " & sAccumDevice, ex.Message)
            SubAccumEntry = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns a status-type code as a string, matching the radio values in SubTypeEntry. A ref of
    ''' -1, or one missing from MQTTReceiveRefDictionary, gives "0". A non-zero StatusType stored
    ''' for the topic wins. Otherwise the device's HomeSeer controls are scanned in order and the
    ''' first Button or Values control decides the result.
    ''' </summary>
    Private Function FindType(iRef As Integer, sPayload As String) As String
        Try
            Dim iType As Integer
            If iRef = -1 Then Return "0"
            If Not MQTTReceiveRefDictionary.ContainsKey(iRef) Then Return "0"
            Dim sTopic As String
            sTopic = MQTTReceiveRefDictionary.Item(iRef)
            If MQTTReceiveDictionary.ContainsKey(sTopic) Then
                iType = MQTTReceiveDictionary.Item(sTopic).StatusType
                ' A stored StatusType of 0 means unspecified, so the code falls through and infers
                ' the type from the device's controls.
                If iType <> 0 Then Return CStr(iType)
            End If
            If hs.DeviceExistsRef(iRef) Then
                Dim oDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                Dim oControls As Object() = hs.CAPIGetControl(iRef)
                If oControls.Length > 0 Then
                    For Each po As Object In oControls
                        ' Control types other than Button and Values are skipped. If no control
                        ' matches, the function ends with "0".
                        If po.ControlType = Enums.CAPIControlType.Button Then
                            po = Nothing
                            oControls = Nothing
                            Return "1"
                        ElseIf po.ControlType = Enums.CAPIControlType.Values Then
                            po = Nothing
                            oControls = Nothing
                            ' A Values control yields Number ("2") when the current payload is
                            ' numeric, e.g. "21.5", and Text ("3") when it is not, e.g. "on".
                            If IsNumeric(sPayload) Then Return "2"
                            Return "3"
                        End If
                    Next
                End If
            End If
            Return "0"
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "FindType for " & iRef.ToString, ex.Message)
            Return "0"
        End Try
    End Function
    ''' <summary>
    ''' Shows the value/status pairs for the topic held in sEditTopic, together with a box to edit
    ''' them and a button to clear them. Number and ColorPicker topics, and topics not in
    ''' MQTTReceiveDictionary, get only a non-breaking space.
    ''' </summary>
    Private Function SubVGPEntry() As String
        Try
            Dim stb As New StringBuilder
            If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                Dim mqd As MqttReport = MQTTReceiveDictionary.Item(sEditTopic)
                If mqd.StatusType = StatusTypes.Number OrElse mqd.StatusType = StatusTypes.ColorPicker Then
                    stb.Append("&nbsp;")
                Else
                    ' GetVGP maps status text to value. It is inverted into a SortedDictionary so
                    ' the list prints in ascending value order. When two texts share a value, only
                    ' the first one enumerated is kept.
                    Dim dVGP As Dictionary(Of String, Integer) = mqd.GetVGP
                    Dim vgpList As New SortedDictionary(Of Integer, String)
                    For Each vgp As KeyValuePair(Of String, Integer) In dVGP
                        Try
                            If Not vgpList.ContainsKey(vgp.Value) Then
                                vgpList.Add(vgp.Value, vgp.Key)
                            End If
                        Catch
                        End Try
                    Next
                    For Each vgp As KeyValuePair(Of Integer, String) In vgpList
                        ' Each pair renders as value, space, text, e.g. {"Off":0,"On":1} gives "0
                        ' Off<br>1 On<br>". The text is HTML-encoded because it comes from
                        ' received payloads.
                        stb.Append(vgp.Key.ToString)
                        stb.Append("&nbsp;")
                        stb.Append(System.Web.HttpUtility.HtmlEncode(vgp.Value))
                        stb.Append("<br>")
                    Next
                    vgpList = Nothing
                    dVGP = Nothing

                    Dim tb As New clsJQuery.jqTextBox(MyPageId & "SubVGP", "text", "", "MQTT Setup", 40, False)
                    tb.dialogCaption = "Enter a new Status Text"
                    tb.toolTip = "Value status pairs (VSPs) are the values and statuses visible on the device's Status Graphics tab in the Device Management page of HS. When you associate a topic on the Associations tab, zalreVex creates the HS device (plug-in device) and creates these VSPs based on the payloads received. These VSPs are then used by the plug-in to match the received MQTT payload and update the device's status (turn the device on or off). When an HS Device Publish Topic is entered, these VSPs are also used to specify the MQTT payload published unless otherwise overridden in the Publish Payload Template field. Three edit formats are supported.  1: text=number (e.g. On=1) syntax to specify or overwrite a specific entry. 2: text alone (On) to delete it. 3: comma-separated list (e.g. Off,On) to define full VSP list numbered starting at 0."
                    stb.Append(tb.Build())
                    tb = Nothing

                    Dim btn As New clsJQuery.jqButton(MyPageId & "ClearVSP", "Clear existing VSP", "MQTT Setup", False)
                    btn.toolTip = "Click to clear previousaly defined VSP definitions"
                    stb.Append(" " & btn.Build)
                End If
            Else
                stb.Append("&nbsp;")
            End If
            SubVGPEntry = stb.ToString
            stb = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "SubVGPEntry", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Topics already mapped to iRef take their stored StatusType directly. Any other ref goes
    ''' through FindType. The result preselects one of seven radio values, "0" to "6".
    ''' </summary>
    Private Function SubTypeEntry(iRef As Integer, sPayload As String) As String
        Try
            Dim sType As String
            If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                ' This line assumes the topic named in MQTTReceiveRefDictionary is also a key of
                ' MQTTReceiveDictionary. If it is not, the lookup throws and the function returns
                ' "".
                sType = CStr(MQTTReceiveDictionary.Item(MQTTReceiveRefDictionary.Item(iRef)).StatusType)
            Else
                sType = FindType(iRef, sPayload)
            End If
            Dim rb As New clsJQuery.jqRadioButton(MyPageId & "SubType", "MQTT Setup", False)
            rb.values.Add("Unspecified", "0")
            rb.values.Add("&nbsp;Button", "1")
            rb.values.Add("&nbsp;Number", "2")
            rb.values.Add("&nbsp;Text", "3")
            rb.values.Add("&nbsp;List", "4")
            rb.values.Add("&nbsp;ColorPicker", "5")
            rb.values.Add("&nbsp;ColorXY", "6")
            rb.buttonset = False
            rb.toolTip = "Identify how UI control will be shown on HS Device"
            rb.checked = sType
            Dim sRet As String = rb.Build
            rb = Nothing
            Return sRet
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubTypeEntry " & iRef.ToString, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Arrays s and m are parallel: s(i) is both the checkbox id suffix and its label, and m(i) is
    ''' the matching dvMISC flag. Each box is checked when that flag's bit is set in iMisc. For
    ''' example, an iMisc holding only the SHOW_VALUES bit checks only the fifth box.
    ''' </summary>
    Private Function SubMiscEntry(iMisc As Integer) As String
        Try
            Dim s As String() = {"NO_STATUS_DISPLAY", "NO_GRAPHICS_DISPLAY", "AUTO_VOICE_COMMAND", "SET_DOES_NOT_CHANGE_LAST_CHANGE", "SHOW_VALUES", "STATUS_ONLY"}
            Dim m As String() = {Enums.dvMISC.NO_STATUS_DISPLAY, Enums.dvMISC.NO_GRAPHICS_DISPLAY, Enums.dvMISC.AUTO_VOICE_COMMAND, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE, Enums.dvMISC.SHOW_VALUES, Enums.dvMISC.STATUS_ONLY}
            Dim stb As New System.Text.StringBuilder
            Dim chk As clsJQuery.jqCheckBox
            For i As Integer = 0 To m.Length - 1
                chk = New clsJQuery.jqCheckBox(MyPageId & s(i), s(i), "MQTT Setup", True, False)
                chk.checked = ((iMisc And m(i)) <> 0)
                chk.toolTip = "Check to set MISC property " & s(i)
                stb.Append(chk.Build())
                stb.Append("&nbsp;")
                ' The extra spacing after the third checkbox (index 2) splits the six boxes into
                ' two groups of three.
                If i = 2 Then
                    stb.Append("&nbsp;")
                    stb.Append("&nbsp;")
                    stb.Append("&nbsp;")
                    stb.Append("&nbsp;")
                    stb.Append("&nbsp;")
                    stb.Append("&nbsp;")
                    stb.Append("&nbsp;")
                    stb.Append("&nbsp;")
                End If
            Next
            SubMiscEntry = stb.ToString
            chk = Nothing
            stb = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubMiscEntry " & iMisc.ToString, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The text box is prefilled with the current parent ref. Per its tooltip, a negative value
    ''' asks for a new parent and a blank value removes the device from its group. The button next
    ''' to it is a separate way to create a new parent.
    ''' </summary>
    Private Function SubParentEntry(sParentRef As String) As String
        Try
            Dim tb As New clsJQuery.jqTextBox(MyPageId & "SubParent", "text", sParentRef, "MQTT Setup", 5, False)
            tb.dialogCaption = "Enter Parent Reference"
            tb.toolTip = "Enter grouping parent reference, negative value to create new parent device, or blank to remove from grouping"
            Dim btn As New clsJQuery.jqButton(MyPageId & "NewParentDevice", "Create New Parent Device", "MQTT Setup", False)
            btn.toolTip = "Click to create a new zalreVex device that will serve as a parent for this and possibly other devices in group"
            Dim sRet As String = tb.Build & " " & btn.Build
            tb = Nothing
            btn = Nothing
            Return sRet

        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubParentEntry", ex.Message)
            Return ""
        End Try
    End Function
    Private Function SubPayloadEntry(sTemplate As String) As String
        Try
            Dim tb As New clsJQuery.jqTextBox(MyPageId & "SubPayload", "text", sTemplate, "MQTT Setup", 65, False)
            tb.dialogCaption = "Enter Publish Payload Template"
            tb.toolTip = "$$status: (default if blank) and $$value: are typical for CAPI, view Publish Topic & Payload for other substitutions"
            Dim sRet As String = tb.Build
            tb = Nothing
            Return sRet
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubPayloadEntry " & sTemplate, ex.Message)
            Return ""
        End Try
    End Function
    Private Function SubQOSEntry(iQOS As Byte) As String
        Try
            ' Rendering is left to AddQOS; only the control id is specific to this page.
            Return AddQOS(iQOS, MyPageId & "SubQOS")
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubQOSEntry " & iQOS.ToString, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Maps the retain flag to radio values: True preselects "1" and False preselects "0".
    ''' </summary>
    Private Function SubRetainEntry(bRetain As Boolean) As String
        Try
            Dim rb As New clsJQuery.jqRadioButton(MyPageId & "SubRetain", "MQTT Setup", False)
            rb.values.Add("Do not retain", "0")
            rb.values.Add("&nbsp;Retain at broker", "1")
            rb.buttonset = False
            If bRetain Then
                rb.checked = "1"
            Else
                rb.checked = "0"
            End If
            Dim sRet As String = rb.Build
            rb = Nothing
            Return sRet
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubRetainEntry " & bRetain.ToString, ex.Message)
            Return ""
        End Try
    End Function
    Private Function BooleanTo01(ByVal b As Boolean) As String
        If b Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    Private Function BooleanToChecked(ByVal b As Boolean) As String
        ' The surrounding spaces let the result be placed straight inside an HTML input tag as the
        ' checked attribute, or as nothing.
        If b Then Return " checked " Else Return " "
    End Function
    ''' <summary>
    ''' Splits a posted body on "&amp;" and each part on "=", and adds only parts that have exactly
    ''' one "=". Parts such as "a" or "a=b=c" are dropped silently, as is any part that throws. Keys
    ''' are not decoded, only values. A repeated key adds another value under the same name in the
    ''' NameValueCollection.
    ''' </summary>
    Private Function ParseQueryString(s As String) As Collections.Specialized.NameValueCollection

        Dim o As New Collections.Specialized.NameValueCollection
        Try
            Dim a As String() = Split(s, "&")
            Dim u As Integer = UBound(a)
            Dim i As Integer
            For i = 0 To u
                Try
                    Dim t As String() = Split(a(i), "=")
                    If t.Length = 2 Then
                        o.Add(t(0), Decode(t(1)))
                    End If
                Catch ex2 As Exception

                End Try
            Next
            Return o
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ParseQueryString2", ex.Message)
            Return o
        End Try
    End Function
    ''' <summary>
    ''' URL-decodes a form value. "+" becomes a space, and each "%" plus the next two characters is
    ''' replaced by one character. The code of that character is the two characters' positions in
    ''' hexchars, each minus one, used as a high digit and a low digit.
    ''' </summary>
    Private Function Decode(s As String) As String
        Dim sb As New System.Text.StringBuilder
        Try
            Dim i As Integer, p As Integer
            Dim cc As String, j As Integer
            Dim s2 As String
            With sb
                s2 = Replace(s, "+", " ")
                i = InStr(s2, "%")
                p = 1
                Do Until i = 0
                    j = InStr(hexchars, Mid(s2, i + 1, 1)) - 1
                    ' Example: if the two characters sit at positions 3 and 2 of hexchars, j =
                    ' (3-1)*16 + (2-1) = 33.
                    j = j * 16 + InStr(hexchars, Mid(s2, i + 2, 1)) - 1
                    ' Codes below 32, which are control characters, are turned into a space.
                    If j < 32 Then j = 32
                    cc = Chr(j)
                    ' p is the 1-based position just after the last consumed escape. For "a%XYb"
                    ' the first pass appends "a", then the decoded character, then sets p to 5.
                    ' The tail "b" is appended after the loop.
                    .Append(s2.Substring(p - 1, i - p))
                    .Append(cc)
                    p = i + 3
                    i = InStr(p, s2, "%")
                Loop
                If Len(s2) >= p Then .Append(Mid(s2, p))

                Return .ToString
            End With
        Catch ex As Exception
            hsCommon.hsWritelog("zalreVex", "Request-Decode")
            sb = Nothing
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Only the exact string "checked" maps to "1". Anything else, including an empty or missing
    ''' value, maps to "0".
    ''' </summary>
    Private Function CheckToInteger(sCheck As String) As String
        If sCheck = "checked" Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
#End Region
#Region "Public Functions"
    ''' <summary>
    ''' Returns the HomeSeer ref of the parent device for sParentTopic, whose child topics have the
    ''' form "parent:key". A ref cached in ParentDictionary returns at once. Otherwise the children
    ''' are scanned for an existing Parent_Root device, and one is created only if none qualifies.
    ''' The parent's Express flag is then copied to every child.
    ''' </summary>
    Public Function CreateParent(sParentTopic As String) As Integer
        If ParentDictionary.ContainsKey(sParentTopic) Then Return ParentDictionary(sParentTopic)
        Dim status As Integer = 0
        Dim iParentRef As Integer = -1
        Dim l As Integer = sParentTopic.Length
        Dim i As Integer
        ' Up to eleven passes are made. A pass that throws sets bRetry and runs again; a pass
        ' that completes leaves at the Exit For below.
        For i = 0 To 10
            Dim bRetry As Boolean = False
            ' MQTTReceiveDictionary_Busy counts passes running over MQTTReceiveDictionary. Each
            ' pass increments it here and decrements it after the Try, whether or not the pass
            ' failed. It is clamped at zero so it cannot go negative.
            MQTTReceiveDictionary_Busy += 1
            Try
                For Each sTest As String In MQTTReceiveDictionary.Keys
                    ' Children are the parent topic followed by ":" and a JSON key. With parent
                    ' "home/a", "home/a:x" counts, while "home/ab:x" and "home/a/x" do not.
                    If sTest.Length > l AndAlso sTest.Substring(0, l + 1) = sParentTopic & ":" Then
                        Dim m As MqttReport = MQTTReceiveDictionary.Item(sTest)
                        ' status is set from every matching child but is not read later in this
                        ' method.
                        status = m.StatusType
                        Dim sRef As String = CStr(m.Ref)
                        If hsCommon.hsDeviceExists(sRef) Then
                            Dim RefX As Integer = CInt(sRef)
                            Dim hsDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(RefX)
                            If hsDev.Interface(hs) = "zalreVex" Then
                                ' An existing parent is reused only when the child is a
                                ' zalreVex device with exactly one associated device, and that
                                ' device exists and is a Parent_Root. Otherwise iParentRef goes
                                ' back to -1 and the scan goes on.
                                If hsDev.AssociatedDevices_Count(hs) = 1 Then
                                    Dim iAssociates As Integer()
                                    iAssociates = hsDev.AssociatedDevices(hs)
                                    iParentRef = iAssociates(0)

                                    If Not hs.DeviceExistsRef(iParentRef) Then
                                        hsCommon.hsWritelog("zalreVex Debug", "Device " & RefX.ToString & " is associated with parent " & iParentRef.ToString & ", but parent does not exist")
                                        iParentRef = -1
                                    Else
                                        Dim ParentDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iParentRef)
                                        If ParentDevice.Relationship(hs) <> Enums.eRelationship.Parent_Root Then
                                            iParentRef = -1
                                        Else
                                            ' This Exit For leaves only the For Each scan, keeping
                                            ' the found ref. Creation is then skipped and
                                            ' execution goes on to the Express sync.
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                'it was not found, create the parent device
                If iParentRef = -1 Then
                    ' A newly created parent gets the SHOW_VALUES MISC flag. Only created parents
                    ' are added to ParentDictionary. A parent found through a child is not cached
                    ' there, so later calls scan the children again.
                    iParentRef = UseNextVirtualDevice(sParentTopic, sParentTopic, "MQTT_Receive", iParentRef, True)
                    Dim hsDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iParentRef)
                    If hsDev IsNot Nothing Then hsDev.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
                    If Not ParentDictionary.ContainsKey(sParentTopic) Then
                        ParentDictionary.Add(sParentTopic, iParentRef)
                        'it is not required by design that the parent have field entries on the Setup tab, but entries are needed for now to allow correct indexing in the ReceiveRowDictionary
                        If Not MQTTReceiveDictionary.ContainsKey(sParentTopic) Then
                            ' The parent's own MqttReport is marked RecordType.Parent and Accept,
                            ' saved to the database, and mapped from its new ref back to the
                            ' topic.
                            Dim m As New MqttReport
                            With m
                                .PluginDevice = RecordType.Parent
                                .Ref = iParentRef
                                .Source = sParentTopic
                                .Accept = True
                            End With
                            Database.SaveReceive(m)
                        End If
                        If Not MQTTReceiveRefDictionary.ContainsKey(iParentRef) Then MQTTReceiveRefDictionary.Add(iParentRef, sParentTopic)
                    End If
                End If
                ' Dictionary.Item throws when sParentTopic has no MqttReport. The catch then marks
                ' the pass for retry, and a pass that fails all eleven times returns whatever
                ' iParentRef holds at that point.
                Dim bExpress As Boolean = MQTTReceiveDictionary.Item(sParentTopic).Express
                For Each sTest As String In MQTTReceiveDictionary.Keys
                    If sTest.Length > l AndAlso sTest.Substring(0, l + 1) = sParentTopic & ":" Then
                        Dim m As MqttReport = MQTTReceiveDictionary.Item(sTest)
                        ' A child is saved only when its Express flag actually differs from the
                        ' parent's, which avoids needless database writes.
                        If m.Express <> bExpress Then
                            m.Express = bExpress
                            Database.SaveReceive(m)
                        End If
                        If ReceiveRowDictionary.ContainsKey(sTest) Then
                            Dim RowNo As String = ReceiveRowDictionary.Item(sTest)
                            ' Queues a refresh of the child's Express cell. The key is "J" plus
                            ' the child's row number, e.g. row "7" gives "J7".
                            divToUpdate.Add("J" & RowNo, ExpressEntry(m.Express, RowNo))
                        End If
                    End If
                Next
            Catch ex As Exception
                bRetry = True
            End Try
            MQTTReceiveDictionary_Busy -= 1
            If MQTTReceiveDictionary_Busy < 0 Then MQTTReceiveDictionary_Busy = 0
            If Not bRetry Then Exit For
        Next
        Return iParentRef
    End Function
#End Region
End Class
