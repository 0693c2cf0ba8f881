' Keeps a HomeSeer plugin connected to an MQTT broker and holds the module-wide state that the
' plugin's other parts read and update. InitMqttPlugin builds the synchronized receive queue,
' starts the HomeSeer event thread and then calls StartMQTT. StartMQTTThread loops every ten
' seconds until gShutdown is set. On each pass it re-registers callbacks, rebuilds and connects
' the client when it is missing or disconnected, subscribes, resets the daily counters and
' accumulators when the day changes, and drops stale web page entries. CollectBeaconInfo splits
' BLE scanner topics into scanner status, a scan list and zone values. ValidateBrokerCertificate
' and ChainsToConfiguredCa decide whether the broker's TLS certificate is accepted.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.HttpServerUtility
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Imports HomeSeerAPI
Imports Scheduler
Imports uPLibrary.Networking.M2Mqtt
Imports System.Net.Security
Imports System.Math

Partial Module MqttAppModule

    ''' <summary>
    ''' A single plugin object, created when the module is first used and shared by all code that
    ''' refers to it.
    ''' </summary>
    Public plugin As New HSPI
    Public Instance As String = ""

    ''' <summary>
    ''' Each style array holds two entries, the even-row style first and the odd-row style second.
    ''' </summary>
    Public arrPluginStyle() As String = {PLUGINCOLOREVEN, PLUGINCOLORODD}
    Public arrNonPluginStyle() As String = {NONPLUGINCOLOREVEN, NONPLUGINCOLORODD}
    Public arrHistoryStyle() As String = {HISTORYCOLOREVEN, HISTORYCOLORODD}
    Public gPostTime As Date = #1/1/2000#
    Public gInitializationComplete As Boolean = False

    Public MqttTimeoutTimerDictionary As New Generic.Dictionary(Of Integer, classes.MqttTimeoutTimer)
    Public BLEScanList As New List(Of String)

    Public gStringCallback As Boolean = False
    Public gLogCallback As Boolean = False
    Public gValueCallback As Boolean = False
    Public gBackgroundInitComplete As Boolean = False

    Public LastTriggerStringDictionary As New Dictionary(Of String, String)
    ''' <summary>
    ''' VB array bounds are upper indexes, so these arrays hold 12, 12 and 4 lists. Each element
    ''' stays Nothing until code assigns a list to it.
    ''' </summary>
    Public SegmentDictionary(11) As List(Of String)
    Public HistoryDictionary(11) As List(Of String)
    Public DeviceFilterDictionary(3) As List(Of String)
    Public gShowHelp As Boolean = False
    Public gBeaconChartRefresh As Boolean = False
    ''' <summary>
    ''' Sized MAX_SCANNERS + 1, but CollectBeaconInfo only writes indexes 0 to MAX_SCANNERS - 1.
    ''' </summary>
    Public arrBLEScannerLWT(MAX_SCANNERS) As String
    Public arrBLEMaster(MAX_SCANNERS) As String
    Public arrScannerGain(MAX_SCANNERS) As String
    Public MQTTSendDictionary_Busy As Integer = 0
    Public MQTTReceiveDictionary_Busy As Integer = 0
    Public SegmentDictionary_Busy As Integer = 0
    Public HistoryDictionary_Busy As Integer = 0
    Public DeviceFilterDictionary_Busy As Integer = 0
    Public RefreshQueue As New Queue
    ''' <summary>
    ''' The filter arrays match the sizes of the list arrays above: 12, 4 and 12 slots.
    ''' </summary>
    Public gFilter(11) As String
    Public gDeviceFilter(3) As String
    Public gHistoryFilter(11) As String
    Public gLastPublishTopic As String = ""
    Public gLastPublishPayload As String = ""
    Public gLastReceiveTopic As String = ""
    Public gLastReceivePayload As String = ""
    Public gLastReceiveAcceptedTopic As String = ""
    Public gLastReceiveAcceptedPayload As String = ""
    Public gReceiveMessageCount As Long = 0
    Public gPublishCount As Long = 0
    Public gReceiveAcceptedCount As Long = 0
    Public gOnlineTime As Date = #1/1/1900#
    Public gOfflineTime As Date = #1/1/1900#
    Public gOnline As Boolean = False
    Public gOffline As Boolean = False
    ''' <summary>
    ''' These per-day counters are zeroed by StartMQTTThread when the day of month differs from
    ''' gLastDay.
    ''' </summary>
    Public gReceiveMessageCountToday As Long = 0
    Public gPublishCountToday As Long = 0
    Public gReceiveAcceptedCountToday As Long = 0
    ''' <summary>
    ''' Starts as the day of month at module load, so the first day rollover is measured from
    ''' startup.
    ''' </summary>
    Public gLastDay As Integer = Now.Day
    ''' <summary>
    ''' Eighteen slots, one for each name in arrStatisticsDeviceName. StartMQTTThread indexes them
    ''' by Statistics members.
    ''' </summary>
    Public gStatusRef(17) As Integer
    Public arrStatisticsDeviceName() As String = {"Broker Connection Status", "Publish Count", "Publish Count Today", "Receive Accepted Count", "Receive Accepted Count Today", "Receive not-Accepted Count", "Receive not-Accepted Count Today", "Last Published Topic", "Last Published Payload", "Last Received Accepted Topic", "Last Received Accepted Payload", "Last Received not-Accepted Topic", "Last Received not-Accepted Payload", "Last Received Timestamp", "Receive Queue Depth", "Max Receive Queue Depth", AVERAGETIMEDIV, AVERAGEINTERVALDIV}
    Public arrTopic() As String = {"~"}
    Public iqos() As Byte = {0}
    Public WithEvents PeriodicStatusTimer As New Timers.Timer()
    Public oMessageTrigger1Dictionary As New Generic.Dictionary(Of Integer, classes.MyTrigger1MqttReceive)
    Public oMessageTrigger2Dictionary As New Generic.Dictionary(Of Integer, classes.MyTrigger2MqttTimeout)
    Public gLastReceiveTime As Date = #1/1/2000#
    Public gTotalMessagesReceived As Long = 0
    ''' <summary>
    ''' Milliseconds between received messages, recomputed on every StartMQTTThread pass.
    ''' </summary>
    Public gAverageReceiveInterval As Long = 0
    Public gSegmentRebuildNeeded As Boolean = False
    Public gDeviceRebuildNeeded As Boolean = False
    Public gSendRebuildNeeded As Boolean = False
    ''' <summary>
    ''' Prepares the queues and the event thread before the broker connection is started. StartMQTT
    ''' is called last, so the receive queue already exists when connection work begins.
    ''' </summary>
    Public Sub InitMqttPlugin()
        Try
            ' Cleared so the StartMQTTThread loop, which runs until this flag is True, can run
            ' again after an earlier shutdown.
            gShutdown = False

            oHSEventCollection = New Queue
            ReceiveQueue_Sync = New Queue

            ' ReceiveQueue is a thread-safe wrapper around the same queue object as
            ' ReceiveQueue_Sync. Code that enqueues or dequeues from different threads should go
            ' through the wrapper.
            ReceiveQueue = Queue.Synchronized(ReceiveQueue_Sync)

            Try
                ' The event is created non-signalled before the thread starts. If this step
                ' throws, the error is only logged and StartMQTT still runs.
                oEventQueueWaiting = New AutoResetEvent(False)
                oHSEVentThread = New Thread(AddressOf DoHsEvent)
                oHSEVentThread.Start()

            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_NAME, "Starting HSEvent Thread ", ex.Message)
            End Try

            StartMQTT()

        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "InitMqttPlugin", ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Long-running connection supervisor that exits only when gShutdown becomes True. Each pass
    ''' tries to connect when needed, then does daily housekeeping, sleeps ten seconds, retries
    ''' subscriptions, updates the receive interval, detects a lost connection and prunes web pages.
    ''' bConnected carries the previous connection state between passes, so a lost connection raises
    ''' one offline event.
    ''' </summary>
    Public Sub StartMQTTThread()
        Try
            ' Indexed by the broker's CONNACK return code. Codes 0 to 5 each map to one entry,
            ' with 0 meaning accepted.
            Dim ReasonString() As String = {"Accepted", "Refused, unacceptable protocol version", "Refused, identifier rejected", "Refused, server unavailable", "Refused, bad username/password", "Refused not authorized"}
            Dim oBrokerReturnCode As Byte = 0
            ' Caps the connection-reason log line at five writes over the life of the thread.
            Dim iStartAttempts As Integer = 0

            Dim bConnected As Boolean = False
            ' Limits the verbose "not connected", "client created" and client ID logs to the first
            ' pass.
            Dim bFirstPass As Boolean = True
            ' Tracks whether MQTTSubscribe succeeded on the current client. It is reset whenever a
            ' new client is built, so the check after the sleep retries subscribing.
            Dim bSubscriptionsOK As Boolean = False

            Dim ConnStr As String

            If gDebugLog = True Then
                If oMQTTClient IsNot Nothing Then
                    ConnStr = oMQTTClient.IsConnected.ToString
                Else
                    ConnStr = "False"
                End If
                hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTT Thread Started with broker " & gMQTTBroker & ", Shutdown=" & gShutdown.ToString & ", Disconnect=" & gDisconnect.ToString & ", Client=" & (oMQTTClient IsNot Nothing).ToString & ", Connected=" & ConnStr)
            End If

            ' Each pass ends with a ten-second sleep, so a lost connection is noticed and retried
            ' within roughly ten seconds plus the time the pass takes.
            Do Until gShutdown = True

                ' RegisterEvents is called on every pass while each flag is set, not only once.
                If gValueCallback = True Then
                    'Register for Value Events
                    RegisterEvents(1)
                End If

                If gStringCallback = True Then
                    'Register for String Events
                    RegisterEvents(2)
                End If

                If gLogCallback = True Then
                    'Register for Log Events
                    RegisterEvents(3)
                End If

                ' Nothing connects while a disconnect is requested or no broker is configured. The
                ' housekeeping below the block still runs in both cases.
                If gDisconnect = False AndAlso gMQTTBroker <> "" Then
                    'Now, Check connections
                    If oMQTTClient Is Nothing OrElse oMQTTClient.IsConnected = False Then
                        'Not currently Connected or Connecting, go ahead
                        If bFirstPass = True Then
                            hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTT Thread Not Connected Yet")
                        End If
                        ' Shows the broker status device as 0 (offline) while a connection is
                        ' being attempted.
                        If gUpdateStatistics = True Then hs.SetDeviceValueByRef(gStatusRef(Statistics.BrokerStatus), 0, True)

                        Dim bSSL As Boolean = False
                        Dim cACert As X509Certificate2 = Nothing
                        Dim cClientCert As X509Certificate2 = Nothing
                        ' Assigning Nothing to an enum variable gives its zero value, which is
                        ' what a non-TLS connection passes.
                        Dim tSecurity As MqttSslProtocols = Nothing

                        ' If either certificate fails to load, bSSL stays False and no client is
                        ' created, so this pass does not connect. arg records which step failed
                        ' for the log.
                        If gMQTTBrokerSSL <> 0 Then
                            Dim arg As String = "CaCert"
                            Try
                                'Doing SSL, load the certificates
                                hsCommon.hsWritelog(PLUGIN_DEBUG, "Installing CA Cert - " & gMQTTBrokerCaCert)

                                'Root Cert
                                If gMQTTBrokerCaCert <> "" Then
                                    ' Reads the CA certificate from the configured file path. A
                                    ' missing or bad file throws into the catch with arg still set
                                    ' to "CaCert".
                                    cACert = New X509Certificate2(gMQTTBrokerCaCert)

                                    Dim ResponseString As String = cACert.ToString(True)

                                    hsCommon.hsWritelog(PLUGIN_DEBUG, "CACert Results = " & ResponseString)
                                End If

                                'Client Cert
                                arg = "Client Cert"
                                If gMQTTBrokerClientCert <> "" Then

                                    hsCommon.hsWritelog(PLUGIN_DEBUG, "Client Cert - " & gMQTTBrokerClientCert)

                                    ' Loads the client certificate file together with its
                                    ' password, for example a PKCS#12 file that includes the
                                    ' private key.
                                    cClientCert = New X509Certificate2(gMQTTBrokerClientCert, gMQTTBrokerClientCertPW)

                                    Dim ResponseString As String = cClientCert.ToString(True)

                                    hsCommon.hsWritelog(PLUGIN_DEBUG, "Client Cert Results = " & ResponseString)
                                End If

                                'Secure Protocol
                                tSecurity = CType(gMQTTBrokerSSL, MqttSslProtocols)

                                bSSL = True

                            Catch ex As Exception
                                hsCommon.hsWritelog(PLUGIN_DEBUG, arg & " issue " & ex.Message)
                            End Try
                        End If


                        hsCommon.hsWritelog(PLUGIN_DEBUG, "Calling MQTTclient")
                        Try
                            ' A client is built only for plain connections, or for TLS connections
                            ' whose certificates loaded. When TLS was requested but loading
                            ' failed, the client is set to Nothing. The validation callback is
                            ' passed either way.
                            If bSSL OrElse gMQTTBrokerSSL = 0 Then oMQTTClient = New MqttClient(gMQTTBroker, gMQTTBrokerPort, bSSL, cACert, cClientCert, tSecurity, AddressOf ValidateBrokerCertificate) Else oMQTTClient = Nothing
                        Catch ex As Exception
                            Dim sClientInner As String = ""
                            If ex.InnerException IsNot Nothing Then sClientInner = ex.InnerException.Message
                            hsCommon.hsWritelog(PLUGIN_NAME, "StartMQTT Client attempt Failed to Broker" & gMQTTBroker & ex.Message & ":" & sClientInner)
                        End Try

                        ' A new client starts with no subscriptions.
                        bSubscriptionsOK = False

                        If bFirstPass = True Then
                            hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTT Thread Client Created")
                        End If

                        If oMQTTClient IsNot Nothing Then
                            ' The receive handler is attached to each new client, because every
                            ' pass that gets here replaces the client object.
                            AddHandler oMQTTClient.MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived
                        End If

                        Dim sClientID As String = gMQTTClientID

                        If bFirstPass = True Then
                            hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTT Thread Client ID=" & sClientID)
                        End If

                        hsCommon.hsWritelog(PLUGIN_DEBUG, "Calling MQTT Connect")

                        Try
                            ' Uses M2Mqtt's argument order: will retain and will QoS from the
                            ' defaults, will flag on, will topic ".../LWT" with payload "Offline",
                            ' clean session on, and a 60-second keep-alive. If no client was
                            ' built, the call throws and the catch leaves the client Nothing.
                            oBrokerReturnCode = oMQTTClient.Connect(sClientID, gMQTTBrokerUsername, gMQTTBrokerPassword, gDefaultRetain, gDefaultQOS, True, gThisComputer & "/zalreVex/LWT", "Offline", True, 60)
                            If bFirstPass = True Then
                                hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTT Thread Broker " & gMQTTBroker & " Connect Response=" & oBrokerReturnCode.ToString)
                            End If
                        Catch ex As Exception
                            Dim sConnectInnerText As String = ""
                            Dim sConnectInnerMessage As String = ""
                            If ex.InnerException IsNot Nothing Then
                                sConnectInnerText = ex.InnerException.ToString
                                sConnectInnerMessage = ex.InnerException.Message
                            End If
                            hsCommon.hsWritelog(PLUGIN_DEBUG, "StartMQTT Connection attempt1 to Broker. Exception: " & ex.ToString & " / InnerEx: " & sConnectInnerText)
                            If gDebugLog = True Then
                                hsCommon.hsWritelogEx(PLUGIN_DEBUG, "StartMQTT Connection attempt1 to Broker " & gMQTTBroker, ex.Message & ":" & sConnectInnerMessage)
                            End If
                            oMQTTClient = Nothing
                        End Try


                        ' A Byte is never negative, so in practice this logs only codes above 5,
                        ' which ReasonString has no entry for.
                        If oBrokerReturnCode < 0 OrElse oBrokerReturnCode > 5 Then
                            hsCommon.hsWritelog(PLUGIN_DEBUG, "StartMQTT Connection attempt2 Failed to Broker. BrokerResponse:" & oBrokerReturnCode.ToString)
                        End If

                        If oMQTTClient IsNot Nothing Then
                            ' Out-of-range codes are skipped here so that ReasonString is never
                            ' indexed past its last entry.
                            If oBrokerReturnCode < 0 OrElse oBrokerReturnCode > 5 Then
                            ElseIf iStartAttempts < 5 Then
                                iStartAttempts = iStartAttempts + 1
                                hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTT Broker Connection " & ReasonString(oBrokerReturnCode) & ", Connected=" & oMQTTClient.IsConnected.ToString)
                            End If

                            ' A socket can be open while the broker refuses the session. In that
                            ' case the code is nonzero and the client is dropped, so the next pass
                            ' builds a fresh one.
                            If oMQTTClient.IsConnected = True Then
                                hsCommon.hsWritelog(PLUGIN_NAME, "MQTTClient is Connected")
                                If oBrokerReturnCode <> 0 Then
                                    'Not successful, drop us down to try again
                                    oMQTTClient = Nothing
                                Else
                                    gOnlineTime = Now
                                    If gCreateStatusDevices = True Then hs.SetDeviceValueByRef(gStatusRef(Statistics.BrokerStatus), 1, True)

                                    'Connected OK
                                    Dim sTopic As String = gThisComputer & "/zalreVex/LWT"
                                    Dim sPayload As String = ONLINE

                                    oMQTTClient.Publish(sTopic, System.Text.Encoding.UTF8.GetBytes(sPayload), gDefaultQOS, gDefaultRetain)
                                    Call StatPublish(sTopic, sPayload, False)

                                    If gDebugLog = True Then
                                        hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTT Thread Subscribing ")
                                    End If
                                    ' The result is kept so that a failed subscribe is retried
                                    ' after the sleep instead of waiting for a reconnect.
                                    bSubscriptionsOK = MQTTSubscribe()
                                    'RaiseConnectionEvent
                                    RaiseConnectionEvent(True)
                                    ' Marks the connection as up so the disconnect check later in
                                    ' the loop can detect the change to down.
                                    bConnected = True
                                End If
                            End If
                        Else
                            oMQTTClient = Nothing
                        End If
                    End If
                End If

                ' From here on the loop only logs connection attempts in its non-first-pass form.
                bFirstPass = False

                'Check for Day change
                If gLastDay <> Now.Day Then
                    'Day has rolled
                    gReceiveMessageCountToday = 0
                    ' gReceiveMessageCountToday, reset just above, backs the not-accepted device
                    ' that is zeroed below.
                    gPublishCountToday = 0
                    gReceiveAcceptedCountToday = 0

                    If gUpdateStatistics = True Then
                        hs.SetDeviceValueByRef(gStatusRef(Statistics.PublishCountToday), 0, True)
                        hs.SetDeviceValueByRef(gStatusRef(Statistics.ReceiveAcceptedCountToday), 0, True)
                        hs.SetDeviceValueByRef(gStatusRef(Statistics.ReceiveNotAcceptedCountToday), 0, True)
                    End If

                    'Prune history
                    PruneHistory(DateAdd(DateInterval.Day, -gDaysOfHistory, Now))
                    PruneRef(DateAdd(DateInterval.Day, -gDaysOfHistory, Now))

                    'Reset accumulators
                    Dim iAccumDevRef As Integer
                    Dim sDevCode As String
                    ' Every code in AccumResetList that has a receive entry gets its accumulator
                    ' device zeroed. ResetDelta entries also fold the current value into
                    ' AccumMidnight first.
                    For Each sDevCode In AccumResetList
                        If MQTTReceiveDictionary.ContainsKey(sDevCode) Then
                            'Reset this accumulator
                            Dim oMQTTReceive As MqttReport = MQTTReceiveDictionary.Item(sDevCode)
                            Dim oTransform As Transform = oMQTTReceive.Transform
                            iAccumDevRef = oTransform.AccumDevice
                            If oTransform.AccumReset = AccumTypes.ResetDelta Then
                                Dim oDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iAccumDevRef)
                                If oDev IsNot Nothing Then
                                    ' The accumulator holds the reading less the last midnight
                                    ' value, so adding it gives this midnight's reading. It is
                                    ' captured before the accumulator is zeroed below.
                                    Dim value As Double = oDev.devValue(Nothing)
                                    ' For example, AccumMidnight 1200 with a device value of 35
                                    ' becomes 1235. The device is then set to 0.
                                    oTransform.AccumMidnight += value
                                    SaveTransform(sDevCode, oTransform)
                                    oMQTTReceive.Transform = oTransform
                                End If
                            End If
                            'Now set accumulator to 0
                            hs.SetDeviceValueByRef(iAccumDevRef, 0, True)
                        End If
                    Next
                End If
                ' Updated on every pass, so the rollover block runs once per day change even
                ' across several passes.
                gLastDay = Now.Day

                'Save the devices to Homeseer so the devices survive a reboot
                hs.SaveEventsDevices()

                'Sleep for the core timer
                System.Threading.Thread.Sleep(10000)

                'Resubscribe if some went missing. Attempt at weirdness when r-rebooting
                If oMQTTClient IsNot Nothing AndAlso oMQTTClient.IsConnected = True AndAlso bSubscriptionsOK = False Then
                    ' Covers the case where the connect succeeded but the subscribe failed on the
                    ' same pass.
                    bSubscriptionsOK = MQTTSubscribe()
                End If
                ' The average is the elapsed seconds since gStartTime times 1000, divided by the
                ' number of gaps between messages. For example, 600 s and 101 messages give 600000
                ' / 100 = 6000 ms. With zero or one message there are no gaps, so the average is
                ' 0.
                If gTotalMessagesReceived > 1 Then
                    Dim lElapsed As Long = DateDiff(DateInterval.Second, gStartTime, Now)
                    gAverageReceiveInterval = lElapsed * 1000 / (gTotalMessagesReceived - 1)
                Else
                    gAverageReceiveInterval = 0
                End If


                'Now, Check if no longer connected after being connected
                If bConnected = True AndAlso (oMQTTClient Is Nothing OrElse oMQTTClient.IsConnected = False) Then
                    'Now Disconnected but used to be Connected.  Update the status
                    If gUpdateStatistics = True Then
                        ' Marks the broker offline and publishes the latest average receive time
                        ' and interval once, at the moment of disconnect.
                        hs.SetDeviceValueByRef(gStatusRef(Statistics.BrokerStatus), 0, True)
                        hs.SetDeviceValueByRef(gStatusRef(Statistics.AverageReceiveTime), gAverageReceiveMilliseconds, True)
                        hs.SetDeviceValueByRef(gStatusRef(Statistics.AverageReceiveInterval), gAverageReceiveInterval, True)
                    End If
                    'RaiseConnectionEvent
                    RaiseConnectionEvent(False)
                    ' Cleared so the offline event is raised once per lost connection and not on
                    ' every later pass.
                    bConnected = False
                End If

                'Clean up expired web pages
                Try
                    'first create a list of expired classes
                    Dim RemoveList As New List(Of String)
                    ' Keys are collected first and removed in a second loop, because removing from
                    ' a Dictionary while enumerating it throws.
                    For Each item In WebPageDictionary
                        If item.Value IsNot Nothing Then
                            ' PostbackDate is read late-bound from the stored object. DateDiff
                            ' counts minute boundaries crossed, so an entry is removed once more
                            ' than five boundaries have passed since its last postback.
                            If DateDiff(DateInterval.Minute, CDate(item.Value.PostbackDate), Now) > 5 Then
                                RemoveList.Add(item.Key)
                            End If
                        End If
                    Next
                    For Each item In RemoveList
                        If WebPageDictionary.ContainsKey(item) Then
                            WebPageDictionary.Remove(item)
                            If gDebugLog = True Then hsCommon.hsWritelog(PLUGIN_DEBUG, "Removed expired web page")
                        End If
                    Next
                Catch ex As Exception
                    hsCommon.hsWritelogEx(PLUGIN_DEBUG, "Trying to remove expired web page " & WebPageDictionary.Count.ToString, ex.Message)
                End Try


            Loop
            ' On shutdown the broker status device is left showing offline.
            If gUpdateStatistics = True Then hs.SetDeviceValueByRef(gStatusRef(Statistics.BrokerStatus), 0, True)
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "StartMQTTThread", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Splits a beacon topic of the form prefix/.../scanner/property[:rest] into a 1-based scanner
    ''' number and a property. Topics that do not start with gBeaconTopic, lack the needed slashes,
    ''' or have a non-numeric or out-of-range scanner number are ignored.
    ''' </summary>
    Public Sub CollectBeaconInfo(ByVal sTopic As String, ByVal sValue As String)
        Dim iLocation As Integer
        Dim iEndTopic As Integer
        Dim iStartTopic As Integer
        Dim sScanner As String = ""
        Dim sProperty As String
        Dim sLocation As String
        Dim iLocationNum As Integer
        Dim sCurrentValue As String

        ' The topic must be strictly longer than the prefix, so something follows gBeaconTopic.
        If gBeaconTopic <> "" AndAlso sTopic.Length > gBeaconTopic.Length AndAlso gBeaconTopic = sTopic.Substring(0, gBeaconTopic.Length) Then


            ' InStr and InStrRev return 1-based positions, with 0 meaning not found. Substring is
            ' 0-based, so a 1-based position used as a start index points at the character just
            ' after the one found.
            iLocation = InStr(sTopic, ":")

            ' With no colon, the topic end is treated as a colon one past the last character, so
            ' the same length formula extracts the last segment. For "BLE/3/LWT": iStartTopic is
            ' 6, iLocation is 10, and the property is Substring(6, 3) = "LWT".
            If iLocation = 0 Then
                iLocation = sTopic.Length
                iStartTopic = InStrRev(sTopic, "/", iLocation)
                iLocation = iLocation + 1
                sLocation = ""
            Else
                ' Trace for "BLE/2/Phone:Kitchen": the colon is at 12, sLocation is "Kitchen" and
                ' the last slash before it is at 6. The first colon is used, so later colons stay
                ' in sLocation.
                sLocation = sTopic.Substring(iLocation)
                iStartTopic = InStrRev(sTopic, "/", iLocation)
            End If

            If iStartTopic = 0 Then
                Exit Sub
            End If

            ' Continuing the trace, Substring(6, 12 - 6 - 1) gives "Phone".
            sProperty = sTopic.Substring(iStartTopic, (iLocation - iStartTopic - 1))

            'Now get the scanner
            iEndTopic = InStrRev(sTopic, "/", iStartTopic - 1)
            If iEndTopic = 0 Then
                Exit Sub
            End If

            ' In the trace, Substring(4, 6 - 4 - 1) gives the scanner segment "2".
            sScanner = sTopic.Substring(iEndTopic, (iStartTopic - iEndTopic - 1))

            'Now, scanner number
            If Not IsNumeric(sScanner) Then
                Exit Sub
            End If

            ' Scanner numbers in topics are 1-based and stored 0-based. "2" becomes index 1, while
            ' "0" and values above MAX_SCANNERS are rejected.
            iLocationNum = CInt(sScanner) - 1
            If iLocationNum < 0 OrElse iLocationNum >= MAX_SCANNERS Then
                Exit Sub
            End If

            ' An LWT property records the scanner's online or offline payload and flags the
            ' scanner view for refresh.
            If sProperty = "LWT" Then
                arrBLEScannerLWT(iLocationNum) = sValue
                gScannerRefresh = True
            ElseIf sProperty <> "UPTIME" AndAlso sProperty <> "STATE" AndAlso sProperty <> "SENSOR" AndAlso (sProperty.Length < 4 OrElse sProperty.Substring(0, 4) <> "CMND") Then
                'So, its a device name, so compile the list of available devices of this location.
                If BLEScanList.Contains(sTopic) = False Then
                    ' BLEScanList keeps each distinct device topic once, in order of first
                    ' arrival.
                    BLEScanList.Add(sTopic)
                End If

                ' This matches keys ending in "Zone", e.g. "…/Phone:Location:Zone". The preceding
                ' segments guarantee at least four characters.
                If gBeaconAutoChartUpdate = True AndAlso sTopic.Substring(sTopic.Length - 4, 4) = "Zone" Then
                    ' A changed zone is replaced and both refresh flags are set. A topic seen for
                    ' the first time is only stored and triggers no refresh.
                    If BeaconZoneDictionary.ContainsKey(sTopic) Then
                        sCurrentValue = BeaconZoneDictionary.Item(sTopic)
                        If sValue <> sCurrentValue Then
                            'Update zone status
                            BeaconZoneDictionary.Remove(sTopic)
                            BeaconZoneDictionary.Add(sTopic, sValue)
                            gBeaconChartRefresh = True
                            gBeaconRefresh = True
                        End If
                    Else
                        'add to beacon zone
                        BeaconZoneDictionary.Add(sTopic, sValue)
                    End If
                End If

            End If

        End If

    End Sub
