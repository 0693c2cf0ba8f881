Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Security.Principal
Imports System.Windows.Forms
Imports System.Web
Imports System.Web.UI.DataVisualization.Charting
Imports HomeSeerAPI
Imports Scheduler


Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Holds one record per association table row, indexed by row number. postBackProc splits a
    ''' record on "~": element 0 is the receive topic, element 1 the send ref, and element 2 is
    ''' compared with MQTTSEND.
    ''' </summary>
    Dim arrIndex() As String

    Private disposed As [Boolean] = False
    Dim QueryThread As System.Threading.Thread

    ''' <summary>
    ''' Maps a send entry's ref to its row string. The updatecounts poll adds "O" or "G" in front of
    ''' that string to address the row's payload and date cells.
    ''' </summary>
    Public SendRowDictionary As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Maps a receive topic to its row string, in the same way as SendRowDictionary. A topic with
    ''' no entry here is not on screen, so queued refreshes for it are dropped.
    ''' </summary>
    Public ReceiveRowDictionary As New Dictionary(Of String, String)
    ''' <summary>
    ''' The current association sort column, taken from the text after "Sort" in a sort button's
    ''' key.
    ''' </summary>
    Private sSort As String
    ''' <summary>
    ''' The sort column in use before the current one. It is saved with the current key when the
    ''' column changes.
    ''' </summary>
    Private pSort As String
    ''' <summary>
    ''' Either "" for ascending or "DESC". Pressing the same column again toggles it, and pressing a
    ''' new column resets it to "".
    ''' </summary>
    Private sDirection As String
    ''' <summary>
    ''' The current history sort column, taken from the text after "HistorySort". It follows the
    ''' same rules as sSort.
    ''' </summary>
    Private sHistSort As String
    Private pHistSort As String
    Private sHistDirection As String
    ''' <summary>
    ''' The send ref being edited, or -1 when none is. ManDelete puts it back to -1, and the Pub*
    ''' cases pass it unchanged to their update calls.
    ''' </summary>
    Private iEditRef As Integer = -1
    ''' <summary>
    ''' The receive topic being edited, or "" when none is. ChangeSourceRef and PubSub set it to the
    ''' new subscribe topic so that later edits reach that topic.
    ''' </summary>
    Private sEditTopic As String = ""
    Dim bInvalidEntry As Boolean = False
    Private NonPluginSubscriptionList As New List(Of Integer)
    ''' <summary>
    ''' While False, postBackProc hands every post to the base class and does nothing else.
    ''' </summary>
    Private bPageBuilt As Boolean = False
    ''' <summary>
    ''' The prefix of every control key. For a prefix P, the posted key P &amp; "Next" is handled by
    ''' the Next case.
    ''' </summary>
    Private MyPageId As String = "?"
    ''' <summary>
    ''' Set when the page object is created and on each poll of the page; the page sweep drops a
    ''' page whose last poll is more than five minutes old.
    ''' </summary>
    Private dPostbackDate As Date = Now
    Private iAssocTableSize As Integer = -1
    Private bAssociationTableAvailable As Boolean = False
    Private oAssocTableThread As Threading.Thread
    Private arrAssociationTable() As String
    Private arrHistoryTable() As String
    ''' <summary>
    ''' The step used by Prev/Next and by HistPrev/HistNext. From row 40, Next gives 60 and Prev
    ''' gives 20.
    ''' </summary>
    Private iRowPerPage As Integer = 20
    ''' <summary>
    ''' The first association row shown. Prev, Next and PageNum change it, and AssociationRows is
    ''' called right after.
    ''' </summary>
    Private iDisplayRow As Integer
    ''' <summary>
    ''' The first history row shown. It is moved by HistPrev, HistNext and HistPageNum in the same
    ''' steps as iDisplayRow.
    ''' </summary>
    Private iHistDisplayRow As Integer
    ''' <summary>
    ''' Header HTML for the association table. It is rebuilt whenever the sort order or a
    ''' show/exclude option changes.
    ''' </summary>
    Private sAssociationTableHeader As String
    ''' <summary>
    ''' Header HTML for the history table. It is rebuilt when the history sort changes.
    ''' </summary>
    Private sHistoryTableHeader As String
    Dim Line1info As MqttAppModule.DataInfo
    Dim Line2Info As MqttAppModule.DataInfo
    Private sEditSelect As String = ""
    ''' <summary>
    ''' When True, ManRef, PubRef and ManSource do not redraw the Edit/Add tab.
    ''' </summary>
    Private bEditPopup As Boolean = False
    Private oSortedChartDictionary As SortedDictionary(Of String, String)
    ''' <summary>
    ''' Each axis limit holds "" or numeric text, as checked in the ChartMin/ChartMax case. They go
    ''' into the INI only through ChartSave, and into the chart through ShowChart.
    ''' </summary>
    Private sChartMax1 As String = ""
    Private sChartMax2 As String = ""
    Private sChartMin1 As String = ""
    Private sChartMin2 As String = ""
    Private sChartTitle As String = ""
    ''' <summary>
    ''' Stays Nothing until a list is assigned, so check for Nothing before indexing or taking its
    ''' length.
    ''' </summary>
    Private arrPubList() As String = Nothing
    ''' <summary>
    ''' The declared bound is the last index, so this holds four elements, indices 0 through 3.
    ''' </summary>
    Private arrPublistSubstitution(3) As String
    Private Chart1 As New Chart
    ''' <summary>
    ''' Topics marked with a row's M checkbox. ObsoleteButton removes each of them and then empties
    ''' the list, and unticking a box takes its topic back out.
    ''' </summary>
    Private ObsoleteList As New List(Of String)
    ''' <summary>
    ''' A row record whose third "~" field equals this text counts as a send row, provided its ref
    ''' is also in MQTTSendDictionary.
    ''' </summary>
    Private Const MQTTSEND As String = "true"
    Private Const hexchars As String = "0123456789ABCDEF"
    Private Const DARK As Integer = 0
    Private Const LIGHT As Integer = 1
    Private Const LIGHT_STRING As String = "1"
    ''' <summary>
    ''' Ten slots, indices 0 to 9, start as empty strings rather than Nothing, so any slot can be
    ''' read before it is assigned.
    ''' </summary>
    Private arrScannerX() As String = {"", "", "", "", "", "", "", "", "", ""}
    Private arrScannerY() As String = {"", "", "", "", "", "", "", "", "", ""}


    ''' <summary>
    ''' With no name given, the page is registered as "MQTT Setup".
    ''' </summary>
    Public Sub New()
        MyBase.New("MQTT Setup")
    End Sub

    ''' <summary>
    ''' Registers the page under the name the caller gives.
    ''' </summary>
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' The time of the last poll. In this class only the updatecounts and editcounts posts move it
    ''' forward after construction.
    ''' </summary>
    Public ReadOnly Property PostbackDate() As System.DateTime
        Get
            Return dPostbackDate
        End Get
    End Property

    ''' <summary>
    ''' Write-only: the value goes into MyPageId, which starts as "?" until set.
    ''' </summary>
    Public WriteOnly Property PageId() As String
        Set(ByVal value As String)
            MyPageId = value
        End Set
    End Property

    ''' <summary>
    ''' Handles every post of the page: the first key that starts with MyPageId names the control
    ''' (its suffix) and carries its text. Named controls are handled by name, row controls (one
    ''' letter and the row number) through the row's record in arrIndex. The answer is the base
    ''' class's list of div updates and page commands.
    ''' </summary>
    Public Overrides Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String

        Dim parts As Collections.Specialized.NameValueCollection
        ' Stays "" if an exception is caught, so a failed post sends back an empty answer.
        Dim result As String = ""
        Dim value As String = ""
        Dim sNewText As String = ""
        Dim sLetter, sRowNum As String
        Try
            ' Until MqttPage has built the page once, MyPageId and the tables behind it are not
            ' set up, so posts go straight to the base class.
            If bPageBuilt = False Then
                Return MyBase.postBackProc(page, data, user, userRights)
            End If
            ' The page's poll and a control's post can arrive together and both fill divToUpdate,
            ' so they are handled one at a time.
            SyncLock divToUpdate
                ' parts holds the posted names and values. The loop below searches them for the
                ' page-prefixed control key.
                parts = ParseQueryString(data)

                ' Only the first key that starts with MyPageId and is longer than it is used; its
                ' suffix picks the control and its value becomes sNewText.
                For Each key As String In parts
                    ' Null keys and the "id" key are never taken as control keys.
                    If key Is Nothing OrElse key = "id" Then Continue For
                    ' With prefix "abc", the key "abcDebugLog" is 11 characters, longer than 3, so
                    ' value becomes "DebugLog". A key equal to the bare prefix fails the length
                    ' test.
                    If key.Length > MyPageId.Length AndAlso key.Substring(0, MyPageId.Length) = MyPageId Then
                        value = key.Substring(MyPageId.Length)
                        sNewText = parts(key)
                        Exit For
                    End If
                Next
                ' A pending help request is served once. The flag is cleared and the client is
                ' told to submit the element whose id is help.
                If gShowHelp Then
                    gShowHelp = False
                    pageCommands.Add("executefunction", "document.getElementById('help').submit();")
                End If
                ' Posts that carry no page-prefixed key are handled by the base class only.
                If value = "" Then
                    Return MyBase.postBackProc(page, data, user, userRights)
                End If

                ' After this Select, value is also tested as a row control. The names handled here
                ' have non-numeric text after their first letter, so that test leaves them alone.
                Select Case value
                    ' Periodic poll of the main page: statistics, the payload and date cells of
                    ' rows whose topic changed, and the times that keep the refresh queue and this
                    ' page object alive.
                    Case "updatecounts"
                        ' Records the time of this poll for the rest of the plug-in.
                        gPostTime = Now
                        dPostbackDate = Now
                        divToUpdate.Add("Online", ConnectTime())
                        divToUpdate.Add("PublishCount", gPublishCount.ToString)
                        divToUpdate.Add("ReceiveAcceptCount", gReceiveAcceptedCount.ToString)
                        ' Messages that were received but not accepted, found as total minus
                        ' accepted. For example, 120 received and 100 accepted shows 20.
                        divToUpdate.Add("ReceiveCount", (gReceiveMessageCount - gReceiveAcceptedCount).ToString)
                        divToUpdate.Add("PublishCountToday", gPublishCountToday.ToString)
                        divToUpdate.Add("ReceiveAcceptCountToday", gReceiveAcceptedCountToday.ToString)
                        divToUpdate.Add("ReceiveCountToday", (gReceiveMessageCountToday - gReceiveAcceptedCountToday).ToString)
                        ' Topics and payloads are arbitrary text put into HTML, so they are
                        ' encoded first.
                        divToUpdate.Add("LastPublishTopic", HttpUtility.HtmlEncode(gLastPublishTopic))
                        divToUpdate.Add("LastPublishPayload", HttpUtility.HtmlEncode(gLastPublishPayload))
                        divToUpdate.Add("LastReceivedTopic", HttpUtility.HtmlEncode(gLastReceiveTopic))
                        divToUpdate.Add("LastReceivedPayload", HttpUtility.HtmlEncode(gLastReceivePayload))
                        divToUpdate.Add("LastReceiveAcceptedTopic", HttpUtility.HtmlEncode(gLastReceiveAcceptedTopic))
                        divToUpdate.Add("LastReceiveAcceptedPayload", HttpUtility.HtmlEncode(gLastReceiveAcceptedPayload))
                        ' #1/1/2000# marks that nothing has been received yet. In that case the
                        ' LastReceiveTime div is not updated.
                        If gLastReceiveTime <> #1/1/2000# Then divToUpdate.Add("LastReceiveTime", gLastReceiveTime.ToString("yyyy-MM-dd HH:mm:ss"))
                        divToUpdate.Add("QueueDepthDiv", gReceiveQueueSize.ToString)
                        divToUpdate.Add("MaxQueueDepthDiv", gMaxReceiveQueueSize.ToString)
                        divToUpdate.Add("AverageReceiveTime", gAverageReceiveMilliseconds.ToString)
                        divToUpdate.Add("AverageReceiveInterval", gAverageReceiveInterval.ToString)
                        ' Receive entries are queued by topic, send entries by ref.
                        SyncLock RefreshQueue
                            ' Drains the whole queue on every poll, so each queued refresh is
                            ' handled once. An entry whose key matches no row on screen is
                            ' discarded.
                            Do While RefreshQueue.Count > 0
                                Dim oPair As RefreshPair = RefreshQueue.Dequeue()
                                Dim oShow As MqttReport = Nothing
                                Dim sRow As String = ""
                                ' The key has to be both on screen and still in the dictionary.
                                ' Receive topics are checked first, so a numeric key that is also
                                ' a shown topic is treated as a receive row.
                                If ReceiveRowDictionary.ContainsKey(oPair.Key) AndAlso MQTTReceiveDictionary.ContainsKey(oPair.Key) Then
                                    sRow = ReceiveRowDictionary(oPair.Key)
                                    ' The queued payload is set on this clone, so the row shows
                                    ' the value that was queued when the refresh was added.
                                    oShow = MQTTReceiveDictionary(oPair.Key).Clone
                                ElseIf IsNumeric(oPair.Key) AndAlso SendRowDictionary.ContainsKey(CInt(oPair.Key)) AndAlso MQTTSendDictionary.ContainsKey(CInt(oPair.Key)) Then
                                    sRow = SendRowDictionary(CInt(oPair.Key))
                                    oShow = MQTTSendDictionary(CInt(oPair.Key)).Clone
                                End If
                                If oShow IsNot Nothing Then
                                    oShow.Payload = oPair.Payload
                                    ' "O" and "G" in front of the row string name that row's
                                    ' payload and date cells.
                                    divToUpdate.Add("O" & sRow, PayloadEntry(oShow))
                                    divToUpdate.Add("G" & sRow, DateEntry(oShow.Ref, oPair.LastDate))
                                End If
                            Loop
                        End SyncLock
                    ' Poll of the edit popup: new value/status pairs learnt for the edited topic.
                    Case "editcounts"
                        dPostbackDate = Now
                        ' The topic is taken off the list once it has been shown. The next poll
                        ' redraws the entry only if new pairs arrive in the meantime.
                        If VSPUpdateList.Contains(sEditTopic) Then
                            VSPUpdateList.Remove(sEditTopic)
                            divToUpdate.Add("SubVGPEntry", SubVGPEntry())
                        End If

                    ' General tab: the suffix is the INI key InitSettings reads.
                    Case "DebugLog", "BackupDatabase", "RetainPublishHistory", "RetainAcceptedSubscribeHistory", "RetainSubscribeHistory",
                         "RetainCheckedHistory", "Disconnect", "DisableNewDevices", "ExpressJSON", "ExpressType", "ExpressExpressions",
                         "ExpressTrigger", "STAT", "INFO", "IncludeOutbound", "IncludeInbound"
                        ' Only "1" from CheckToInteger counts as checked, and that same string is
                        ' what the INI stores.
                        Dim sChecked As String = CheckToInteger(sNewText)
                        Dim bChecked As Boolean = (sChecked = "1")
                        Select Case value
                            Case "DebugLog" : gDebugLog = bChecked
                            Case "BackupDatabase" : gBackupDatabase = bChecked
                            Case "RetainPublishHistory" : gRetainPublishHistory = bChecked
                            Case "RetainAcceptedSubscribeHistory" : gRetainAcceptedSubscribeHistory = bChecked
                            Case "RetainSubscribeHistory" : gRetainSubscribeHistory = bChecked
                            Case "RetainCheckedHistory" : gRetainCheckedHistory = bChecked
                            Case "Disconnect" : gDisconnect = bChecked
                            Case "DisableNewDevices" : gDisableNewDevices = bChecked
                            Case "ExpressJSON" : gExpressJSON = bChecked
                            Case "ExpressType" : gExpressType = bChecked
                            Case "ExpressExpressions" : gExpressExpressions = bChecked
                            Case "ExpressTrigger" : gExpressTriggers = bChecked
                            Case "STAT" : gPrefixStat = bChecked
                            Case "INFO" : gPrefixInfo = bChecked
                            Case "IncludeOutbound" : gIncludeOutbound = bChecked
                            Case "IncludeInbound" : gIncludeInbound = bChecked
                        End Select
                        ' Values are written in double quotes. A ticked DebugLog, for example, is
                        ' stored as the three characters "1" including the quotes.
                        hs.SaveINISetting("General", value, """" & sChecked & """", "zalreVex.ini")
                        ' Disconnecting drops the client; StartMQTTThread does not reconnect while
                        ' gDisconnect is set, and reconnects once it is cleared.
                        If value = "Disconnect" AndAlso bChecked AndAlso oMQTTClient IsNot Nothing Then
                            If oMQTTClient.IsConnected Then oMQTTClient.Disconnect()
                            oMQTTClient = Nothing
                        End If
                    ' Radio groups post "1" for the global being True.
                    Case "CreateStatusDevices", "DeviceHistoryAll", "NoDiscovery", "WilidcardWhen", "Echo", "ExpressMode",
                         "DefaultRetain", "DontHTMLEncodeSpace", "NoEnumeration"
                        ' A radio post of anything other than "1" sets the global to False.
                        Dim bOn As Boolean = (sNewText = "1")
                        Select Case value
                            Case "CreateStatusDevices" : gCreateStatusDevices = bOn
                            Case "DeviceHistoryAll" : gDeviceHistoryAll = bOn
                            Case "NoDiscovery" : gNoDiscovery = bOn
                            Case "WilidcardWhen" : gWildcardWhen = bOn
                            Case "Echo" : gEcho = bOn
                            Case "ExpressMode" : gExpressModeDefault = bOn
                            Case "DefaultRetain" : gDefaultRetain = bOn
                            Case "DontHTMLEncodeSpace" : gDontHTMLEncodeSpace = bOn
                            Case "NoEnumeration" : gNoEnumeration = bOn
                        End Select
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        ' CreateStatisticDevices runs after the option is turned on and also after
                        ' it is turned off.
                        If value = "CreateStatusDevices" Then CreateStatisticDevices()
                        ' The subscriptions are sent again only if a client exists and is
                        ' connected.
                        If value = "NoDiscovery" AndAlso oMQTTClient IsNot Nothing AndAlso oMQTTClient.IsConnected Then MQTTSubscribe()
                    Case "NoJSON", "DefaultQOS"
                        ' CInt or CByte raises an exception on non-numeric text. The outer Catch
                        ' logs it, and nothing is saved.
                        If value = "NoJSON" Then gNoJSON = CInt(sNewText) Else gDefaultQOS = CByte(sNewText)
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                    ' Broker settings: the client is dropped so StartMQTTThread connects again
                    ' with the new values.
                    Case "MQTTBroker", "MQTTBrokerPort", "MQTTCLIENTID", "MQTTBrokerSSL", "MQTTBrokerCACert", "MQTTBrokerClientCert",
                         "MQTTBrokerClientCertPW", "MQTTBrokerUsername", "MQTTBrokerPassword"
                        ' Only the port and the SSL setting must be numeric. Text such as "18a3"
                        ' shows a popup, and nothing is saved or disconnected.
                        If (value = "MQTTBrokerPort" OrElse value = "MQTTBrokerSSL") AndAlso Not IsNumeric(sNewText) Then
                            pageCommands.Add("popmessage", sNewText & " is not a number")
                        Else
                            ' Plain settings are saved in quotes. The two password cases replace
                            ' this with CryptVBS output, which is written without quotes.
                            Dim sSave As String = """" & sNewText & """"
                            Select Case value
                                Case "MQTTBroker" : gMQTTBroker = sNewText
                                Case "MQTTBrokerPort" : gMQTTBrokerPort = CInt(sNewText)
                                Case "MQTTCLIENTID" : gMQTTClientID = sNewText
                                Case "MQTTBrokerSSL" : gMQTTBrokerSSL = CInt(sNewText)
                                Case "MQTTBrokerCACert" : gMQTTBrokerCaCert = sNewText
                                Case "MQTTBrokerClientCert" : gMQTTBrokerClientCert = sNewText
                                Case "MQTTBrokerUsername" : gMQTTBrokerUsername = sNewText
                                ' Passwords are stored encrypted, flagged by Encrypted1/Encrypted2.
                                Case "MQTTBrokerClientCertPW"
                                    gMQTTBrokerClientCertPW = sNewText
                                    sSave = CryptVBS(sNewText, "MQTT")
                                    hs.SaveINISetting("General", "Encrypted1", "1", "zalreVex.ini")
                                Case "MQTTBrokerPassword"
                                    gMQTTBrokerPassword = sNewText
                                    sSave = CryptVBS(sNewText, "MQTT")
                                    hs.SaveINISetting("General", "Encrypted2", "1", "zalreVex.ini")
                            End Select
                            hs.SaveINISetting("General", value, sSave, "zalreVex.ini")
                            ' The client is dropped for every broker setting that is accepted,
                            ' connected or not.
                            If oMQTTClient IsNot Nothing Then
                                If oMQTTClient.IsConnected Then oMQTTClient.Disconnect()
                                oMQTTClient = Nothing
                            End If
                        End If
                    Case "DaysOfHistory", "PeriodicStatusMinutes"
                        ' Non-numeric text is refused for both settings with a popup, and nothing
                        ' changes.
                        If IsNumeric(sNewText) Then
                            hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                            If value = "PeriodicStatusMinutes" Then
                                ' Val reads the leading number, while CInt below rounds to a whole
                                ' day count.
                                gPeriodicStatusMinutes = Val(sNewText)
                                SetupPeriodicTimer()
                            Else
                                gDaysOfHistory = CInt(sNewText)
                                ' A count of zero or less skips the rebuild, but both tabs are
                                ' still redrawn so their forms can hide.
                                If gDaysOfHistory > 0 Then
                                    BuildHistoryDictionaries()
                                    BuildChartList()
                                End If
                                ' The History and Chart tabs show their forms only with history kept.
                                Dim sbTab As New System.Text.StringBuilder
                                AddHistory(sbTab)
                                divToUpdate.Add("HistoryTab", sbTab.ToString)
                                sbTab.Clear()
                                AddChart(sbTab)
                                divToUpdate.Add("ChartTab", sbTab.ToString)
                            End If
                        Else
                            pageCommands.Add("popmessage", sNewText & " is not a number")
                        End If
                    Case "WildcardTemplate"
                        gWildcardTemplate = sNewText
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        SetTopicWildcards()
                    ' Templates keep their double quotes as ^1, as InitSettings restores them.
                    Case "DefaultTopicTemplate", "DefaultPayloadTemplate"
                        If value = "DefaultTopicTemplate" Then gDefaultTopicTemplate = sNewText Else gDefaultPayloadTemplate = sNewText
                        ' A template containing a"b is stored as "a^1b", so quotes inside the
                        ' value do not clash with the quotes around it.
                        hs.SaveINISetting("General", value, """" & Replace(sNewText, """", "^1") & """", "zalreVex.ini")
                    Case "ReceiveQueueDepth"
                        DepthInput(sNewText)
                        ' The INI gets the global's value after DepthInput has handled the text,
                        ' not the posted text itself.
                        hs.SaveINISetting("General", value, """" & gReceiveQueueDepth.ToString & """", "zalreVex.ini")
                    Case "ReceiveQueueInterval"
                        IntervalInput(sNewText)
                        ' As with the depth, the value saved is the global's value after
                        ' IntervalInput.
                        hs.SaveINISetting("General", value, """" & gReceiveQueueInterval.ToString & """", "zalreVex.ini")
                    Case "ObsoleteTopic"
                        ' Removes the one posted topic and then redraws the association table.
                        RemoveObsolete(sNewText)
                        AssocTableUpdate()
                    Case "PopulateMQTT"
                        ' Fills the send dictionary again, passing False, and then redraws the
                        ' association table.
                        PopulateMqttSendDictionary(False)
                        AssocTableUpdate()

                    ' Associations tab.
                    Case "RandOcheckboxes", "HandDcheckboxes", "ShowRejected", "ShowOnlyAccepted", "ShowHomeseerSourced", "ShowMQTTSourced"
                        Dim sChecked As String = CheckToInteger(sNewText)
                        Select Case value
                            ' These two are labelled "Exclude", so checked clears the include flag.
                            Case "RandOcheckboxes" : gRandOcheckboxes = (sChecked <> "1")
                            Case "HandDcheckboxes" : gHandDcheckboxes = (sChecked <> "1")
                            Case "ShowRejected" : gShowRejected = (sChecked = "1")
                            Case "ShowOnlyAccepted" : gShowOnlyAccepted = (sChecked = "1")
                            Case "ShowHomeseerSourced" : gShowHomeseerSourced = (sChecked = "1")
                            Case "ShowMQTTSourced" : gShowMQTTSourced = (sChecked = "1")
                        End Select
                        hs.SaveINISetting("General", value, """" & sChecked & """", "zalreVex.ini")
                        ' The header is rebuilt so that it shows the option just changed before
                        ' the rows are redrawn.
                        sAssociationTableHeader = AssociationTableHeader()
                        AssocTableUpdate()
                    Case "ClearDeviceFilter", "ClearTopicFilter", "ClearHistoryFilter"
                        ' arrFilter refers to the global array itself, so clearing its elements
                        ' clears the global filter.
                        Dim arrFilter() As String
                        Dim sKey As String
                        If value = "ClearDeviceFilter" Then
                            arrFilter = gDeviceFilter : sKey = DEVICEFILTER
                        ElseIf value = "ClearTopicFilter" Then
                            arrFilter = gFilter : sKey = SEGMENTFILTER
                        Else
                            arrFilter = gHistoryFilter : sKey = HISTORYFILTER
                        End If
                        For i As Integer = 0 To arrFilter.Length - 1
                            arrFilter(i) = ""
                            ' INI keys are numbered from 1, so element 0 is saved under sKey & "1"
                            ' as an empty quoted string.
                            hs.SaveINISetting("General", sKey & (i + 1).ToString, """""", "zalreVex.ini")
                        Next
                        If value = "ClearDeviceFilter" Then
                            ' RebuildFilters(0) rebuilds the device filter and RebuildFilters(1)
                            ' the topic filter, matching the arrays cleared above.
                            RebuildFilters(0)
                        ElseIf value = "ClearTopicFilter" Then
                            RebuildFilters(1)
                        Else
                            RebuildHistoryFilter()
                        End If
                    Case "RebuildDeviceFilter"
                        ' The device dictionary is built again from hs before the device filter is
                        ' rebuilt from it.
                        BuildDeviceDictionary(hs)
                        RebuildFilters(0)
                    Case "RebuildTopicFilter"
                        BuildSegmentDictionaries()
                        RebuildFilters(1)
                    Case "ShowAssociations"
                        AssocTableUpdate()
                    Case "Prev", "Next", "PageNum"
                        ' Rows changed since the table was built are shown as a page load shows
                        ' them, from the same row on.
                        If gSegmentRebuildNeeded OrElse gSendRebuildNeeded Then
                            ' iDisplayRow is saved and restored around the rebuild, so the paging
                            ' step below starts from the row the user was on.
                            Dim iKeep As Integer = iDisplayRow
                            CheckFilterRebuild()
                            BuildAssociationTable()
                            iDisplayRow = iKeep
                        End If
                        If value = "Prev" Then
                            ' From row 40, Prev gives 20 and Next gives 60. PageNum with "100"
                            ' jumps to row 100, and non-numeric text leaves the row as it was.
                            iDisplayRow -= iRowPerPage
                        ElseIf value = "Next" Then
                            iDisplayRow += iRowPerPage
                        ElseIf IsNumeric(sNewText) Then
                            iDisplayRow = CInt(sNewText)
                        End If
                        ' Both the row window and the page-number control are redrawn so they
                        ' agree.
                        divToUpdate.Add("AssocWindowDiv", AssociationRows())
                        divToUpdate.Add("PageNumDiv", DisplayRowEntry())
                    Case "ObsoleteButton"
                        For Each sTopic As String In ObsoleteList
                            RemoveObsolete(sTopic)
                        Next
                        ' The list is emptied only after the loop over it has finished.
                        ObsoleteList.Clear()
                        ' The header is rebuilt so the Obsolete column no longer counts the
                        ' removed topics.
                        sAssociationTableHeader = AssociationTableHeader()
                        AssocTableUpdate()

                    ' Edit/Add tab and edit popup: sEditTopic and iEditRef name the entry edited.
                    ' The tab is then drawn again for the chosen entry, as the popup draws it.
                    Case "ManRef", "PubRef", "ManSource"
                        ' ManSource fills the plug-in table for the posted topic. ManRef and
                        ' PubRef make EditRefEntry pick the ref, and the topic it returns becomes
                        ' sEditTopic.
                        If value = "ManSource" Then PopulatePluginTable(sNewText) Else sEditTopic = EditRefEntry(sNewText)
                        If Not bEditPopup Then
                            Dim oEdit As MqttReport = Nothing
                            ' A send entry is preferred to a receive entry. If neither exists,
                            ' AddEditEntry is given Nothing.
                            If MQTTSendDictionary.ContainsKey(iEditRef) Then
                                oEdit = MQTTSendDictionary(iEditRef)
                            ElseIf MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                                oEdit = MQTTReceiveDictionary(sEditTopic)
                            End If
                            Dim sbEdit As New System.Text.StringBuilder
                            AddEditEntry(sbEdit, oEdit)
                            divToUpdate.Add(EDITPAGE, sbEdit.ToString)
                        End If
                    Case "ManDelete"
                        If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                            Dim oRec As MqttReport = MQTTReceiveDictionary(sEditTopic)
                            ' A plug-in topic goes with its device; a non-plug-in device only loses
                            ' its subscribe topic, as in UpdateCommandTopic.
                            If oRec.PluginDevice <> RecordType.NonPlugin Then
                                RemoveObsolete(sEditTopic)
                            Else
                                UpdateExpress(sEditTopic, "", oRec)
                                MQTTReceiveDictionary.Remove(sEditTopic)
                                DeleteSourceRecord(sEditTopic)
                                oRec.Source = ""
                                If oRec.Ref <> -1 Then SaveSend(oRec)
                            End If
                            ' Both tables are marked so that the next Prev/Next/PageNum builds
                            ' them again without the deleted entry.
                            gSegmentRebuildNeeded = True
                            gSendRebuildNeeded = True
                            sEditTopic = ""
                            iEditRef = -1
                            ' The three edit tables are emptied because the entry they showed has
                            ' gone.
                            ClearManTable()
                            ClearPubTable()
                            ClearSubTable()
                        End If
                    Case "ChangeSourceRef"
                        ' Numeric text such as "123" links the edited topic to that ref. Any other
                        ' text becomes the edited ref's new subscribe topic.
                        If IsNumeric(sNewText) Then
                            If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then UpdateSubRef(MQTTReceiveDictionary(sEditTopic), sNewText)
                        Else
                            UpdateCommandTopic(iEditRef, sNewText)
                            ' sEditTopic follows the new subscribe topic, so later Sub* posts
                            ' change that topic.
                            sEditTopic = sNewText
                        End If
                    Case "PubValueChange"
                        UpdateDeviceValueChange(iEditRef, sNewText)
                    Case "PubLogChange"
                        UpdateLogChange(iEditRef, sNewText)
                    Case "PubStringChange"
                        UpdateDeviceStringChange(iEditRef, sNewText)
                    Case "PubTopic"
                        UpdateStatusTopic(iEditRef, sNewText)
                    Case "PubTemplate"
                        UpdatePayloadTopic(iEditRef, sNewText)
                    Case "PubSub"
                        UpdateCommandTopic(iEditRef, sNewText)
                        sEditTopic = sNewText
                    Case "PubQOS", "PubRetain"
                        If MQTTSendDictionary.ContainsKey(iEditRef) Then
                            Dim oPub As MqttReport = MQTTSendDictionary(iEditRef)
                            ' QOS is stored as a byte, and Retain is True only for "1". Either
                            ' change is saved straight away.
                            If value = "PubQOS" Then oPub.QOS = CByte(sNewText) Else oPub.Retain = (sNewText = "1")
                            SaveSend(oPub)
                        End If
                    Case "SubPattern"
                        UpdatePattern(sEditTopic, sNewText)
                    Case "SubReplace"
                        UpdateReplace(sEditTopic, sNewText)
                    Case "SubExtract"
                        UpdateMatch(sEditTopic, sNewText)
                    Case "Expression", "FilterSensitivity", "RateSensitivity", "RateInt", "AccumReset", "RateDevice", "AccumDevice"
                        If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                            Dim oRec As MqttReport = MQTTReceiveDictionary(sEditTopic)
                            Dim oTransform As Transform = oRec.Transform
                            Select Case value
                                Case "Expression" : oTransform.Expression = sNewText
                                ' Only the two sensitivities are checked for numbers. Bad text for
                                ' RateInt or AccumReset makes CInt throw, which the outer Catch
                                ' logs.
                                Case "FilterSensitivity" : If IsNumeric(sNewText) Then oTransform.FilterSensitivity = CDbl(sNewText)
                                Case "RateSensitivity" : If IsNumeric(sNewText) Then oTransform.RateSensitivity = CDbl(sNewText)
                                Case "RateInt" : oTransform.RateInterval = CInt(sNewText)
                                Case "AccumReset" : oTransform.AccumReset = CInt(sNewText)
                                Case "RateDevice"
                                    ' "checked" creates a supporting device only when none exists,
                                    ' shown by -1. Any other text deletes the device and sets the
                                    ' ref back to -1.
                                    If sNewText = "checked" Then
                                        If oTransform.RateDevice = -1 Then oTransform.RateDevice = SupportingDevice(oRec, "Rate")
                                    Else
                                        DeleteSupportingDevice(oTransform.RateDevice)
                                        oTransform.RateDevice = -1
                                    End If
                                Case "AccumDevice"
                                    If sNewText = "checked" Then
                                        If oTransform.AccumDevice = -1 Then oTransform.AccumDevice = SupportingDevice(oRec, "Accum")
                                    Else
                                        DeleteSupportingDevice(oTransform.AccumDevice)
                                        oTransform.AccumDevice = -1
                                    End If
                            End Select
                            ' As in ReadTransform, a resetting accumulator is listed for midnight.
                            If oTransform.AccumReset <> 0 AndAlso Not AccumResetList.Contains(sEditTopic) Then AccumResetList.Add(sEditTopic)
                            ' The changed transform is written back to the record before it is
                            ' saved under the topic.
                            oRec.Transform = oTransform
                            SaveTransform(sEditTopic, oTransform)
                            ' Both entries are redrawn so the page shows the refs of any
                            ' supporting devices created or deleted above.
                            divToUpdate.Add("SubRateEntry", SubRateEntry(oTransform.RateDevice.ToString, oTransform.RateSensitivity.ToString, CInt(oTransform.RateInterval).ToString))
                            divToUpdate.Add("SubAccumEntry", SubAccumEntry(oTransform.AccumDevice.ToString, oTransform.AccumReset.ToString))
                        End If
                    Case "SubTopic"
                        UpdatePluginTopic(sEditTopic, sNewText)
                    Case "SubType"
                        UpdateCommandType(sNewText)
                        ' The value/status entry is redrawn because the command type decides what
                        ' it offers.
                        divToUpdate.Add("SubVGPEntry", SubVGPEntry())
                    Case "SubVGP"
                        UpdateVGP(sNewText)
                        divToUpdate.Add("SubVGPEntry", SubVGPEntry())
                    Case "ClearVSP"
                        If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                            Dim oRec As MqttReport = MQTTReceiveDictionary(sEditTopic)
                            ' All value/status pairs are removed from the edited topic.
                            oRec.ClearVGP()
                            ' As UpdateVGP ends: a device is updated, a topic with none saved.
                            If oRec.Ref <> -1 Then UpdateDeviceProperties(oRec.Ref, False) Else SaveReceive(oRec)
                            divToUpdate.Add("SubVGPEntry", SubVGPEntry())
                        End If
                    Case "NO_STATUS_DISPLAY", "NO_GRAPHICS_DISPLAY", "AUTO_VOICE_COMMAND", "SET_DOES_NOT_CHANGE_LAST_CHANGE", "SHOW_VALUES", "STATUS_ONLY"
                        ' The suffix is the name of a dvMISC member, and Enum.Parse turns text
                        ' such as "SHOW_VALUES" into that flag.
                        SetMisc(CType([Enum].Parse(GetType(Enums.dvMISC), value), Enums.dvMISC), sNewText)
                    Case "SubParent"
                        UpdateSubParent(sEditTopic, sNewText)
                    Case "NewParentDevice"
                        ' A negative parent ref makes UpdateSubParent create a new parent device.
                        UpdateSubParent(sEditTopic, "-1")
                    Case "SubPayload"
                        UpdateSubPayload(sEditTopic, sNewText)
                    Case "SubQOS"
                        UpdateCommandQOS(sEditTopic, sNewText)
                    Case "SubRetain"
                        UpdateCommandRetain(sEditTopic, sNewText)
                    Case "SubRef"
                        If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then UpdateSubRef(MQTTReceiveDictionary(sEditTopic), sNewText)

                    ' Pub List tab.
                    Case "PublistSelected", "PublistNew"
                        ' Both cases choose the list to show. Only PublistNew redraws the
                        ' selector, so the new name appears in it.
                        gPublistSelect = sNewText
                        PubListTableUpdate()
                        If value = "PublistNew" Then divToUpdate.Add("PublistSelectDiv", PubListSelect(gPublistSelect))
                    Case "ExecutePublist"
                        PublishPublist()

                    ' Statistics tab: the receive counters and timings start again; the next poll
                    ' shows them.
                    Case "ResetStatistics"
                        ' Only the receive counters, totals and averages start again. The publish
                        ' counts and the day's counts keep their values.
                        gReceiveMessageCount = 0
                        gReceiveAcceptedCount = 0
                        gMaxReceiveQueueSize = 0
                        gTotalMessagesReceived = 0
                        gTotalReceived = 0
                        gTotalElapsed = 0
                        gAverageReceiveMilliseconds = 0
                        gAverageReceiveInterval = 0

                    ' History tab (and the Chart tab's dates).
                    Case "HistoryDates", "ChartDates"
                        ' DateValidate returns "" for text it refuses. In that case neither the
                        ' global nor the INI changes, and no popup is shown.
                        Dim sDates As String = DateValidate(sNewText)
                        If sDates <> "" Then
                            If value = "HistoryDates" Then gHistoryDates = sDates Else gChartDates = sDates
                            hs.SaveINISetting("General", value, """" & sDates & """", "zalreVex.ini")
                        End If
                    Case "RebuildHistoryFilter"
                        BuildHistoryDictionaries()
                        RebuildHistoryFilter()
                    Case "ShowHistory"
                        HistoryTableUpdate()
                    Case "HistPrev", "HistNext", "HistPageNum"
                        If value = "HistPrev" Then
                            ' History paging uses the same arithmetic as association paging but
                            ' makes no rebuild check first.
                            iHistDisplayRow -= iRowPerPage
                        ElseIf value = "HistNext" Then
                            iHistDisplayRow += iRowPerPage
                        ElseIf IsNumeric(sNewText) Then
                            iHistDisplayRow = CInt(sNewText)
                        End If
                        divToUpdate.Add("HistWindowDiv", HistoryRows())
                        divToUpdate.Add("HistPageNumDiv", HistDisplayRowEntry())

                    ' Chart tab.
                    Case "ChartSelected"
                        gChartSelect = sNewText
                        LoadSelectedChart()
                    Case "ChartStartTime", "ChartEndTime"
                        ' GoodTimes is applied twice, once for the global and once for the INI, so
                        ' both get the same normalised text.
                        If value = "ChartStartTime" Then gChartStartTime = GoodTimes(sNewText) Else gChartEndTime = GoodTimes(sNewText)
                        hs.SaveINISetting("General", value, """" & GoodTimes(sNewText) & """", "zalreVex.ini")
                    Case "Duration"
                        ' The duration is stored as posted, with no check.
                        gChartDuration = sNewText
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                    Case "IncludeNonAccepted"
                        ' Ticking or unticking changes which topics the chart list offers, so the
                        ' list and its controls are rebuilt.
                        gIncludeNonAccepted = (CheckToInteger(sNewText) = "1")
                        hs.SaveINISetting("General", value, """" & CheckToInteger(sNewText) & """", "zalreVex.ini")
                        BuildChartList()
                        UpdateChartListUI()
                    ' The B list offers devices, the other one topics; both set the axis topic.
                    Case "ChartTopic1", "ChartTopic1B", "ChartTopic2", "ChartTopic2B"
                        ' A post from either list of an axis sets that axis's topic. For example,
                        ' ChartTopic2B sets gChartTopic2.
                        If value.StartsWith("ChartTopic1") Then gChartTopic1 = sNewText Else gChartTopic2 = sNewText
                        ' The first 11 characters drop the B, so "ChartTopic2B" and "ChartTopic2"
                        ' share the INI key "ChartTopic2".
                        hs.SaveINISetting("General", value.Substring(0, 11), """" & sNewText & """", "zalreVex.ini")
                        UpdateChartListUI()
                    Case "ChartMin1", "ChartMax1", "ChartMin2", "ChartMax2"
                        ' Empty text is accepted and clears the limit. Other non-numeric text is
                        ' refused with a popup, and the old value stays.
                        If sNewText <> "" AndAlso Not IsNumeric(sNewText) Then
                            pageCommands.Add("popmessage", value & INVALIDAXIS)
                        Else
                            Select Case value
                                Case "ChartMin1" : sChartMin1 = sNewText
                                Case "ChartMax1" : sChartMax1 = sNewText
                                Case "ChartMin2" : sChartMin2 = sNewText
                                Case "ChartMax2" : sChartMax2 = sNewText
                            End Select
                        End If
                    Case "ChartSaveName"
                        ' Only the name is set here. ChartSave writes the chart under this name.
                        gChartSelect = sNewText
                    ' Saved as LoadSelectedChart reads it: the dates written with "/", joined by "-".
                    Case "ChartSave"
                        If gChartSelect <> "" Then
                            ' Dashes are turned into slashes before commas are turned into dashes.
                            ' In the other order, the joining dash would also become a slash.
                            hs.SaveINISetting("CHART", gChartSelect, "{ChartDates:" & Replace(Replace(gChartDates, "-", "/"), ",", "-") & ",ChartStartTime:" & gChartStartTime &
                                ",ChartEndTime:" & gChartEndTime & ",Duration:" & gChartDuration & ",ChartTopic1:" & gChartTopic1 & ",ChartTopic2:" & gChartTopic2 &
                                ",ChartMin1:" & sChartMin1 & ",ChartMax1:" & sChartMax1 & ",ChartMin2:" & sChartMin2 & ",ChartMax2:" & sChartMax2 & "}", "zalreVex.ini")
                            ' The selector is redrawn so that a chart saved under a new name
                            ' appears in it.
                            divToUpdate.Add("ChartSelectDiv", ChartSelect("ChartSelected", gChartSelect))
                        End If
                    Case "ShowChart"
                        ' The posted dates and times give a start and an end, which GetChartDates
                        ' then adjusts for the duration. Element 0 is the start and element 1 the
                        ' end.
                        Dim dRange() As Date = MakeDateRange(gChartDates, gChartStartTime, gChartEndTime)
                        dRange = GetChartDates(CStr(dRange(0)), CStr(dRange(1)), gChartDuration)
                        ' The first axis takes its topic and limits. Its X range and title come
                        ' from the date range and the selected chart name.
                        Dim Y1Info As New ChartInfo With {.Name = gChartTopic1, .Axis = 0, .YMin = sChartMin1, .YMax = sChartMax1,
                            .XMin = dRange(0).ToString("yyyy-MM-dd HH:mm:ss"), .XMax = dRange(1).ToString("yyyy-MM-dd HH:mm:ss"), .Title = gChartSelect}
                        ' Y2Info takes the same X range and title and then gets the second axis's
                        ' topic and limits.
                        Dim Y2Info As ChartInfo = Y1Info
                        Y2Info.Name = gChartTopic2
                        Y2Info.Axis = 1
                        Y2Info.YMin = sChartMin2
                        Y2Info.YMax = sChartMax2
                        ' The chart is drawn as HTML for the chart window div.
                        divToUpdate.Add("ChartWindowDiv", ChartUpdate(Y1Info, Y2Info, ReturnTypes.HTML))

                    ' Numbered controls, whose suffix is also their INI key, and the sort buttons.
                    Case Else
                        If value.StartsWith(SEGMENTFILTER) Then
                            ' The number after the prefix is 1-based. SEGMENTFILTER & "3", for
                            ' example, sets element 2.
                            gFilter(CInt(value.Substring(SEGMENTFILTER.Length)) - 1) = sNewText
                            hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        ElseIf value.StartsWith(DEVICEFILTER) Then
                            gDeviceFilter(CInt(value.Substring(DEVICEFILTER.Length)) - 1) = sNewText
                            hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        ElseIf value.StartsWith(HISTORYFILTER) Then
                            gHistoryFilter(CInt(value.Substring(HISTORYFILTER.Length)) - 1) = sNewText
                            hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        ElseIf value.StartsWith(PUBLISTSUBSTITUTION) Then
                            ' Shown from the INI at page build, published from the list file.
                            Dim i As Integer = CInt(value.Substring(PUBLISTSUBSTITUTION.Length)) - 1
                            gPublistSubstitution(i) = sNewText
                            arrPublistSubstitution(i) = sNewText
                            hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                            ' The list file is written only once a list has been loaded.
                            If arrPubList IsNot Nothing Then SavePublist()
                        ElseIf value.StartsWith("HistorySort") Then
                            ' The same column again reverses the order; another column starts
                            ' ascending.
                            Dim sKey As String = value.Substring("HistorySort".Length)
                            If sKey = sHistSort Then sHistDirection = If(sHistDirection = "", "DESC", "") Else sHistDirection = ""
                            ' The previous column is saved next to the new one, in the globals and
                            ' in the INI.
                            pHistSort = sHistSort
                            sHistSort = sKey
                            gMQTTHistSortKey = sHistSort
                            gMQTTHistSortDirection = sHistDirection
                            gPriorHistSortKey = pHistSort
                            hs.SaveINISetting("General", MQTTHISTSORTKEY, """" & sHistSort & """", "zalreVex.ini")
                            hs.SaveINISetting("General", MQTTHISTSORTDIRECTION, """" & sHistDirection & """", "zalreVex.ini")
                            hs.SaveINISetting("General", PRIORHISTSORTKEY, """" & pHistSort & """", "zalreVex.ini")
                            ' The header is rebuilt so it shows the new column and direction
                            ' before the rows are redrawn.
                            sHistoryTableHeader = HistoryTableHeader()
                            HistoryTableUpdate()
                        ElseIf value.StartsWith("Sort") Then
                            Dim sKey As String = value.Substring("Sort".Length)
                            ' The association sort follows the same toggle as the history sort.
                            ' Pressing Sort on the current column flips between "" and "DESC".
                            If sKey = sSort Then sDirection = If(sDirection = "", "DESC", "") Else sDirection = ""
                            pSort = sSort
                            sSort = sKey
                            gMQTTSortKey = sSort
                            gMQTTSortDirection = sDirection
                            gPriorSortKey = pSort
                            hs.SaveINISetting("General", MQTTSORTKEY, """" & sSort & """", "zalreVex.ini")
                            hs.SaveINISetting("General", MQTTSORTDIRECTION, """" & sDirection & """", "zalreVex.ini")
                            hs.SaveINISetting("General", PRIORSORTKEY, """" & pSort & """", "zalreVex.ini")
                            ' The header is rebuilt before AssocTableUpdate so both show the new
                            ' order.
                            sAssociationTableHeader = AssociationTableHeader()
                            AssocTableUpdate()
                        End If
                End Select

                ' Row controls: one letter and the row number. The row's record is
                ' Source~Ref~send~marker in arrIndex; a send row's record is the send entry.
                sLetter = value.Substring(0, 1)
                sRowNum = value.Substring(1)
                If IsNumeric(sRowNum) Then
                    ' "Q" rows belong to the Pub List rather than the association table, so they
                    ' are indexed into arrPubList and not arrIndex.
                    If sLetter = "Q" Then
                        ' Pub List row "topic=payload": the list is saved and redrawn, which adds
                        ' a new empty row.
                        arrPubList(CInt(sRowNum)) = sNewText
                        SavePublist()
                        PubListTableUpdate()
                    ElseIf "ALNSCTDRHYM".Contains(sLetter) Then
                        Dim arrRow() As String = Split(arrIndex(CInt(sRowNum)), "~")
                        ' A row marked as a send row whose ref is no longer in the send dictionary
                        ' is treated as a receive row, found by its topic.
                        Dim bSend As Boolean = (arrRow(2) = MQTTSEND AndAlso MQTTSendDictionary.ContainsKey(CInt(arrRow(1))))
                        Dim oRec As MqttReport
                        If bSend Then oRec = MQTTSendDictionary(CInt(arrRow(1))) Else oRec = MQTTReceiveDictionary(arrRow(0))
                        ' Checkboxes post "checked" when ticked. Any other text counts as
                        ' unticked.
                        Dim bChecked As Boolean = (sNewText = "checked")
                        Select Case sLetter
                            Case "A"
                                If bChecked Then
                                    ' Ticking A on a send row makes EditRefEntry pick its ref. On
                                    ' a receive row it fills the plug-in table for the row's
                                    ' topic.
                                    If bSend Then sEditTopic = EditRefEntry(arrRow(1)) Else PopulatePluginTable(arrRow(0))
                                ElseIf bSend Then
                                    ' The device also loses its subscribe topic, as with ManDelete,
                                    ' so a later A starts from EditRefEntry's defaults.
                                    If oRec.Source <> "" AndAlso MQTTReceiveDictionary.ContainsKey(oRec.Source) Then
                                        UpdateExpress(oRec.Source, "", oRec)
                                        MQTTReceiveDictionary.Remove(oRec.Source)
                                        oRec.Source = ""
                                    End If
                                    ' The send entry is no longer accepted. It is saved, and its
                                    ' topic cell is redrawn.
                                    oRec.Accept = False
                                    SaveSend(oRec)
                                    divToUpdate.Add("K" & sRowNum, HSTopicEntry(oRec, sRowNum))
                                ElseIf MQTTSendDictionary.ContainsKey(oRec.Ref) Then
                                    UpdateSubRef(oRec, "")
                                Else
                                    ' Unlinked as UpdateSubRef unlinks; the topic's own device
                                    ' goes, as when UpdateSubRef links the topic elsewhere.
                                    DeleteDeviceAndParentLink(oRec.Ref)
                                    UpdateRefDictionary(oRec.Ref)
                                    oRec.Ref = -1
                                    oRec.Accept = False
                                    SaveReceive(oRec)
                                    divToUpdate.Add("K" & sRowNum, TopicEntry(oRec, sRowNum))
                                    divToUpdate.Add("I" & sRowNum, RefEntry(oRec, sRowNum))
                                End If
                            Case "L"
                                Dim sDuplicate As String = ""
                                ' The duplicate check runs only when Express is being turned on.
                                If bChecked Then sDuplicate = CheckExpressDuplicate(oRec.Source, oRec)
                                If sDuplicate <> "" Then
                                    pageCommands.Add("popmessage", sDuplicate & " is already in Express mode for this topic")
                                    ' The Express box is redrawn unticked, and the record is left
                                    ' unchanged.
                                    divToUpdate.Add("J" & sRowNum, ExpressEntry(False, sRowNum))
                                Else
                                    oRec.Express = bChecked
                                    If bChecked Then UpdateExpress("", oRec.Source, oRec) Else UpdateExpress(oRec.Source, "", oRec)
                                End If
                            Case "N"
                                ' The accept box and the ref cell are redrawn only when
                                ' UpdateRefNumber reports success.
                                If UpdateRefNumber(arrRow(0), sNewText) Then
                                    divToUpdate.Add("B" & sRowNum, AcceptEntry(True, sRowNum, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."))
                                    divToUpdate.Add("I" & sRowNum, RefEntry(MQTTReceiveDictionary(arrRow(0)), sRowNum))
                                End If
                            Case "S"
                                UpdatePluginTopic(arrRow(0), sNewText)
                            Case "C"
                                UpdateCommandTopic(CInt(arrRow(1)), sNewText)
                            Case "T"
                                UpdateStatusTopic(CInt(arrRow(1)), sNewText)
                            Case "D"
                                UpdatePayloadTopic(CInt(arrRow(1)), sNewText)
                            Case "R"
                                ' R, H and Y only set the flag here. The save below writes it.
                                oRec.Reject = bChecked
                            Case "H"
                                oRec.History = bChecked
                            Case "Y"
                                oRec.Chart = bChecked
                            Case "M"
                                ' Marked rows are removed by the Obsolete column's button.
                                If bChecked AndAlso Not ObsoleteList.Contains(arrRow(0)) Then ObsoleteList.Add(arrRow(0))
                                If Not bChecked Then ObsoleteList.Remove(arrRow(0))
                                divToUpdate.Add("V", ObsoleteHeader())
                        End Select
                        ' L, R, H and Y set flags on oRec directly, so the record is saved here,
                        ' to the dictionary the row came from.
                        If "LRHY".Contains(sLetter) Then
                            If bSend Then SaveSend(oRec) Else SaveReceive(oRec)
                        End If
                        ' A changed row is shown as changed after Prev/Next/PageNum.
                        If sLetter <> "M" Then gSendRebuildNeeded = True
                    End If
                End If

                parts = Nothing

                ' The base class is called last and inside the lock, so its answer includes every
                ' div update and command added above.
                result = MyBase.postBackProc(page, data, user, userRights)
            End SyncLock

        Catch ex As Exception
            ' Any exception is logged with the raw post data and the answer is empty.
            hsWritelogEx("zalreVex", "PostBack " & data, ex.Message)
            result = ""
        End Try

        Return result
    End Function

End Class
