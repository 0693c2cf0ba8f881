' Runs the plugin's MQTT worker threads and the publishing that goes with them. The broker
' callback queues each incoming message, and a receive thread drains that queue. Topics in
' ExpressDictionary take a fast path that sets HomeSeer devices directly, runs scripts and
' triggers, and collects beacon info; every other topic goes to a ProcessMessage object. The
' receive thread also keeps timing and queue-size statistics. A second loop drains queued HomeSeer
' device changes and publishes them. MQTTSubscribe builds the broker subscription list from
' MQTTReceiveDictionary, and ReportStatus republishes every accepted device on a timer.
' ReceiveQueue and oHSEventCollection are shared between threads and locked through their SyncRoot
' objects.
Imports HomeSeerAPI
Imports Scheduler
Imports System.Threading
Imports System.Text
Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Net.Security
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages

Partial Module MqttAppModule
#Region "Thread"
    ''' <summary>
    ''' Loops until gShutdown and handles at most one message per pass. The locals remember the last
    ''' queue sizes written to the statistics devices, so a device is only written when its value
    ''' changes.
    ''' </summary>
    Public Sub MQTTReceiveThread()
        Dim oExpressReport As MqttReport = Nothing
        Dim iReceiveQueueSize As Integer = 0
        Dim iMaxReceiveQueueSize As Integer = 0
        Try
            While Not gShutdown
                ' Count is read without the lock. The Dequeue itself runs under SyncRoot, the same
                ' lock client_MqttMsgPublishReceived takes when it enqueues.
                If ReceiveQueue.Count > 0 Then
                    Dim oMsg As MqttMsgPublishEventArgs = Nothing
                    SyncLock ReceiveQueue.SyncRoot
                        oMsg = ReceiveQueue.Dequeue()
                    End SyncLock
                    ' Times the handling of this one message. The result feeds the running average
                    ' computed below.
                    Dim oMessageTimer As Stopwatch = Stopwatch.StartNew()
                    Dim sTopic As String = oMsg.Topic
                    ' Cleared for every message so a report left over from the previous message is
                    ' never reused.
                    oExpressReport = Nothing
                    ' Topics not in ExpressDictionary are handled by constructing a
                    ' ProcessMessage. The constructor does the work and the object is not kept.
                    If ExpressDictionary.ContainsKey(sTopic) Then
                        Dim iExpressAddresses() As Integer = ExpressDictionary(sTopic)
                        ' With gExpressJSON on, a payload counts as JSON when its first byte is
                        ' "{" or its first two bytes are a space and "{". For example, " {"
                        ' qualifies but two spaces before the brace do not. Such payloads are
                        ' handed whole to ExpressProcessMessage.
                        If gExpressJSON AndAlso oMsg.Message.Length > 0 AndAlso ((oMsg.Message(0) = AscW("{"c)) OrElse (oMsg.Message.Length > 1 AndAlso (oMsg.Message(0) = AscW(" "c)) AndAlso (oMsg.Message(1) = AscW("{"c)))) Then
                            Dim oExpressTopic As New ExpressProcessMessage(oMsg, iExpressAddresses)
                        Else
                            ' The payload is decoded once as UTF-8. sMessage may later be replaced
                            ' by regex output, and that final text is what scripts, triggers and
                            ' CollectBeaconInfo receive.
                            Dim sMessage As String = Encoding.UTF8.GetString(oMsg.Message)
                            ' Element 0 is the device ref and element 1 is the status type.
                            ' RecordType.NonPlugin selects the CAPI-control path.
                            Dim iCntrlRef As Integer = iExpressAddresses(0)
                            Dim iExpressStatusType As Integer = iExpressAddresses(1)
                            ' This path looks up its report in MQTTSendDictionary by device ref.
                            ' The status-value path below uses MQTTReceiveDictionary keyed by
                            ' topic instead.
                            If iExpressStatusType = RecordType.NonPlugin Then 'Express String Status Value
                                If gExpressExpressions OrElse gExpressType Then
                                    If MQTTSendDictionary.ContainsKey(iCntrlRef) Then
                                        oExpressReport = MQTTSendDictionary(iCntrlRef)
                                    End If
                                End If
                                If gExpressExpressions AndAlso oExpressReport IsNot Nothing Then
                                    Dim aStringData() As String = oExpressReport.Regex
                                    sMessage = ApplyRegEx(aStringData, sMessage)
                                End If
                                ' CAPIControl is given both the text and its InternationalDecimal
                                ' value. Element 0 of the result is taken as the success flag.
                                Dim aSuccess() As Boolean = CAPIControl(iCntrlRef, sMessage, InternationalDecimal(sMessage))
                                If Not aSuccess(0) Then
                                    hsWritelog(PLUGIN_NAME, "Unable to find CAPI control " & sMessage & " for device " & iCntrlRef.ToString)
                                End If
                                ' Here the stored Payload is the post-regex text, and it is
                                ' recorded whether or not the CAPI control was found.
                                If gExpressType AndAlso oExpressReport IsNot Nothing Then
                                    oExpressReport.Payload = sMessage
                                    oExpressReport.LastDate = Now
                                End If
                            Else ' Express Status Value
                                If gExpressExpressions OrElse gExpressType Then
                                    If MQTTReceiveDictionary.ContainsKey(sTopic) Then
                                        oExpressReport = MQTTReceiveDictionary(sTopic)
                                    End If
                                End If
                                ' With no report, including when both gExpressExpressions and
                                ' gExpressType are off, the payload is applied as is. For example,
                                ' "21.5" sets the device value to 21.5, while "on" sets the device
                                ' string.
                                If oExpressReport Is Nothing Then
                                    If IsNumeric(sMessage) Then
                                        hs.SetDeviceValueByRef(iCntrlRef, CDbl(sMessage), True)
                                    Else
                                        hs.SetDeviceString(iCntrlRef, sMessage, True)
                                    End If
                                Else
                                    ' The raw broker text is stored before any regex is applied.
                                    ' The device then receives the transformed text.
                                    oExpressReport.Payload = sMessage
                                    oExpressReport.LastDate = Now
                                    If gExpressExpressions Then
                                        Dim aStringData() As String = oExpressReport.Regex
                                        sMessage = ApplyRegEx(aStringData, sMessage)
                                    End If
                                    If oExpressReport.StatusType = StatusTypes.Number Then ' Express Numeric Status Value
                                        If gExpressExpressions Then
                                            Dim oTransform As Transform = oExpressReport.Transform
                                            If oTransform.Expression <> "" Then
                                                ' The whole expression is uppercased, then every
                                                ' "$$PAYLOAD:" is replaced by the message. The
                                                ' result is expanded against the report and
                                                ' evaluated by ApplyExpression. A non-numeric result
                                                ' sets the device value to 0.
                                                Dim oValue As Object = ApplyExpression(ExpandedPayload(Replace(oTransform.Expression.ToUpper, "$$PAYLOAD:", sMessage), oExpressReport, False, ""))
                                                Dim dValue As Double
                                                If IsNumeric(oValue) Then
                                                    dValue = CDbl(oValue)
                                                Else
                                                    dValue = 0.0
                                                End If
                                                hs.SetDeviceValueByRef(iCntrlRef, dValue, True)
                                            Else
                                                ' With no expression, a non-numeric payload leaves
                                                ' the device value unchanged.
                                                If IsNumeric(sMessage) Then
                                                    hs.SetDeviceValueByRef(iCntrlRef, CDbl(sMessage), True)
                                                End If
                                            End If
                                        Else
                                            If IsNumeric(sMessage) Then
                                                hs.SetDeviceValueByRef(iCntrlRef, CDbl(sMessage), True)
                                            End If
                                        End If
                                    Else
                                        If gExpressType Then
                                            Select Case oExpressReport.StatusType
                                                Case StatusTypes.Button, StatusTypes.List
                                                    ' For buttons and lists, the payload text is mapped
                                                    ' to a device value through the report's VGPValue.
                                                    Dim dValue As Double = oExpressReport.VGPValue(sMessage)
                                                    hs.SetDeviceValueByRef(iCntrlRef, dValue, True)
                                                Case StatusTypes.ColorPicker, StatusTypes.ColorXY
                                                    ' Only exactly six characters are accepted, so the
                                                    ' Substring is the whole message. Each hex pair is
                                                    ' parsed and packed as R<<16 + G<<8 + B. For
                                                    ' example, "FF8000" gives 16711680 + 32768 + 0 =
                                                    ' 16744448. Bad hex throws, is logged, and leaves
                                                    ' the value unchanged.
                                                    If sMessage.Length = 6 Then
                                                        Dim sHex As String = sMessage.Substring(sMessage.Length - 6, 6)
                                                        Try
                                                            Dim bValR As Integer = Convert.ToInt32(sHex.Substring(0, 2), 16)
                                                            Dim bValG As Integer = Convert.ToInt32(sHex.Substring(2, 2), 16)
                                                            Dim bValB As Integer = Convert.ToInt32(sHex.Substring(4, 2), 16)
                                                            Dim lHSColor As Integer = (bValR << 16) + (bValG << 8) + bValB
                                                            hs.SetDeviceValueByRef(iCntrlRef, CDbl(lHSColor), True)
                                                        Catch ex As Exception
                                                            hsWritelogEx(PLUGIN_DEBUG, "ExpressValueString RGB " & sMessage, ex.Message)
                                                        End Try
                                                    End If
                                                Case Else
                                                    hs.SetDeviceString(iCntrlRef, sMessage, True)
                                            End Select
                                        Else
                                            hs.SetDeviceString(iCntrlRef, sMessage, True)
                                        End If
                                    End If
                                End If
                            End If
                            ' Each received script whose Topic matches sTopic through IsMatch is
                            ' run with the topic and the final message. The plugin's own triggers
                            ' are then checked.
                            If gExpressTriggers Then
                                For Each oScript As ReceivedScriptsClass In ReceivedScripts
                                    If IsMatch(sTopic, oScript.Topic) Then
                                        If gDebugLog Then hsWritelog(PLUGIN_DEBUG, "Running callback script " & oScript.Name & "(" & oScript.Name & ")")
                                        hs.RunScriptFunc(oScript.Name, oScript.Func, New String() {sTopic, sMessage}, False, True)
                                    End If
                                Next
                                ActOnMessageForTrigger(sTopic, sMessage)
                            End If
                            ' Runs for every non-JSON express message, whatever the flag settings.
                            CollectBeaconInfo(sTopic, sMessage)
                        End If
                    Else
                        Dim oProcessTopic As New ProcessMessage(oMsg)
                    End If
                    oMessageTimer.Stop()
                    Dim millisec As Long = oMessageTimer.ElapsedMilliseconds
                    ' The average is total elapsed milliseconds over messages handled, rounded by
                    ' CLng. For example, 10 ms over 3 messages gives 3.33, which becomes 3.
                    gTotalReceived += 1
                    gTotalElapsed += millisec
                    If gTotalReceived > 0 Then
                        gAverageReceiveMilliseconds = CLng(gTotalElapsed / gTotalReceived)
                    Else
                        gAverageReceiveMilliseconds = 0
                    End If
                End If
                ' Sampled on every pass, including passes that dequeued nothing. The device is
                ' only written when the size differs from the last value this thread recorded.
                gReceiveQueueSize = ReceiveQueue.Count
                If iReceiveQueueSize <> gReceiveQueueSize Then
                    If gUpdateStatistics Then
                        hs.SetDeviceValueByRef(gStatusRef(Statistics.ReceiveQueueSize), gReceiveQueueSize, True)
                    End If
                    iReceiveQueueSize = gReceiveQueueSize
                    ' The maximum only ever rises. iMaxReceiveQueueSize stops the same maximum
                    ' being written to its device twice.
                    If gReceiveQueueSize > gMaxReceiveQueueSize Then
                        gMaxReceiveQueueSize = gReceiveQueueSize
                        If iMaxReceiveQueueSize <> gMaxReceiveQueueSize Then
                            iMaxReceiveQueueSize = gMaxReceiveQueueSize
                            If gUpdateStatistics Then
                                hs.SetDeviceValueByRef(gStatusRef(Statistics.MaxQueueSize), gMaxReceiveQueueSize, True)
                            End If
                        End If
                    End If
                End If
                ' An empty queue blocks until the enqueue callback calls Set. Because the event is
                ' an AutoResetEvent, a Set that arrives before WaitOne stays signalled, so a
                ' message queued in between is not left waiting. A backlog above
                ' gReceiveQueueDepth sleeps gReceiveQueueInterval per pass. Any size in between
                ' loops straight on.
                If gReceiveQueueSize = 0 Then
                    oReceiveQueueWaiting.WaitOne()
                ElseIf gReceiveQueueSize > gReceiveQueueDepth Then
                    Thread.Sleep(gReceiveQueueInterval)
                End If
            End While
        Catch ex As Exception
            ' An exception reaching here ends the loop, and with it the receive thread.
            hsWritelogEx(PLUGIN_DEBUG, "MQTTReceiveThread", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the matching connect triggers while holding the colTrigs lock, then fires them after
    ''' releasing it, so TriggerFire never runs under that lock. Only triggers whose Connected
    ''' equals bConnected fire.
    ''' </summary>
    Private Sub RaiseConnectionEvent(ByVal bConnected As Boolean)
        Dim MyList As New List(Of classes.MyTrigger3MqttConnect)
        SyncLock colTrigs.SyncRoot
            For Each ObjTrig As Object In colTrigs.Values
                If ObjTrig IsNot Nothing Then
                    If TypeOf ObjTrig Is classes.MyTrigger3MqttConnect Then
                        MyList.Add(CType(ObjTrig, classes.MyTrigger3MqttConnect))
                    End If
                End If
            Next
        End SyncLock
        For Each MyTrig As classes.MyTrigger3MqttConnect In MyList
            If MyTrig.Connected = bConnected Then
                Dim MyTrigInfo As New IPlugInAPI.strTrigActInfo
                ' DataIn receives a serialized copy of the trigger. The Boolean result is not
                ' checked here.
                SerializeConnectTrigger(MyTrig, MyTrigInfo.DataIn)
                MyTrigInfo.evRef = MyTrig.EvRef
                MyTrigInfo.SubTANumber = -1
                ' Identifies the connect trigger as trigger number 3 with no sub-trigger (-1).
                MyTrigInfo.TANumber = 3
                MyTrigInfo.UID = MyTrig.TriggerUID
                callback.TriggerFire(PLUGIN_NAME, MyTrigInfo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Serializes the trigger with BinaryFormatter into memory. The array from ToArray replaces the
    ''' one allocated by ReDim and is what the caller receives. Returns False when the input is
    ''' Nothing or serialization throws, and in both cases bteOut is not assigned.
    ''' </summary>
    Private Function SerializeConnectTrigger(ByRef ObjIn As classes.MyTrigger3MqttConnect, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False

        Dim ms As New System.IO.MemoryStream
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Try
            'Serialize the data into the memory stream
            bf.Serialize(ms, ObjIn)
            'Set the return value to the serialized data
            ReDim bteOut(CInt(ms.Length - 1))
            bteOut = ms.ToArray
            Return True
        Catch ex As Exception
            hsWritelog(PLUGIN_NAME, "SerializeConnectTrigger " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Each timer tick republishes every accepted device through ReportStatus.
    ''' </summary>
    Private Sub PeriodicStatusTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles PeriodicStatusTimer.Elapsed
        Call ReportStatus()
    End Sub

    ''' <summary>
    ''' Updates the publish counters and the last topic and payload, mirroring them to status
    ''' devices when gUpdateStatistics is on. History is saved as type "1" only if gDaysOfHistory is
    ''' positive and either all publishes are retained, or checked ones are and bHistorySave is set.
    ''' For example, 7 days, retain-all off, retain-checked on and bHistorySave True gives a save.
    ''' </summary>
    Public Sub StatPublish(sTopic As String, sPayload As String, bHistorySave As Boolean)
        gPublishCount += 1
        gPublishCountToday += 1
        gLastPublishTopic = sTopic
        gLastPublishPayload = sPayload
        If gUpdateStatistics Then
            hs.SetDeviceValueByRef(gStatusRef(Statistics.PublishCount), gPublishCount, True)
            hs.SetDeviceValueByRef(gStatusRef(Statistics.PublishCountToday), gPublishCountToday, True)
            hs.SetDeviceString(gStatusRef(Statistics.LastPublishTopic), sTopic, True)
            hs.SetDeviceString(gStatusRef(Statistics.LastPublishPayload), sPayload, True)
        End If
        If gDaysOfHistory > 0 AndAlso (gRetainPublishHistory OrElse (gRetainCheckedHistory AndAlso bHistorySave)) Then
            SaveHistory("1", sTopic, sPayload)
        End If
    End Sub

#Region "MQTT Commands"
    ''' <summary>
    ''' Starts the broker-connect thread and the receive thread. The AutoResetEvent is created
    ''' before the receive thread starts, because that thread waits on it as soon as the queue is
    ''' empty.
    ''' </summary>
    Public Sub StartMQTT()
        Try
            hsWritelog(PLUGIN_DEBUG, "Spawning MQTT Threads")
            oBrokerConnectThread = New Thread(New ThreadStart(AddressOf StartMQTTThread))
            oBrokerConnectThread.Start()
            oReceiveQueueWaiting = New AutoResetEvent(False)
            oBrokerReceiveThread = New Thread(New ThreadStart(AddressOf MQTTReceiveThread))
            oBrokerReceiveThread.Start()
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "StartMQTT", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unsubscribes the previous list unless its first entry is empty or "~", then rebuilds the
    ''' list and subscribes. Returns True once at least one topic is in the list. That includes
    ''' cases where Subscribe threw, since that exception is only logged.
    ''' </summary>
    Public Function MQTTSubscribe() As Boolean
        MQTTSubscribe = False
        Try
            hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Start")
            If arrTopic IsNot Nothing AndAlso arrTopic(0) <> Nothing AndAlso arrTopic(0) <> "~" Then
                Try
                    hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Unsubscribe")
                    oMQTTClient.Unsubscribe(arrTopic)
                Catch ex As Exception
                    hsWritelogEx(PLUGIN_DEBUG, "MQTT Unsubscribe", ex.Message)
                End Try
            End If
            hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Topics being selected")
            ' MQTTReceiveDictionary_Busy is raised for the duration of the scan and lowered
            ' afterwards, clamped at zero.
            MQTTReceiveDictionary_Busy += 1
            Dim iTries As Integer = 0
            Dim iTopicCount As Integer
            ' If enumeration throws, the list is rebuilt from scratch, up to 11 attempts,
            ' sleeping 10 ms between tries.
            While iTries <= 10
                ReDim arrTopic(0)
                ReDim iqos(0)
                Dim bRestartScan As Boolean = True
                ' iTopicCount of -1 means an empty list. With discovery enabled, "#" takes slot 0
                ' and the count starts at 0.
                iTopicCount = -1
                Dim UsedList As New List(Of String)
                If Not gNoDiscovery Then
                    arrTopic(0) = "#"
                    iqos(0) = gDefaultQOS
                    iTopicCount = 0
                    bRestartScan = False
                End If
                Try
                    For Each kvp As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary
                        ' An entry is included when it is marked Subscribe, or when discovery is
                        ' off and the entry is marked Accept.
                        If kvp.Value.Subscribe OrElse (gNoDiscovery AndAlso kvp.Value.Accept) Then
                            ' Only the text before the first ":" is subscribed, for example
                            ' "home/temp:1" becomes "home/temp". UsedList makes keys that share
                            ' that prefix subscribe once.
                            Dim aParts() As String = kvp.Key.Split(":"c)
                            If Not UsedList.Contains(aParts(0)) Then
                                iTopicCount += 1
                                ReDim Preserve arrTopic(iTopicCount)
                                ReDim Preserve iqos(iTopicCount)
                                arrTopic(iTopicCount) = aParts(0)
                                iqos(iTopicCount) = gDefaultQOS
                                UsedList.Add(aParts(0))
                            End If
                        End If
                    Next
                    ' Leaves the retry loop after an enumeration completes. A throw instead falls
                    ' through to the sleep, and the next attempt rebuilds both arrays from
                    ' scratch.
                    Exit While
                Catch ex As Exception
                    hsWritelog(PLUGIN_DEBUG, "MQTTSubscribe Try " & iTries.ToString & " " & ex.Message)
                End Try
                Thread.Sleep(10)
                iTries += 1
            End While
            MQTTReceiveDictionary_Busy -= 1
            If MQTTReceiveDictionary_Busy < 0 Then MQTTReceiveDictionary_Busy = 0
            hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Topics selected")
            If iTopicCount >= 0 Then
                Try
                    ' arrTopic and iqos are filled in step, so each topic has its QoS at the same
                    ' index.
                    oMQTTClient.Subscribe(arrTopic, iqos)
                Catch ex As Exception
                    hsWritelogEx(PLUGIN_DEBUG, "MQTT Subscribe", ex.Message)
                End Try
                Dim sTopic As String = Join(arrTopic, "|")
                hsWritelog(PLUGIN_DEBUG, "MQTTSubscribe List /  NoDiscovery=" & gNoDiscovery.ToString & " to ")
                hsWritelog(PLUGIN_DEBUG, sTopic)
                MQTTSubscribe = True
            Else
                hsWritelog(PLUGIN_DEBUG, "No MQTT Subscriptions have been defined and discovery is not enabled")
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "MQTTSubscribe ", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Publishes every Accepted entry of MQTTSendDictionary. The topic is prefixed "INFO/" when
    ''' gPrefixInfo is set, then expanded. The payload is the expanded Template, or the device value
    ''' when there is no template. An entry whose topic expands to empty is skipped. A failure on
    ''' one entry is logged and the loop moves on to the next entry.
    ''' </summary>
    Public Sub ReportStatus()
        MQTTSendDictionary_Busy += 1
        Try
            Dim sPayload As String = ""
            If oMQTTClient IsNot Nothing Then
                For Each kvp As KeyValuePair(Of Integer, MqttReport) In MQTTSendDictionary
                    With kvp.Value
                        If .Accept Then
                            Dim sTopic As String
                            If gPrefixInfo Then
                                sTopic = "INFO/" & .Topic
                            Else
                                sTopic = .Topic
                            End If
                            Try
                                sTopic = ExpandedTopic(sTopic, kvp.Value)
                                If .Template <> "" Then
                                    sPayload = ExpandedPayload(.Template, kvp.Value, False, "")
                                Else
                                    sPayload = CStr(hs.DeviceValue(kvp.Key))
                                End If
                                If sTopic <> "" Then
                                    oMQTTClient.Publish(sTopic, Encoding.UTF8.GetBytes(sPayload), .QOS, .Retain)
                                    Call StatPublish(sTopic, sPayload, .History)
                                End If
                            Catch ex As Exception
                                hsWritelogEx(PLUGIN_DEBUG, "MQTT Publish " & .Topic & "=" & sPayload, ex.Message)
                            End Try
                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ReportStatus", ex.Message)
        End Try
        MQTTSendDictionary_Busy -= 1
        If MQTTSendDictionary_Busy < 0 Then MQTTSendDictionary_Busy = 0
    End Sub

    'handle all incoming messages

    Public Sub client_MqttMsgPublishReceived(ByVal sender As Object, ByVal eventArg As MqttMsgPublishEventArgs)
        ' Enqueues under the lock the receive thread uses for Dequeue, records the start time on
        ' the first message, and wakes the receive thread.
        SyncLock ReceiveQueue.SyncRoot
            ReceiveQueue.Enqueue(eventArg)
            gTotalMessagesReceived += 1
            If gTotalMessagesReceived = 1 Then gStartTime = Now
            oReceiveQueueWaiting.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each outer pass drains oHSEventCollection, then blocks on oEventQueueWaiting. Inside the
    ''' drain, the count is read under the lock but Dequeue is not, so producers can keep adding
    ''' while entries are handled. An exception escaping the drain leaves bRessurection True, so the
    ''' drain runs again; an InvalidOperationException does this silently.
    ''' </summary>
    Public Sub DoHsEvent()
        While Not gShutdown
            Try
                Dim bRessurection As Boolean = True
                While bRessurection AndAlso Not gShutdown
                    Try
                        Dim iQCount As Integer = 0
                        SyncLock oHSEventCollection.SyncRoot
                            iQCount = oHSEventCollection.Count
                        End SyncLock
                        Do While iQCount > 0 AndAlso Not gShutdown     'we no longer want to lock the queue so we can continue to add items to it.
                            Try
                                Dim oKvp As KeyValuePair(Of Integer, String) = CType(oHSEventCollection.Dequeue(), KeyValuePair(Of Integer, String))
                                If oMQTTClient IsNot Nothing Then
                                    Dim oReport As MqttReport = MQTTSendDictionary(oKvp.Key)
                                    With oReport
                                        Dim bSkip As Boolean = False
                                        ' bSkip True means the change is published. An entry that
                                        ' is not Accepted may still be saved for charting, and is
                                        ' published only when gWildcardTemplate is set. An
                                        ' Accepted entry is published when Source differs from
                                        ' Topic, or when LastDate is more than 5 seconds old.
                                        If Not .Accept Then
                                            'This is not a subscribed device, but it might be of interest as a chart logged device
                                            If gDeviceHistoryAll OrElse .Chart Then
                                                SaveRef(oReport.Ref, Val(oKvp.Value))
                                            End If
                                            bSkip = gWildcardTemplate <> ""
                                        Else
                                            bSkip = .Source <> .Topic
                                            If Not bSkip Then
                                                ' The receive path sets LastDate when a message
                                                ' arrives. For example, if a message arrived 3
                                                ' seconds ago and Source equals Topic, this change
                                                ' is not published.
                                                If DateDiff(DateInterval.Second, oReport.LastDate, Now) > 5 Then bSkip = True
                                            End If
                                        End If
                                        If bSkip Then
                                            Dim sTopic As String
                                            ' The topic gets a "STAT/" prefix when gPrefixStat is
                                            ' set, then is expanded like the topic in
                                            ' ReportStatus.
                                            If gPrefixStat Then
                                                sTopic = "STAT/" & .Topic
                                            Else
                                                sTopic = .Topic
                                            End If
                                            Dim sPayload As String
                                            Try
                                                sTopic = ExpandedTopic(sTopic, oReport)
                                                If .Template <> "" Then
                                                    sPayload = ExpandedPayload(.Template, oReport, False, "")
                                                Else
                                                    sPayload = oKvp.Value
                                                End If
                                                If sTopic <> "" Then
                                                    oMQTTClient.Publish(sTopic, Encoding.UTF8.GetBytes(sPayload), .QOS, .Retain)
                                                End If
                                            Catch ex As Exception
                                                hsWritelogEx(PLUGIN_DEBUG, "MQTT Publish " & sTopic & "=" & oKvp.Value, ex.Message)
                                            End Try
                                            ' Runs even if Publish threw or the topic was empty.
                                            ' It records the raw queued value, not the template
                                            ' payload.
                                            Call StatPublish(sTopic, oKvp.Value, .History)
                                            If gDeviceHistoryAll OrElse .Chart Then
                                                SaveRef(oReport.Ref, Val(oKvp.Value))
                                            End If
                                            ' The refresh entry carries gLastPublishPayload, which
                                            ' StatPublish has just set to the raw queued value,
                                            ' together with the current time in DATETIMEFORMAT.
                                            Dim uRefreshPair As New RefreshPair
                                            uRefreshPair.Key = oKvp.Key.ToString
                                            uRefreshPair.LastDate = Now.ToString(DATETIMEFORMAT)
                                            uRefreshPair.Payload = gLastPublishPayload
                                            Call AddToSendRefreshQueue(uRefreshPair)
                                        End If
                                    End With
                                End If
                                ' The count is re-read after each entry so items added during the
                                ' drain are handled in the same pass.
                                SyncLock oHSEventCollection.SyncRoot
                                    iQCount = oHSEventCollection.Count
                                End SyncLock
                            Catch ex As Exception
                                ' An error while handling one entry, such as a ref missing from
                                ' MQTTSendDictionary, is logged and drops that entry alone.
                                hsWritelogEx(PLUGIN_NAME, "DoHSEvent entry", ex.Message)
                                SyncLock oHSEventCollection.SyncRoot
                                    iQCount = oHSEventCollection.Count
                                End SyncLock
                            End Try
                        Loop
                        bRessurection = False
                    Catch ex As InvalidOperationException

                    Catch ex As Exception
                        hsWritelogEx(PLUGIN_NAME, "DoHSEvent Thread", ex.Message)
                    End Try
                End While                                       'if we ended because gShutDown then exit outer while loop
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "DoHSEvent", ex.Message)
            End Try
            ' Blocks until a producer signals oEventQueueWaiting, then drains again unless
            ' gShutdown is set.
            oEventQueueWaiting.WaitOne()
        End While
    End Sub
#End Region

End Module