#Region "### VALIDATE SERVER CERT:  Linux doesn't like it"
    ''' <summary>
    ''' TLS callback for the broker connection. It accepts a certificate with no policy errors, or
    ''' one whose only error is a chain error when the chain ends at the configured CA.
    ''' Name-mismatch or missing-certificate errors, alone or combined with chain errors, are not
    ''' equal to RemoteCertificateChainErrors and are rejected. If an exception reaches the catch,
    ''' the function ends without a Return and yields False.
    ''' </summary>
    Public Function ValidateBrokerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate2, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        hsCommon.hsWritelog(PLUGIN_DEBUG, "Inside ValidateBrokerCert")

        Try
            hsCommon.hsWritelog(PLUGIN_DEBUG, "Calling SSLPolicyErrors")
            hsCommon.hsWritelog(PLUGIN_DEBUG, "SSLPolicyError = " & sslPolicyErrors.ToString)
            hsCommon.hsWritelog(PLUGIN_DEBUG, "Broker Cert= " & certificate.ToString)


            If (sslPolicyErrors = System.Net.Security.SslPolicyErrors.None) Then
                hsCommon.hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert: Validate Broker Cert was Successful")
                Return True
            ElseIf sslPolicyErrors = System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors AndAlso ChainsToConfiguredCa(certificate) Then
                hsCommon.hsWritelog(PLUGIN_NAME, "Broker Cert chains to configured CA Cert (OK)")
                Return True
            Else

                hsCommon.hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert FAILED!")
                hsCommon.hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert: Cert error = " & sslPolicyErrors.ToString)
                hsCommon.hsWritelog(PLUGIN_DEBUG, "ValidateBrokerCert: Broker Cert = " & certificate.ToString)
            End If


            Return False
        Catch ex As Exception
            hsCommon.hsWritelog(PLUGIN_NAME, "ValidateBrokerCert Error. " & ex.ToString & " : " & ex.InnerException.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Builds a chain for the broker certificate with the configured CA available as an extra
    ''' store. Revocation checks are off and unknown roots are allowed, so acceptance rests only on
    ''' the thumbprint comparison at the end.
    ''' </summary>
    Private Function ChainsToConfiguredCa(ByVal certificate As X509Certificate2) As Boolean
        ' Without a certificate or a configured CA path there is nothing to compare, so the chain
        ' is not accepted.
        If certificate Is Nothing OrElse gMQTTBrokerCaCert = "" Then Return False
        Dim oCa As New X509Certificate2(gMQTTBrokerCaCert)
        Dim oChain As New X509Chain()
        oChain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
        oChain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
        oChain.ChainPolicy.ExtraStore.Add(oCa)
        ' With AllowUnknownCertificateAuthority set, Build can succeed for a chain that ends at
        ' any self-signed root. That is why the root's identity is checked next.
        If Not oChain.Build(certificate) Then Return False
        ' The last chain element is the root, the top of the chain.
        Dim oRoot As X509Certificate2 = oChain.ChainElements(oChain.ChainElements.Count - 1).Certificate
        ' Thumbprints are hex strings, compared without regard to case, so the chain is accepted
        ' only when its root is the configured CA certificate.
        Return String.Equals(oRoot.Thumbprint, oCa.Thumbprint, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

    Public gEditRefChange As String = ""
    ''' <summary>
    ''' Values are objects exposing PostbackDate. StartMQTTThread removes entries more than five
    ''' minutes past their last postback.
    ''' </summary>
    Public WebPageDictionary As New Generic.Dictionary(Of String, Object)
    Public VSPUpdateList As New List(Of String)
    Public gChartModulo As Integer = 0
    Public gPublistSelect As String = ""
    Public gPublistSubstitution(3) As String
    Public ExpressDictionary As New Dictionary(Of String, Int32())
    Public LogDeviceDictionary As New Generic.Dictionary(Of String, Integer)
    ''' <summary>
    ''' Maps a beacon zone topic to its last zone payload. It is filled and updated by
    ''' CollectBeaconInfo only while gBeaconAutoChartUpdate is True.
    ''' </summary>
    Public BeaconZoneDictionary As New Generic.Dictionary(Of String, String)
    Public gTotalElapsed As Int64 = 0
    Public gTotalReceived As Int64 = 0
    Public BeaconList As New Generic.Dictionary(Of String, BeaconLocation)
    ''' <summary>
    ''' Ten empty entries each, one X and one Y value per scanner position.
    ''' </summary>
    Public arrScannerX() As String = {"", "", "", "", "", "", "", "", "", ""}
    Public arrScannerY() As String = {"", "", "", "", "", "", "", "", "", ""}
    Public ReceivedScripts As New List(Of ReceivedScriptsClass)

    Public bValueCallbackRegistered As Boolean = False
    Public bStringCallbackRegistered As Boolean = False
    Public bLogCallbackRegistered As Boolean = False


End Module
