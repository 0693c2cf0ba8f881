' Holds the program-wide vocabulary and state of MqttAppModule: string constants (names, keys,
' ids, database and file names, and fragments of HTML markup), plus public module variables for
' broker settings, display options, counters, collections, threads and wait handles. Being a
' Partial Module, all its members are reachable without qualification from the module's other
' parts, and the public ones from anywhere in the program. Nothing here runs or sets itself up.
' Each variable starts at its .NET default (Nothing, False, 0 or DateTime.MinValue) until other
' code assigns it, so the collections, queues, threads and the client must be created before use.
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service
Imports System.Collections.Generic
Imports System.Threading
Imports System.Text
Imports System.Linq
Imports System.Web
Imports Scheduler
Imports Mono.Data.Sqlite
Imports uPLibrary.Networking.M2Mqtt
Imports System.Net.Mail
Imports System.Windows.Forms

Partial Module MqttAppModule
    ''' <summary>
    ''' Both are interface references that stay Nothing until assigned, so any member call through
    ''' either one before then raises a NullReferenceException.
    ''' </summary>
    Public callback As IAppCallbackAPI
    Public hs As HomeSeerAPI.IHSApplication
    ''' <summary>
    ''' VB escapes a quote inside a literal by doubling it, so """" is a one-character string
    ''' holding a single double quote, handy for wrapping a value in quotes by concatenation.
    ''' </summary>
    Public Const q As String = """"

    ''' <summary>
    ''' Const values are copied into each place that uses them at compile time, so changing a text
    ''' here takes effect only after recompiling everything that refers to it.
    ''' </summary>
    Public Const PLUGIN_NAME As String = "zalreVex"
    Public Const MQTT_PAGE As String = "MQTT Setup"
    Public Const BLE_PAGE As String = "BLE"
    Public Const MQTT_DOC_PAGE As String = "MQTT Doc"
    Public Const MQTT_COMMAND As String = "MQTT_Command"
    Public Const PLUGIN_DEBUG As String = "zalreVex Debug"

    ''' <summary>
    ''' Declared without As, these constants take the type of their literal, String; the file names
    ''' carry no directory part.
    ''' </summary>
    Public Const MQTT_INI_FILE As String = "zalreVex.ini"
    Public Const MQTT_DATABASE = "zalreVex.db"
    Public Const MQTT_HISTORY_DATABASE = "zalreVexhistory.db"
    Public Const MQTT_MESSAGE_TABLE = "MQTT_MESSAGE"
    Public Const MQTT_REF_TABLE = "tblRef"
    Public Const MQTT_HISTORY_TABLE = "MQTT_HISTORY"
    Public Const MQTT_VGP_TABLE = "MQTT_VGP"

    Public Const MqttTypeEvent = "MQTT Message"
    Public Const MqttTriggerEvent = "MQTT Event Trigger"
    Public Const MQTT_RECEIVE_TYPE = "MQTT_Receive"

    ''' <summary>
    ''' Both row styles hold the same class text, so even and odd rows built from them look alike;
    ''' the colour pairs further down use distinct texts for odd and even.
    ''' </summary>
    Public Const TABLEROWEVEN = "tablecell"
    Public Const TABLEROWODD = "tablecell"
    Public Const TABLEHEADER = "tableheader"
    Public Const TABLEHEADERCENTER = "tableheadercenter"
    Public Const LEFTALIGN = "Left"
    Public Const CENTER = "Center"

    ''' <summary>
    ''' These digit constants are Strings, not numbers, so they compare as text: ZERO equals the
    ''' text "0" but not "00" or " 0".
    ''' </summary>
    Public Const ZERO = "0"
    Public Const ONE = "1"
    Public Const TWO = "2"
    Public Const THREE = "3"
    Public Const FOUR = "4"
    Public Const FIVE = "5"
    Public Const SIX = "6"
    Public Const SPACE As String = " "
    Public Const TEXT = "text"
    ''' <summary>
    ''' NEWROW closes the open row and starts another in the same table, while ROWSTART and ROWEND
    ''' below supply the two halves separately.
    ''' </summary>
    Public Const NEWROW = "</tr><tr>"

    Public Const ROWSTART = "<tr>"
    Public Const ROWEND = "</tr>"

    ''' <summary>
    ''' From here on most texts repeat the constant's own name, often with other capitals. Any
    ''' comparison or lookup sees only the text, never the name, and the two can differ, as
    ''' WILDCARDWHEN and DEVICEFILTER show.
    ''' </summary>
    Public Const LASTDATE = "LastDate"
    Public Const KEY = "Key"
    Public Const QOS = "QOS"
    Public Const EDIT = "Edit"
    Public Const CHART = "Chart"
    Public Const BEACON = "Beacon"
    Public Const RETAINFLAG = "RetainFlag"
    Public Const SUBSCRIBE = "Subscribe"
    Public Const PATTERN = "Pattern"
    Public Const REPLACEX = "Replace"
    Public Const MATCH = "Match"
    Public Const CHANGESOURCEREF = "ChangeSourceRef"
    Public Const REJECT = "Reject"
    Public Const ACCEPT = "Accept"
    Public Const SOURCE = "Source"

    ''' <summary>
    ''' The trailing space in SELECTFROM and the spaces around WHERE let plain concatenation form a
    ''' query: SELECTFROM &amp; MQTT_MESSAGE_TABLE &amp; WHERE &amp; condition yields "Select * FROM
    ''' MQTT_MESSAGE WHERE " followed by the condition.
    ''' </summary>
    Public Const SELECTFROM = "Select * FROM "
    Public Const WHERE = " WHERE "

    Public Const PUBLISH = "Publish"

    Public Const DEBUGLOG = "DebugLog"
    Public Const SHOWHOMESEERSOURCED = "ShowHomeseerSourced"
    Public Const DAYSOFHISTORY = "DaysOfHistory"
    Public Const HISTORYDATES = "HistoryDates"
    Public Const CHARTDATES = "ChartDates"
    Public Const CHARTTOPIC1 = "ChartTopic1"
    Public Const CHARTTOPIC2 = "ChartTopic2"
    Public Const CHARTTOPIC1B = "ChartTopic1B"
    Public Const CHARTTOPIC2B = "ChartTopic2B"
    Public Const INCLUDEOUTBOUND = "IncludeOutbound"
    Public Const INCLUDEINBOUND = "IncludeInbound"
    Public Const SHOWMQTTSOURCED = "ShowMQTTSourced"
    Public Const SHOWREJECTED = "ShowRejected"
    Public Const SHOWONLYACCEPTED = "ShowOnlyAccepted"

    Public Const MQTTSORTKEY = "MQTTSortKey"
    Public Const MQTTSORTDIRECTION = "MQTTSortDirection"
    Public Const PRIORSORTKEY = "PriorSortKey"
    ''' <summary>
    ''' Texts for broker options; the similarly named variables further down are typed on their own
    ''' terms, with port and SSL held as Integer, not String.
    ''' </summary>
    Public Const MQTTBROKER = "MQTTBroker"
    Public Const MQTTBROKERSSL = "MQTTBrokerSSL"
    Public Const MQTTBROKERCACERT = "MQTTBrokerCACert"
    Public Const MQTTBROKERCLIENTCERT = "MQTTBrokerClientCert"
    Public Const MQTTBROKERCLIENTCERTPW = "MQTTBrokerClientCertPW"
    Public Const MQTTBROKERUSERNAME = "MQTTBrokerUsername"
    Public Const MQTTBROKERPORT = "MQTTBrokerPort"
    Public Const MQTTCLIENTID = "MQTTCLIENTID"
    Public Const PASSWORD = "password"
    Public Const MQTTBROKERPASSWORD = "MQTTBrokerPassword"
    Public Const DISCONNECT = "Disconnect"
    Public Const NODISCOVERY = "NoDiscovery"
    Public Const DISABLENEWDEVICES = "DisableNewDevices"
    Public Const WILDCARDTEMPLATE = "WildcardTemplate"
    Public Const RETAINPUBLISHHISTORY = "RetainPublishHistory"
    Public Const RETAINACCEPTEDSUBSCRIBEHISTORY = "RetainAcceptedSubscribeHistory"
    Public Const RETAINSUBSCRIBEHISTORY = "RetainSubscribeHistory"
    Public Const BACKUPDATABASE = "BackupDatabase"
    Public Const NOENUMERATION = "NoEnumeration"
    Public Const DEFAULTRETAIN = "DefaultRetain"
    ''' <summary>
    ''' The text here is spelled "WilidcardWhen", and that exact spelling, not the constant name, is
    ''' what any match against it uses, so editing the text changes what it matches.
    ''' </summary>
    Public Const WILDCARDWHEN = "WilidcardWhen"
    Public Const DEVICEHISTORYALL = "DeviceHistoryAll"
    Public Const DEFAULTPAYLOADTEMPLATE = "DefaultPayloadTemplate"
    Public Const DEFAULTTOPICTEMPLATE = "DefaultTopicTemplate"
    Public Const DEFAULTQOS = "DefaultQOS"
    Public Const CREATESTATUSDEVICES = "CreateStatusDevices"
    Public Const OBSOLETETOPIC = "ObsoleteTopic"
    Public Const REFLIST = "RefList"

    ''' <summary>
    ''' Single quote, the same delimiter the HTML fragments in this module place around attribute
    ''' values, as in width='700'.
    ''' </summary>
    Public Const SINGLEQUOTE As String = "'"

    Public Const SHOWHISTORY = "ShowHistory"
    Public Const SHOWCHART = "ShowChart"
    Public Const SHOWBEACON = "ShowBeacon"

    Public Const UPDATECOUNTS = "updatecounts"
    Public Const EDITCOUNTS = "editcounts"
    Public Const PUBLISHCOUNT = "PublishCount"
    Public Const RECEIVECOUNT = "ReceiveCount"
    Public Const RECEIVEACCEPTEDCOUNT = "ReceiveAcceptCount"
    Public Const PUBLISHCOUNTTODAY = "PublishCountToday"
    Public Const RECEIVECOUNTTODAY = "ReceiveCountToday"
    Public Const RECEIVEACCEPTEDCOUNTTODAY = "ReceiveAcceptCountToday"
    Public Const VERSION = "Version"
    Public Const LASTPUBLISHTOPIC = "LastPublishTopic"
    Public Const LASTPUBLISHPAYLOAD = "LastPublishPayload"
    Public Const LASTRECEIVEDTOPIC = "LastReceivedTopic"
    Public Const LASTRECEIVEDPAYLOAD = "LastReceivedPayload"
    Public Const LASTRECEIVEACCEPTEDTOPIC = "LastReceiveAcceptedTopic"
    Public Const LASTRECEIVEACCEPTEDPAYLOAD = "LastReceiveAcceptedPayload"

    Public Const NEWPARENTDEVICE = "NewParentDevice"
    Public Const HISTORY = "History"
    Public Const HISTORYTABLE = "HistoryTable"

    Public Const PRIORHISTSORTKEY = "PriorHistSortKey"
    Public Const MQTTHISTSORTKEY = "MQTTHistSortKey"
    Public Const MQTTHISTSORTDIRECTION = "MQTTHistSortDirection"

    Public Const QUEUEDEPTHDIV = "QueueDepthDiv"
    Public Const MAXQUEUEDEPTHDIV = "MaxQueueDepthDiv"

    Public Const EDITPAGE = "EditPage"

    Public Const DELETEMANBUTTONDIV = "DeleteManButtonDiv"


    Public Const MQTTQUERY = "MQTTQuery"
    Public Const POPULATEMQTT = "PopulateMQTT"
    Public Const MQTT = "MQTT"


    ''' <summary>
    ''' Most of these fragments open or close tags without their partners, so markup built from them
    ''' is well formed only when each opening piece is later followed, in order, by its closing
    ''' piece.
    ''' </summary>
    Public Const BREAK = "<br>"
    Public Const TD = "<td>"
    Public Const TDEND = "</td>"
    ''' <summary>
    ''' NEWTABLEROW ends the current cell and row, then opens a new row with its first cell, so text
    ''' appended after it lands in the first column of the next row.
    ''' </summary>
    Public Const NEWTABLEROW = "</td></tr><tr><td>"
    Public Const TABLECLOSE = "</table>"
    ''' <summary>
    ''' TABLEEND closes the open row and then the table, whereas TABLECLOSE alone expects the row to
    ''' be closed already.
    ''' </summary>
    Public Const TABLEEND = "</tr></table>"
    ''' <summary>
    ''' BOLDDIVEND ends a div and then opens bold text, leaving the b tag open for a later close.
    ''' </summary>
    Public Const BOLDDIVEND = "</div><b>"
    ''' <summary>
    ''' INNERTABLE opens a cell holding a nested full-width table and starts its first row, so row,
    ''' table and cell must then be closed in that order to get back to the outer table.
    ''' </summary>
    Public Const INNERTABLE = "<td><Table align='center' frame='void' width='100%'><tr>"

    ''' <summary>
    ''' Each of these starts a paragraph, a table and its first row, leaving all three open; they
    ''' differ only in width and alignment, and TABLESTART sets no width at all.
    ''' </summary>
    Public Const TABLE700 = "<p><table  width='700'  align='center' frame='void'><tr>"
    Public Const TABLE1000 = "<p><table  width='1000'  align='left' frame='void'><tr>"

    Public Const TABLESTART = "<p><table  align='center' frame='void'><tr>"
    Public Const PLUGINACCEPT = "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."
    Public Const NONPLUGINACCEPT = "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection boxes will appear after 'A' checked."
    ''' <summary>
    ''' Unlike its neighbours this is a complete table with its own closing tags; its button calls
    ''' RefreshPage() in the browser, so a page that includes it must also define that JavaScript
    ''' function for the click to work.
    ''' </summary>
    Public Const REFRESHBUTTON = "<p><table><tr><td>&nbsp;</td><tr><td align='center'><input type='button' name ='UpdateButton' onClick='javascript:RefreshPage();' value='Refresh/Rebuild'></td></tr></table><p>"


    ''' <summary>
    ''' BOLDDIV and DIV stop inside the id attribute, so the id text and a closing "'&gt;" must
    ''' follow: BOLDDIV &amp; "X" &amp; "'&gt;" gives "&lt;b&gt;&lt;div id='X'&gt;".
    ''' </summary>
    Public Const BOLDDIV = "<b><div id='"
    Public Const DIV = "<div id='"

    Public Const PUBREF = "PubRef"
    Public Const PUBTOPIC = "PubTopic"
    Public Const PUBSUB = "PubSub"

    Public Const PUBVALUECHANGE = "PubValueChange"
    Public Const PUBLOGCHANGE = "PubLogChange"
    Public Const PUBSTRINGCHANGE = "PubStringChange"

    Public Const PUBQOS = "PubQOS"
    Public Const PUBTEMPLATE = "PubTemplate"
    Public Const NOJSON = "NoJSON"
    Public Const PUBRETAIN = "PubRetain"

    Public Const MANREF = "ManRef"
    Public Const MANSOURCE = "ManSource"
    Public Const MANREFENTRYX = "ManRefEntry"
    Public Const MANSOURCEENTRYX = "ManSourceEntry"
    Public Const CHANGEENTRYX = "ChangeEntry"

    Public Const SUBSOURCE = "SubSource"
    Public Const SUBPATTERN = "SubPattern"
    Public Const SUBREPLACE = "SubReplace"
    Public Const SUBEXTRACT = "SubExtract"
    Public Const SUBREF = "SubRef"
    Public Const SUBTOPIC = "SubTopic"
    Public Const SUBTYPE = "SubType"
    Public Const SUBVGP = "SubVGP"
    Public Const MANDELETE = "ManDelete"

    Public Const SUBPAYLOAD = "SubPayload"
    Public Const SUBPARENT = "SubParent"
    Public Const SUBQOS = "SubQOS"
    Public Const SUBRETAIN = "SubRetain"
    Public Const GENERAL = "General"
    Public Const COMMA = ","
    Public Const SEQUENCE = "Sequence"
    Public Const ASSOCIATIONS = "Associations"
    Public Const HSORT = "HistorySort"
    Public Const PARENTREF = "ParentRef"
    Public Const ASORT = "Sort"
    Public Const REGEX = "Regex"
    Public Const CHECKED = "checked"
    Public Const SEGMENTFILTER = "SegmentFilter"
    Public Const DEVICEFILTER = "DevicexFilter"
    Public Const HISTORYFILTER = "HistoryFilter"
    ''' <summary>
    ''' Each ENTRYX text adds "Entry" to a base text, for example PUBREF is "PubRef" and
    ''' PUBREFENTRYX is "PubRefEntry", so the two are told apart by text.
    ''' </summary>
    Public Const PUBREFENTRYX = "PubRefEntry"
    Public Const PUBTOPICENTRYX = "PubTopicEntry"
    Public Const PUBTEMPLATEENTRYX = "PubTemplateEntry"
    Public Const PUBCHANGEENTRYX = "PubChangeEntry"
    Public Const PUBQOSENTRYX = "PubQOSEntry"
    Public Const PUBSUBENTRYX = "PubSubEntry"
    Public Const PUBRETAINENTRYX = "PubRetainEntry"
    Public Const SUBSOURCEENTRYX = "SubSourceEntry"
    Public Const SUBPATTERNENTRYX = "SubPatternEntry"
    Public Const SUBREPLACEENTRYX = "SubReplaceEntry"
    Public Const SUBEXTRACTENTRYX = "SubExtractEntry"
    Public Const SUBTOPICENTRYX = "SubTopicEntry"
    Public Const SUBMISCENTRYX = "SubMiscEntry"
    Public Const SUBPARENTENTRYX = "SubParentEntry"
    Public Const SUBREFENTRYX = "SubRefEntry"
    Public Const PUBREFMESSAGE = "PubRefMessage"

    ''' <summary>
    ''' These six texts are upper case with underscores, unlike the mixed-case texts around them, so
    ''' any match against them must use the same case.
    ''' </summary>
    Public Const SUB_NO_STATUS_DISPLAY = "NO_STATUS_DISPLAY"
    Public Const SUB_NO_GRAPHICS_DISPLAY = "NO_GRAPHICS_DISPLAY"
    Public Const SUB_SET_DOES_NOT_CHANGE_LAST_CHANGE = "SET_DOES_NOT_CHANGE_LAST_CHANGE"
    Public Const SUB_AUTO_VOICE_COMMAND = "AUTO_VOICE_COMMAND"
    Public Const SUB_SHOW_VALUES = "SHOW_VALUES"
    Public Const SUB_STATUS_ONLY = "STATUS_ONLY"


    Public Const SUBTYPEENTRYX = "SubTypeEntry"

    Public Const ENCRYPTED = "Encrypted"

    Public Const SUBPAYLOADENTRYX = "SubPayloadEntry"
    Public Const SUBQOSENTRYX = "SubQOSEntry"
    Public Const SUBRETAINENTRYX = "SubRetainEntry"


    Public Const HISTORYTAB = "HistoryTab"
    Public Const CHARTTAB = "ChartTab"

    Public Const PARAMETERTABLEDIV = "BeaconParametersDiv"

    Public Const BEACONTXPOWER = "BeaconTxPower"


    Public Const SHOWASSOCIATIONS = "ShowAssociations"
    Public Const FILTERASSOCDIV = "FilterAssocDiv"
    Public Const DEVICEASSOCDIV = "DeviceAssocDiv"
    Public Const FILTERHISTORYCDIV = "FilterHistoryDiv"
    Public Const RECEIVEQUEUEINTERVAL = "ReceiveQueueInterval"
    Public Const RECEIVEQUEUEDEPTH = "ReceiveQueueDepth"
    Public Const LASTRECEIVETIME = "LastReceiveTime"
    Public Const AVERAGETIMEDIV = "AverageReceiveTime"
    Public Const AVERAGEINTERVALDIV = "AverageReceiveInterval"
    Public Const SHOWASSOCDIV = "ShowAssocDiv"
    Public Const RETAINCHECKEDHISTORY = "RetainCheckedHistory"

    Public Const CHARTTOPIC1DIV = "ChartTopic1Div"
    Public Const CHARTTOPIC2DIV = "ChartTopic2Div"
    Public Const CHANGETYPE = "ChangeType"
    Public Const TEMPLATE = "Template"
    Public Const CONFIG = "Config"
    Public Const CHARTDATEDIV = "ChartDateDiv"
    Public Const CHARTTIMEDIV = "ChartTimeDiv"
    Public Const CHARTDURATIONDIV = "ChartDurationDiv"
    Public Const CHARTMINMAXDIV1 = "ChartMinMaxDiv1"
    Public Const CHARTMINMAXDIV2 = "ChartMinMaxDiv2"
    Public Const CHARTMIN1 = "ChartMin1"
    Public Const CHARTMIN2 = "ChartMin2"
    Public Const CHARTMAX1 = "ChartMax1"
    Public Const CHARTMAX2 = "ChartMax2"
    Public Const CHARTSELECTDIV = "ChartSelectDiv"
    Public Const CHARTSAVEDIV = "ChartSaveDiv"
    Public Const CHARTSAVE = "ChartSave"
    Public Const CHARTSAVENAME = "ChartSaveName"
    Public Const CHART_GROUP = "CHART"
    ''' <summary>
    ''' BEACON_GROUP holds the same text as BEACON, and GENERAL_GROUP the same as GENERAL, so a
    ''' comparison by value cannot tell which of each pair produced it.
    ''' </summary>
    Public Const BEACON_GROUP = "Beacon"
    Public Const CHARTSELECTED = "ChartSelected"
    Public Const CHARTDURATION = "Duration"
    ''' <summary>
    ''' The leading space lets this be appended straight after a field name: CHARTMIN1 &amp;
    ''' INVALIDAXIS reads "ChartMin1 Y axis min needs to be number or blank for autoscaling".
    ''' </summary>
    Public Const INVALIDAXIS = " Y axis min needs to be number or blank for autoscaling"

    Public Const CLEARDEVICEFILTER = "ClearDeviceFilter"
    Public Const CLEARTOPICFILTER = "ClearTopicFilter"
    Public Const CLEARHISTORYFILTER = "ClearHistoryFilter"

    Public Const RATEINT = "RateInt"

    ''' <summary>
    ''' All of these one-letter texts are distinct (A through V, then Y and Z), so values built from
    ''' different constants never collide. A new constant in this set must take a letter not already
    ''' used.
    ''' </summary>
    Public Const ACCEPTCELL = "A"
    Public Const ACCEPTDIV = "B"

    Public Const NONPLUGINCMNDCELL = "C"

    Public Const NONPLUGINCPAYLOADCELL = "D"
    Public Const EXISTINGREFCELL = "E"
    Public Const BEACONCELL = "F"
    Public Const DATEDIV = "G"
    Public Const HISTORYCELL = "H"
    Public Const REFDIV = "I"
    Public Const EXPRESSDIV = "J"
    Public Const TOPICDIV = "K"
    Public Const EXPRESSCELL = "L"
    Public Const OBSOLETECELL = "M"
    Public Const REFCELL = "N"
    Public Const PAYLOADDIV = "O"
    Public Const REJECTDIV = "P"
    Public Const PUBLISTCELL = "Q"
    Public Const REJECTCELL = "R"
    Public Const PLUGINTOPICCELL = "S"
    Public Const NONPLUGINTOPICCELL = "T"
    Public Const OBSOLETEDIV = "U"
    Public Const OBSOLETEHEADERDIV = "V"
    Public Const CHARTCELL = "Y"
    Public Const HREFDIV = "Z"


    Public Const EXPRESSTYPE = "ExpressType"
    Public Const EXPRESSJSON = "ExpressJSON"
    Public Const EXPRESSEXPRESSIONS = "ExpressExpressions"
    Public Const EXPRESSTRIGGER = "ExpressTrigger"

    Public Const CLEARVSP = "ClearVSP"

    Public Const OBSOLETEBUTTON = "ObsoleteButton"


    Public Const BEACONGROUP = "BeaconGroup"
    Public Const BEACONTOPIC = "BeaconTopic"
    Public Const BEACONDROPOUT = "BeaconDropout"
    Public Const BEACONVENDORURL = "BeaconVendorURL"
    Public Const BEACONDISABLE = "BeaconDisable"
    Public Const BEACONRSSIERROR = "BeaconRssiError"
    Public Const BEACONXYERROR = "BeaconXYError"
    Public Const BEACONDISPLAYOVERRIDE = "BeaconDisplayOverride"
    Public Const BEACONTABLEDIV = "BeaconTableDiv"
    Public Const BEACONREPORTINGMODE = "BeaconReportingMode"
    Public Const SCANNERINTERVAL = "ScannerInterval"
    Public Const SCANDURATION = "ScanDuration"
    Public Const BEACONREMOVEALL = "BeaconRemoveAll"
    Public Const BEACONREMOVEUNNAMED = "BeaconRemoveUnnamed"
    Public Const BEACONSELECTED = "BeaconSelected"
    Public Const BEACONSCATTERDIV = "BeaconScatterDiv"
    Public Const UNKNOWN = "Unknown"
    Public Const TRYLATER = "Try Later"
    Public Const CURRENTTAB = "CurrentTab"
    Public Const HOUR24TAB = "24 HoursTab"

    Public Const REMOVEBUTTON = "RemoveButton"
    Public Const BLACKLISTBUTTON = "BlacklistButton"
    Public Const UNBLACKLISTBUTTON = "UnBlacklistButton"
    Public Const REMOVEHEADERDIV = "RemoveHeader"
    Public Const BLACKLISTHEADERDIV = "BlacklistHeader"
    Public Const UNBLACKLISTHEADERDIV = "UnBlacklistHeader"
    Public Const BEACONTABLEVERBOSITY = "BeaconTableVerbosity"

    Public Const ECHO = "Echo"

    Public Const INCLUDENONACCEPTED = "IncludeNonAccepted"
    Public Const DONTHTMLENCODESPACE = "DontHTMLEncodeSpace"
    ''' <summary>
    ''' Unlike the text constants around it, this is an Integer, written in hexadecimal notation.
    ''' </summary>
    Public Const DEFAULTMISC As Integer = &H40010

    ''' <summary>
    ''' Each colour class comes as an odd and even pair with different texts, unlike TABLEROWODD and
    ''' TABLEROWEVEN above.
    ''' </summary>
    Public Const PLUGINCOLORODD = "tablerowUpluginodd"
    Public Const PLUGINCOLOREVEN = "tablerowUplugineven"
    Public Const NONPLUGINCOLORODD = "tablerowUscriptodd"
    Public Const NONPLUGINCOLOREVEN = "tablerowUscripteven"
    Public Const HISTORYCOLORODD = "tablerowUhstodd"
    Public Const HISTORYCOLOREVEN = "tablerowUhsteven"

    Public Const PERIODICSTATUSMINUTES = "PeriodicStatusMinutes"
    Public Const PREFIXINFO = "INFO"
    Public Const PREFIXSTAT = "STAT"

    Public Const PLUGINDEVICE = "PluginDevice"

    Public Const LASTTRIGGERS = "LASTTRIGGERS"


    ''' <summary>
    ''' The Hist-prefixed paging texts below differ from these, so two sets of paging controls can
    ''' sit on one page without sharing names.
    ''' </summary>
    Public Const PREVPAGE = "Prev"
    Public Const NEXTPAGE = "Next"
    Public Const PAGENUM = "PageNum"
    Public Const EXPRESS = "Express"

    Public Const ASSOCWINDOWDIV = "AssocWindowDiv"
    Public Const PAGENUMDIV = "PageNumDiv"

    Public Const HISTNEXTPAGE = "HistNext"
    Public Const HISTPREVPAGE = "HistPrev"
    Public Const HISTPAGENUM = "HistPageNum"
    Public Const HISTWINDOWDIV = "HistWindowDiv"
    Public Const CHARTWINDOWDIV = "ChartWindowDiv"
    Public Const BEACONWINDOWDIV = "BeaconWindowDiv"
    Public Const BEACONREJECTDIV = "BeaconRejectDiv"
    Public Const BEACONNAMEDIV = "BeaconNameDiv"
    Public Const BEACONNAMEX = "BeaconName"
    Public Const BEACONAUTOUPDATE = "BeaconAutoUpdate"
    Public Const BEACONZONE = "BeaconZone"
    Public Const SHOWBEACONTABLE = "ShowBeaconTable"
    Public Const HISTPAGENUMDIV = "HistPageNumDiv"


    Public Const MISC = "MISC"
    Public Const CHARTSTARTTIME = "ChartStartTime"
    Public Const CHARTENDTIME = "ChartEndTime"

    Public Const SHOWACCEPTEDDIV = "ShowAcceptedDiv"
    Public Const SHOWNONPLUGINDIV = "ShowNonPluginDiv"
    Public Const SHOWPLUGINDIV = "ShowPluginDiv"

    Public Const MQTT_TRANSFORM_TABLE = "tblTransform"


    Public Const RATEDEVICE = "RateDevice"
    Public Const RATESENSITIVITY = "RateSensitivity"
    Public Const ACCUMDEVICE = "AccumDevice"
    Public Const ACCUMRESET = "AccumReset"
    Public Const ACCUMMIDNIGHT = "AccumMidnight"
    Public Const EXPRESSION = "Expression"
    Public Const FILTERSENSITIVITY = "FilterSensitivity"
    Public Const SUBLOWPASSENTRYX = "SubLowPassEntry"
    Public Const SUBEXPRESSIONENTRYX = "SubExpressionEntry"
    Public Const SUBRATEENTRYX = "SubRateEntry"
    Public Const SUBACCUMENTRYX = "SubAccumEntry"
    Public Const CHARTCELLDIV = "ChartCellDiv"
    Public Const HISTORYCELLDIV = "HistoryCellDiv"
    Public Const REBUILDDEVICEFILTER = "RebuildDeviceFilter"
    Public Const REBUILDHISTFILTER = "RebuildHistoryFilter"
    Public Const REBUILDTOPICFILTER = "RebuildTopicFilter"

    Public Const RESETSTATISTICS = "ResetStatistics"

    Public Const EXECUTEPUBLIST = "ExecutePublist"
    Public Const PUBLISTSELECTED = "PublistSelected"
    Public Const PUBLISTSUBSTITUTION = "PublistSubstitution"
    Public Const PUBLISTSUBSTITUTION1 = "PublistSubstitution1"
    Public Const PUBLISTSUBSTITUTION2 = "PublistSubstitution2"
    Public Const PUBLISTSUBSTITUTION3 = "PublistSubstitution3"
    Public Const PUBLISTSUBSTITUTION4 = "PublistSubstitution4"
    Public Const PUBLISTSUBDIV = "PublistSub"
    Public Const PUBLISTNEW = "PublistNew"
    Public Const PUBLISTWINDOWDIV = "PublistWindowDiv"
    Public Const PUBLISTNEWDIV = "PublistNewDiv"
    Public Const PUBLISTSELECTDIV = "PublistSelectDiv"
    Public Const RANDOCHECKBOXES = "RandOcheckboxes"
    Public Const HANDDCHECKBOXES = "HandDcheckboxes"
    Public Const OBSOLETE = "Obsolete"

    Public Const SCANNERTABLEDIV = "ScannerTableDiv"

    Public Const SCANNERCONFIGBUTTON = "ScannerConfigButton"
    Public Const SCANNERCONFIGDIV = "ScannerConfigDiv"
    Public Const SCANNERMASTERRADIO = "ScannerMasterRadio"
    Public Const SCANNERMASTER = "ScannerMaster"
    Public Const SCANNERRETAIN = "ScannerRetain"

    Public Const SUBVGPENTRYX = "SubVGPEntry"
    Public Const STATUSTYPE = "StatusType"
    Public Const NBSP = "&nbsp;"
    Public Const COLON = ":"
    ''' <summary>
    ''' Custom .NET date format: four-digit year, two-digit month (capital MM, since lower mm means
    ''' minutes) and two-digit day. A day in March prints its month as 03, and strings in this form
    ''' sort as text in date order.
    ''' </summary>
    Public Const DATEFORMAT = "yyyy-MM-dd"
    Public Const RATEINTERVAL = "RateInterval"
    Public Const ACCUM = "Accum"
    Public Const EXPRESSMODE = "ExpressMode"

    Public Const SYNCTIMEOUT As Integer = 100

    Public Const MAX_SCANNERS As Integer = 10

    ''' <summary>
    ''' Private, so only MqttAppModule's own partial parts can use these; each text starts with $$
    ''' and ends with a colon.
    ''' </summary>
    Private Const ADDRESSx As String = "$$ADDRESS:"
    Private Const CODEx As String = "$$CODE:"
    Private Const INSTANCEx As String = "$$INSTANCE:"
    Private Const COMPUTERx As String = "$$COMPUTER:"

    Private Const REFx As String = "$$REF:"

    Private Const ROOMx As String = "$$ROOM:"

    Private Const FLOORx As String = "$$FLOOR:"

    Private Const TYPEx As String = "$$TYPE:"

    Private Const NAMEx As String = "$$NAME:"
    Private Const INTERFACEx As String = "$$INTERFACE:"


    ''' <summary>
    ''' The ten flags start False until assigned.
    ''' </summary>
    Public gAddressWildcard As Boolean
    Public gCodeWildcard As Boolean
    Public gInstanceWildcard As Boolean
    Public gComputerWildcard As Boolean
    Public gRefWildcard As Boolean
    Public gRoomWildcard As Boolean
    Public gFloorWildcard As Boolean
    Public gTypeWildcard As Boolean
    Public gNameWildcard As Boolean
    Public gInterfaceWildcard As Boolean

    Public gMQTTClientID As String
    Public gScannerRefresh As Boolean
    Public gBeaconRefresh As Boolean
    Public PUBLISH_NAME As String

    Private Const MQTT_STATUS As String = "MQTT_Status"
    Private Const MQTT_LOCATION As String = "MQTT"
    Private Const MQTT_LOCATION2 As String = ""

    Public Const GENERAL_GROUP = "General"

    Public gBeaconZone As String

    Public gDisableNewDevices As Boolean
    Public gWildcardTemplate As String

    ''' <summary>
    ''' Broker settings start as Nothing for strings and 0 for numbers until assigned;
    ''' gMQTTBrokerSSL is an Integer rather than a Boolean, so it can carry more than two values.
    ''' </summary>
    Public gMQTTBroker As String
    Public gMQTTBrokerUsername As String
    Public gMQTTBrokerPassword As String

    Public gMQTTBrokerPort As Integer
    Public gMQTTBrokerClientCert As String
    Public gMQTTBrokerClientCertPW As String
    Public gMQTTBrokerCaCert As String
    Public gMQTTBrokerSSL As Integer
    Public gShowHomeseerSourced As Boolean
    Public gShowMQTTSourced As Boolean
    Public gShowRejected As Boolean
    Public gShowOnlyAccepted As Boolean
    Public gMQTTSortDirection As String
    Public gMQTTSortKey As String
    Public gPriorSortKey As String
    Public gDisconnect As Boolean
    Public gNoEnumeration As Boolean
    Public gNoDiscovery As Boolean
    Public gDisableDevices As Boolean

    Public gBackupDatabase As Boolean
    ''' <summary>
    ''' A Byte holds 0 to 255; converting a larger or negative number into it, by CByte or
    ''' implicitly, throws OverflowException.
    ''' </summary>
    Public gDefaultQOS As Byte
    Public gDefaultRetain As Boolean
    Public gWildcardWhen As Boolean
    Public slash As String
    Public gLinux As Boolean
    Public gEcho As Boolean
    Public gIOEnabled As Boolean
    Public gDebugLog As Boolean
    Public gCreateStatusDevices As Boolean
    Public gDeviceHistoryAll As Boolean
    Public gDaysOfHistory As Integer

    Public gHistoryDates As String
    Public gChartDates As String
    ''' <summary>
    ''' Chart topics, start and end times and the duration are all Strings, so any time arithmetic
    ''' on them needs parsing first, and a Nothing or unparsable value has to be handled at that
    ''' point.
    ''' </summary>
    Public gChartTopic1 As String
    Public gChartTopic2 As String
    Public gChartStartTime As String
    Public gChartEndTime As String
    Public gChartDuration As String

    Public gIncludeOutbound As Boolean
    Public gIncludeInbound As Boolean
    Public gMQTTHistSortKey As String
    Public gPriorHistSortKey As String
    Public gMQTTHistSortDirection As String
    Public gRetainPublishHistory As Boolean
    Public gRetainAcceptedSubscribeHistory As Boolean
    Public gRetainSubscribeHistory As Boolean

    ''' <summary>
    ''' Nothing until a StringBuilder is constructed and assigned; calling Append on it before then
    ''' throws NullReferenceException.
    ''' </summary>
    Public fsg As StringBuilder

    ''' <summary>
    ''' DateTime is a value type, so until assigned this holds DateTime.MinValue, not Nothing; Now
    ''' minus it gives a span of roughly two thousand years rather than a recent interval.
    ''' </summary>
    Public gLastTimeReceived As DateTime

    Public gInitComplete As Boolean

    Public gThisComputer As String
    Public gHomeseerPath As String

    Public gGNUPlot As String
    Public gTraceFileOpened As Boolean

    ''' <summary>
    ''' The M2Mqtt client stays Nothing until created, so any use of it must either check for
    ''' Nothing or come after it exists.
    ''' </summary>
    Public oMQTTClient As MqttClient

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException on a duplicate key, assignment through the indexer
    ''' overwrites, and reading a missing key through the indexer throws KeyNotFoundException, so
    ''' lookups that may miss suit TryGetValue or ContainsKey. MQTTSendDictionary is keyed by
    ''' Integer, MQTTReceiveDictionary by String, and MQTTReceiveRefDictionary maps Integer to
    ''' String.
    ''' </summary>
    Public MQTTSendDictionary As Dictionary(Of Integer, MqttReport)
    Public ParentDictionary As Dictionary(Of String, Integer)
    Public MQTTReceiveDictionary As Dictionary(Of String, MqttReport)
    Public MQTTReceiveRefDictionary As Dictionary(Of Integer, String)

    Public MQTTSendTopicList As List(Of String)

    ''' <summary>
    ''' SortedSet keeps items in order and ignores duplicates, Add returning False for an item
    ''' already present; ChartList orders Strings by the default comparer and ChartRefList orders
    ''' Integers numerically, so 9 comes before 10 there.
    ''' </summary>
    Public ChartList As SortedSet(Of String)
    Public ChartRefList As SortedSet(Of Integer)

    Public AccumResetList As List(Of String)

    ''' <summary>
    ''' Though named a list, this is a Dictionary from String to Integer, with the same
    ''' duplicate-key and missing-key rules as the dictionaries above.
    ''' </summary>
    Public gWildcardTopicList As Dictionary(Of String, Integer)
    Public gDictionaryChangedBy As String

    Public gDataPath As String

    ''' <summary>
    ''' Scan interval and duration are Strings, so numeric use needs parsing.
    ''' </summary>
    Public gScanInterval As String
    Public gScanDuration As String
    Public gParameterRefresh As Boolean




    Public gSendDeviceProperty As Integer
    Public gDecimal As String
    ''' <summary>
    ''' A Double, so fractional minutes such as 0.5 can be held.
    ''' </summary>
    Public gPeriodicStatusMinutes As Double

    Public gPrefixStat As Boolean
    Public gPrefixInfo As Boolean

    ''' <summary>
    ''' The non-generic Queue stores Object, so items need casting when dequeued; it is first-in
    ''' first-out, and Dequeue on an empty queue throws InvalidOperationException, so Count has to
    ''' be checked first.
    ''' </summary>
    Public oHSEventCollection As Queue
    ''' <summary>
    ''' Each thread field is Nothing until assigned; a Thread object runs nothing until Start is
    ''' called, and calling Start a second time on the same instance throws ThreadStateException.
    ''' </summary>
    Public oHSEVentThread As Thread
    Public oBackgroundInitThread As Thread
    Public oBrokerConnectThread As Thread
    Public oBrokerReceiveThread As Thread
    ''' <summary>
    ''' Plain Booleans that start False, readable from any of the threads above.
    ''' </summary>
    Public gShutdown As Boolean
    Public gRestart As Boolean

    ''' <summary>
    ''' AutoResetEvent.Set releases one waiting thread and then resets itself. A Set with nobody
    ''' waiting stays signalled, so the next WaitOne returns at once, and several Sets before a wait
    ''' count as one. A woken waiter therefore has to drain all pending work rather than expect one
    ''' item per signal.
    ''' </summary>
    Public oEventQueueWaiting As AutoResetEvent
    Public oReceiveQueueWaiting As AutoResetEvent

    ''' <summary>
    ''' Two separate Queue fields, both Nothing until assigned. A plain Queue supports concurrent
    ''' readers only while nobody modifies it, whereas Queue.Synchronized returns a wrapper that
    ''' locks each call.
    ''' </summary>
    Public ReceiveQueue_Sync As Queue
    Public ReceiveQueue As Queue

    ''' <summary>
    ''' Receive figures start at 0; gAverageReceiveMilliseconds is a Long, while the interval and
    ''' the sizes are Integer.
    ''' </summary>
    Public gReceiveQueueInterval As Integer
    Public gReceiveQueueDepth As Integer
    Public gMaxReceiveQueueSize As Integer
    Public gReceiveQueueSize As Integer
    Public gAverageReceiveMilliseconds As Long
    Public gNoJSON As Integer

    Public gRetainCheckedHistory As Boolean
    Public gDefaultTopicTemplate As String
    Public gDefaultPayloadTemplate As String

    Public GNUPath As String
    Public GNUDataPath As String
    Public gIncludeNonAccepted As Boolean
    Public gChartSelect As String
    Public gDontHTMLEncodeSpace As Boolean

    ''' <summary>
    ''' Express-mode flags all start False until assigned.
    ''' </summary>
    Public gExpressModeDefault As Boolean
    Public gExpressType As Boolean
    Public gExpressExpressions As Boolean
    Public gExpressTrigger As Boolean
    Public gExpressJSON As Boolean
    Public gStartTime As DateTime
    Public gExpressTriggers As Boolean
    Public gStatisticsParentRef As Integer
    Public gUpdateStatistics As Boolean
    Public gRandOcheckboxes As Boolean
    Public gHandDcheckboxes As Boolean

    ''' <summary>
    ''' Beacon settings are mostly Strings, including those named for RSSI, XY and dropout, so
    ''' numeric use needs parsing. The exceptions are two Booleans (reject override and auto chart
    ''' update) and two Integers (gScannerSelected and gBeaconTableVerbosity).
    ''' </summary>
    Public gBeaconDisable As String
    Public gBeaconTopic As String
    Public gBeaconGroup As String

    Public gBeaconRSSI As String
    Public gBeaconXY As String
    Public gBeaconDropout As String
    Public gBeaconRejectOverride As Boolean
    Public gBeaconAutoChartUpdate As Boolean
    Public gScannerSelected As Integer
    Public gBeaconReportingMode As String
    Public gSelectedBeacon As String
    Public gMasterScanner As String
    Public gBeaconRetain As String
    ''' <summary>
    ''' A String, and a separate field from the Integer gScannerSelected above despite the similar
    ''' name.
    ''' </summary>
    Public gSelectedScanner As String
    Public gBeaconTableVerbosity As Integer

End Module
