' Builds the text and device settings that go with MQTT reports in HomeSeer: it queues refresh
' entries, rebuilds the trigger and chart lookups, expands $$TOKEN: placeholders in payloads and
' topics, and picks a status/control pair for a new device. ExpandedPayload fetches the device for
' the report's Ref and swaps each token for a device, clock or message value, optionally
' URI-encoded through EncodePayload; ExpandedTopic builds on it. BuildChartList scans the shared
' receive and send dictionaries, raising their Busy counters while it does, and starts over when a
' scan fails. SetInitialProperties looks at the report's value/status pairs and payload and hands
' off to NumberType, TextType or ButtonType, each of which sets oMQTT.StatusType.
Option Strict On
Option Explicit On

Imports System.Enum
Imports System.Reflection
Imports HomeSeerAPI
Imports Scheduler
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports HSCF.Communication
Imports HSCF.Communication.ScsServices.Service
Imports System.IO.Ports


Partial Module MqttAppModule

    Public Const TOPIC As String = "Topic"
    Public Const PAYLOAD As String = "Payload"
    Public Const REF As String = "Ref"
    Public Const ONLINE As String = "Online"
    Public Const DATETIMEFORMAT As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' Adds one refresh entry only while gPostTime is less than 10 seconds old; otherwise it
    ''' empties the whole queue, so entries are kept only while posts are recent. The key is the
    ''' topic (Source) for a plugin device and the device ref as text otherwise.
    ''' </summary>
    Public Sub AddToReceiveRefreshQueue(oMQTT As MqttReport)
        Try
            If DateDiff(DateInterval.Second, gPostTime, Now) < 10 Then
                Dim oRefreshPair As New RefreshPair
                Dim dtLastDate As Date

                If oMQTT.PluginDevice <> 0 Then oRefreshPair.Key = oMQTT.Source Else oRefreshPair.Key = (oMQTT.Ref).ToString
                dtLastDate = oMQTT.LastDate
                ' The timestamp is stored as text in DATETIMEFORMAT, e.g. "2024-01-05 13:07:09",
                ' not as a Date.
                oRefreshPair.LastDate = dtLastDate.ToString(DATETIMEFORMAT)
                oRefreshPair.Payload = oMQTT.Payload
                ' The queue is shared, so every enqueue and clear is done under its lock.
                SyncLock RefreshQueue
                    RefreshQueue.Enqueue(oRefreshPair)
                End SyncLock
            Else
                SyncLock RefreshQueue
                    RefreshQueue.Clear()
                End SyncLock
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "AddToReceiveRefreshQueue", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same 10-second rule as AddToReceiveRefreshQueue, but takes a RefreshPair the
    ''' caller has already built.
    ''' </summary>
    Public Sub AddToSendRefreshQueue(oRefreshPair As RefreshPair)
        Try
            If DateDiff(DateInterval.Second, gPostTime, Now) < 10 Then
                SyncLock RefreshQueue
                    RefreshQueue.Enqueue(oRefreshPair)
                End SyncLock
            Else
                SyncLock RefreshQueue
                    RefreshQueue.Clear()
                End SyncLock
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "AddToSendRefreshQueue", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Empties both trigger lookups and refills them from Main.colTrigs, holding the collection's
    ''' SyncRoot so it cannot change during the scan. Triggers of any other type are left out. An
    ''' exception is logged, and the lookups keep whatever was added before it.
    ''' </summary>
    Public Sub BuildTriggerList()

        SyncLock Main.colTrigs.SyncRoot
            Try
                oMessageTrigger1Dictionary.Clear()
                oMessageTrigger2Dictionary.Clear()
                For Each oTrigger In Main.colTrigs.Values
                    If oTrigger IsNot Nothing Then
                        If TypeOf (oTrigger) Is classes.MyTrigger1MqttReceive Then
                            With DirectCast(oTrigger, classes.MyTrigger1MqttReceive)
                                ' The key is the entry's position, so each trigger gets one of its
                                ' own; the lookup is only read through its values.
                                oMessageTrigger1Dictionary.Add(oMessageTrigger1Dictionary.Count, DirectCast(oTrigger, classes.MyTrigger1MqttReceive))
                            End With
                        ElseIf TypeOf (oTrigger) Is classes.MyTrigger2MqttTimeout Then
                            With DirectCast(oTrigger, classes.MyTrigger2MqttTimeout)
                                oMessageTrigger2Dictionary.Add(oMessageTrigger2Dictionary.Count, DirectCast(oTrigger, classes.MyTrigger2MqttTimeout))
                            End With
                        End If
                    End If
                Next
            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_NAME, "BuildTriggerList", ex.Message)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' URI-escapes each "/"-separated segment on its own, so the slashes survive: "a b/c&amp;d"
    ''' becomes "a%20b/c%26d". If an exception is thrown, the input is logged and returned
    ''' unchanged, or "" when it was Nothing.
    ''' </summary>
    Private Function EncodePayload(sData As String) As String
        Try
            Dim temp() As String = Split(sData, "/")
            If temp.Length < 2 Then Return Uri.EscapeDataString(sData)
            For i As Integer = 0 To temp.Length - 1
                temp(i) = Uri.EscapeDataString(temp(i))
            Next
            Return Join(temp, "/")
        Catch ex As Exception
            Dim sDiagID As String = ""
            If Not sData Is Nothing Then sDiagID = sData
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "EncodePayload " & sDiagID, ex.Message)
            EncodePayload = sDiagID
        End Try
        Return EncodePayload
    End Function
    ''' <summary>
    ''' Swaps "$$NAME:"-style tokens for values. Splitting on "$$" puts the literal text before the
    ''' first token in sArray(0), which is kept as it is. Each later piece is "TOKEN:rest", and the
    ''' token's value replaces everything up to and including the first ":". Example: "Dev $$NAME:
    ''' is $$VALUE:" gives "Dev ", "NAME: is ", "VALUE:" and joins to "Dev Lamp is 42". Any
    ''' exception returns sPayload unchanged.
    ''' </summary>
    Public Function ExpandedPayload(sPayload As String, oMQTT As MqttReport, Optional bEncodeHTML As Boolean = False, Optional sCAPI As String = "") As String

        Try
            Dim sArray() As String = Split(sPayload, "$$")
            Dim oDevice As Scheduler.Classes.DeviceClass = Nothing
            Dim bResult As Boolean
            bResult = sArray.Length > 1
            ' The device is looked up only when a token may be present. With no "$$", or no device
            ' for oMQTT.Ref, the text is returned as it is, URI-encoded only when bEncodeHTML is
            ' set.
            If bResult = True Then
                oDevice = DirectCast(hs.GetDeviceByRef(oMQTT.Ref), Scheduler.Classes.DeviceClass)
                bResult = (Not oDevice Is Nothing)
            End If
            If bResult = False Then
                If bEncodeHTML Then Return EncodePayload(sPayload)
                Return sPayload
            End If
            Dim iRef As Integer
            Dim bEncodeHTMLSpace As Boolean
            Dim bExUnderscore As Boolean
            ' Past the early return oDevice is set, so inside this loop the device branches run. A
            ' piece with no ":" is kept as it is, but its "$$" is still lost by the final Join
            ' with "".
            For i As Integer = 1 To sArray.Length - 1
                Dim strComponent As String = sArray(i)
                Dim iPos As Integer = InStr(strComponent, ":")
                If iPos > 0 Then
                    ' Token names are uppercased first, so "$$name:" and "$$NAME:" behave the
                    ' same.
                    Dim sTest As String = strComponent.Substring(0, iPos - 1).ToUpper
                    Dim strRemainder As String = strComponent.Substring(iPos)
                    ' Suffixes are checked only on tokens longer than 11 characters; a shorter
                    ' token has neither. _URI_ENCODE is stripped before _UNDERSCORE, so
                    ' "NAME_UNDERSCORE_URI_ENCODE" gets both effects. The reverse order leaves
                    ' "NAME_URI_ENCODE", which expands to "".
                    bEncodeHTMLSpace = False
                    bExUnderscore = False
                    If sTest.Length > 11 Then
                        If sTest.Substring(sTest.Length - 11, 11) = "_URI_ENCODE" Then
                            bEncodeHTMLSpace = True
                            sTest = sTest.Substring(0, sTest.Length - 11)
                        Else
                            bEncodeHTMLSpace = False
                        End If
                        If sTest.Length > 11 AndAlso sTest.Substring(sTest.Length - 11, 11) = "_UNDERSCORE" Then
                            bExUnderscore = True
                            sTest = sTest.Substring(0, sTest.Length - 11)
                        Else
                            bExUnderscore = False
                        End If
                    End If
                    Dim strExpanded As String
                    ' A token that matches no case expands to "".
                    Select Case sTest
                        Case "NAME"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.Name(hs) Else strExpanded = ""
                        Case "ROOM"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.Location(hs) Else strExpanded = ""
                        Case "FLOOR"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.Location2(hs) Else strExpanded = ""
                        Case "TYPE"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.Device_Type_String(hs) Else strExpanded = ""
                        Case "CODE"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.Code(hs) Else strExpanded = ""
                        Case "ADDRESS"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.Address(hs) Else strExpanded = ""
                        Case "REF"
                            If oDevice IsNot Nothing Then
                                iRef = oDevice.Ref(hs)
                                strExpanded = iRef.ToString
                            Else
                                strExpanded = ""
                            End If
                        Case "COMPUTER"
                            strExpanded = gThisComputer
                        Case "INTERFACE"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.Interface(hs) Else strExpanded = ""
                        Case "INSTANCE"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.InterfaceInstance(hs) Else strExpanded = ""
                        Case "DATE"
                            strExpanded = Now.ToShortDateString
                        Case "TIME"
                            strExpanded = Now.ToShortTimeString
                        Case "PAYLOAD"
                            strExpanded = oMQTT.Payload
                        Case "TOPIC"
                            strExpanded = oMQTT.Source
                        ' A non-empty sCAPI takes the place of the device's current value. This
                        ' lets a caller expand using the value being sent rather than the one
                        ' stored.
                        Case "VALUE"
                            If sCAPI = "" Then
                                If oDevice IsNot Nothing Then
                                    strExpanded = (oDevice.devValue(hs)).ToString
                                Else
                                    strExpanded = sCAPI
                                End If
                            Else
                                strExpanded = sCAPI
                            End If
                        Case "STRING"
                            If oDevice IsNot Nothing Then strExpanded = oDevice.devString(hs) Else strExpanded = ""
                        ' The status text comes from the device's status pairs for its current
                        ' value, unless sCAPI is given, in which case sCAPI is used as is.
                        Case "STATUS"
                            If sCAPI = "" Then
                                If oDevice IsNot Nothing Then
                                    strExpanded = hs.DeviceVSP_GetStatus(oDevice.Ref(hs), oDevice.devValue(hs), ePairStatusControl.Status)
                                Else
                                    strExpanded = sCAPI
                                End If
                            Else
                                strExpanded = sCAPI
                            End If
                        Case Else
                            strExpanded = ""
                    End Select

                    If bExUnderscore Then
                        strExpanded = Replace(strExpanded, " ", "_")
                    End If

                    ' Only the expanded value is encoded; the literal text after the ":" is
                    ' appended as it is.
                    If bEncodeHTML OrElse bEncodeHTMLSpace Then
                        sArray(i) = EncodePayload(strExpanded) & strRemainder
                    Else
                        sArray(i) = strExpanded & strRemainder
                    End If
                End If
            Next
            ' Joining with "" drops every "$$" separator from the result.
            ExpandedPayload = Join(sArray, "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "ExpandPayload" & sPayload, ex.Message)
            ExpandedPayload = sPayload
        End Try
        Return ExpandedPayload
    End Function
    Public Function ExpandedTopic(sTopic As String, oMQTT As MqttReport) As String
        ' Each expanded value is URI-encoded unless gDontHTMLEncodeSpace is set. Then "//" becomes
        ' "/", so an empty value between slashes collapses: "home/$$ROOM:/x" with no room gives
        ' "home//x", then "home/x". Replace works on non-overlapping pairs, so "///" only shrinks
        ' to "//".
        ExpandedTopic = Replace(ExpandedPayload(sTopic, oMQTT, Not gDontHTMLEncodeSpace), "//", "/")
    End Function
    ''' <summary>
    ''' The enumerators throw if a dictionary changes during the scan. Any failure restarts the
    ''' whole build with fresh sets. With iScan starting at 0 and retrying while it is at most 10,
    ''' there are at most 11 attempts.
    ''' </summary>
    Public Sub BuildChartList()
        Dim iScan As Integer = 0
TryAgain:
        Dim bFail As Boolean = False

        ' Both sets are created new on every attempt, so a retry never holds entries from a failed
        ' pass.
        ChartList = New SortedSet(Of String)
        ChartRefList = New SortedSet(Of Integer)

        ' The Busy counter is raised for the length of the scan, and on a failure it is lowered
        ' too, before any retry.
        MQTTReceiveDictionary_Busy += 1

        Try
            Dim oEn1 As Dictionary(Of String, MqttReport).Enumerator = MQTTReceiveDictionary.GetEnumerator()
            While oEn1.MoveNext
                With oEn1.Current.Value
                    ' AndAlso binds more tightly than OrElse, so text-type entries are skipped
                    ' whatever gIncludeNonAccepted is. Non-accepted entries are skipped only when
                    ' gIncludeNonAccepted is off.
                    If Not gIncludeNonAccepted AndAlso Not .Accept OrElse .StatusType = StatusTypes.Text Then
                        GoTo GETOUT1
                    End If
                    ' The grouping is gRetainSubscribeHistory, or (gRetainCheckedHistory and
                    ' History), or (gRetainPublishHistory and a non-empty Topic). Any of the three
                    ' adds the receive key.
                    If gRetainSubscribeHistory OrElse gRetainCheckedHistory AndAlso .History OrElse gRetainPublishHistory AndAlso .Topic <> "" Then
                        If Not ChartList.Contains(oEn1.Current.Key) Then
                            ChartList.Add(oEn1.Current.Key)
                        End If
                    End If
                    If gRetainPublishHistory AndAlso .Topic <> "" Then
                        If Not ChartList.Contains(.Topic) Then
                            ChartList.Add(.Topic)
                        End If
                    End If
                    Dim oTransform = .Transform
                    ' A charted entry adds up to three device refs: the transform's rate and
                    ' accumulator devices and its own. A ref of -1 is skipped each time.
                    If gDeviceHistoryAll OrElse .Chart Then
                        Dim iRef As Integer
                        iRef = oTransform.RateDevice
                        If iRef <> -1 AndAlso Not ChartRefList.Contains(iRef) Then
                            ChartRefList.Add(iRef)
                        End If
                        iRef = oTransform.AccumDevice
                        If iRef <> -1 AndAlso Not ChartRefList.Contains(iRef) Then
                            ChartRefList.Add(iRef)
                        End If
                        iRef = .Ref
                        If iRef <> -1 AndAlso Not ChartRefList.Contains(iRef) Then
                            ChartRefList.Add(iRef)
                        End If
                    End If
                End With
GETOUT1:
            End While
        Catch ex As Exception
            bFail = True
        End Try
        MQTTReceiveDictionary_Busy -= 1
        ' Clamping at zero keeps the counter from going negative if it was reset elsewhere while
        ' the scan ran.
        If MQTTReceiveDictionary_Busy < 0 Then MQTTReceiveDictionary_Busy = 0

        ' The send dictionary is scanned only after a clean receive scan, since a failure restarts
        ' both.
        If Not bFail Then
            MQTTSendDictionary_Busy += 1

            Try
                Dim oEn2 As Dictionary(Of Integer, MqttReport).Enumerator = MQTTSendDictionary.GetEnumerator()
                While oEn2.MoveNext
                    With oEn2.Current.Value
                        If Not gIncludeNonAccepted AndAlso Not .Accept Then
                            GoTo GETOUT2
                        End If
                        If .Topic <> "" AndAlso (gRetainPublishHistory OrElse gRetainCheckedHistory AndAlso .History) Then
                            If Not ChartList.Contains(oEn2.Current.Value.Topic) Then
                                ChartList.Add(oEn2.Current.Value.Topic)
                            End If
                        End If
                    End With
                    ' Unlike the topic step above, this test runs outside the With block and reads
                    ' the entry again through oEn2.Current.
                    If gDeviceHistoryAll OrElse oEn2.Current.Value.Chart Then
                        Dim iRef As Integer = oEn2.Current.Value.Ref
                        If iRef <> -1 AndAlso Not ChartRefList.Contains(iRef) Then
                            ChartRefList.Add(iRef)
                        End If
                    End If
' A non-accepted entry, when those are excluded, skips both the topic and the device ref steps.
GETOUT2:
                End While

            Catch ex As Exception
                bFail = True
            End Try
            MQTTSendDictionary_Busy -= 1
            If MQTTSendDictionary_Busy < 0 Then MQTTSendDictionary_Busy = 0
        End If

        ' If all attempts fail, the sets keep whatever the last attempt added before it failed.
        If bFail Then
            iScan += 1
            If iScan <= 10 Then GoTo TryAgain

        End If
    End Sub
    ''' <summary>
    ''' Chooses the kind of status/control pair for device iRef. An empty pair list gives a number
    ''' type for an empty or numeric payload, and a text type otherwise. All-numeric status codes
    ''' give a number type. One known on/off-style word or exactly two pairs give a button. Anything
    ''' else gives a text type.
    ''' </summary>
    Public Sub SetInitialProperties(oMQTT As MqttReport, iRef As Integer)

        oMQTT.Misc = 262400
        Dim oVGP As Dictionary(Of String, Integer)
        ' A report with a topic can be published back to, so the device is made controllable.
        Dim bTopic As Boolean = oMQTT.Topic <> ""
        oVGP = oMQTT.GetVGP
        If oVGP.Count = 0 Then
            If oMQTT.Payload = "" OrElse IsNumeric(oMQTT.Payload) Then
                NumberType(iRef, bTopic, oMQTT)
            Else
                TextType(iRef, bTopic, oMQTT)
            End If
        Else
            Dim bNumeric As Boolean = True
            For Each sCode In oVGP.Keys
                If Not IsNumeric(sCode) Then
                    bNumeric = False
                    Exit For
                End If
            Next
            If bNumeric Then
                NumberType(iRef, bTopic, oMQTT)
            ElseIf oVGP.Count = 1 Then
                Dim sStatus As String
                Dim iCode As Integer
                sStatus = ""
                ' The loop takes the only key and its code, then stops at once.
                For Each sKey In oVGP.Keys
                    sStatus = sKey
                    iCode = oVGP(sKey)
                    Exit For
                Next
                Select Case sStatus.ToUpper
                    Case "ON", "OFF", "OPEN", "CLOSED", "ONLINE", "OFFLINE", "DISARMED", "ARMED",
                     "TRUE", "FALSE", "ACTIVE", "INACTIVE"
                        ' The first name from GetPairs gets value 0 and the second gets value 1,
                        ' whatever iCode was.
                        Dim sPair As String() = GetPairs(sStatus)
                        Dim oPairs As New Dictionary(Of String, Integer)
                        oPairs.Add(sPair(0), 0)
                        oPairs.Add(sPair(1), 1)
                        ButtonType(iRef, bTopic, oPairs, oMQTT)
                    Case Else
                        TextType(iRef, bTopic, oMQTT)
                End Select
            ElseIf oVGP.Count = 2 Then
                Dim oPairs As New Dictionary(Of String, Integer)
                For Each oPair As KeyValuePair(Of String, Integer) In oVGP
                    oPairs.Add(oPair.Key, oPair.Value)
                Next
                ButtonType(iRef, bTopic, oPairs, oMQTT)
            Else
                TextType(iRef, bTopic, oMQTT)
            End If
        End If
End Sub
    ''' <summary>
    ''' Adds a text-box control pair covering the whole Integer range, but only for a controllable
    ''' device. The status type is set to Text either way.
    ''' </summary>
    Public Sub TextType(iRef As Integer, bControlable As Boolean, oMQTT As MqttReport)
        If bControlable Then
            Dim oMyStatusControl As ePairStatusControl = ePairStatusControl.Both
            Dim oMyControlType As Enums.CAPIControlType = Enums.CAPIControlType.TextBox_String
            Dim oVSPair As New VSVGPairs.VSPair(oMyStatusControl)

            With oVSPair
                .PairType = VSVGPairs.VSVGPairType.Range
                ' A range from Integer.MinValue to Integer.MaxValue matches every possible value,
                ' so the pair always applies.
                .RangeStart = Integer.MinValue
                .RangeEnd = Integer.MaxValue
                .IncludeValues = False
                .ValueOffset = 0
                .RangeStatusPrefix = ""
                .RangeStatusSuffix = ""
                .ControlUse = ePairControlUse.Not_Specified
                .Render = oMyControlType
            End With
            hs.DeviceVSP_AddPair(iRef, oVSPair)
            oVSPair = Nothing
            oMyControlType = Nothing
        End If
        oMQTT.StatusType = StatusTypes.Text
    End Sub
    ''' <summary>
    ''' Adds one range pair covering every Integer. It is status-and-number-box when controllable
    ''' and status-only otherwise, and its decimal count comes from the sample payload.
    ''' </summary>
    Public Sub NumberType(iRef As Integer, bControlable As Boolean, oMQTT As MqttReport)
        Dim oMyStatusControl As ePairStatusControl
        Dim oMyControlType As Enums.CAPIControlType
        If bControlable Then
            oMyControlType = Enums.CAPIControlType.TextBox_Number
            oMyStatusControl = ePairStatusControl.Both
        Else
            oMyControlType = Enums.CAPIControlType.Not_Specified
            oMyStatusControl = ePairStatusControl.Status
        End If
        Dim oVSPair As New VSVGPairs.VSPair(oMyStatusControl)

        With oVSPair
            .PairType = VSVGPairs.VSVGPairType.Range
            .RangeStart = Integer.MinValue
            .RangeEnd = Integer.MaxValue
            Dim strNumValue As String = oMQTT.Payload
            ' The decimal count is the number of characters after the first "." (or, if there is
            ' none, the first ","). "21.50" has "." at position 3 of 5, giving 2. "1,234.5" gives
            ' 1, and "42" gives 0.
            Dim iPos As Integer = InStr(strNumValue, ".")
            If iPos = 0 Then iPos = InStr(strNumValue, ",")
            If iPos > 0 Then
                iPos = strNumValue.Length - iPos
            End If
            .RangeStatusDecimals = iPos
            .IncludeValues = True
            .ValueOffset = 0
            .RangeStatusPrefix = ""
            .RangeStatusSuffix = ""
            .ControlUse = ePairControlUse.Not_Specified
            .Render = oMyControlType
        End With
        hs.DeviceVSP_AddPair(iRef, oVSPair)
        oVSPair = Nothing
        oMyControlType = Nothing
        ' StatusType is set after the pair is added. BuildChartList and SetInitialProperties both
        ' read it.
        oMQTT.StatusType = StatusTypes.Number
    End Sub
End Module
