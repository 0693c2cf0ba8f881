' Loads the plugin's persisted configuration from the "General" section of MQTT_INI_FILE into the
' module's global fields when settings are initialised. Every stored value has its double quotes
' stripped. Flags count as true when the text is "1", except for two inverted checkbox flags. Some
' reads also trigger follow-up work: wildcard setup, the periodic status timer, receive-queue
' inputs, statistic device checks and restoring the last-trigger dictionary. Those steps run after
' the values they depend on have been read, so the order of the reads matters.
Imports System.Net.Mail
Imports System.Web

Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Collections.Concurrent

Partial Module MqttAppModule

    ''' <summary>
    ''' Sets every global from the INI file, using the built-in default whenever a key is absent,
    ''' and runs the dependent setup steps in sequence.
    ''' </summary>
    Sub InitSettings()

        ' Filters are initialised first, before any other setting is read.
        InitFilters()
        InitHistoryFilters()

        ' Boolean pattern used throughout: quotes are stripped and only the exact text "1" gives
        ' True, so "true", "yes" or " 1" all read as False.
        gShowHomeseerSourced = (Replace(hs.GetINISetting("General", SHOWHOMESEERSOURCED, "0", MQTT_INI_FILE), Chr(34), "") = "1")

        gPublistSubstitution(0) = Replace(hs.GetINISetting("General", PUBLISTSUBSTITUTION1, "", MQTT_INI_FILE), Chr(34), "")
        gPublistSubstitution(1) = Replace(hs.GetINISetting("General", PUBLISTSUBSTITUTION2, "", MQTT_INI_FILE), Chr(34), "")
        gPublistSubstitution(2) = Replace(hs.GetINISetting("General", PUBLISTSUBSTITUTION3, "", MQTT_INI_FILE), Chr(34), "")
        gPublistSubstitution(3) = Replace(hs.GetINISetting("General", PUBLISTSUBSTITUTION4, "", MQTT_INI_FILE), Chr(34), "")

        gDaysOfHistory = GetInteger(DAYSOFHISTORY)
        ' A missing key defaults to today's date formatted with DATEFORMAT, and GoodHistoryDates
        ' checks the stored text before it is kept.
        gHistoryDates = GoodHistoryDates(Replace(hs.GetINISetting("General", HISTORYDATES, Now.ToString(DATEFORMAT), MQTT_INI_FILE), Chr(34), ""))
        gChartDates = GoodHistoryDates(Replace(hs.GetINISetting("General", CHARTDATES, Now.ToString(DATEFORMAT), MQTT_INI_FILE), Chr(34), ""))
        gChartStartTime = GoodTimes(Replace(hs.GetINISetting("General", CHARTSTARTTIME, "00:00", MQTT_INI_FILE), Chr(34), ""))
        gChartEndTime = GoodTimes(Replace(hs.GetINISetting("General", CHARTENDTIME, "23:59", MQTT_INI_FILE), Chr(34), ""))
        gChartDuration = Replace(hs.GetINISetting("General", CHARTDURATION, "", MQTT_INI_FILE), Chr(34), "")

        gIncludeOutbound = (Replace(hs.GetINISetting("General", INCLUDEOUTBOUND, "1", MQTT_INI_FILE), Chr(34), "") = "1")
        gIncludeInbound = (Replace(hs.GetINISetting("General", INCLUDEINBOUND, "1", MQTT_INI_FILE), Chr(34), "") = "1")

        gShowMQTTSourced = (Replace(hs.GetINISetting("General", SHOWMQTTSOURCED, "1", MQTT_INI_FILE), Chr(34), "") = "1")

        ' The test is inverted here and on the next line: the flag is True unless the stored value
        ' is exactly "1", so with the default "0" both flags start True.
        gHandDcheckboxes = (Replace(hs.GetINISetting("General", HANDDCHECKBOXES, "0", MQTT_INI_FILE), Chr(34), "") <> "1")
        gRandOcheckboxes = (Replace(hs.GetINISetting("General", RANDOCHECKBOXES, "0", MQTT_INI_FILE), Chr(34), "") <> "1")

        gShowRejected = (Replace(hs.GetINISetting("General", SHOWREJECTED, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gShowOnlyAccepted = (Replace(hs.GetINISetting("General", SHOWONLYACCEPTED, "0", MQTT_INI_FILE), Chr(34), "") = "1")

        gMQTTSortKey = Replace(hs.GetINISetting("General", MQTTSORTKEY, "", MQTT_INI_FILE), Chr(34), "")
        gMQTTSortDirection = Replace(hs.GetINISetting("General", MQTTSORTDIRECTION, "", MQTT_INI_FILE), Chr(34), "")
        gPriorSortKey = Replace(hs.GetINISetting("General", PRIORSORTKEY, "", MQTT_INI_FILE), Chr(34), "")

        gMQTTHistSortKey = Replace(hs.GetINISetting("General", MQTTHISTSORTKEY, "", MQTT_INI_FILE), Chr(34), "")
        gMQTTHistSortDirection = Replace(hs.GetINISetting("General", MQTTHISTSORTDIRECTION, "", MQTT_INI_FILE), Chr(34), "")
        gPriorHistSortKey = Replace(hs.GetINISetting("General", PRIORHISTSORTKEY, "", MQTT_INI_FILE), Chr(34), "")

        gMQTTBroker = Replace(hs.GetINISetting("General", MQTTBROKER, "", MQTT_INI_FILE), Chr(34), "")
        gMQTTBrokerUsername = Replace(hs.GetINISetting("General", MQTTBROKERUSERNAME, "", MQTT_INI_FILE), Chr(34), "")
        gMQTTBrokerPort = Replace(hs.GetINISetting("General", MQTTBROKERPORT, "1883", MQTT_INI_FILE), Chr(34), "")
        ' When no client ID is stored, the default is a fixed prefix followed by this machine's
        ' DNS host name, so each host gets a different ID.
        gMQTTClientID = Replace(hs.GetINISetting("General", MQTTCLIENTID, "zalreVex on " & System.Net.Dns.GetHostName(), MQTT_INI_FILE), Chr(34), "")

        gMQTTBrokerSSL = Replace(hs.GetINISetting("General", MQTTBROKERSSL, "0", MQTT_INI_FILE), Chr(34), "")
        gMQTTBrokerCaCert = Replace(hs.GetINISetting("General", MQTTBROKERCACERT, "", MQTT_INI_FILE), Chr(34), "")
        gMQTTBrokerClientCert = Replace(hs.GetINISetting("General", MQTTBROKERCLIENTCERT, "", MQTT_INI_FILE), Chr(34), "")
        ' The Encrypted1 marker decides how the certificate password is read: "1" means the stored
        ' text is passed through DeCryptVBS first, and anything else means it is used as plain
        ' text.
        If Replace(hs.GetINISetting("General", "Encrypted1", "", MQTT_INI_FILE), Chr(34), "") <> "1" Then
            gMQTTBrokerClientCertPW = Replace(hs.GetINISetting("General", MQTTBROKERCLIENTCERTPW, "", MQTT_INI_FILE), Chr(34), "")
        Else
            ' In the encrypted branch, quotes are stripped from the decrypted result rather than
            ' from the raw stored text.
            gMQTTBrokerClientCertPW = Replace(hsCommon.DeCryptVBS(hs.GetINISetting("General", MQTTBROKERCLIENTCERTPW, "", MQTT_INI_FILE), "MQTT"), Chr(34), "")
        End If
        ' The broker password follows the same rule, using its own marker, Encrypted2.
        If Replace(hs.GetINISetting("General", "Encrypted2", "", MQTT_INI_FILE), Chr(34), "") <> "1" Then
            gMQTTBrokerPassword = Replace(hs.GetINISetting("General", MQTTBROKERPASSWORD, "", MQTT_INI_FILE), Chr(34), "")
        Else
            gMQTTBrokerPassword = Replace(hsCommon.DeCryptVBS(hs.GetINISetting("General", MQTTBROKERPASSWORD, "", MQTT_INI_FILE), "MQTT"), Chr(34), "")
        End If

        gWildcardTemplate = Replace(hs.GetINISetting("General", WILDCARDTEMPLATE, "", MQTT_INI_FILE), Chr(34), "")
        ' Must follow the template read on the line above, because SetTopicWildcards runs only
        ' after gWildcardTemplate has been assigned.
        SetTopicWildcards()

        gDebugLog = (Replace(hs.GetINISetting("General", DEBUGLOG, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gDisconnect = (Replace(hs.GetINISetting("General", DISCONNECT, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gNoDiscovery = (Replace(hs.GetINISetting("General", NODISCOVERY, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gDisableNewDevices = (Replace(hs.GetINISetting("General", DISABLENEWDEVICES, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gBackupDatabase = (Replace(hs.GetINISetting("General", BACKUPDATABASE, "1", MQTT_INI_FILE), Chr(34), "") = "1")
        gNoEnumeration = (Replace(hs.GetINISetting("General", NOENUMERATION, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gDefaultRetain = (Replace(hs.GetINISetting("General", DEFAULTRETAIN, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gWildcardWhen = (Replace(hs.GetINISetting("General", WILDCARDWHEN, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gDontHTMLEncodeSpace = (Replace(hs.GetINISetting("General", DONTHTMLENCODESPACE, "0", MQTT_INI_FILE), Chr(34), "") = "1")

        gExpressModeDefault = (Replace(hs.GetINISetting("General", EXPRESSMODE, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gExpressType = (Replace(hs.GetINISetting("General", EXPRESSTYPE, "1", MQTT_INI_FILE), Chr(34), "") = "1")
        gExpressJSON = (Replace(hs.GetINISetting("General", EXPRESSJSON, "1", MQTT_INI_FILE), Chr(34), "") = "1")
        gExpressExpressions = (Replace(hs.GetINISetting("General", EXPRESSEXPRESSIONS, "1", MQTT_INI_FILE), Chr(34), "") = "1")
        gExpressTriggers = (Replace(hs.GetINISetting("General", EXPRESSTRIGGER, "1", MQTT_INI_FILE), Chr(34), "") = "1")


        gDefaultQOS = GetInteger(DEFAULTQOS)
        gCreateStatusDevices = (Replace(hs.GetINISetting("General", CREATESTATUSDEVICES, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gRetainPublishHistory = (Replace(hs.GetINISetting("General", RETAINPUBLISHHISTORY, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gRetainAcceptedSubscribeHistory = (Replace(hs.GetINISetting("General", RETAINACCEPTEDSUBSCRIBEHISTORY, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gRetainSubscribeHistory = (Replace(hs.GetINISetting("General", RETAINSUBSCRIBEHISTORY, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gRetainCheckedHistory = (Replace(hs.GetINISetting("General", RETAINCHECKEDHISTORY, "0", MQTT_INI_FILE), Chr(34), "") = "1")

        ' Val returns 0 for non-numeric text, so a corrupt value falls back to 0, and
        ' SetupPeriodicTimer then stops the timer.
        gPeriodicStatusMinutes = Val(Replace(hs.GetINISetting("General", PERIODICSTATUSMINUTES, "0", MQTT_INI_FILE), Chr(34), ""))
        SetupPeriodicTimer()

        gEcho = (Replace(hs.GetINISetting("General", ECHO, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gDeviceHistoryAll = (Replace(hs.GetINISetting("General", DEVICEHISTORYALL, "0", MQTT_INI_FILE), Chr(34), "") = "1")

        gPrefixStat = (Replace(hs.GetINISetting("General", PREFIXSTAT, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gPrefixInfo = (Replace(hs.GetINISetting("General", PREFIXINFO, "0", MQTT_INI_FILE), Chr(34), "") = "1")

        ' Literal double quotes cannot survive the quote stripping, so templates store them as
        ' "^1" and the sequence is turned back into a quote after stripping; for example, ^1on^1
        ' yields "on".
        gDefaultTopicTemplate = Replace(Replace(hs.GetINISetting("General", DEFAULTTOPICTEMPLATE, "", MQTT_INI_FILE), Chr(34), ""), "^1", Chr(34))
        gDefaultPayloadTemplate = Replace(Replace(hs.GetINISetting("General", DEFAULTPAYLOADTEMPLATE, "", MQTT_INI_FILE), Chr(34), ""), "^1", Chr(34))

        ' The raw queue depth and interval strings, defaulting to 5 and 50, are handed to
        ' DepthInput and IntervalInput without being parsed here.
        DepthInput(Replace(hs.GetINISetting("General", RECEIVEQUEUEDEPTH, "5", MQTT_INI_FILE), Chr(34), ""))
        IntervalInput(Replace(hs.GetINISetting("General", RECEIVEQUEUEINTERVAL, "50", MQTT_INI_FILE), Chr(34), ""))

        gIncludeNonAccepted = (Replace(hs.GetINISetting("General", INCLUDENONACCEPTED, "0", MQTT_INI_FILE), Chr(34), "") = "1")

        gChartTopic1 = Replace(hs.GetINISetting("General", CHARTTOPIC1, "", MQTT_INI_FILE), Chr(34), "")
        gChartTopic2 = Replace(hs.GetINISetting("General", CHARTTOPIC2, "", MQTT_INI_FILE), Chr(34), "")

        gBeaconDisable = Replace(hs.GetINISetting("General", BEACONDISABLE, "0", MQTT_INI_FILE), Chr(34), "")
        gBeaconGroup = Replace(hs.GetINISetting("General", BEACONGROUP, "", MQTT_INI_FILE), Chr(34), "")
        gBeaconTableVerbosity = Replace(hs.GetINISetting("General", BEACONTABLEVERBOSITY, "0", MQTT_INI_FILE), Chr(34), "")
        gBeaconAutoChartUpdate = Replace(hs.GetINISetting("General", BEACONAUTOUPDATE, "0", MQTT_INI_FILE), Chr(34), "")
        gBeaconReportingMode = Replace(hs.GetINISetting("General", BEACONREPORTINGMODE, "0", MQTT_INI_FILE), Chr(34), "")

        gBeaconRSSI = Replace(hs.GetINISetting("General", BEACONRSSIERROR, "", MQTT_INI_FILE), Chr(34), "")
        gBeaconXY = Replace(hs.GetINISetting("General", BEACONXYERROR, "", MQTT_INI_FILE), Chr(34), "")
        gBeaconZone = Replace(hs.GetINISetting("General", BEACONZONE, "", MQTT_INI_FILE), Chr(34), "")

        gScanInterval = Replace(hs.GetINISetting("General", SCANNERINTERVAL, "60", MQTT_INI_FILE), Chr(34), "")
        gScanDuration = Replace(hs.GetINISetting("General", SCANDURATION, "30", MQTT_INI_FILE), Chr(34), "")
        gBeaconRejectOverride = (Replace(hs.GetINISetting("General", BEACONDISPLAYOVERRIDE, "0", MQTT_INI_FILE), Chr(34), "") = "1")
        gMasterScanner = Replace(hs.GetINISetting("General", SCANNERMASTER, "0", MQTT_INI_FILE), Chr(34), "")
        gBeaconRetain = Replace(hs.GetINISetting("General", SCANNERRETAIN, "0", MQTT_INI_FILE), Chr(34), "")
        gBeaconDropout = Replace(hs.GetINISetting("General", BEACONDROPOUT, "", MQTT_INI_FILE), Chr(34), "")
        gSelectedScanner = Replace(hs.GetINISetting("General", SCANNERMASTERRADIO, "1", MQTT_INI_FILE), Chr(34), "")

        ' A non-numeric or empty stored ref becomes -1.
        Dim s1 As String = Replace(hs.GetINISetting("General", "StatisticsParentRef", "", MQTT_INI_FILE), Chr(34), "")
        If IsNumeric(s1) Then
            gStatisticsParentRef = s1
        Else
            gStatisticsParentRef = -1
        End If
        ' AndAlso means DeviceValue is read only when the ref exists, so a value of -1 or a
        ' deleted device leaves statistics updating off.
        gUpdateStatistics = (hs.DeviceExistsRef(gStatisticsParentRef) AndAlso hs.DeviceValue(gStatisticsParentRef) <> 0)

        gNoJSON = GetInteger(NOJSON)
        ' The stored REFLIST is trusted only if it has exactly one entry per gStatusRef slot. An
        ' empty string splits into a single empty entry, so it fails this count check unless there
        ' is just one slot.
        If gCreateStatusDevices Then
            Dim s As String = Replace(hs.GetINISetting("General", REFLIST, "", MQTT_INI_FILE), Chr(34), "")
            Dim r() As String = Split(s, ",")
            If r.Length <> gStatusRef.Length Then
                ' To rebuild the devices, CreateStatisticDevices is called once with the flag
                ' cleared and once with it set, and the flag ends up True again.
                gCreateStatusDevices = False
                CreateStatisticDevices()
                gCreateStatusDevices = True
                CreateStatisticDevices()
            Else
                ' Refs are copied slot by slot. At the first ref whose device no longer exists,
                ' the same two-call rebuild runs and the loop stops, so slots after that one keep
                ' whatever value they had before.
                For i As Integer = 0 To gStatusRef.Length - 1
                    gStatusRef(i) = r(i)
                    If Not hs.DeviceExistsRef(gStatusRef(i)) Then
                        gCreateStatusDevices = False
                        CreateStatisticDevices()
                        gCreateStatusDevices = True
                        CreateStatisticDevices()
                        Exit For
                    End If
                    ' Only the first status ref is checked for being a root parent, and only then
                    ' is AddParentToStatistics called.
                    If i = 0 Then
                        Dim oDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(gStatusRef(i))
                        If oDevice.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                            AddParentToStatistics()
                        End If
                    End If
                Next
            End If
        End If

        ' Restores the last-trigger dictionary from text such as "a=1|b=2", which yields a→1 and
        ' b→2.
        Try
            Dim ss As String = Replace(hs.GetINISetting("General", LASTTRIGGERS, "", MQTT_INI_FILE), Chr(34), "")
            If ss <> "" Then
                ' The dictionary is cleared only when stored text exists, so an empty setting
                ' leaves the current entries in place.
                LastTriggerStringDictionary.Clear()
                Dim seg() As String = Split(ss, "|")
                For Each entry As String In seg
                    ' Only the first two parts of each entry are used, so "k=x=y" keeps "x". An
                    ' entry without "=" throws when index 1 is read.
                    Dim tr() As String = Split(entry, "=")
                    ' A duplicate key makes Add throw. The Catch then logs the message and stops,
                    ' leaving the entries added before the failing one.
                    LastTriggerStringDictionary.Add(tr(0), tr(1))
                Next
            End If
        Catch ex As Exception
            hsCommon.hsWritelog(PLUGIN_DEBUG, "LastTriggerStringDictionary " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads an integer setting. A missing key yields iDefault, but stored text that is not numeric
    ''' yields 0 rather than iDefault. Numeric text with decimals is rounded by the conversion, so
    ''' "3.7" becomes 4.
    ''' </summary>
    Private Function GetInteger(sKey As String, Optional iDefault As Integer = 0) As Integer
        Dim sValue As String = Replace(hs.GetINISetting("General", sKey, iDefault.ToString, MQTT_INI_FILE), Chr(34), "")
        If IsNumeric(sValue) Then
            GetInteger = sValue
        Else
            GetInteger = 0
        End If
    End Function

    ''' <summary>
    ''' Starts or stops the repeating status timer from gPeriodicStatusMinutes, which must already
    ''' be set. For example, 5 minutes gives an interval of 300000 ms.
    ''' </summary>
    Public Sub SetupPeriodicTimer()
        If gPeriodicStatusMinutes > 0 Then
            With PeriodicStatusTimer
                ' The timer is stopped before the interval is changed, so a timer that is already
                ' running restarts its count from the new interval.
                .Stop()
                .Interval = gPeriodicStatusMinutes * 60000
                ' AutoReset makes the timer fire repeatedly instead of only once.
                .AutoReset = True
                .Start()
            End With
        Else
            ' Zero or a negative value turns periodic status off.
            PeriodicStatusTimer.Stop()
        End If

    End Sub

End Module
