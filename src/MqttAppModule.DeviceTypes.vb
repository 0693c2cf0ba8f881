' Builds HomeSeer value/status and value/graphic pairs for devices created from MQTT reports,
' derives two-state labels from a payload, matches MQTT topic filters and fires plug-in triggers
' for incoming messages. ButtonType fills the report's VGP list, either from the supplied pairs or
' from labels GetPairs derives from the payload. It then turns each entry into a control pair and,
' when the report's graphic flag is set, into a graphic chosen by GetGraphic. ListType and
' ButtonType also set the report's status type. ActOnMessageForTrigger reads and updates the
' shared LastTriggerStringDictionary so that "change" triggers see the previous payload on a
' topic, and it passes timeout triggers' Timeout values to their timers.
Imports HomeSeerAPI
Imports System.Media
Imports uPLibrary.Networking.M2Mqtt
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.IO.Ports
Imports System.Threading
Imports Scheduler

Partial Module MqttAppModule
    ''' <summary>
    ''' Registers one single-value status pair per list entry, with the label from the key and the
    ''' device value from the value. When controllable, the pairs render as a text drop-down and
    ''' also act as controls; otherwise they are status only. An empty list registers nothing but
    ''' still marks the report as a List type.
    ''' </summary>
    Public Sub ListType(iRef As Integer, bControlable As Boolean, VGPList As Dictionary(Of String, Integer), oMQTT As MqttReport)

        Dim CAPIControlType As HomeSeerAPI.Enums.CAPIControlType
        Dim ePairStatusControl As ePairStatusControl

        If bControlable Then
            CAPIControlType = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List
            ePairStatusControl = HomeSeerAPI.ePairStatusControl.Both
        Else
            CAPIControlType = HomeSeerAPI.Enums.CAPIControlType.Not_Specified
            ePairStatusControl = HomeSeerAPI.ePairStatusControl.Status
        End If
        For Each pair1 As KeyValuePair(Of String, Integer) In VGPList
            Dim oPair As New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl)
            oPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            oPair.Value = pair1.Value
            oPair.Status = pair1.Key
            oPair.Render = CAPIControlType
            oPair.ControlUse = Nothing
            hs.DeviceVSP_AddPair(iRef, oPair)
        Next
        oMQTT.StatusType = StatusTypes.List
    End Sub

    Public Sub ButtonType(iRef As Integer, bControlable As Boolean, VGPList As Dictionary(Of String, Integer), oMQTT As MqttReport)
        Dim ControlUse As HomeSeerAPI.ePairControlUse
        Dim CAPIControlType As HomeSeerAPI.Enums.CAPIControlType
        Dim ePairStatusControl As ePairStatusControl
        If bControlable Then
            CAPIControlType = HomeSeerAPI.Enums.CAPIControlType.Button
            ePairStatusControl = HomeSeerAPI.ePairStatusControl.Both
        Else
            CAPIControlType = HomeSeerAPI.Enums.CAPIControlType.Not_Specified
            ePairStatusControl = HomeSeerAPI.ePairStatusControl.Status
        End If
        Dim graphicDir = "images/HomeSeer/status/"
        Dim key = ""
        Dim bHasGraphic = False
        Dim sPairs As String()

        ' With no supplied pairs, the two labels come from the current payload: "0" or "1" give
        ' 0/1, "100" gives 0/100, and an empty payload gives Off/On. Anything else goes through
        ' GetPairs, so a payload "Open" yields Closed=0, Open=1.
        If VGPList.Count = 0 Then
            Dim p = oMQTT.Payload
            If p = "0" OrElse p = "1" Then
                sPairs = {"0", "1"}
            ElseIf p = "100" Then
                sPairs = {"0", "100"}
            ElseIf p = "" Then
                sPairs = {"Off", "On"}
            Else : sPairs = GetPairs(p)
            End If
            Dim v As New VGPItem
            v.Topic = sPairs(0)
            v.Value = 0
            oMQTT.AddVGP(v)
            v.Topic = sPairs(1)
            v.Value = 1
            oMQTT.AddVGP(v)
        Else
            ' The For Each reuses the outer key variable, so after Exit For it still holds the
            ' matching word, which the branch below passes to GetPairs.
            For Each key In VGPList.Keys
                Dim val = VGPList(key)
                Dim ky = key.ToUpper
                ' A recognised "active" word stored at value 0 means the supplied order is
                ' reversed. For example, {"ON":0,"OFF":1} is rebuilt through GetPairs("ON") as
                ' OFF=0, ON=1.
                If val = 0 AndAlso (ky = "ON" OrElse ky = "OPEN" OrElse ky = "ARMED" OrElse
                   ky = "ONLINE" OrElse ky = "TRUE" OrElse ky = "ACTIVE") Then
                    bHasGraphic = True
                    Exit For
                End If
            Next
            If bHasGraphic Then
                Dim pairs = GetPairs(key)
                Dim v As New VGPItem
                v.Topic = pairs(0)
                v.Value = 0
                oMQTT.AddVGP(v)
                v.Topic = pairs(1)
                v.Value = 1
                oMQTT.AddVGP(v)
            Else
                ' Otherwise the supplied labels and values are copied unchanged.
                For Each pair In VGPList
                    Dim v As New VGPItem
                    v.Topic = pair.Key
                    v.Value = pair.Value
                    oMQTT.AddVGP(v)
                Next
            End If
        End If
        ' Each entry becomes one button in row 1 at column value+1, so value 0 sits in column 1
        ' and value 1 in column 2.
        For Each pair1 As KeyValuePair(Of String, Integer) In oMQTT.GetVGP
            Dim iVal = pair1.Value
            Dim oPair As New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl)
            oPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            oPair.Value = pair1.Value
            oPair.Status = pair1.Key
            oPair.Render = CAPIControlType
            oPair.Render_Location.Row = 1
            oPair.Render_Location.Column = iVal + 1
            ' Value 0 is the Off control and value 1 the On control, as in the graphic loop below.
            oPair.ControlUse = If(iVal = 0, HomeSeerAPI.ePairControlUse._Off, If(iVal = 1, HomeSeerAPI.ePairControlUse._On, HomeSeerAPI.ePairControlUse.Not_Specified))
            hs.DeviceVSP_AddPair(iRef, oPair)

        Next
        ' Values 0 and 1 take the first and second file from GetGraphic. Any other value n uses a
        ' dim image named with n-1 followed by a zero, so value 3 maps to "dim-20.gif". All files
        ' sit under the status images folder.
        If (oMQTT.Misc And Enums.EnumReportTrackingFlags.Report_Has_Graphic) <> 0 Then
            Dim graphicPairs As String() = Nothing

            For Each pair1 As KeyValuePair(Of String, Integer) In oMQTT.GetVGP
                Dim iVal = pair1.Value
                ' GetGraphic compares upper case only, so the key is upper-cased first.
                graphicPairs = GetGraphic(pair1.Key.ToUpper)
                Dim file2 As String
                If iVal = 0 Then
                    file2 = graphicPairs(0)
                    ControlUse = HomeSeerAPI.ePairControlUse._Off
                ElseIf iVal = 1 Then
                    file2 = graphicPairs(1)
                    ControlUse = HomeSeerAPI.ePairControlUse._On
                Else
                    file2 = "dim-" & (iVal - 1).ToString & "0.gif"
                    ControlUse = HomeSeerAPI.ePairControlUse.Not_Specified
                End If

                Dim oPair As New HomeSeerAPI.VSVGPairs.VGPair
                oPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                oPair.Set_Value = iVal
                oPair.Graphic = graphicDir & file2
                hs.DeviceVGP_AddPair(iRef, oPair)
            Next
            ' This test sees the status type the report held on entry, because it is overwritten
            ' with Button only afterwards.
            If (oMQTT.StatusType = StatusTypes.StatusOnly) Then oMQTT.Misc = oMQTT.Misc And Not Enums.EnumReportTrackingFlags.Report_Has_Graphic
        End If
        oMQTT.StatusType = StatusTypes.Button
    End Sub
    ''' <summary>
    ''' Registers a single range pair spanning the whole Integer range, with no prefix or suffix, so
    ''' every device value falls inside it. When controllable it renders as a color picker. Unlike
    ''' the other builders, it leaves the report's status type untouched.
    ''' </summary>
    Public Sub ColorPickerType(iRef As Integer, bControlable As Boolean, oMQTT As MqttReport)
        Dim oPair As HomeSeerAPI.VSVGPairs.VSPair
        Dim CAPIControlType As HomeSeerAPI.Enums.CAPIControlType
        Dim ePairStatusControl As ePairStatusControl
        If bControlable Then
            CAPIControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker
            ePairStatusControl = HomeSeerAPI.ePairStatusControl.Both
        Else
            CAPIControlType = HomeSeerAPI.Enums.CAPIControlType.Not_Specified
            ePairStatusControl = HomeSeerAPI.ePairStatusControl.Status
        End If


        oPair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl)
        oPair.PairType = VSVGPairs.VSVGPairType.Range
        oPair.RangeStart = Integer.MinValue
        oPair.RangeEnd = Integer.MaxValue
        oPair.IncludeValues = True
        oPair.ValueOffset = 0
        oPair.RangeStatusPrefix = ""
        oPair.RangeStatusSuffix = ""
        oPair.ControlUse = HomeSeerAPI.ePairControlUse.Not_Specified
        oPair.Render = CAPIControlType
        hs.DeviceVSP_AddPair(iRef, oPair)
        oPair = Nothing
        CAPIControlType = Nothing
    End Sub
    ''' <summary>
    ''' Index 0 is the graphic for value 0 and index 1 the graphic for value 1. OPEN and CLOSED get
    ''' the closed/open images; every other word, listed or not, gets the off/on images.
    ''' </summary>
    Private Function GetGraphic(sPayloadUC As String) As String()
        Dim toReturn As String() = Nothing
        Select Case sPayloadUC
            Case "ON"
                toReturn = {"off.gif", "on.gif"}
            Case "OFF"
                toReturn = {"off.gif", "on.gif"}
            Case "FALSE"
                toReturn = {"off.gif", "on.gif"}
            Case "TRUE"
                toReturn = {"off.gif", "on.gif"}
            Case "OFFLINE"
                toReturn = {"off.gif", "on.gif"}
            Case "ONLINE"
                toReturn = {"off.gif", "on.gif"}
            Case "DISARMED"
                toReturn = {"off.gif", "on.gif"}
            Case "ARMED"
                toReturn = {"off.gif", "on.gif"}
            Case "ACTIVE"
                toReturn = {"off.gif", "on.gif"}
            Case "INACTIVE"
                toReturn = {"off.gif", "on.gif"}
            Case "OPEN"
                toReturn = {"closed.png", "open.png"}
            Case "CLOSED"
                toReturn = {"closed.png", "open.png"}
            Case Else
                toReturn = {"off.gif", "on.gif"}
        End Select
        Return toReturn
    End Function
    ''' <summary>
    ''' Returns the labels for value 0, then value 1. Exact spellings from the listed pairs are
    ''' tried first and keep that casing for both words. Otherwise a case-insensitive match keeps
    ''' the given word in its slot and supplies a lower-case partner, so "oN" gives {"off","oN"}. An
    ''' unrecognised word such as "Idle" gives {"Idle","Not Idle"}.
    ''' </summary>
    Public Function GetPairs(sPayload As String) As String()
        Select Case sPayload
            Case "OPEN", "CLOSED"
                Return {"CLOSED", "OPEN"}
            Case "ON", "OFF"
                Return {"OFF", "ON"}
            Case "Open", "Closed"
                Return {"Closed", "Open"}
            Case "On", "Off"
                Return {"Off", "On"}
            Case "ONLINE", "OFFLINE"
                Return {"OFFLINE", "ONLINE"}
            Case ONLINE, "Offline"
                Return {"Offline", ONLINE}
            Case "INACTIVE", "ACTIVE"
                Return {"INACTIVE", "ACTIVE"}
            Case "DISARMED", "ARMED"
                Return {"DISARMED", "ARMED"}
            Case "Disarmed", "Armed"
                Return {"Disarmed", "Armed"}
            Case "False", "True"
                Return {"False", "True"}
            Case "FALSE", "TRUE"
                Return {"FALSE", "TRUE"}
            Case Else
                Dim sUC As String = UCase(sPayload)
                Select Case sUC
                    Case "OFF"
                        Return {sPayload, "on"}
                    Case "ON"
                        Return {"off", sPayload}
                    Case "INACTIVE"
                        Return {sPayload, "active"}
                    Case "ACTIVE"
                        Return {"inactive", sPayload}
                    Case "CLOSED"
                        Return {sPayload, "open"}
                    Case "OPEN"
                        Return {"closed", sPayload}
                    Case "ONLINE"
                        Return {"offline", sPayload}
                    Case "OFFLINE"
                        Return {sPayload, "online"}
                    Case "DISARMED"
                        Return {sPayload, "armed"}
                    Case "ARMED"
                        Return {"disarmed", sPayload}
                    Case "FALSE"
                        Return {sPayload, "true"}
                    Case "TRUE"
                        Return {"false", sPayload}
                    Case Else
                        Return {sPayload, "Not " & sPayload}
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Matches an MQTT topic against a filter with + and # wildcards by walking both strings, i in
    ''' the filter and j in the topic. An empty topic or filter never matches, and a wildcard that
    ''' does not stand as a whole level makes the match fail.
    ''' </summary>
    Public Function IsMatch(topic As String, filter As String) As Boolean
        If String.IsNullOrEmpty(topic) Then Return False
        If String.IsNullOrEmpty(filter) Then Return False
        Dim i = 0
        Dim filterLen = filter.Length
        Dim j = 0
        Dim topicLen = topic.Length
        While i < filterLen AndAlso j < topicLen
            If filter(i) = topic(j) Then
                ' When the topic's last character matches and the filter has only "/#" left, the
                ' parent topic itself matches.
                If j = topicLen - 1 AndAlso i = filterLen - 3 AndAlso filter(i + 1) = "/"c AndAlso filter(i + 2) = "#"c Then 'Check special case: "foo/bar/#" matches "foo/bar" 
                    Return True
                End If
                i += 1
                j += 1
                If i = filterLen AndAlso j = topicLen Then
                    Return True
                ElseIf j = topicLen AndAlso i = filterLen - 1 AndAlso filter(i) = "+"c Then
                    'Special case: "foo/+" matches "foo"
                    If i > 0 AndAlso filter(i - 1) <> "/"c Then
                        'Error: filter is nonsense
                        Return False
                    End If
                    Return True
                End If
            Else
                ' A + must fill a whole level. It consumes topic characters up to the next '/' or
                ' the end, so "a/+/c" against "a/b/c" skips "b" and resumes comparing at the '/'
                ' in both strings.
                If filter(i) = "+"c Then
                    If i > 0 AndAlso filter(i - 1) <> "/"c Then
                        'Error: filter is nonsense
                        Return False
                    ElseIf i < filterLen - 1 AndAlso filter(i + 1) <> "/"c Then
                        'Error: filter is nonsense
                        Return False
                    End If
                    i += 1
                    While j < topicLen AndAlso topic(j) <> "/"c
                        j += 1
                    End While
                    If j = topicLen AndAlso i = filterLen Then
                        'Reached both ends of filter and topic together
                        Return True
                    End If
                ElseIf filter(i) = "#"c Then
                    ' A # must start a level and be the last filter character. It then matches
                    ' whatever remains of the topic, so "a/#" matches "a/b/c".
                    If i > 0 AndAlso filter(i - 1) <> "/"c Then
                        'Error: filter is nonsense
                        Return False
                    ElseIf Not i + 1 = filterLen Then
                        'Error: filter is nonsense
                        Return False
                    End If
                    Return True
                ElseIf i > 0 AndAlso i + 2 = filterLen AndAlso j = topicLen AndAlso filter(i - 1) = "+"c AndAlso filter(i) = "/"c AndAlso filter(i + 1) = "#"c Then
                    Return True
                Else
                    Return False
                End If
            End If
        End While

        ' Running out of either string without reaching one of the returns above means no match,
        ' for example a topic longer than a filter that has no #.
        Return False
    End Function
    ''' <summary>
    ''' For each receive trigger whose topic matches, decides whether the payload fires it. If so,
    ''' it hands HomeSeer the trigger's serialized data with its event reference and UID.
    ''' Afterwards, every matching timeout trigger gets the current time recorded. Topics without
    ''' wildcards are compared exactly and case-sensitively.
    ''' </summary>
    Public Sub ActOnMessageForTrigger(ByVal sTopic As String, ByVal sPayload As String)
        Dim oTrigger1 As classes.MyTrigger1MqttReceive = Nothing
        Dim oTrigger2 As classes.MyTrigger2MqttTimeout = Nothing
        Dim bTopicMatch = False
        Dim bTopicMatchTrigger1 As Boolean = False
        Dim sTriggerTopic As String
        Dim strTrigActInfo As IPlugInAPI.strTrigActInfo
        If (gDebugLog) Then hsCommon.hsWritelog(PLUGIN_DEBUG, "ActoOnMessageForTrigger Topic " & sTopic & ",Payload=" & sPayload)
        Dim sLastPayload As String = Nothing
        ' bLastKnown is False when the topic has no recorded payload yet, so a "change" trigger
        ' cannot fire on this message.
        Dim bLastKnown As Boolean = LastTriggerStringDictionary.TryGetValue(sTopic, sLastPayload)
        If (oMessageTrigger1Dictionary.Count > 0) Then
            For Each oTrigger1 In oMessageTrigger1Dictionary.Values
                sTriggerTopic = oTrigger1.SourceAddress
                If InStr(sTriggerTopic, "#") = 0 AndAlso InStr(sTriggerTopic, "+") = 0 Then
                    bTopicMatch = sTopic = sTriggerTopic
                Else
                    bTopicMatch = MqttMatch(sTriggerTopic, sTopic)
                End If
                If bTopicMatch Then
                    bTopicMatchTrigger1 = False
                    ' Payload rules apply in order. An empty trigger payload fires on every
                    ' message. Otherwise the trigger text found anywhere in the payload, ignoring
                    ' case, fires it, so trigger "on" fires on "Online". Only if that fails is the
                    ' literal "change" treated as fire-on-different-payload.
                    If oTrigger1.Payload = "" Then
                        bTopicMatchTrigger1 = True
                    ElseIf InStr(sPayload, oTrigger1.Payload, CompareMethod.Text) > 0 Then
                        bTopicMatchTrigger1 = True
                    ElseIf oTrigger1.Payload.ToLower = "change" Then
                        If LastTriggerStringDictionary.ContainsKey(sTopic) Then
                            ' Every "change" trigger on the topic compares against the payload
                            ' recorded before this message, not the one a trigger before it
                            ' just stored.
                            bTopicMatchTrigger1 = bLastKnown AndAlso sPayload <> sLastPayload
                            ' Remove before Add because Dictionary.Add throws on an existing key.
                            LastTriggerStringDictionary.Remove(sTopic)
                        End If
                        ' The current payload is stored for the topic whether or not the trigger
                        ' fired, so the first message on a topic only seeds the record.
                        LastTriggerStringDictionary.Add(sTopic, sPayload)
                    End If
                    If (gDebugLog) Then hsCommon.hsWritelog(PLUGIN_DEBUG, "Triggered1=" & bTopicMatchTrigger1.ToString)
                    If bTopicMatchTrigger1 Then
                        strTrigActInfo = New IPlugInAPI.strTrigActInfo
                        strTrigActInfo.DataIn = Nothing
                        SerializeReceiveTrigger(oTrigger1, strTrigActInfo.DataIn)
                        strTrigActInfo.evRef = oTrigger1.EvRef
                        strTrigActInfo.SubTANumber = -1
                        strTrigActInfo.TANumber = 1
                        strTrigActInfo.UID = oTrigger1.TriggerUID
                        callback.TriggerFire(PLUGIN_NAME, strTrigActInfo)
                        If (gDebugLog) Then hsCommon.hsWritelog(PLUGIN_DEBUG, "TriggerFire " & sTopic & "=" & sPayload & ", EventID=" & oTrigger1.EvRef.ToString)
                    End If
                End If
            Next
        End If
        bTopicMatch = False
        If (oMessageTrigger2Dictionary.Count > 0) Then
            For Each oTrigger2 In oMessageTrigger2Dictionary.Values
                sTriggerTopic = oTrigger2.SourceAddress
                If InStr(sTriggerTopic, "#") = 0 AndAlso InStr(sTriggerTopic, "+") = 0 Then
                    bTopicMatch = sTriggerTopic = sTopic
                Else
                    bTopicMatch = MqttMatch(sTriggerTopic, sTopic)
                End If
                If bTopicMatch Then
                    ' A matching message records the receive time. When a timer is registered
                    ' under the trigger's UID, Start is called on it with the trigger's Timeout.
                    oTrigger2.LastReceievedDate = Now
                    If MqttTimeoutTimerDictionary.ContainsKey(oTrigger2.TriggerUID) Then MqttTimeoutTimerDictionary(oTrigger2.TriggerUID).Start(oTrigger2.Timeout)
                End If
            Next
        End If
        oTrigger1 = Nothing
        oTrigger2 = Nothing
    End Sub


End Module
