' Builds the HomeSeer web page that configures and displays a set of BLE scanners and the beacons
' they locate, with all scanner traffic carried over MQTT. GetPagePlugin hands the query string to
' MqttPage, which returns the full three-tab page, a beacon-location chart or a 24-hour scatter
' chart. Once the page is built, postBackProc handles the page's ajax posts: it writes settings to
' the plugin INI file, publishes commands through PublishBLE or per-scanner topics, and queues
' HTML for named divs. MakeBeaconScannerLists and GetBLEData rebuild the scanner arrays,
' BeaconList and oBLEdata from the received-message dictionary, and the tables and charts read
' those. Refresh flags raised while parsing are cleared and acted on by the periodic updatecounts
' post. The shared Chart1 is filled, saved as one of ten rotating PNG files and emptied again by
' ResetChart on each chart build.
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Drawing
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing.Drawing2D.DashStyle
Imports System.Web.UI.DataVisualization
Imports System.Text
Imports uPLibrary.Networking
Imports System.Threading
Imports System.Net

''' <summary>
''' Page object for the BLE page. It keeps the state that must survive from the initial build to
''' later posts: the marking lists, the cached beacon rows and the shared chart. Settings that other
''' code also reads live in the g-prefixed globals instead.
''' </summary>
Class BLEASP
    Inherits clsPageBuilder
    Private arrIndex() As String
    Private disposed As Boolean = False
    ''' <summary>
    ''' Beacon rows rebuilt by GetBLEData, one per beacon name reported under the selected scanner.
    ''' postBackProc, BeaconName, BeaconAddressEntry, RemoveTableRecords and ConfigScanners look
    ''' rows up here by address or name, so they see whatever the last rebuild produced. GetBLEData
    ''' resets it to a single empty element before filling it, so after the first rebuild it always
    ''' has at least one element.
    ''' </summary>
    Private oBLEdata() As MqttAppModule.BLEdata
    ''' <summary>
    ''' Set by MqttPage. Until then postBackProc passes every post straight to the base class,
    ''' because no control of this page has been built to decode.
    ''' </summary>
    Private bPageBuilt As Boolean = False
    ''' <summary>
    ''' Prefix of every control id on the page. postBackProc strips it from a posted key to recover
    ''' the command name, so all ids built below start with it.
    ''' </summary>
    Private MyPageId As String = "?"
    ''' <summary>
    ''' Time of the last updatecounts post, exposed read-only through PostbackDate.
    ''' </summary>
    Private dPostbackDate As Date = Now()
    ''' <summary>
    ''' Single chart reused by every chart build. Each build adds series named Beacon and Scanner, a
    ''' chart area named Default and one title, and ResetChart removes them again, so each build
    ''' starts from an empty chart.
    ''' </summary>
    Private Chart1 As New Chart
    ''' <summary>
    ''' Largest beacon FOM seen in the last MakeBeaconScannerLists pass. BeaconUpdate sizes the
    ''' scanner markers at half of this value.
    ''' </summary>
    Private maxFOM As Integer = 0
    Private arrSelect() As Integer
    ''' <summary>
    ''' Values of gBeaconTableVerbosity. Level 2 (show all) has no constant and is tested as greater
    ''' than 1.
    ''' </summary>
    Private Const VERBOSITY_STATUS As Integer = 0
    Private Const VERBOSITY_PARAMETERS As Integer = 1
    ''' <summary>
    ''' Addresses whose Remove box is ticked. The tick handler keeps each address in the list at
    ''' most once, and the RemoveButton post publishes one removal per entry before clearing the
    ''' list.
    ''' </summary>
    Private RemoveList As New Generic.List(Of String)
    ''' <summary>
    ''' Addresses marked for blacklisting. They are kept the same way as RemoveList and are
    ''' published and cleared by the BlacklistButton post.
    ''' </summary>
    Private BlackList As New Generic.List(Of String)
    ''' <summary>
    ''' Addresses marked for unblacklisting. They are published with ",0" appended and then cleared
    ''' by the UnBlacklistButton post.
    ''' </summary>
    Private UnBlackList As New Generic.List(Of String)
    ''' <summary>
    ''' Set True at the end of ConfigScanners on its worker thread. The next updatecounts post sees
    ''' it, resets it and puts the publish button back in place of the Working text.
    ''' </summary>
    Private bConfigDone As Boolean
    Private ConfigThread As Thread
    ''' <summary>
    ''' Zero-based index of the highest scanner slot that has a known X location, recomputed by
    ''' GetBLEData. AddBeaconTable shows distance columns for slots 0 up to this index, so a value
    ''' of 0 gives one column.
    ''' </summary>
    Private iMaxScanner As Integer

    ' ******************************************************************************************************************************
    '  Constructors and Destructors
    ' ******************************************************************************************************************************

    Public Sub New()
        ' Uses BLE as the page name, the same page name given to every control built in this
        ' class.
        MyBase.New("BLE")

    End Sub

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)

    End Sub

    ' ******************************************************************************************************************************
    '  Page setup
    ' ******************************************************************************************************************************

    ' Must be ReadOnly to avoid spurious changes to dPostbackDate
    ReadOnly Property PostbackDate() As DateTime
        Get
            Return dPostbackDate
        End Get
    End Property

    WriteOnly Property PageId() As String
        Set(ByVal value As String)
            MyPageId = value
        End Set
    End Property

    ''' <summary>
    ''' Handles every post from the page. The command is the first posted key that begins with
    ''' MyPageId and is longer than it: the key's suffix selects a case below, and the key's value
    ''' becomes the new text. Named settings are saved to the General section of the INI file as
    ''' quoted strings and published to the scanner group. Table controls whose id starts with F are
    ''' handled after the Select. Every path that does not fail ends in the base postBackProc; an
    ''' exception is logged and an empty string is returned.
    ''' </summary>
    Public Overrides Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) _
            As String

        Dim parts As Collections.Specialized.NameValueCollection
        Dim result As String = ""
        Dim id As String = "0"
        Dim value As String = ""
        Dim key, sChart, sColumn, S1, S2, S3, sDate, sDevice, sNewText, sRef As String
        Try


            ' Note - page is only valid on our first pass through here.
            If bPageBuilt = False Then
                ' Falling through to the base class here keeps early posts from being decoded
                ' against controls that were never built.
                Return MyBase.postBackProc(page, data, user, userRights)
            End If
            ' Data is only valid for a real post back command for a changed selection

            parts = HttpUtility.ParseQueryString(data)

            ' Takes the first key that carries the page prefix. For example, with MyPageId "P" the
            ' pair "PBeaconZone=5" gives value "BeaconZone" and sNewText "5". A key equal to the
            ' prefix alone is not longer than it and is skipped.
            For Each key In parts
                ' The last part of the Id can have any name, but must be unique for each
                ' value to set

                If key Is Nothing OrElse key = "id" Then Continue For
                If key.Length > MyPageId.Length Then
                    If key.Substring(0, MyPageId.Length) = MyPageId Then
                        value = key.Substring(MyPageId.Length)
                        sNewText = parts(key)
                        Exit For
                    End If
                End If
            Next
            ' A pending help request is served on this post by submitting the hidden help form,
            ' which FormatScreen places with a blank target.
            If gShowHelp Then
                gShowHelp = False
                pageCommands.Add("executefunction", "document.getElementById('help').submit();")
            End If
            ' No key carried the page prefix, so nothing on this page needs to change.
            If value = "" Then
                Return MyBase.postBackProc(page, data, user, userRights)
            End If
            Select Case value
                ' Periodic poll. Each refresh flag is cleared before its redraw, so a flag raised
                ' again during the redraw stays set and causes another redraw on a later poll.
                ' Each redraw reparses the scanner data first, so it reflects the latest received
                ' messages.
                Case "updatecounts"
                    If gBeaconChartRefresh Then
                        gBeaconChartRefresh = False
                        MakeBeaconScannerLists()
                        sChart = BeaconUpdate(MqttAppModule.ReturnTypes.HTML)
                        divToUpdate.Add("BeaconWindowDiv", sChart)

                    End If
                    If gScannerRefresh Then
                        gScannerRefresh = False
                        MakeBeaconScannerLists()
                        RedrawScannerTable()
                    End If
                    ' ConfigScanners has finished on its own thread, so the publish button is
                    ' restored in place of the Working text.
                    If bConfigDone Then
                        bConfigDone = False
                        Dim sb As New StringBuilder
                        ConfigButton(sb, True)
                        divToUpdate.Add("ScannerConfigDiv", sb.ToString)
                        sb = Nothing
                    End If
                    If gParameterRefresh Then
                        gParameterRefresh = False
                        MakeBeaconScannerLists()
                        RedrawParametersTable()
                    End If
                    If gBeaconRefresh Then
                        gBeaconRefresh = False
                        MakeBeaconScannerLists()
                        RedrawBeaconTable()
                    End If
                    ' Only the poll updates this time, so PostbackDate tells when the page last
                    ' polled rather than when a setting changed.
                    dPostbackDate = Now()
                ' The button is replaced by Working at once, and publishing runs on a background
                ' thread because ConfigScanners sleeps one second per beacon. bConfigDone is
                ' cleared first so that a True left over from an earlier run cannot restore the
                ' button before this run finishes.
                Case "ScannerConfigButton"
                    Dim sbSC As New StringBuilder
                    ConfigButton(sbSC, False)
                    divToUpdate.Add("ScannerConfigDiv", sbSC.ToString)
                    bConfigDone = False
                    ConfigThread = New Thread(AddressOf ConfigScanners)
                    ConfigThread.Start()
                    ' we return working butten.  When scanner details published later the bullon goes back to configure
                    ' The final step is to send update to the publish browser
                Case "ShowBeacon"
                    ' Rebuilds the location chart from freshly parsed scanner data on request.
                    MakeBeaconScannerLists()
                    Dim s As String = BeaconUpdate(MqttAppModule.ReturnTypes.HTML)
                    divToUpdate.Add("BeaconWindowDiv", s)

                Case "BeaconSelected"
                    ' Stores the chosen beacon name in gSelectedBeacon and draws its 24-hour
                    ' scatter chart for the selected scanner.
                    MakeBeaconScannerLists()
                    gSelectedBeacon = sNewText
                    Dim sScatter As String = ScatterUpdate(MqttAppModule.ReturnTypes.HTML, gSelectedBeacon)
                    divToUpdate.Add("BeaconScatterDiv", sScatter)

                Case "ShowBeaconTable"
                    RedrawBeaconTable()
                Case "BeaconGroup"
                    ' The group and root topics are saved but not published. The group topic
                    ' decides where PublishBLE sends, and the root topic decides which received
                    ' keys MakeBeaconScannerLists accepts and where per-scanner commands go.
                    gBeaconGroup = sNewText
                    hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                Case "BeaconTopic"
                    gBeaconTopic = sNewText
                    hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")

                Case "ScannerMasterRadio"
                    ' Chooses which scanner's reports feed the beacon table and chart. Both tables
                    ' are redrawn, and RedrawBeaconTable reparses the data for the new scanner.
                    gSelectedScanner = sNewText
                    hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                    RedrawBeaconTable()
                    RedrawParametersTable()
                Case "BeaconReportingMode"
                    ' Only whole numbers 0 to 3 are accepted. Anything else is dropped without
                    ' saving or publishing.
                    If IsNumeric(sNewText) Then
                        Dim iMode As Integer = CInt(sNewText)
                        If iMode >= 0 AndAlso iMode <= 3 Then
                            gBeaconReportingMode = iMode
                            PublishBLE("BeaconReportingMode", sNewText)
                            hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        End If
                    End If
                Case "BeaconZone"
                    ' The numeric settings below are checked only with IsNumeric. CInt therefore
                    ' rounds a decimal entry such as 2.6 to 3 in the global, while the INI file
                    ' and the published payload keep the text as typed.
                    If IsNumeric(sNewText) Then
                        gBeaconZone = CInt(sNewText)
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        PublishBLE("BeaconZone", sNewText)
                    End If
                Case "BeaconRssiError"
                    If IsNumeric(sNewText) Then
                        gBeaconRSSI = CInt(sNewText)
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        PublishBLE("BeaconRssiError", sNewText)
                    End If
                Case "BeaconXYError"
                    If IsNumeric(sNewText) Then
                        gBeaconXY = CInt(sNewText)
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        PublishBLE("BeaconXYError", sNewText)
                    End If

                Case "ScannerInterval"
                    ' The interval is published together with the duration as "interval,duration"
                    ' when a duration is known; for example, 60 and 30 give "60,30". Otherwise the
                    ' interval is sent alone.
                    If IsNumeric(sNewText) Then
                        gScanInterval = sNewText
                        hs.SaveINISetting("General", value, """" & gScanInterval & """", "zalreVex.ini")
                        If gScanDuration <> "" Then
                            PublishBLE("ScannerInterval", sNewText & "," & gScanDuration)
                        Else
                            PublishBLE("ScannerInterval", sNewText)


                        End If
                    End If

                Case "ScanDuration"
                    If IsNumeric(sNewText) Then
                        Dim iPeriod As Integer = CInt(sNewText)

                        ' With no interval set yet, the interval defaults to twice the duration.
                        ' For example, a duration of 30 stores an interval of 60 and publishes
                        ' "60,30".
                        If gScanInterval = "" Then
                            gScanInterval = 2 * iPeriod
                            hs.SaveINISetting("General", "ScannerInterval", """" & gScanInterval & """", "zalreVex.ini")
                        End If
                        gScanDuration = sNewText
                        hs.SaveINISetting("General", value, """" & gScanDuration & """", "zalreVex.ini")
                        PublishBLE("ScannerInterval", gScanInterval & "," & gScanDuration)
                    End If

                Case "BeaconDropout"
                    If IsNumeric(sNewText) Then
                        gBeaconDropout = sNewText
                        hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                        PublishBLE("BeaconDropout", sNewText)
                    End If
                Case "BeaconTableVerbosity"
                    ' Not validated. Non-numeric text makes CInt throw, and the post ends in the
                    ' catch with nothing saved.
                    gBeaconTableVerbosity = CInt(sNewText)
                    hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                    RedrawBeaconTable()

                Case "ScannerMaster"
                    ' Published and saved as posted. The radio list from BeaconMasterEntry offers
                    ' 0 for auto-select or one scanner number per known slot.
                    gMasterScanner = sNewText
                    PublishBLE("ScannerMaster", sNewText)
                    hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")
                Case "ScannerRetain"
                    gBeaconRetain = sNewText
                    PublishBLE("ScannerRetain", sNewText)
                    hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")

                Case "BeaconDisable"
                    gBeaconDisable = sNewText
                    PublishBLE("BeaconDisable", sNewText)
                    hs.SaveINISetting("General", value, """" & sNewText & """", "zalreVex.ini")

                Case "BeaconRemoveAll"
                    ' Publishes the removal of all beacons to the group, drops the matching
                    ' received keys locally through RemoveTableRecords and then redraws the table.
                    PublishBLE("BeaconRemove", "all")
                    RemoveTableRecords("all")
                    RedrawBeaconTable()
                Case "BeaconRemoveUnnamed"
                    ' Same as the case above, but it applies only to beacons whose name still has
                    ' the dashed address form.
                    PublishBLE("BeaconRemove", "unnamed")
                    RemoveTableRecords("unnamed")
                    RedrawBeaconTable()

                Case "BeaconDisplayOverride"
                    ' Redraws through AddBeaconTable directly, which reloads oBLEdata itself, so
                    ' rows hidden with the H column appear or disappear at once.
                    Dim sChecked As String = CheckToInteger(sNewText)
                    gBeaconRejectOverride = (sChecked = "1")
                    hs.SaveINISetting("General", value, """" & sChecked & """", "zalreVex.ini")
                    Dim sb As New StringBuilder
                    AddBeaconTable(sb)
                    Dim s As String = sb.ToString
                    sb = Nothing
                    divToUpdate.Add("BeaconTableDiv", s)

                Case "BeaconAutoUpdate"
                    Dim sChecked As String = CheckToInteger(sNewText)
                    gBeaconAutoChartUpdate = (sChecked = "1")
                    hs.SaveINISetting("General", value, """" & sChecked & """", "zalreVex.ini")

                Case "RemoveButton"
                    ' For each marked address, the name comes from the current oBLEdata. Each
                    ' received key containing "/name:" is collected once, and its topic pattern is
                    ' passed to RemoveObsolete. The collected keys leave BLEScanList only after
                    ' the loop, so the list is not changed while it is being enumerated. An
                    ' address with no row gives an empty name, and only the publish happens.
                    Dim slRemoved As New Generic.List(Of String)
                    For Each sBeacon In RemoveList
                        PublishBLE("BeaconRemove", sBeacon)
                        Dim sNameDel As String = BeaconName(sBeacon)
                        If sNameDel <> "" Then
                            For Each sKey In BLEScanList
                                If InStr(sKey, "/" & sNameDel & ":") Then
                                    If Not slRemoved.Contains(sKey) Then
                                        slRemoved.Add(sKey)
                                        RemoveObsolete(gBeaconTopic + "/+/" + sNameDel + ":#")
                                    End If
                                End If
                            Next
                        End If
                    Next
                    For Each sKey In slRemoved
                        BLEScanList.Remove(sKey)
                    Next
                    RemoveList.Clear()
                    RedrawBeaconTable()

                Case "BlacklistButton"
                    ' Publishes one blacklist command per marked address. Unblacklisting below
                    ' uses the same command name with ",0" appended to the address.
                    For Each sBeacon In BlackList
                        PublishBLE("BeaconBlacklist", sBeacon)
                    Next
                    BlackList.Clear()
                    RedrawBeaconTable()

                Case "UnBlacklistButton"
                    For Each sBeacon In UnBlackList
                        PublishBLE("BeaconBlacklist", sBeacon & ",0")
                    Next
                    UnBlackList.Clear()
                    RedrawBeaconTable()

                ' Named commands fall through to the table-control check below.
                Case Else
            End Select

            ' See whether it was a table location checkbox

            S1 = value.Substring(0, 1)
            S2 = value.Substring(1)
            ' Table controls post ids of the form "F" + column digit + address, with ":" written
            ' as "-". For example "F512-34-56-78-9A-BC" gives sColumn "5" and sRef
            ' "12:34:56:78:9A:BC". Every named command above also falls through to here, so none
            ' of them may start with "F".
            If S1 = "F" OrElse (IsNumeric(S2)) Then
                ' Only F-prefixed ids are acted on. A numeric S2 without the F passes the outer
                ' test but matches nothing inside.
                If S1 = "F" Then
                    sColumn = S2.Substring(0, 1)
                    sRef = Replace(S2.Substring(1), "-", ":")
                    ' H column. The hide flag is field 0 of the INI Beacon entry
                    ' "hide,vendor,name", keyed by the colon address. An entry without exactly
                    ' three fields is replaced by "0,," before the flag is written.
                    If sColumn = "1" Then
                        Dim sChecked As String = CheckToInteger(sNewText)
                        Dim sLine As String = hs.GetINISetting("Beacon", sRef, "", "zalreVex.ini")
                        Dim parts2() As String
                        If sLine <> "" Then
                            parts2 = Split(sLine, ",")
                            If parts2.Length <> 3 Then
                                parts2 = {"0", "", ""}
                            End If
                        Else
                            parts2 = {"0", "", ""}
                        End If
                        parts2(0) = sChecked

                        hs.SaveINISetting("Beacon", sRef, Join(parts2, ","), "zalreVex.ini")

                    ElseIf sColumn = "2" Then
                        ' Remove column. A tick adds the address once and an untick drops it. The
                        ' header is redrawn so it turns into a publish button while the list is
                        ' non-empty and back into a letter when it empties.
                        Dim sChecked As String = CheckToInteger(sNewText)
                        If sChecked = "1" Then
                            If Not RemoveList.Contains(sRef) Then
                                RemoveList.Add(sRef)
                            End If
                        Else
                            If RemoveList.Contains(sRef) Then
                                RemoveList.Remove(sRef)
                            End If
                        End If
                        divToUpdate.Add("RemoveHeader", RemoveHeader())
                    ElseIf sColumn = "3" Then
                        ' Blacklist marks, kept the same way as the removal marks, with their own
                        ' header redrawn.
                        Dim sChecked As String = CheckToInteger(sNewText)
                        If sChecked = "1" Then
                            If Not BlackList.Contains(sRef) Then
                                BlackList.Add(sRef)
                            End If
                        Else
                            If BlackList.Contains(sRef) Then
                                BlackList.Remove(sRef)
                            End If
                        End If
                        divToUpdate.Add("BlacklistHeader", BlacklistHeader())
                    ElseIf sColumn = "4" Then
                        ' UnBlacklist marks, kept the same way, with their own header redrawn.
                        Dim sChecked As String = CheckToInteger(sNewText)
                        If sChecked = "1" Then
                            If Not UnBlackList.Contains(sRef) Then
                                UnBlackList.Add(sRef)
                            End If
                        Else
                            If UnBlackList.Contains(sRef) Then
                                UnBlackList.Remove(sRef)
                            End If
                        End If
                        divToUpdate.Add("UnBlacklistHeader", UnBlacklistHeader())
                    ElseIf sColumn = "5" Then
                        ' Name column. Field 2 of the INI entry takes the new name, and the
                        ' scanners receive "address,name" through the group topic.
                        Dim sBlack As String = hs.GetINISetting("Beacon", sRef, "", "zalreVex.ini")
                        Dim parts2() As String

                        If sBlack <> "" Then
                            parts2 = Split(sBlack, ",")
                            If parts2.Length <> 3 Then
                                parts2 = {"0", "", ""}
                            End If
                        Else
                            parts2 = {"0", "", ""}
                        End If
                        parts2(2) = sNewText
                        hs.SaveINISetting("Beacon", sRef, Join(parts2, ","), "zalreVex.ini")
                        PublishBLE("BeaconName", sRef & "," & sNewText)

                    ElseIf sColumn = "6" Then
                        ' TX power at 1 m. The 10 m value is taken from the current row, so the
                        ' payload is "address,power1,power10". Nothing is sent when the address
                        ' has no row in oBLEdata.
                        For iRow = 0 To oBLEdata.Length - 1
                            If oBLEdata(iRow).Address = sRef Then
                                PublishBLE("BeaconTxPower", sRef & "," & sNewText & "," & oBLEdata(iRow).Power10)
                                Exit For
                            End If
                        Next
                    ElseIf sColumn = "7" Then
                        ' TX power at 10 m, paired with the row's current 1 m value in the same
                        ' payload shape.
                        For iRow = 0 To oBLEdata.Length - 1
                            If oBLEdata(iRow).Address = sRef Then
                                PublishBLE("BeaconTxPower", sRef & "," & oBLEdata(iRow).Power1 & "," & sNewText)
                                Exit For
                            End If
                        Next
                    ElseIf sColumn = "8" Then
                        ' Scanner location. Here sRef is a scanner number, because
                        ' ScannerLocationColumn builds ids as F8 plus that number. Both parts must
                        ' be numeric and, after CInt, lie within 0 to 100. For example, "40,60"
                        ' posted on F83 goes to root/3/cmnd/ScannerLocation as "3,40,60".
                        ' Malformed or out-of-range input is dropped.
                        Dim sParts() As String = Split(sNewText, ",")
                        If sParts.Length = 2 Then
                            If IsNumeric(sParts(0)) AndAlso IsNumeric(sParts(1)) Then

                                Dim X As Integer = CInt(sParts(0))
                                Dim Y As Integer = CInt(sParts(1))
                                If X >= 0 AndAlso X <= 100 AndAlso Y >= 0 AndAlso Y <= 100 Then
                                    If gBeaconTopic <> "" Then
                                        oMQTTClient.Publish(gBeaconTopic & "/" & sRef & "/cmnd/ScannerLocation", System.Text.Encoding.UTF8.GetBytes(sRef & "," & sNewText), 1, False)
                                    End If

                                End If
                            End If
                        End If
                    ElseIf sColumn = "9" Then
                        ' Receiver gain is sent as typed to the one scanner on
                        ' root/id/cmnd/ScannerGain. Non-numeric text, or an empty root topic,
                        ' sends nothing.
                        If IsNumeric(sNewText) AndAlso (gBeaconTopic <> "") Then
                            oMQTTClient.Publish(gBeaconTopic & "/" & sRef & "/cmnd/ScannerGain", System.Text.Encoding.UTF8.GetBytes(sNewText), 1, False)
                        End If
                    End If
                End If

            End If


            parts = Nothing

            ' A successful post also ends in the base class handler, the same as the early returns
            ' above.
            result = MyBase.postBackProc(page, data, user, userRights)


        Catch ex As Exception
            ' The log line carries the raw post data. id is never reassigned, so it is logged as
            ' "0".
            hsWritelogEx("zalreVex", "PostBack " & id & " " & data, ex.Message)
            result = ""

        End Try

        Return result
    End Function

    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String


        ' The page name, user and rights are not used; only the query string decides what is
        ' returned.
        Return MqttPage(queryString)

    End Function

    ''' <summary>
    ''' Runs on its own thread, started by the ScannerConfigButton post. It publishes every group
    ''' setting and waits one second. Then, for each beacon row, it publishes the name (unless the
    ''' name still looks like an address), both TX powers and the blacklist state, pausing one
    ''' second per row. Finally it sends each known scanner location to that scanner's own topic.
    ''' Ten beacon rows therefore take about eleven seconds before bConfigDone is set.
    ''' </summary>
    Private Sub ConfigScanners()
        Dim sName, sAddress As String

        PublishBLE("ScannerInterval", gScanInterval & "," & gScanDuration)

        PublishBLE("BeaconReportingMode", gBeaconReportingMode)

        PublishBLE("BeaconRssiError", gBeaconRSSI)
        PublishBLE("BeaconXYError", gBeaconXY)
        PublishBLE("BeaconZone", gBeaconZone)
        PublishBLE("BeaconDropout", gBeaconDropout)

        PublishBLE("ScannerMaster", gMasterScanner)

        PublishBLE("ScannerRetain", gBeaconRetain)

        ' The setting is sent as 1 or 0 rather than as the text of the Boolean.
        If gBeaconDisable = True Then
            PublishBLE("BeaconDisable", "1")
        Else
            PublishBLE("BeaconDisable", "0")
        End If
        Thread.Sleep(1000)

        ' The poll may replace oBLEdata with a shorter array meanwhile, so the loop keeps the
        ' rows it started with.
        Dim oRows() As MqttAppModule.BLEdata = oBLEdata
        For iRow = 0 To oRows.Length - 1
            sName = oRows(iRow).Name
            sAddress = oRows(iRow).Address

            ' Names whose third, sixth and ninth characters are "-", such as "12-34-56-78-9A-BC",
            ' are the address placeholders of unnamed beacons, and they get no BeaconName command.
            If Mid(sName, 3, 1) = "-" AndAlso Mid(sName, 6, 1) = "-" AndAlso Mid(sName, 9, 1) = "-" Then


            Else
                PublishBLE("BeaconName", sAddress & "," & oRows(iRow).Name)
            End If
            PublishBLE("Beacon1power", sAddress & "," & oRows(iRow).Power1)
            PublishBLE("Beacon10power", sAddress & "," & oRows(iRow).Power10)
            PublishBLE("BeaconBlacklist", sAddress & "," & oRows(iRow).Blacklist)
            Thread.Sleep(1000)
        Next

        ' Locations go one scanner at a time to root/n/cmnd/ScannerLocation with payload "n,X,Y",
        ' where n is the 1-based slot number. Slots without an X are skipped.
        For iRow = 0 To arrScannerX.Length - 1
            If Not arrScannerX(iRow) = "" Then
                oMQTTClient.Publish(gBeaconTopic & "/" & (iRow + 1).ToString & "/cmnd/ScannerLocation", System.Text.Encoding.UTF8.GetBytes((iRow + 1).ToString & "," & arrScannerX(iRow) & "," & arrScannerY(iRow)), 1, False)
            End If
        Next

        bConfigDone = True


    End Sub
    ' **************************************************************************************************************************
    '  Page building subroutines
    ' **************************************************************************************************************************

    Private Function MqttPage(ByVal sQueryString As String) As String
        Dim bError As Boolean

        Dim iPos As Integer
        Dim sDevice As String
        Try

            ' Marks the page as built so that later posts are decoded. A query containing "Beacon"
            ' returns only the location chart HTML, a query containing "Chart" returns the scatter
            ' chart for one beacon, and anything else returns the full page.
            bPageBuilt = True

            If InStr(sQueryString, "Beacon") > 0 Then
                Return BuildBeacon(MqttAppModule.ReturnTypes.HTML)
            End If
            ' InStr is 1-based, so Substring(iPos + 5) starts just after "Chart=". For
            ' "Chart=Kitchen", iPos is 1 and sDevice is "Kitchen".
            iPos = InStr(sQueryString, "Chart")
            If iPos > 0 Then
                sDevice = sQueryString.Substring(iPos + 5)
                ' The name must match a row of freshly read beacon data for the selected scanner;
                ' otherwise an HTML-encoded not-found message is returned.
                GetBLEData()
                For iRow = 0 To oBLEdata.Length - 1
                    If oBLEdata(iRow).Name = sDevice Then
                        Return ScatterUpdate(MqttAppModule.ReturnTypes.HTML, sDevice)
                    End If
                Next
                Return "Beacon " & HttpUtility.HtmlEncode(sDevice) & " not found"
            End If
            Return Beacon_ASP()


        Catch ex As Exception
            hsWritelogEx("zalreVex", "BLE_PAGE", ex.Message)
            Return " Oops " & ex.Message
        End Try
    End Function

    Private Function Beacon_ASP() As String

        Try


            ' Clears any earlier build held by this page object before adding the header, body and
            ' footer again.
            Me.reset()
            Me.AddHeader(hs.GetPageHeader("BLE", "BLE", "", "", False, True, False, False, False))

            ' Sets the page builder's refresh interval to 2000 ms for this page.
            RefreshIntervalMilliSeconds = 2000
            Dim stb As New StringBuilder

            Dim sBody As String

            FormatScreen(stb)
            sBody = stb.ToString
            stb = Nothing

            AddBody(sBody)
            AddFooter(hs.GetPageFooter(False))
            Me.suppressDefaultFooter = True
            If gDebugLog Then
                hsWritelog("zalreVex Debug", "Page Timing End")
            End If

            Return Me.BuildPage()

        Catch ex As Exception
            hsWritelogEx("zalreVex", "BeaconASP", ex.Message)

            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Lays out the Setup, Current and 24 Hour tabs. The div ids passed to DivStart here are the
    ''' targets that postBackProc later replaces through divToUpdate, so renaming one needs both
    ''' ends changed. An exception is logged and leaves whatever HTML was appended up to that point.
    ''' </summary>
    Private Sub FormatScreen(fsg As StringBuilder)
        Dim ta As clsJQuery.jqTabs
        Dim tb As clsJQuery.Tab
        Dim s As String
        Dim bC As clsJQuery.jqButton
        Dim sbT As StringBuilder

        Try

            ta = New clsJQuery.jqTabs(MyPageId & "tab1id", "BLE")


            With fsg
                ' Registers the updatecounts post, which postBackProc treats as the periodic poll.
                .Append(AddAjaxHandlerPost(MyPageId & "updatecounts=", "BLE"))
                .Append(BeaconPopup())
                .Append(ScatterPopup())
                ' Hidden form that postBackProc submits when a help request is pending.
                .Append("<form id='help' target = '_blank' action='zalreVex/zalreVex.pdf'></form>")
                sbT = New StringBuilder
                ' The scanner arrays must be current before the radio lists, the scanner table and
                ' the chart below read them.
                MakeBeaconScannerLists()
                tb = New clsJQuery.Tab
                tb.tabTitle = "Setup"

                sbT.Clear()


                sbT.Append("<p><table  width='1000'  align='left' frame='void'><tr>")
                sbT.Append("<td>")

                PageViewingOptions(sbT)
                sbT.Append("</td></tr><tr><td>")

                sbT.Append(clsPageBuilder.DivStart("ScannerConfigDiv", ""))
                ConfigButton(sbT, True)
                sbT.Append(clsPageBuilder.DivEnd)
                sbT.Append("</td></tr><tr><td>")

                sbT.Append("<p><table  align='center' frame='void'><tr>")
                bC = New clsJQuery.jqButton(MyPageId & "ShowBeaconTable", "Refresh Beacon Locations Table", "BLE", False)
                bC.toolTip = "Press to refresh table of beacon parameters"

                sbT.Append(FormatCell(bC.Build, "tableheader", "1", "Center"))
                sbT.Append("</tr></table>")
                sbT.Append("</td></tr><tr><td>")

                sbT.Append(clsPageBuilder.DivStart("BeaconTableDiv", ""))
                AddBeaconTable(sbT)
                sbT.Append(clsPageBuilder.DivEnd)
                sbT.Append("</td></tr><tr><td>")

                sbT.Append(clsPageBuilder.DivStart("ScannerTableDiv", ""))
                AddScannerTable(sbT)
                sbT.Append(clsPageBuilder.DivEnd)
                sbT.Append("</td></tr><tr><td>")

                sbT.Append(clsPageBuilder.DivStart("BeaconParametersDiv", ""))
                AddBeaconParameters(sbT)
                sbT.Append(clsPageBuilder.DivEnd)
                sbT.Append("</td>")

                sbT.Append("</tr></table>")

                sbT.Append("</td>")

                sbT.Append("</tr></table>")

                tb.tabContent = sbT.ToString
                ta.tabs.Add(tb)

                tb = New clsJQuery.Tab
                tb.tabTitle = "Current"
                sbT.Clear()

                sbT.Append(clsPageBuilder.DivStart("CurrentTab", ""))
                ' The Current tab draws the location chart once at page build. Later versions come
                ' from the ShowBeacon button or from the poll when gBeaconChartRefresh is set.
                AddBeaconChart(sbT)
                sbT.Append(clsPageBuilder.DivEnd)
                tb.tabContent = sbT.ToString
                ta.tabs.Add(tb)

                tb = New clsJQuery.Tab
                tb.tabTitle = "24 Hour"
                sbT.Clear()

                sbT.Append(clsPageBuilder.DivStart("24 HoursTab", ""))
                ' The 24 Hour tab starts with an empty scatter div, which the BeaconSelected post
                ' fills.
                AddScatterChart(sbT)
                sbT.Append(clsPageBuilder.DivEnd)
                tb.tabContent = sbT.ToString
                ta.tabs.Add(tb)

                ta.defaultTab = "Setup"

                ' build from tabs object
                .Append(ta.Build())
                sbT = Nothing

            End With
        Catch ex As Exception
            hsWritelogEx("zalreVex", "FormatScreen", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Emits a script defining ScatterPopup(url), which opens the url in a 740 by 540 window named
    ''' "24 Hours". Later calls reuse a window with that name. On failure it returns an empty string
    ''' and no script.
    ''' </summary>
    Public Function ScatterPopup() As String
        Dim s1 As String
        Try
            Dim fsg As New StringBuilder
            fsg.Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            fsg.Append("function ScatterPopup(url){" & vbCrLf)
            fsg.Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=740,height=540"";" & vbCrLf)
            fsg.Append("  MyNewWindow=window.open(url,""24 Hours"",settings);}" & vbCrLf)
            fsg.Append("</Script>")
            s1 = fsg.ToString
            fsg = Nothing

        Catch ex As Exception
            hsWritelog("zalreVex", "ScatterPopup")

            s1 = ""
        End Try
        Return s1
    End Function
    ''' <summary>
    ''' Same as ScatterPopup, but the window is named "Current". ScannerIdEntry links call it.
    ''' </summary>
    Public Function BeaconPopup() As String
        Dim s1 As String
        Try
            Dim fsg As New StringBuilder
            fsg.Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            fsg.Append("function BeaconPopup(url){" & vbCrLf)
            fsg.Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=740,height=540"";" & vbCrLf)
            fsg.Append("  MyNewWindow=window.open(url,""Current"",settings);}" & vbCrLf)
            fsg.Append("</Script>")
            s1 = fsg.ToString
            fsg = Nothing

        Catch ex As Exception
            hsWritelog("zalreVex", "BeaconPopup")
            s1 = ""
        End Try
        Return s1
    End Function
    ''' <summary>
    ''' Scanner ids link to the current-location chart. The id is not part of the url, so every
    ''' scanner opens the same chart, served by the Beacon branch of MqttPage.
    ''' </summary>
    Private Function ScannerIdEntry(sID As String) As String
        Return "<a href=""#"" onClick=""BeaconPopup('BLE?Beacon=current'); return false;"">" & sID & "</a>"
    End Function

    ''' <summary>
    ''' Links an address to the scatter chart of its beacon's name. The name is escaped for a
    ''' JavaScript string first and then for the HTML attribute, since the browser decodes the
    ''' attribute before it runs the script. An address with no row in oBLEdata gets plain encoded
    ''' text instead of a link.
    ''' </summary>
    Private Function BeaconAddressEntry(sAddress As String) As String
        For iRow = 0 To oBLEdata.Length - 1
            If oBLEdata(iRow).Address = sAddress Then
                Return "<a href=""#"" onClick=""ScatterPopup('BLE?Chart=" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(oBLEdata(iRow).Name)) & "'); return false;"">" & HttpUtility.HtmlEncode(sAddress) & "</a>"
            End If
        Next
        Return HttpUtility.HtmlEncode(sAddress) & " is not recognized"

    End Function

    ''' <summary>
    ''' Does not reparse the scanner data; its callers have just done so.
    ''' </summary>
    Private Sub RedrawParametersTable()
        Dim sb As New StringBuilder
        AddBeaconParameters(sb)
        Dim s As String = sb.ToString
        sb = Nothing
        divToUpdate.Add("BeaconParametersDiv", s)
    End Sub
    ''' <summary>
    ''' Reparses the scanner data before redrawing, so the table reflects the latest received
    ''' messages.
    ''' </summary>
    Private Sub RedrawBeaconTable()
        Dim sb As New StringBuilder
        MakeBeaconScannerLists()
        AddBeaconTable(sb)
        Dim s As String = sb.ToString
        sb = Nothing
        divToUpdate.Add("BeaconTableDiv", s)
    End Sub
    ''' <summary>
    ''' Reparses first for the same reason as RedrawBeaconTable, then replaces ScannerTableDiv.
    ''' </summary>
    Private Sub RedrawScannerTable()
        Dim sb As New StringBuilder
        MakeBeaconScannerLists()
        AddScannerTable(sb)
        Dim s As String = sb.ToString
        sb = Nothing
        divToUpdate.Add("ScannerTableDiv", s)
    End Sub
    ''' <summary>
    ''' Drops local state for removed beacons. With "all", every row of oBLEdata qualifies;
    ''' otherwise only rows whose name has the address form with "-" at characters 3, 6 and 9
    ''' qualify. For each qualifying name, every key in BLEScanList containing "/name:" is collected
    ''' once and RemoveObsolete gets the pattern root/+/name:#. The keys are removed after the loop
    ''' so the list is not changed during enumeration.
    ''' </summary>
    Private Sub RemoveTableRecords(sCategory As String)

        Dim bAll As Boolean = sCategory = "all"
        Dim slRemoved As New Generic.List(Of String)
        For iRow = 0 To oBLEdata.Length - 1
            Dim sName As String = oBLEdata(iRow).Name

            ' The empty Then branch skips rows with a real name unless all rows are being removed.
            If Not bAll AndAlso (Not Mid(sName, 3, 1) = "-" OrElse Not Mid(sName, 6, 1) = "-" OrElse Not Mid(sName, 9, 1) = "-") Then
            Else
                For Each sKey In BLEScanList

                    If InStr(sKey, "/" & sName & ":") Then
                        If Not slRemoved.Contains(sKey) Then
                            slRemoved.Add(sKey)
                            RemoveObsolete(gBeaconTopic + "/+/" + sName + ":#")
                        End If
                    End If
                Next
            End If

        Next

        For Each sKey In slRemoved
            BLEScanList.Remove(sKey)
        Next

    End Sub

    ''' <summary>
    ''' Draws the chart into BeaconWindowDiv at build time; ShowBeacon and the poll later replace
    ''' that same div.
    ''' </summary>
    Private Sub AddBeaconChart(sb As StringBuilder)

        With sb


            .Append("<p><table  width='1000'  align='left' frame='void'><tr>")
            .Append("<td>")


            .Append("<p><table  align='center' frame='void'><tr>")
            Dim b As New clsJQuery.jqButton(MyPageId & "ShowBeacon", "Show Beacon Locations Graphic", "BLE", False)
            b.toolTip = "Press to show graphic of scanner and beacon locations"
            .Append(FormatCell(b.Build, "tablecell", "1", "Center"))
            b = Nothing
            .Append("</td></tr><tr><td>")

            .Append(clsPageBuilder.DivStart("BeaconWindowDiv", ""))
            .Append(BeaconUpdate(MqttAppModule.ReturnTypes.HTML))
            .Append(clsPageBuilder.DivEnd)
            .Append("</tr></table>")
            .Append("</tr></table>")
        End With
    End Sub

    ''' <summary>
    ''' BeaconSelect gets no selection, so the drop-down opens on its blank entry and the scatter
    ''' div stays empty until a beacon is chosen.
    ''' </summary>
    Private Sub AddScatterChart(sb As StringBuilder)


        With sb

            .Append("<p><table  width='1000'  align='left' frame='void'><tr>")
            .Append("<td>")


            .Append("<p><table  align='center' frame='void'><tr>")
            .Append(FormatCell("Select Beacon&nbsp;&nbsp;" & BeaconSelect(""), "tableheadercenter", "1", "Center"))
            .Append("</td></tr><tr><td>")

            .Append(clsPageBuilder.DivStart("BeaconScatterDiv", ""))
            .Append(clsPageBuilder.DivEnd)
            .Append("</tr></table>")
            .Append("</tr></table>")
        End With
    End Sub

    ''' <summary>
    ''' Serves the Beacon query: it reparses the scanner data and then draws the chart.
    ''' </summary>
    Private Function BuildBeacon(iReturn As MqttAppModule.ReturnTypes) As String
        MakeBeaconScannerLists()

        Return BeaconUpdate(iReturn)
    End Function

    ''' <summary>
    ''' Parses every key of BLEScanList that is present in MQTTReceiveDictionary and whose source
    ''' starts with the root topic. CONFIG reports fill the per-scanner arrays for every scanner: X,
    ''' Y, selected scanner and gain. For the selected scanner only, CONFIG reports also update the
    ''' filter and management globals and raise a refresh flag when a value changed. Location:Beacon
    ''' reports from the selected scanner fill BeaconList, which is rebuilt from empty on each call,
    ''' and maxFOM. The scanner arrays are not cleared, so a slot keeps its last value. An error is
    ''' logged and ends the pass.
    ''' </summary>
    Private Sub MakeBeaconScannerLists()

        Dim sRoot As String = gBeaconTopic
        Dim sBeaconPath, sScannerPath As String
        Dim iBeaconLen, iScannerLen, iSblen, iNblen As Integer
        Dim sFullSource As String
        Dim oReport As MqttReport

        Dim sType, sSource, sTest, sPayload, sName As String
        Dim iLen, iBegin, iPath, iColon As Integer
        Dim sScannerId As String
        Try
            sBeaconPath = ":Location:Beacon"
            iBeaconLen = sBeaconPath.Length
            sScannerPath = ":Scan:Scanner"
            iScannerLen = sScannerPath.Length
            iSblen = sRoot.Length
            BeaconList.Clear()
            maxFOM = 0
            For Each sFullSource In BLEScanList

                If MQTTReceiveDictionary.ContainsKey(sFullSource) Then
                    oReport = MQTTReceiveDictionary(sFullSource)
                    sSource = oReport.Source


                    sName = ""
                    sType = ""
                    iPath = 0

                    ' Keys outside the root topic are ignored. A key that does not parse leaves
                    ' sName and sType empty and iPath at 0, so neither branch below changes
                    ' anything.
                    If sSource.Length > iSblen AndAlso sSource.Substring(0, iSblen) = sRoot Then
                        sScannerId = ""
                        ' Worked example with root "BLEScan" and source
                        ' "BLEScan/2/CONFIG:Location:X": iBegin 8 and iNblen 10 (1-based InStr),
                        ' sScannerId "2", iPath 1, iColon 17, sName "CONFIG" and sType
                        ' "Location:X".
                        iBegin = InStr(iSblen, sSource, "/")
                        If iBegin > 0 Then
                            iNblen = InStr(iBegin + 1, sSource, "/")
                            If iNblen > 0 Then
                                sScannerId = sSource.Substring(iBegin, iNblen - iBegin - 1)
                                If IsNumeric(sScannerId) Then
                                    ' Scanner ids are 1-based in topics and 0-based in the arrays.
                                    ' An id of 0 gives -1, which the range test below rejects.
                                    iPath = CInt(sScannerId) - 1
                                    iColon = InStr(iNblen + 1, sSource, ":")

                                    If iColon > 0 Then
                                        sName = sSource.Substring(iNblen, iColon - iNblen - 1)
                                        sType = sSource.Substring(iColon)


                                    End If
                                End If


                            End If
                        End If

                        ' Slots beyond arrScannerX are ignored. The separate MAX_SCANNERS test
                        ' bounds the writes to arrBLEMaster and arrScannerGain.
                        If iPath >= 0 And iPath < arrScannerX.Length Then
                            sPayload = oReport.Payload


                            If sName = "CONFIG" Then
                                If sType = "Location:X" Then
                                    arrScannerX(iPath) = sPayload
                                ElseIf sType = "Location:Y" Then
                                    arrScannerY(iPath) = sPayload
                                ElseIf sType = "Management:SelectedScanner" Then
                                    If iPath >= 0 AndAlso iPath < MAX_SCANNERS Then
                                        arrBLEMaster(iPath) = sPayload
                                    End If
                                ElseIf sType = "Management:ReceiverGain" Then
                                    If iPath >= 0 AndAlso iPath < MAX_SCANNERS Then
                                        arrScannerGain(iPath) = sPayload
                                    End If

                                End If

                                ' Only the selected scanner's settings feed the globals shown in
                                ' the parameters table. A changed value raises the flag, so the
                                ' next poll redraws that table.
                                If gSelectedScanner = sScannerId Then
                                Select sType

                                    Case "Filter:Dropout"
                                        If gBeaconDropout <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gBeaconDropout = sPayload

                                    Case "Filter:RSSI"
                                        If gBeaconRSSI <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gBeaconRSSI = sPayload

                                    Case "Filter:XY"
                                        If gBeaconXY <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gBeaconXY = sPayload

                                    Case "Filter:Zone"
                                        If gBeaconZone <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gBeaconZone = sPayload
                                    Case "Management:DisableNew"
                                        If gBeaconDisable <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gBeaconDisable = sPayload
                                    ' A change of master redraws the scanner table rather than the
                                    ' parameters table.
                                    Case "Management:MasterScanner"
                                        If gMasterScanner <> sPayload Then
                                            gScannerRefresh = True
                                        End If
                                        gMasterScanner = sPayload

                                    Case "Management:Retain"
                                        If gBeaconRetain <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gBeaconRetain = sPayload
                                    Case "Management:ReportingMode"
                                        If gBeaconReportingMode <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gBeaconReportingMode = sPayload
                                    Case "Management:ScanDuration"
                                        If gScanDuration <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gScanDuration = sPayload
                                    Case "Management:ScanInterval"
                                        If gScanInterval <> sPayload Then
                                            gParameterRefresh = True
                                        End If
                                        gScanInterval = sPayload
                                End Select
                                End If
                            Else
                                ' Beacon reports have sType "Location:Beacon" plus one tag letter,
                                ' so character 15 is X, Y, D or F; for "Location:BeaconX" the tag
                                ' is "X". Only reports from the selected scanner are used.
                                If sScannerId = gSelectedScanner AndAlso sType.Length > 15 AndAlso sType.Substring(0, 15) = "Location:Beacon" Then
                                    ' An entry is made for every reported name, even when all of
                                    ' its reports are older than 24 hours. In that case it keeps
                                    ' the values a new BeaconLocation starts with.
                                    If Not BeaconList.ContainsKey(sName) Then
                                        Dim oNewLocation As New BeaconLocation
                                        oNewLocation.Label = sName
                                        BeaconList.Add(sName, oNewLocation)

                                    End If
                                    Dim oLocation As BeaconLocation = BeaconList(sName)

                                    If DateDiff(DateInterval.Hour, oReport.LastDate, Now()) < 24 Then
                                        Dim sTag As String = sType.Substring(15, 1)
                                        Dim sValue As String = oReport.Payload

                                        ' Non-numeric payloads are skipped, and numeric ones pass
                                        ' through CInt, so 12.6 becomes 13.
                                        If IsNumeric(sValue) Then
                                            Dim iValue As Integer = CInt(sValue)

                                            If sTag = "X" Then
                                                oLocation.X = iValue
                                            ElseIf sTag = "Y" Then
                                                oLocation.Y = iValue
                                            ElseIf sTag = "D" Then
                                                oLocation.Distance = iValue
                                            ElseIf sTag = "F" Then
                                                oLocation.FOM = iValue
                                                If iValue > maxFOM Then maxFOM = iValue
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If

                End If
            Next

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "MakeBeaconScannerLists", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Draws the location chart. Beacons from BeaconList whose Include is set become WhiteSmoke
    ''' circles labelled with their names, and every scanner slot with a known X becomes a yellow
    ''' square labelled with its 1-based number. MakeBeacon then finishes and saves the chart.
    ''' Returns an empty string when no root topic is set, or when a step fails after emptying the
    ''' chart.
    ''' </summary>
    Private Function BeaconUpdate(iReturn As MqttAppModule.ReturnTypes) As String

        If gBeaconTopic = "" Then Return ""
        Try


            ' The plot file number cycles from 0 to 9, so after plot9 the next build writes plot0.
            ' MakeBeacon, MakeScatter and DisplayChart all read this value.
            gChartModulo = (gChartModulo + 1) Mod 10

            ' Series names must be unique within Chart1, so each build relies on the ResetChart
            ' calls in MakeBeacon and in the Catch below to empty it again.
            Dim s1 As Series = Chart1.Series.Add("Beacon")

            s1.YAxisType = AxisType.Primary
            s1.XValueType = ChartValueType.Double
            s1.YValueType = ChartValueType.Double
            s1.ChartType = SeriesChartType.Bubble
            s1.BackSecondaryColor = Color.WhiteSmoke
            s1.BackGradientStyle = GradientStyle.None
            s1.Color = Color.WhiteSmoke
            s1.BorderColor = Color.Black
            s1.BorderWidth = 1

            s1.BorderDashStyle = ChartDashStyle.Solid
            s1.EmptyPointStyle.BorderWidth = 0
            s1.EmptyPointStyle.MarkerStyle = MarkerStyle.None

            s1.SmartLabelStyle.Enabled = False
            s1.SmartLabelStyle.AllowOutsidePlotArea = LabelOutsidePlotAreaStyle.No
            s1.MarkerStyle = MarkerStyle.Circle

            Dim dSize, dX, dY As Double
            Dim iRow As Integer = 0

            ' Points are indexed by iRow rather than by the loop, because locations without
            ' Include add no point.
            For Each oLocation As BeaconLocation In BeaconList.Values
                If oLocation.Include Then
                    ' Bubble size is FOM Mod 10, for example FOM 23 gives size 3.
                    dSize = CDbl(oLocation.FOM Mod 10)
                    dX = CDbl(oLocation.X)
                    dY = CDbl(oLocation.Y)
                    s1.Points.AddXY(dX, dY, dSize)

                    s1.Points(iRow).LabelForeColor = Color.WhiteSmoke
                    s1.Points(iRow).Font = New Font("Verdana", 8, FontStyle.Regular)
                    s1.Points(iRow).IsValueShownAsLabel = False
                    s1.Points(iRow).Label = oLocation.Label
                    iRow += 1


                End If
            Next
            s1 = Nothing
            Dim s3 As Series = Chart1.Series.Add("Scanner")

            s3.YAxisType = AxisType.Primary
            s3.XValueType = ChartValueType.Double
            s3.YValueType = ChartValueType.Double
            s3.ChartType = SeriesChartType.Bubble
            s3.BackSecondaryColor = Color.WhiteSmoke
            s3.BackGradientStyle = GradientStyle.None
            s3.Color = Color.Yellow
            s3.BorderColor = Color.Black
            s3.BorderWidth = 1

            s3.BorderDashStyle = ChartDashStyle.Solid
            s3.EmptyPointStyle.BorderWidth = 0
            s3.EmptyPointStyle.MarkerStyle = MarkerStyle.None

            s3.SmartLabelStyle.Enabled = False
            s3.SmartLabelStyle.AllowOutsidePlotArea = LabelOutsidePlotAreaStyle.No
            s3.MarkerStyle = MarkerStyle.Square

            ' Scanner markers are half the largest beacon FOM: a maxFOM of 8 gives each a size of
            ' 4, and with no beacon reports the size is 0.
            Dim dScannerSize As Double = maxFOM * 0.5
            iRow = 0
            Dim dXscan, dYscan As Double

            For iSt = 0 To arrScannerX.Length - 1
                If Not arrScannerX(iSt) = "" Then
                    ' A non-numeric stored X or Y makes CDbl throw, which ends the build through
                    ' the catch with an empty result.
                    dXscan = CDbl(arrScannerX(iSt))
                    dYscan = CDbl(arrScannerY(iSt))
                    s3.Points.AddXY(dXscan, dYscan, dScannerSize)
                    s3.Points(iRow).LabelForeColor = Color.Yellow
                    s3.Points(iRow).Font = New Font("Verdana", 8, FontStyle.Regular)
                    s3.Points(iRow).IsValueShownAsLabel = False
                    s3.Points(iRow).Label = (iSt + 1).ToString
                    iRow += 1
                End If
            Next
            s3 = Nothing
            Return MakeBeacon(iReturn)


        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "BeaconUpdate", ex.Message)
            ResetChart()
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Adds the chart area and title and saves the chart as plotN.png under the html folder of the
    ''' HomeSeer path. It empties Chart1 through ResetChart on every path, so the next build can add
    ''' the same names again. Returns an img tag for HTML requests and just the file name otherwise.
    ''' </summary>
    Private Function MakeBeacon(iReturn As MqttAppModule.ReturnTypes) As String
        Dim sPath As String

        Try


            Dim ca As ChartArea = Chart1.ChartAreas.Add("Default")

            ca.BackColor = Color.RoyalBlue
            ca.BackSecondaryColor = Color.MidnightBlue
            ca.BackGradientStyle = GradientStyle.TopBottom
            ca.BorderColor = Color.RoyalBlue
            ca.BorderDashStyle = ChartDashStyle.Solid
            ca.AxisX.IsStartedFromZero = False
            ca.ShadowOffset = 0
            ca.AxisX.Interval = 10
            ca.AxisX.IntervalAutoMode = IntervalAutoMode.VariableCount
            ca.AxisX.LabelStyle.ForeColor = Color.WhiteSmoke
            ca.AxisX.LabelStyle.Font = New Font("Verdana", 9, FontStyle.Regular)
            ca.AxisX.Enabled = AxisEnabled.Auto
            ca.AxisX.MinorGrid.Enabled = False
            ca.AxisX.MajorGrid.Enabled = True
            ca.AxisX.MinorTickMark.Enabled = True
            ca.AxisX.MajorTickMark.Enabled = True
            ca.AxisX.MajorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisX.MinorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisX.LineColor = Color.WhiteSmoke
            ca.AxisX.Title = "X"
            ca.AxisX.TitleAlignment = StringAlignment.Near
            ca.AxisX.TitleFont = New Font("Verdana", 9, FontStyle.Regular)
            ca.AxisX.TitleForeColor = Color.WhiteSmoke
            ca.AxisX.TitleAlignment = StringAlignment.Center

            ca.AxisY.Interval = 10
            ca.AxisY.Enabled = AxisEnabled.Auto
            ca.AxisY.MinorGrid.Enabled = False
            ca.AxisY.MajorGrid.Enabled = True
            ca.AxisY.MinorTickMark.Enabled = True
            ca.AxisY.MajorTickMark.Enabled = True
            ca.AxisY.MajorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisY.MinorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisY.LineColor = Color.WhiteSmoke
            ca.AxisY.IsStartedFromZero = False
            ca.AxisY.Title = "Y"
            ca.AxisY.TitleFont = New Font("Verdana", 9, FontStyle.Regular)
            ca.AxisY.TitleForeColor = Color.WhiteSmoke
            ca.AxisY.LabelStyle.ForeColor = Color.WhiteSmoke
            ca.AxisY.LabelStyle.Font = New Font("Verdana", 9, FontStyle.Regular)

            ca = Nothing

            With Chart1
                .BackColor = Color.MidnightBlue
                .BackSecondaryColor = Color.MidnightBlue
                .BackHatchStyle = ChartHatchStyle.None
                .BackGradientStyle = GradientStyle.None
                .BorderColor = Color.SlateBlue
                .BorderWidth = 1
                .AntiAliasing = AntiAliasingStyles.All

                Dim t As Title = .Titles.Add("T")
                t.Alignment = ContentAlignment.TopCenter
                t.Font = New Font("Verdana", 12, FontStyle.Regular)
                t.ForeColor = Color.WhiteSmoke


                t.Text = "Scanner & Beacon Locations"

                .Width = 600
                .Height = 600
                ' The file lands in html/zalreVex, which is the relative path that
                ' DisplayChart's img tag points at.
                sPath = gHomeseerPath & slash & "html" & slash & "zalreVex" & slash & "plot" & gChartModulo.ToString & ".png"
                ' An earlier file with the same number is deleted before saving, since the file
                ' names cycle through ten numbers.
                If System.IO.File.Exists(sPath) Then
                    System.IO.File.Delete(sPath)
                End If
                .SaveImage(sPath, ChartImageFormat.Png)

                t = Nothing


            End With
            If iReturn = MqttAppModule.ReturnTypes.HTML Then
                ResetChart()
                Return DisplayChart()
            Else
                ResetChart()
                Return "plot" & gChartModulo & ".png"
            End If

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "MakeBeacon", ex.Message)
            ResetChart()
            Return ("<center>Error Generating Beacon Chart " & ex.Message & "</center>")

        End Try


    End Function

    Private Sub PageViewingOptions(fsg As StringBuilder)


        With fsg
            .Append("<p><table  align='center' frame='void'><tr>")
            .Append("<td>")
            .Append(FormatCell("Page Viewing Options", "tableheader", "2", "Center"))
            .Append("</td></tr><tr><td>")
            .Append(FormatCell("Auto Update of Beacon Location Graphic", "tablecell", "1", "Left"))
            .Append(FormatCell(BeaconAutoUpdateEntry(), "tablecell", "1", "Left"))
            .Append("</td></tr><tr><td>")
            .Append(FormatCell("Beacon Locations Table Verbosity", "tablecell", "1", "Left"))
            .Append(FormatCell(BeaconTableVerbosityEntry(), "tablecell", "1", "Left"))
            .Append("</td></tr><tr><td>")
            .Append(FormatCell("Beacon Locations Table Display Hide Override", "tablecell", "1", "Left"))
            .Append(FormatCell(BeaconRejectEntry(), "tablecell", "1", "Left"))
            .Append("</td></tr><tr><td>")
            .Append(FormatCell("View Beacon Info from Scanner Selected", "tablecell", "1", "Left"))
            .Append(FormatCell(MasterEntry(), "tablecell", "1", "Left"))
            .Append("</td>")
            .Append("</tr></table>")

        End With
    End Sub

    ''' <summary>
    ''' Two-column table of the group-wide settings. Each control posts under its own id to the
    ''' matching case in postBackProc. Row styles alternate between the two entries of
    ''' arrHistoryStyle.
    ''' </summary>
    Private Sub AddBeaconParameters(fsg As StringBuilder)
        Dim sb As New StringBuilder
        Dim bC As clsJQuery.jqButton
        Dim bX As clsJQuery.jqCheckBox
        Dim tPar As clsJQuery.jqTextBox
        Dim sAnchor, sCel As String

        With fsg


            .Append("<p><table  align='center' frame='void'><tr>")
            .Append("<td>")
            .Append(FormatCell("Configuration Parameters", "tableheader", "2", "Center"))
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("BLE Scanner Group Topic (e.g. BLEScanners)", "tablecell", "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconGroupEntry)
                fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("BLE Scanner Root Topic (e.g. BLEScan)", "tablecell", "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconTopicEntry)
                fsg.Append(FormatCell(.ToString, "tablecell", "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("BLE Scanner Scan Interval (seconds)", arrHistoryStyle(0), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconScanIntervalEntry)
                ' Val returns 0 for an empty or non-numeric interval, so an unset interval is
                ' shown in the non-plugin style instead.
                If Val(gScanInterval) = 0 Then
                    sCel = arrNonPluginStyle(0)
                Else
                    sCel = arrHistoryStyle(0)
                End If
                fsg.Append(FormatCell(.ToString, sCel, "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("BLE Scanner Scan Duration (seconds)", arrHistoryStyle(1), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconScanDurationEntry)
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(1), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("BLE Scanner Reporting Frequency", arrHistoryStyle(0), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconReportingModeEntry)
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(0), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("Beacon RSSI Measurement Error", arrHistoryStyle(1), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconRSSIEntry())
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(1), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("Beacon XY Measurement Error", arrHistoryStyle(0), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconXYEntry())
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(0), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("Beacon Zone Hysteresis", arrHistoryStyle(1), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconZoneEntry())
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(1), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("Beacon Dropout Count", arrHistoryStyle(0), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconDropoutEntry())
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(0), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("Beacon New Discovery Disable", arrHistoryStyle(1), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconDisableEntry)
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(1), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("Multiple Beacon Removal", arrHistoryStyle(0), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconMultipleRemoveEntry)
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(0), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("Master Scanner Selection", arrHistoryStyle(1), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconMasterEntry)
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(1), "1", "Left"))
            End With
            fsg.Append("</td></tr><tr><td>")
            fsg.Append(FormatCell("MQTT Retain Usage", arrHistoryStyle(0), "1", "Left"))
            sb.Clear()
            With sb
                .Append(BeaconRetainEntry)
                fsg.Append(FormatCell(.ToString, arrHistoryStyle(0), "1", "Left"))
            End With

            .Append("</tr></table>")
        End With
        bC = Nothing
        bX = Nothing

        tPar = Nothing
        sb = Nothing
    End Sub

    ''' <summary>
    ''' With bShow False, the button is replaced by the Working text while ConfigScanners runs. Both
    ''' forms are placed in ScannerConfigDiv by their callers.
    ''' </summary>
    Private Sub ConfigButton(sb As StringBuilder, bShow As Boolean)

        With sb

            .Append("<p><table  align='center' frame='void'><tr>")

            If bShow Then

                Dim bC As New clsJQuery.jqButton(MyPageId & "ScannerConfigButton", "Publish all Scanner and Beacon Parameters", "BLE", False)
                bC.toolTip = "Press to publish all parameters showing on this page to ALL scanners"
                .Append(FormatCell(bC.Build, "tableheader", "1", "Center"))
            Else
                .Append(FormatCell("Working", "tableheader", "1", "Center"))

            End If
            .Append("</tr></table>")
        End With
    End Sub

    ''' <summary>
    ''' Drop-down of BeaconList names in sorted order, led by a blank entry that is selected when
    ''' sSelected is empty. BeaconList must have been filled by MakeBeaconScannerLists beforehand,
    ''' or the list holds only the blank entry.
    ''' </summary>
    Private Function BeaconSelect(sSelected As String) As String
        Dim sPick, sDevice As String

        Try


            ' SortedSet gives alphabetical order. Dictionary keys are already unique, so the
            ' Contains test never skips a name.
            Dim sDevices As New SortedSet(Of String)

            For Each sPick In BeaconList.Keys
                If Not sDevices.Contains(sPick) Then
                    sDevices.Add(sPick)
                End If
            Next
            ' change to create a drop list
            Dim sB As New StringBuilder
            Dim oBeacon As New clsJQuery.jqDropList(MyPageId & "BeaconSelected", "BLE", False)

            If sSelected = "" Then
                oBeacon.AddItem("", "", True)
            Else
                oBeacon.AddItem("", "", False)
            End If
            For Each sDevice In sDevices
                If sSelected = sDevice Then
                    oBeacon.AddItem(sDevice, sDevice, True)
                Else
                    oBeacon.AddItem(sDevice, sDevice, False)
                End If
            Next

            oBeacon.toolTip = "Select beacon to be used for scatter chart of locations in the last 24 hours"

            sB.Append(oBeacon.Build)
            Dim sReturn As String = sB.ToString
            sB = Nothing

            Return sReturn
        Catch ex As Exception
            hsWritelogEx("zalreVex", "BeaconSelect, Selected=" & sSelected, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Group topic box. PublishBLE sends nothing while the group topic is empty.
    ''' </summary>
    Private Function BeaconGroupEntry() As String


        Dim ott As New clsJQuery.jqTextBox(MyPageId & "BeaconGroup", "text", gBeaconGroup, "BLE", 15, False)
            ott.dialogCaption = "Enter Group Topic of all BLE Scanners"
            ott.toolTip = "A group topic is used to publish the same message to all BLE scanners.  This assures that all will have the same parameters when calculating beacon posion."

            BeaconGroupEntry = ott.Build & "&nbsp;Change only used within zalreVex"
            ott = Nothing


    End Function
    ''' <summary>
    ''' Root topic box. Its text is the first part of every key that MakeBeaconScannerLists accepts
    ''' and of every per-scanner command topic.
    ''' </summary>
    Private Function BeaconTopicEntry() As String


        Dim ott As New clsJQuery.jqTextBox(MyPageId & "BeaconTopic", "text", gBeaconTopic, "BLE", 15, False)
            ott.dialogCaption = "Enter Common Start of Topic of all BLE Scanners"
            ott.toolTip = "The BLE scanners use a topic format of 'root/#/name' to publish beacon information.  This text box entry is the 'root' part of this topic.  It will be shared among all BLE scanners."

            BeaconTopicEntry = ott.Build & "&nbsp;Change only used within zalreVex"
        ott = Nothing


    End Function

    ''' <summary>
    ''' Radio list of 0 (stop updates) plus one button per scanner slot with a known X. Choosing 0
    ''' empties BeaconList, because reports from scanner id 0 fail the slot range test in
    ''' MakeBeaconScannerLists.
    ''' </summary>
    Private Function MasterEntry() As String
        Dim oRadio As New clsJQuery.jqRadioButton(MyPageId & "ScannerMasterRadio", "BLE", False)

        oRadio.values.Add("Stop Updates&nbsp;&nbsp;", "0")
        For iSc = 0 To MAX_SCANNERS - 1
            If Not arrScannerX(iSc) = "" Then
                oRadio.values.Add((iSc + 1).ToString & "&nbsp;&nbsp;", (iSc + 1).ToString)

            End If
        Next


        ' An unset selection defaults to scanner 1 and is written back to the global here.
        If gSelectedScanner = "" Then gSelectedScanner = "1"

        oRadio.buttonset = False
        oRadio.checked = gSelectedScanner
        oRadio.toolTip = "All scanners are expected to report the same beacon information.  The scanner selected as Master is the default one for which the Beacon Location data is shown.  To view other then select the desired scanner."


        MasterEntry = oRadio.Build
        oRadio = Nothing

    End Function

    ''' <summary>
    ''' Checkbox posts reach postBackProc as text that CheckToInteger turns into 1 or 0.
    ''' </summary>
    Private Function BeaconAutoUpdateEntry() As String

        Dim ochk As New clsJQuery.jqCheckBox(MyPageId & "BeaconAutoUpdate", "Update Beacon Chart when Beacon Zone Changes", "BLE", True, False)
        ochk.checked = gBeaconAutoChartUpdate

        ochk.toolTip = "Beacon chart can be rebuilt on demand with pushbutton or automatically when a beacon Zone has changed.  A Zone is a singel value formed with X and Y locationsWhen checked newly announced beacons will be ignored.  After the known beacons have been discovered then new discovery should be disable in a typical setup."
        BeaconAutoUpdateEntry = ochk.Build
        ochk = Nothing

    End Function
    ''' <summary>
    ''' The note about all scanners is added only when a group topic exists, since PublishBLE needs
    ''' that topic to send anything.
    ''' </summary>
    Private Function BeaconScanIntervalEntry() As String


        Dim ot As New clsJQuery.jqTextBox(MyPageId & "ScannerInterval", "text", gScanInterval, "BLE", 5, False)
        ot.dialogCaption = "Enter Time Beteeen each Scan"
            ot.toolTip = "A scan will be started periodically at the number of seconds entered for the scan interval.  There is a corresponding entry for scan duration which is the actual time when listening for beacons.  The difference in the two is when the antenna will be dedicated to wifi.  During scanning the antenna will be multiplexed between the bluetooth and wifi.  Default is 60 seconds."

        BeaconScanIntervalEntry = ot.Build

        ot = Nothing
        If gBeaconGroup <> "" Then BeaconScanIntervalEntry &= "&nbsp;Change will be published to ALL scanners"

    End Function

    Private Function BeaconScanDurationEntry() As String


        Dim ot As New clsJQuery.jqTextBox(MyPageId & "ScanDuration", "text", gScanDuration, "BLE", 5, False)
            ot.dialogCaption = "Enter Duration of each Scan"
            ot.toolTip = "During the scan duration (secpnds) the ESP32 will be listening for announcements made by the beacons.  Note related setting for Scan Interval.  Default is 30 second duration."

        BeaconScanDurationEntry = ot.Build

        ot = Nothing
        If gBeaconGroup <> "" Then BeaconScanDurationEntry &= "&nbsp;Change will be published to ALL scanners"

    End Function

    ''' <summary>
    ''' Offers modes 0 to 2, while the post handler accepts 0 to 3.
    ''' </summary>
    Private Function BeaconReportingModeEntry() As String
        Dim sString As String
        Dim oRadio As New clsJQuery.jqRadioButton(MyPageId & "BeaconReportingMode", "BLE", False)

        oRadio.values.Add("Publish on every scan<br>", "0")
        oRadio.values.Add("Publish on change in beacon X or Y<br>", "1")
        oRadio.values.Add("Publish on change in zone", "2")
        oRadio.buttonset = False
        oRadio.checked = gBeaconReportingMode
        oRadio.toolTip = "The scanners can publish beacon position after every scan or publish only with a change in X,Y or Zone"


        BeaconReportingModeEntry = oRadio.Build
        If gBeaconGroup <> "" Then BeaconReportingModeEntry &= "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Change will be published to ALL scanners"

        oRadio = Nothing

    End Function
    Private Function BeaconRSSIEntry() As String


        Dim ot As New clsJQuery.jqTextBox(MyPageId & "BeaconRssiError", "text", gBeaconRSSI, "BLE", 5, False)

        ot.dialogCaption = "Enter RSSI Measurement Error"
            ot.toolTip = "When the beacon RSSI is considered to have no error then a value of 0 is entered and no filtering will be done.  Otherwise a Kalman filter will be used to account for RSSI variation in measurement.  A larger number reflects greater variably in the quality of the measurement.  A value under 5 is reasonable.  Max is limited to 50 by scanner."

        BeaconRSSIEntry = ot.Build

        ot = Nothing
        If gBeaconGroup <> "" Then BeaconRSSIEntry &= "&nbsp;Change will be published to ALL scanners"

    End Function

    Private Function BeaconXYEntry() As String


        Dim ot As New clsJQuery.jqTextBox(MyPageId & "BeaconXYError", "text", gBeaconXY, "BLE", 5, False)

        ot.dialogCaption = "Enter XY Measurement Error"
            ot.toolTip = "The XY calculation is based upon the RSSI (filtered or unfiltered) from all scanners.  As beacons drop out from the scanner's range the calculation will be affected by the smaller sample size.  Filtering this effect will reduce variability in the X,Y location reporting.  It also used as the Zone window hysteresis.  The Zone is the single value reporting of the X & Y parameters.  A value under 10 is reasonable.  If value of 0 is used then no filtering will be done on XY which also results in a noisy Zone report."

        BeaconXYEntry = ot.Build

        If gBeaconGroup <> "" Then BeaconXYEntry &= "&nbsp;Change will be published to ALL scanners"
        ot = Nothing
    End Function

    Private Function BeaconDropoutEntry() As String


        Dim ot As New clsJQuery.jqTextBox(MyPageId & "BeaconDropout", "text", gBeaconDropout, "BLE", 5, False)

        ot.dialogCaption = "Enter Number of non-Reporting Scans to Exclude Beacon"
            ot.toolTip = "A scan is performed every minute or other interval specified.  Beacons may or may not respond to a scan.  After a number of consecutive scans without a response the beacon should be considered out of range of the scanner and this scanner's information no longer considered in the XY location determination.  Values above 2 are reasonable."

        BeaconDropoutEntry = ot.Build

        ot = Nothing
        If gBeaconGroup <> "" Then BeaconDropoutEntry &= "&nbsp;Change will be published to ALL scanners"


    End Function

    Private Function BeaconZoneEntry() As String


        Dim ot As New clsJQuery.jqTextBox(MyPageId & "BeaconZone", "text", gBeaconZone, "BLE", 5, False)

        ot.dialogCaption = "Enter Number Zone Reporting Hysteresis"
            ot.toolTip = "The Zone is a single number that represents the X and Y coordinates using formula X*100+Y.  The Zone value only changes when the specified hysteresis has been reached since the last Zone change."

        BeaconZoneEntry = ot.Build

        ot = Nothing
        If gBeaconGroup <> "" Then BeaconZoneEntry &= "&nbsp;Change will be published to ALL scanners"


    End Function
    ''' <summary>
    ''' Radio values 0, 1 and 2 match VERBOSITY_STATUS, VERBOSITY_PARAMETERS and the all-information
    ''' level that is tested as greater than 1.
    ''' </summary>
    Private Function BeaconTableVerbosityEntry() As String
        Dim oRadio As New clsJQuery.jqRadioButton(MyPageId & "BeaconTableVerbosity", "BLE", False)

        oRadio.values.Add("Show Only Status<br>", "0")
        oRadio.values.Add("Show Status and Beacon Parameters<br>", "1")
        oRadio.values.Add("Show All Information", "2")
        oRadio.buttonset = False
        oRadio.checked = CStr(gBeaconTableVerbosity)
        oRadio.toolTip = "The beacon table will normally be only status, but when programming the beacon parameters more information is needed.  When tuning the Kalman filters the RSSI data can aslo be viewed."


        BeaconTableVerbosityEntry = oRadio.Build

        oRadio = Nothing
    End Function

    ''' <summary>
    ''' The checked button follows the truth of gBeaconDisable: 1 when it is true and 0 otherwise.
    ''' </summary>
    Private Function BeaconDisableEntry() As String
        Dim oRadio As New clsJQuery.jqRadioButton(MyPageId & "BeaconDisable", "BLE", False)

        oRadio.values.Add("Retain new beacons found in scan<br>", "0")
        oRadio.values.Add("Ignore new beacons found in scan", "1")
        oRadio.buttonset = False
        If gBeaconDisable Then
            oRadio.checked = "1"
        Else
            oRadio.checked = "0"
        End If
        oRadio.toolTip = "Beacons tend to appear over time and clutter the system with bluetooth devices that have no interest.  After the known beacons have been discovered then new discovery should be disable in a typical setup."

        BeaconDisableEntry = oRadio.Build

        If gBeaconGroup <> "" Then BeaconDisableEntry &= "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Change will be published to ALL scanners"
        oRadio = Nothing
    End Function
    Private Function BeaconRetainEntry() As String
        Dim oRadio As New clsJQuery.jqRadioButton(MyPageId & "ScannerRetain", "BLE", False)

        oRadio.values.Add("Do not use retain flag when publishing configuration parameters<br>", "0")
        oRadio.values.Add("Use retain flag so MQTT broker will retransmit each time a subscribed client reconnects", "1")
        oRadio.buttonset = False
        oRadio.checked = gBeaconRetain
        oRadio.toolTip = "The retain flag is part of the MQTT protocol.  A publish message that has been flagged as retain will be saved by the MQTT broker and it will be resent to any subscribed client that has just come online.  Retained messages tend to be hard to remove and result in behavior that may be hard to understand.  They are useful to assure that zalreVex is initialized immediately when it starts.  Otherwise it needs to wait for up to the log reporting interval which is typially five minutes before confidence will exist in the Beacon Selection table."


        BeaconRetainEntry = oRadio.Build

        If gBeaconGroup <> "" Then BeaconRetainEntry &= "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Change will be published to ALL scanners"


        oRadio = Nothing
    End Function

    ''' <summary>
    ''' A value of 0 lets the scanners pick the master. The other buttons appear only for slots with
    ''' a known X.
    ''' </summary>
    Private Function BeaconMasterEntry() As String
        Dim oRadio As New clsJQuery.jqRadioButton(MyPageId & "ScannerMaster", "BLE", False)

        oRadio.values.Add("Auto-Select&nbsp;&nbsp;", "0")
        For iSc = 0 To MAX_SCANNERS - 1
            If Not arrScannerX(iSc) = "" Then
                oRadio.values.Add((iSc + 1).ToString & "&nbsp;&nbsp;", (iSc + 1).ToString)

            End If
        Next
        oRadio.buttonset = False
        oRadio.checked = gMasterScanner

        oRadio.toolTip = "When 0 is selected then the ESP32 will find the lowest numbered scanner that is online to be the master.  If a specific master is selected then it will always be master even when not online.  Selecting a specific one may be useful for analysis of system behavior, but for normal use the selection should be 0 to provide the most robust reporting."


        BeaconMasterEntry = oRadio.Build
        oRadio = Nothing
        If gBeaconGroup <> "" Then BeaconMasterEntry &= "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Change will be published to ALL scanners"

        oRadio = Nothing
    End Function

    ''' <summary>
    ''' The two buttons post BeaconRemoveAll and BeaconRemoveUnnamed, which postBackProc publishes
    ''' to the group and applies locally.
    ''' </summary>
    Private Function BeaconMultipleRemoveEntry() As String
        Dim sB As New StringBuilder
        Dim b As clsJQuery.jqButton
        b = New clsJQuery.jqButton(MyPageId & "BeaconRemoveAll", "REMOVEALL", "BLE", False)

        b.toolTip = "Click to remove all beacons from all scanners.  This includes the names of the beacons."
        b.enabled = True
        sB.Append(b.Build())
        sB.Append("&nbsp;")

        b = New clsJQuery.jqButton(MyPageId & "BeaconRemoveUnnamed", "REMOVE UNNAMED", "BLE", False)

        b.toolTip = "Click to remove all beacons that have not been given names from all scanners."
        b.enabled = True
        sB.Append(b.Build())

        If gBeaconGroup <> "" Then sB.Append("<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Change will be published to ALL scanners")

        BeaconMultipleRemoveEntry = sB.ToString
        b = Nothing
        sB = Nothing

    End Function
    Private Function BeaconRejectEntry() As String

        Dim ochk As New clsJQuery.jqCheckBox(MyPageId & "BeaconDisplayOverride", "Show beacons checked in H column of Beacon Location table", "BLE", True, False)
        ochk.checked = gBeaconRejectOverride
        ochk.enabled = True

        ochk.toolTip = "All beacons reported by the scanners are shown in the Beacon Locations table excepted those checkboxed in the H column.  They can be restored for display by using this checkbox."
        BeaconRejectEntry = ochk.Build
        ochk = Nothing

    End Function

    ''' <summary>
    ''' Group-wide command. Topic is &lt;group&gt;/cmnd/&lt;name&gt;, QoS 1, not retained. Nothing
    ''' is sent while the group topic is empty. A setting that is Nothing (Replace gives Nothing for
    ''' an empty INI value) goes out as an empty payload.
    ''' </summary>
    Private Sub PublishBLE(sTopic As String, sPayload As String)
        If gBeaconGroup <> "" Then
            oMQTTClient.Publish(gBeaconGroup & "/cmnd/" & sTopic, System.Text.Encoding.UTF8.GetBytes(If(sPayload, "")), 1, False)
        End If


    End Sub
    ''' <summary>
    ''' Writes one row per slot with a known X, numbered from 1. Rows whose LWT is Offline use the
    ''' non-plugin style. The F8 and F9 ids plus the scanner number post location and gain changes
    ''' back to postBackProc. A failure is logged and leaves a partial table.
    ''' </summary>
    Private Sub AddScannerTable(fs As StringBuilder)
        Dim iLine As Integer


        Try
            With fs
                .Append("<p><table  align='center' frame='void'><tr>")
                .Append(FormatCell("Scanner Locations", "tableheader", "5", "Center"))
                .Append("</tr>")

                .Append("<tr>")
                .Append(FormatCell("Scanner ID", "tableheader", "1", "Center"))
                .Append(FormatCell("LWT", "tableheader", "1", "Center"))
                .Append(FormatCell("XY Location", "tableheader", "1", "Center"))
                .Append(FormatCell("Receiver Gain %", "tableheader", "1", "Center"))
                .Append(FormatCell("Selected for Master Scanner", "tableheader", "1", "Center"))
                .Append("</tr>")
                Dim sStyle, sMasterScanner As String
                iLine = 0
                For iScanner = 0 To arrScannerX.Length - 1
                    If arrScannerX(iScanner) <> "" Then

                        If arrBLEScannerLWT(iScanner) = "Offline" Then
                            sStyle = arrNonPluginStyle(iLine Mod 2)
                        Else
                            sStyle = arrHistoryStyle(iLine Mod 2)
                        End If

                        iLine = iLine + 1
                        .Append("<tr>")
                        .Append(FormatCell(ScannerIdEntry((iScanner + 1).ToString), sStyle, "1", "Center"))
                        .Append(FormatCell(arrBLEScannerLWT(iScanner), sStyle, "1", "Center"))
                        .Append(FormatCell(ScannerLocationColumn((iScanner + 1).ToString, arrScannerX(iScanner) & "," & arrScannerY(iScanner)), sStyle, "1", "Left"))
                        .Append(FormatCell(ScannerGainEntry((iScanner + 1).ToString, arrScannerGain(iScanner)), sStyle, "1", "Left"))
                            sMasterScanner = arrBLEMaster(iScanner)
                        ' Shows the scanner that this slot reports as selected, such as "Scanner
                        ' 2", or stays empty when the slot has not reported one.
                        If sMasterScanner <> "" Then
                            sMasterScanner = "Scanner " & sMasterScanner
                        End If

                        .Append(FormatCell(sMasterScanner, sStyle, "1", "Left"))

                        .Append("</tr>")

                    End If
                Next
                .Append("<tr>")
                .Append(FormatCell("Note that any X.Y change in Scanner Locations table will publish the change to the ONE changed scanner", "tablecell", "5", "Left"))
                .Append("</tr>")
                .Append("</tr></table>")

            End With
        Catch ex As Exception
            hsWritelogEx("zalreVex", "AddScannerTable", ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds oBLEdata from BLEScanList keys of the form root/scanner/name:section:field that
    ''' belong to the selected scanner, one row per name. The reserved names RESULT, CONFIG, STATE,
    ''' CMND, SENSOR and POWER are skipped. Address reports also look up the vendor once per address
    ''' and record it in the INI file. Fields are filled only from reports younger than 24 hours,
    ''' and any such report marks the row Present. iMaxScanner is recomputed first.
    ''' </summary>
    Private Sub GetBLEData()
        Dim iRow As Integer

        Dim sNew As String
        Dim bKnownAddress As Boolean = False
        Dim bRateLimitExceeded As Boolean = False
        Dim iIndex As Integer
        Dim sKeyParts(), sNameParts() As String

        ' Zero-based index of the selected scanner, used to take its own distance payload directly
        ' instead of looking it up.
        Dim iSelect As Integer = CInt(gSelectedScanner) - 1
        iMaxScanner = 0


        ' Starts with one empty element, so the first new name reuses index 0 rather than leaving
        ' a blank row.
        ReDim oBLEdata(0)
        Dim oReport As MqttReport
        For iSc = arrScannerX.Length - 1 To 0 Step -1
            If Not arrScannerX(iSc) = "" Then
                iMaxScanner = iSc
                Exit For
            End If
        Next
        If BLEScanList.Count > 0 Then

            Try
                Dim bStart As Boolean = True
                ' The whole scan runs six times. An exception aborts only the current pass, and
                ' after a 100 ms pause the next pass starts again from the rows already built.
                For i1 = 0 To 5
                    Try
                        For Each sLine In BLEScanList
                            sKeyParts = Split(sLine, "/", -1)
                            ' For example, "BLEScan/1/Kitchen:Location:BeaconX" splits into three
                            ' parts with scanner "1" and name parts "Kitchen", "Location" and
                            ' "BeaconX". Keys of other scanners or other shapes are skipped.
                            If sKeyParts.Length = 3 AndAlso sKeyParts(1) = gSelectedScanner Then
                                sNameParts = Split(sKeyParts(2), ":", -1)
                                If sNameParts.Length = 3 AndAlso sNameParts(0) <> "" AndAlso sNameParts(0) <> "RESULT" AndAlso sNameParts(0) <> "CONFIG" AndAlso sNameParts(0) <> "STATE" AndAlso sNameParts(0).ToUpper <> "CMND" AndAlso sNameParts(0) <> "SENSOR" AndAlso sNameParts(0) <> "POWER" Then

                                    iRow = -1
                                    ' Rows are matched by name. A name not yet present gets a new
                                    ' row with every field empty.
                                    For iIndex = 0 To oBLEdata.Length - 1
                                        If oBLEdata(iIndex).Name = sNameParts(0) Then
                                            iRow = iIndex
                                            Exit For
                                        End If
                                    Next
                                    If iRow = -1 Then

                                        iRow = oBLEdata.Length
                                        If iRow = 1 AndAlso oBLEdata(0).Name = "" Then
                                            iRow = 0

                                        End If

                                        ReDim Preserve oBLEdata(iRow)
                                        oBLEdata(iRow).FOM = ""
                                        oBLEdata(iRow).X = ""
                                        oBLEdata(iRow).Y = ""
                                        oBLEdata(iRow).Vendor = ""
                                        oBLEdata(iRow).Address = ""
                                        oBLEdata(iRow).Power1 = ""
                                        oBLEdata(iRow).Power10 = ""
                                        oBLEdata(iRow).Reject = ""
                                        oBLEdata(iRow).Distance = ""
                                        oBLEdata(iRow).RawRssi = ""
                                        oBLEdata(iRow).FilteredRssi = ""
                                        oBLEdata(iRow).Zone = ""
                                        oBLEdata(iRow).Name = sNameParts(0)
                                        oBLEdata(iRow).Blacklist = ""
                                        oBLEdata(iRow).Present = ""

                                    End If
                                    oReport = MQTTReceiveDictionary(sLine)


                                    ' Address reports, except those under Characteristics, either
                                    ' merge into an existing row or start vendor resolution for a
                                    ' new address.
                                    If sNameParts(2) = "Address" AndAlso Not sNameParts(1) = "Characteristics" Then
                                        sNew = oReport.Payload
                                        bKnownAddress = False
                                        For iIndex = 0 To oBLEdata.Length - 1
                                            If iIndex <> iRow AndAlso oBLEdata(iIndex).Address = sNew Then
                                                bKnownAddress = True
                                                Exit For
                                            End If
                                        Next

                                        ' iIndex still holds the matching row because the search
                                        ' exited early. That row takes this row's name if its own
                                        ' name is a 17-character address form, and this row's
                                        ' address is cleared so AddBeaconTable does not show it.
                                        If bKnownAddress Then
                                            If oBLEdata(iIndex).Name.Length = 17 AndAlso oBLEdata(iIndex).Name.Substring(2, 1) = "-" Then
                                                oBLEdata(iIndex).Name = oBLEdata(iRow).Name
                                            End If

                                            oBLEdata(iRow).Address = ""

                                        Else
                                            ' new row
                                            oBLEdata(iRow).Address = sNew
                                            ' The INI value holds "hide,vendor,name". It is cut to
                                            ' at most three fields, and a value with fewer than
                                            ' two fields is replaced by "0,,".
                                            Dim sVendor As String = hs.GetINISetting("Beacon", oBLEdata(iRow).Address, "0,,", "zalreVex.ini")

                                            Dim parts() As String
                                            If sVendor = "" Then
                                                parts = {"0", ""}
                                            Else
                                                parts = Split(sVendor, ",")
                                                If parts.Length < 2 Then
                                                    parts = {"0", "", ""}
                                                ElseIf parts.Length > 2 Then
                                                    ReDim Preserve parts(2)
                                                End If
                                            End If

                                            oBLEdata(iRow).Reject = parts(0)

                                            ' A lookup happens only when the stored vendor is
                                            ' empty or "Try Later"; "Unknown" and real vendor
                                            ' names are kept.
                                            If Not (parts(1) = "Unknown" OrElse (parts(1) <> "" AndAlso parts(1) <> "Try Later")) Then
                                                ' After one reply mentioning 429 in this call, no
                                                ' more requests are made, and the remaining
                                                ' addresses are saved as "Try Later" for a later
                                                ' call.
                                                If bRateLimitExceeded Then
                                                    parts(1) = "Try Later"
                                                Else
                                                    Using WClient As New System.Net.WebClient
                                                        Try


                                                            Dim WData As Byte() = WClient.DownloadData(Replace(hs.GetINISetting("General", BEACONVENDORURL, "https://api.macvendors.com/", MQTT_INI_FILE), Chr(34), "") & oBLEdata(iRow).Address)
                                                            ' Commas in the reply become semicolons, so the
                                                            ' comma-separated INI value keeps its three fields.
                                                            parts(1) = Replace(System.Text.Encoding.ASCII.GetString(WData), ",", ";")
                                                        Catch ex As Exception
                                                            If InStr(ex.Message, "429") > 0 Then
                                                                parts(1) = "Try Later"
                                                                bRateLimitExceeded = True
                                                            Else
                                                                parts(1) = "Unknown"
                                                            End If
                                                        End Try
                                                    End Using


                                                End If
                                                hs.SaveINISetting("Beacon", oBLEdata(iRow).Address, Join(parts, ","), "zalreVex.ini")
                                                oBLEdata(iRow).Vendor = parts(1)

                                            Else
                                                oBLEdata(iRow).Vendor = parts(1)

                                            End If
                                        End If
                                    End If

                                    ' Reports older than 24 hours still create the row but set
                                    ' none of its fields. Present then stays empty and the row's
                                    ' Remove box is disabled.
                                    If DateDiff(DateInterval.Hour, oReport.LastDate, Now()) < 24 Then
                                        oBLEdata(iRow).Present = "1"

                                        If sNameParts(2) = "BeaconFOM" Then
                                            oBLEdata(iRow).FOM = oReport.Payload
                                        ElseIf sNameParts(2) = "BeaconX" Then
                                            oBLEdata(iRow).X = oReport.Payload
                                        ElseIf sNameParts(2) = "BeaconY" Then
                                            oBLEdata(iRow).Y = oReport.Payload
                                        ElseIf sNameParts(2) = "TxPower_1" Then
                                            oBLEdata(iRow).Power1 = oReport.Payload
                                        ElseIf sNameParts(2) = "TxPower_10" Then
                                            oBLEdata(iRow).Power10 = oReport.Payload
                                        ElseIf sNameParts(2) = "Blacklist" Then
                                            oBLEdata(iRow).Blacklist = oReport.Payload
                                        ElseIf sNameParts(2) = "RawRSSI" Then
                                            oBLEdata(iRow).RawRssi = oReport.Payload
                                        ElseIf sNameParts(2) = "FilteredRSSI" Then
                                            oBLEdata(iRow).FilteredRssi = oReport.Payload
                                        ElseIf sNameParts(2) = "Zone" Then
                                            oBLEdata(iRow).Zone = oReport.Payload
                                        ElseIf sNameParts(2) = "BeaconDistance" Then
                                            ' Distance holds one field per scanner slot, each
                                            ' followed by "|". Each field comes from the same key
                                            ' under each scanner whose arrBLEMaster entry is
                                            ' non-empty. With four slots, slots 1 and 2 active and
                                            ' distances 12 and 15, the result is "12|15|||".
                                            Dim sb0 As New StringBuilder
                                            For iq = 0 To arrScannerX.Length - 1
                                                If Not arrBLEMaster(iq) = "" Then

                                                    If iq = iSelect Then
                                                        sb0.Append(oReport.Payload)
                                                    Else
                                                        ' Another scanner's key is built by swapping the
                                                        ' middle part, for example
                                                        ' "BLEScan/2/Kitchen:Location:BeaconDistance".
                                                        Dim sTest As String = sKeyParts(0) & "/" & (iq + 1).ToString & "/" & sKeyParts(2)

                                                        If MQTTReceiveDictionary.ContainsKey(sTest) Then
                                                            sb0.Append(MQTTReceiveDictionary(sTest).Payload)

                                                        End If

                                                    End If

                                                End If

                                                sb0.Append("|")
                                            Next

                                            oBLEdata(iRow).Distance = sb0.ToString
                                            sb0 = Nothing


                                        End If
                                    End If
                                End If
                            End If
                        Next
                        bStart = False
                        ' Tasmota comes back every five minutes so give it five tries to get clean data
                    Catch ex As Exception
                        Thread.Sleep(100)
                    End Try

                Next
            Catch ex As Exception
                hsWritelogEx("zalreVex Debug", "BuilBeaconTable Receive", ex.Message)
            End Try

        End If
    End Sub



    ''' <summary>
    ''' Rebuilds oBLEdata and writes the beacon table, whose columns depend on
    ''' gBeaconTableVerbosity. H, Address, Name and FOM always appear. Above level 0 the R, B, U,
    ''' Vendor and two TX power columns are added, and above level 1 RSSI, filtered RSSI and Zone
    ''' are added. After these come one distance column per scanner slot, then X and Y. Rows are
    ''' sorted by name. A row is shown only when it has an address and is not hidden, unless the
    ''' hide override is on.
    ''' </summary>
    Private Sub AddBeaconTable(fs As StringBuilder)
        Dim sNew, sStyle, sFOM As String
        Dim iFixedColumns, iBeacon, iRow, iColumn, iCel As Integer
        Dim b As New BLEdata
        Dim sAll() As String

        Try

            GetBLEData()
            Dim slTable As New SortedDictionary(Of String, Integer)
            For iRow = 0 To oBLEdata.Length - 1
                ' The row index is appended so that two rows with the same name still get distinct
                ' keys, such as "Kitchen0" and "Kitchen3".
                slTable.Add(oBLEdata(iRow).Name & iRow.ToString, iRow)
            Next

            Dim sAddress As String
            Dim StB As New StringBuilder
            iCel = 0
            Dim slKeys As New Generic.List(Of String)
            If slTable.Count > 0 Then

                With fs
                    .Append("<p><table  align='center' frame='void'><tr>")
                    If gBeaconTableVerbosity = VERBOSITY_STATUS Then
                        iFixedColumns = 6
                        .Append(FormatCell("Hide &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Beacon Locations with Last 24 Hour Data", "tableheader", "4", "Center"))

                    Else
                        If gBeaconTableVerbosity = VERBOSITY_PARAMETERS Then
                            iFixedColumns = 12
                        Else
                            iFixedColumns = 15
                        End If
                        ' The left header spans iFixedColumns-2 columns: 4, 10 or 13 for verbosity 0,
                        ' 1 or 2.
                        .Append(FormatCell("Hide | Remove | Blacklist | UnBlacklist &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Beacon Locations with Last 24 Hour Data", "tableheader", (iFixedColumns - 2).ToString, "Center"))
                    End If
                    ' Spans the scanner columns (iMaxScanner + 1) plus X and Y; for example, three
                    ' scanner slots give a span of 5.
                    .Append(FormatCell("Distance (ft)", "tableheadercenter", (iMaxScanner + 3).ToString, "Center"))

                    .Append("</tr><tr>")
                    .Append(FormatCell("H", "tableheadercenter", "1", "Center"))
                    If gBeaconTableVerbosity > 0 Then

                        .Append(FormatCell(RemoveHeader, "tableheadercenter", "1", "Center"))
                        .Append(FormatCell(BlacklistHeader, "tableheadercenter", "1", "Center"))
                        .Append(FormatCell(UnBlacklistHeader, "tableheadercenter", "1", "Center"))
                    End If
                    .Append(FormatCell("Address", "tableheadercenter", "1", "Center"))
                    If gBeaconTableVerbosity > 0 Then
                        .Append(FormatCell("Vendor", "tableheadercenter", "1", "Center"))
                    End If
                    .Append(FormatCell("Name", "tableheadercenter", "1", "Center"))
                    If gBeaconTableVerbosity > 0 Then
                        .Append(FormatCell("TxPower<br>@1m", "tableheadercenter", "1", "Center"))
                        .Append(FormatCell("TxPower<br>@10m", "tableheadercenter", "1", "Center"))
                    End If

                    If gBeaconTableVerbosity > 1 Then

                        .Append(FormatCell("RSSI", "tableheadercenter", "1", "Center"))
                        .Append(FormatCell("Filt RSSI", "tableheadercenter", "1", "Center"))
                        .Append(FormatCell("Zone", "tableheadercenter", "1", "Center"))

                    End If

                    .Append(FormatCell("FOM", "tableheadercenter", "1", "Center"))
                    ' Scanner columns are numbered 1 to iMaxScanner + 1, so slots below the
                    ' highest known one appear even if they have no location.
                    For iSc = 1 To iMaxScanner + 1
                        .Append(FormatCell(iSc.ToString, "tableheadercenter", "1", "Center"))

                    Next
                    .Append(FormatCell("X", "tableheadercenter", "1", "Center"))
                    .Append(FormatCell("Y", "tableheadercenter", "1", "Center"))
                    .Append("</tr>")

                    For Each iBeacon In slTable.Values
                        b = oBLEdata(iBeacon)
                        If (gBeaconRejectOverride OrElse b.Reject = "0") AndAlso b.Address <> "" Then
                            .Append("<tr>")

                            sStyle = arrHistoryStyle(iCel Mod 2)
                            sNew = Replace(b.Address, ":", "-")

                            iCel += 1


                            .Append(FormatCell(BeaconRejectColumn(sNew, b.Reject), sStyle, "1", "Center"))

                            If gBeaconTableVerbosity > 0 Then
                                ' Remove is enabled only for rows with a report in the last 24
                                ' hours. Blacklist is enabled only when the scanner reports 0, and
                                ' UnBlacklist only when it reports 1.
                                .Append(FormatCell(BeaconButtonColumn(sNew, "Remove", Not (b.Present = ""), "2"), sStyle, "1", "Center"))
                                .Append(FormatCell(BeaconButtonColumn(sNew, "Blacklist", b.Blacklist = "0", "3"), sStyle, "1", "Center"))
                                .Append(FormatCell(BeaconButtonColumn(sNew, "unBlacklist", b.Blacklist = "1", "4"), sStyle, "1", "Center"))
                            End If

                            .Append(FormatCell(BeaconAddressEntry(b.Address), sStyle, "1", "Left"))
                            If gBeaconTableVerbosity > 0 Then
                                .Append(FormatCell(HttpUtility.HtmlEncode(Left(b.Vendor, 17)), sStyle, "1", "Left"))
                            End If
                            .Append(FormatCell(BeaconNameColumn(sNew, b.Name), sStyle, "1", "Left"))

                            If gBeaconTableVerbosity > 0 Then
                                .Append(FormatCell(BeaconPower1Column(sNew, b.Power1), sStyle, "1", "Left"))
                                .Append(FormatCell(BeaconPower10Column(sNew, b.Power10), sStyle, "1", "Left"))

                            End If

                            If gBeaconTableVerbosity > 1 Then
                                .Append(FormatCell(HttpUtility.HtmlEncode(b.RawRssi), sStyle, "1", "Center"))
                                .Append(FormatCell(HttpUtility.HtmlEncode(b.FilteredRssi), sStyle, "1", "Center"))
                                .Append(FormatCell(HttpUtility.HtmlEncode(b.Zone), sStyle, "1", "Center"))

                            End If
                            .Append(FormatCell(HttpUtility.HtmlEncode(b.FOM), sStyle, "1", "Center"))

                            ' A row without distance data gets iMaxScanner + 1 empty cells.
                            ' Otherwise Split returns one field per scanner slot plus a trailing
                            ' empty field from the last "|".
                            ReDim sAll(iMaxScanner)
                            If Not b.Distance = "" Then
                                sAll = Split(b.Distance, "|")
                            Else
                                For iq = 0 To iMaxScanner
                                    sAll(iq) = ""
                                Next
                            End If
                            For iq = 0 To iMaxScanner

                                    .Append(FormatCell(HttpUtility.HtmlEncode(sAll(iq)), sStyle, "1", "Center"))
                            Next



                            .Append(FormatCell(HttpUtility.HtmlEncode(b.X), arrPluginStyle(iCel Mod 2), "1", "Center"))
                            .Append(FormatCell(HttpUtility.HtmlEncode(b.Y), arrPluginStyle(iCel Mod 2), "1", "Center"))
                            .Append("</tr>")
                        End If
                    Next
                End With
            End If
            If gBeaconTableVerbosity > 0 Then
                fs.Append("<tr>")
                ' The footnote spans both header groups: (iFixedColumns-2)+(iMaxScanner+3).
                fs.Append(FormatCell("Note that any change in Beacon Locations table except H column will be published to ALL BLE scanners", "tablecell", (iFixedColumns + iMaxScanner + 1).ToString, "Left"))
                fs.Append("</tr>")
            End If

            fs.Append("</tr></table>")
            slTable = Nothing
        Catch ex As Exception
            hsWritelogEx("zalreVex", "AddBeaconTable", ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Header cell of the R column, wrapped in a div with the same id that the Remove checkbox post
    ''' replaces. It shows a publish button while any row is marked and the letter R otherwise.
    ''' </summary>
    Private Function RemoveHeader() As String
        Dim bPending As Boolean = RemoveList.Count > 0
        Dim sH As StringBuilder

        Dim aB As clsJQuery.jqButton

        Dim sInternal As String

        Dim sb As New StringBuilder

        sb.Append(clsPageBuilder.DivStart("RemoveHeader", ""))

        If bPending = True Then
            aB = New clsJQuery.jqButton(MyPageId & "RemoveButton", "Publish<br>Remove<br>Marked", "BLE", False)
            aB.toolTip = "Click to publish message to scanners to remove all rows marked for removal"
            sb.Append(aB.Build)
            aB = Nothing
        Else
            sb.Append("R")
        End If
        sInternal = sb.ToString
        sb = Nothing
        Return sInternal
    End Function
    ''' <summary>
    ''' Same pattern as RemoveHeader for the B column and BlackList.
    ''' </summary>
    Private Function BlacklistHeader() As String
        Dim bPending As Boolean = BlackList.Count > 0
        Dim sH As StringBuilder

        Dim aB As clsJQuery.jqButton


        Dim sb As New StringBuilder

        sb.Append(clsPageBuilder.DivStart("BlacklistHeader", ""))

        If bPending = True Then
            aB = New clsJQuery.jqButton(MyPageId & "BlacklistButton", "Publish<br>Blacklist<br>Marked", "BLE", False)
            aB.toolTip = "Click to publish message to scanners to blacklist all rows marked"
            sb.Append(aB.Build)
            aB = Nothing
        Else
            sb.Append("B")
        End If
        BlacklistHeader = sb.ToString
        sb = Nothing
    End Function
    ''' <summary>
    ''' Same pattern as RemoveHeader for the U column and UnBlackList.
    ''' </summary>
    Private Function UnBlacklistHeader() As String
        Dim bPending As Boolean = UnBlackList.Count > 0
        Dim sH As StringBuilder

        Dim aB As clsJQuery.jqButton


        Dim sb As New StringBuilder

        sb.Append(clsPageBuilder.DivStart("UnBlacklistHeader", ""))

        If bPending = True Then
            aB = New clsJQuery.jqButton(MyPageId & "UnBlacklistButton", "Publish<br>UnBlacklist<br>Marked", "BLE", False)
            aB.toolTip = "Click to publish message to scanners to unblacklist all rows marked"
            sb.Append(aB.Build)
            aB = Nothing
        Else
            sb.Append("U")
        End If
        UnBlacklistHeader = sb.ToString
        sb = Nothing
    End Function

    ''' <summary>
    ''' Hide checkbox with id F1 plus the dashed address. postBackProc stores its state as field 0
    ''' of the beacon's INI entry.
    ''' </summary>
    Private Function BeaconRejectColumn(sAddress As String, sRejected As String) As String

        Dim ochk As New clsJQuery.jqCheckBox(MyPageId & "F1" & sAddress, "", "BLE", True, False)
        ochk.checked = (sRejected = "1")
        ochk.enabled = True
        ochk.id = "F1" & sAddress


        ochk.toolTip = "Check to hide beacon row from page unless overridden by show all beacons checkbox"
        BeaconRejectColumn = ochk.Build
        ochk = Nothing

    End Function
    ''' <summary>
    ''' Marking checkbox for column 2, 3 or 4. It is always drawn unchecked, and bEnable decides
    ''' whether it can be ticked.
    ''' </summary>
    Private Function BeaconButtonColumn(ByVal sAddress As String, ByVal sButton As String, bEnable As Boolean, sColumn As String) As String
        Dim ochk As New clsJQuery.jqCheckBox(MyPageId & "F" & sColumn & sAddress, "", "BLE", True, False)

        ochk.toolTip = "Click to mark for " & sButton & ".  Publish to ALL BLE scanners will occur when column header button is pushed.nners"
        ochk.checked = False
        ochk.enabled = bEnable

        BeaconButtonColumn = ochk.Build
        ochk = Nothing

    End Function
    ''' <summary>
    ''' The name is editable only above status verbosity. The F5 id posts the new name to the INI
    ''' entry and to the scanners.
    ''' </summary>
    Private Function BeaconNameColumn(sAddress As String, sName As String) As String
        Dim ott As clsJQuery.jqTextBox

        If gBeaconTableVerbosity = VERBOSITY_STATUS Then
            BeaconNameColumn = HttpUtility.HtmlEncode(sName)
        Else

            ott = New clsJQuery.jqTextBox(MyPageId & "F5" & sAddress, "text", sName, "BLE", 13, False)
            ott.dialogCaption = "Enter Friendly name of Beacon"
            ott.toolTip = "The name is used as part of the topic and is used as the label on the beacon chart.  As names are entered they are published to all BLE scanners."
            BeaconNameColumn = ott.Build

            ott = Nothing
        End If

    End Function
    ''' <summary>
    ''' The F6 id posts the 1 m value, which postBackProc pairs with the row's current 10 m value.
    ''' </summary>
    Private Function BeaconPower1Column(sAddress As String, sTxPower As String) As String


        Dim ott As New clsJQuery.jqTextBox(MyPageId & "F6" & sAddress, "text", sTxPower, "BLE", 4, False)


        ott.dialogCaption = "Enter Beacon RSSI @ 1 meter"
            ott.toolTip = "The power is the RSSI measured at 1 meter from the scanner.  It is used to improve the distance measures that affords better X, Y location determination."
            BeaconPower1Column = ott.Build

            ott = Nothing


    End Function
    ''' <summary>
    ''' The F7 id posts the 10 m value, which postBackProc pairs with the row's current 1 m value.
    ''' </summary>
    Private Function BeaconPower10Column(sAddress As String, sTxPower As String) As String


        Dim ott As New clsJQuery.jqTextBox(MyPageId & "F7" & sAddress, "text", sTxPower, "BLE", 4, False)


        ott.dialogCaption = "Enter Beacon RSSI @ 10 meter"
            ott.toolTip = "The power is the RSSI measured at 10 meter from the scanner.  It is used to improve the distance measures that affords better X, Y location determination."
            BeaconPower10Column = ott.Build

            ott = Nothing


    End Function

    ''' <summary>
    ''' The id is F8 plus the 1-based scanner number rather than an address, and the value is shown
    ''' and entered as "X,Y".
    ''' </summary>
    Private Function ScannerLocationColumn(sScannerID As String, sXY As String) As String


        Dim ott As New clsJQuery.jqTextBox(MyPageId & "F8" & sScannerID, "text", sXY, "BLE", 5, False)


        ott.dialogCaption = "Enter New X,Y Location"
            ott.toolTip = "Scanner locations can be changed, but only after the scanner ID is first setup manually (via Tasmota Console) on an individual ESP32 scanner.  Use format X,Y for the two numeric coordinates in range 0 to 100"

            ScannerLocationColumn = ott.Build

            ott = Nothing


    End Function
    ''' <summary>
    ''' The id is F9 plus the scanner number, and the entry is sent only to that scanner.
    ''' </summary>
    Private Function ScannerGainEntry(sScannerID As String, sGain As String) As String


        Dim ott As New clsJQuery.jqTextBox(MyPageId & "F9" & sScannerID, "text", sGain, "BLE", 5, False)


        ott.dialogCaption = "Enter Scanner Receiver Gain %"
        ott.toolTip = "The scanner gain is a percentage of nominal gain to account for the receiver antenna gain and for block effects due to scanner location.  Gains lower than 100 will result in the distance to beacon calculation to be increased by the specified percentage.  Above 100 have the opposite effect."
        ScannerGainEntry = ott.Build

        ott = Nothing


    End Function
    ''' <summary>
    ''' Builds a query for the Payload of MQTT_HISTORY rows whose Topic equals sBeaconTopic and
    ''' whose date lies in the last 24 hours up to now. It then passes the query and Chart1 to
    ''' Database.PopulateBeaconFile. Single quotes in the topic are doubled for the SQL literal.
    ''' Errors are only logged.
    ''' </summary>
    Public Sub GetSelectedBeaconData(sBeaconTopic As String)

        Dim parts() As String = Split(sBeaconTopic, "/")
        Dim sAddress As String = parts(parts.Length - 1)
        Dim tD As DateTime
        Dim dateIdx, topicIdx As Integer
        Dim sb, sbm As StringBuilder


        sbm = New StringBuilder
        sb = New StringBuilder
        Dim dt As DateTime = DateAdd(DateInterval.Day, -1, Now)
        Dim dte As DateTime = Now

        Try

            sbm.Append(" WHERE ")

            sbm.Append("(")
            sbm.Append("(")
            sbm.Append(Database.SQLDateWhereGE(dt))

            sbm.Append(" AND ")
            sbm.Append(Database.SQLDateWhereLT(dte))
            sbm.Append(")")
            sbm.Append(" AND (")
            sbm.Append("Topic ='")
            sbm.Append(Replace(sBeaconTopic, "'", "''"))
            sbm.Append("')")
            Dim theSelect As New StringBuilder
            theSelect.Append("SELECT Payload FROM ")
            theSelect.Append("MQTT_HISTORY")
            If sbm.Length <> " WHERE (".Length Then
                    theSelect.Append(sbm.ToString)
                    theSelect.Append(")")
                End If
                sbm = Nothing
                Dim sSelect As String = theSelect.ToString
                If gDebugLog Then
                    hsWritelog("zalreVex Debug", "GetSelectedBeacon " & sSelect)

                End If
                theSelect = Nothing
                sbm = Nothing
                Database.PopulateBeaconFile(sSelect, Chart1)
        Catch ex As Exception
            hsWritelogEx("zalreVex", "GetSelectedBeacon", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the name of the first row with this address, or an empty string when no row has it.
    ''' </summary>
    Private Function BeaconName(sAddr As String) As String
        BeaconName = ""
        For iRow = 0 To oBLEdata.Length - 1
            If oBLEdata(iRow).Address = sAddr Then
                BeaconName = oBLEdata(iRow).Name
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Draws the 24-hour chart for one beacon name on the selected scanner's topic
    ''' root/scanner/name. The Beacon series is added before GetSelectedBeaconData hands Chart1 to
    ''' the history query. Scanners are then added as fixed-size squares, and MakeScatter saves the
    ''' image. Returns an empty string when the root topic or the name is empty, or when a step
    ''' fails.
    ''' </summary>
    Private Function ScatterUpdate(iReturn As MqttAppModule.ReturnTypes, sBeaconName As String) As String

        Dim sBeaconTopic As String
        Dim sPlotFile As String
        Dim parts() As String
        If gBeaconTopic = "" Then Return ""

        If sBeaconName = "" Then Return ""

        ' With root "BLEScan", scanner "1" and name "Kitchen", the topic is "BLEScan/1/Kitchen".
        parts = {gBeaconTopic, "/", gSelectedScanner, "/", sBeaconName}
        sBeaconTopic = String.Concat(parts)

        Try
            gChartModulo = (gChartModulo + 1) Mod 10

            sPlotFile = "plot" & gChartModulo.ToString & ".png"
            Dim s1 As Series = Chart1.Series.Add("Beacon")

            s1.YAxisType = AxisType.Primary
            s1.XValueType = ChartValueType.Double
            s1.YValueType = ChartValueType.Double
            s1.ChartType = SeriesChartType.Bubble
            s1.BackSecondaryColor = Color.WhiteSmoke
            s1.BackGradientStyle = GradientStyle.None
            s1.Color = Color.WhiteSmoke
            s1.BorderColor = Color.Black
            s1.BorderWidth = 1

            s1.BorderDashStyle = ChartDashStyle.Solid
            s1.EmptyPointStyle.BorderWidth = 0
            s1.EmptyPointStyle.MarkerStyle = MarkerStyle.None

            s1.SmartLabelStyle.Enabled = False
            s1.SmartLabelStyle.AllowOutsidePlotArea = LabelOutsidePlotAreaStyle.No
            s1.MarkerStyle = MarkerStyle.Circle

            GetSelectedBeaconData(sBeaconTopic)

            s1 = Nothing

            Dim s3 As Series = Chart1.Series.Add("Scanner")

            s3.YAxisType = AxisType.Primary
            s3.XValueType = ChartValueType.Double
            s3.YValueType = ChartValueType.Double
            s3.ChartType = SeriesChartType.Bubble
            s3.BackSecondaryColor = Color.WhiteSmoke
            s3.BackGradientStyle = GradientStyle.None
            s3.Color = Color.Yellow
            s3.BorderColor = Color.Black
            s3.BorderWidth = 1

            s3.BorderDashStyle = ChartDashStyle.Solid
            s3.EmptyPointStyle.BorderWidth = 0
            s3.EmptyPointStyle.MarkerStyle = MarkerStyle.None

            s3.SmartLabelStyle.Enabled = False
            s3.SmartLabelStyle.AllowOutsidePlotArea = LabelOutsidePlotAreaStyle.No
            s3.MarkerStyle = MarkerStyle.Square

            ' Scanner squares have a fixed size of 0.5 here, unlike the FOM-based size in the
            ' location chart.
            Dim dScannerSize As Double = 0.5
            Dim iRow As Integer = 0
            Dim dXscan, dYscan As Double

            For iSt = 0 To arrScannerX.Length - 1
                If Not arrScannerX(iSt) = "" Then
                    dXscan = CDbl(arrScannerX(iSt))
                    dYscan = CDbl(arrScannerY(iSt))
                    s3.Points.AddXY(dXscan, dYscan, dScannerSize)
                    s3.Points(iRow).LabelForeColor = Color.Yellow
                    s3.Points(iRow).Font = New Font("Verdana", 8, FontStyle.Regular)
                    s3.Points(iRow).IsValueShownAsLabel = False
                    s3.Points(iRow).Label = (iSt + 1).ToString
                    iRow += 1
                End If
            Next
            s3 = Nothing

            ' The title repeats the name, giving for example "Kitchen (Kitchen) Locations Last
            ' 24hrs".
            Return MakeScatter(iReturn, sBeaconName & " (" & sBeaconName & ")")

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "ScatterUpdate", ex.Message)
            ResetChart()
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same finishing steps as MakeBeacon, with the title built from sBeaconName. The file uses the
    ''' gChartModulo value that ScatterUpdate just advanced.
    ''' </summary>
    Private Function MakeScatter(iReturn As MqttAppModule.ReturnTypes, sBeaconName As String) As String
        Dim sPath As String

        Try
            Dim ca As ChartArea = Chart1.ChartAreas.Add("Default")

            ca.BackColor = Color.RoyalBlue
            ca.BackSecondaryColor = Color.MidnightBlue
            ca.BackGradientStyle = GradientStyle.TopBottom
            ca.BorderColor = Color.RoyalBlue
            ca.BorderDashStyle = ChartDashStyle.Solid
            ca.AxisX.IsStartedFromZero = False
            ca.ShadowOffset = 0
            ca.AxisX.Interval = 10
            ca.AxisX.IntervalAutoMode = IntervalAutoMode.VariableCount
            ca.AxisX.LabelStyle.ForeColor = Color.WhiteSmoke
            ca.AxisX.LabelStyle.Font = New Font("Verdana", 9, FontStyle.Regular)
            ca.AxisX.Enabled = AxisEnabled.Auto
            ca.AxisX.MinorGrid.Enabled = False
            ca.AxisX.MajorGrid.Enabled = True
            ca.AxisX.MinorTickMark.Enabled = True
            ca.AxisX.MajorTickMark.Enabled = True
            ca.AxisX.MajorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisX.MinorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisX.LineColor = Color.WhiteSmoke
            ca.AxisX.Title = "X"
            ca.AxisX.TitleAlignment = StringAlignment.Near
            ca.AxisX.TitleFont = New Font("Verdana", 9, FontStyle.Regular)
            ca.AxisX.TitleForeColor = Color.WhiteSmoke
            ca.AxisX.TitleAlignment = StringAlignment.Center

            ca.AxisY.Interval = 10
            ca.AxisY.Enabled = AxisEnabled.Auto
            ca.AxisY.MinorGrid.Enabled = False
            ca.AxisY.MajorGrid.Enabled = True
            ca.AxisY.MinorTickMark.Enabled = True
            ca.AxisY.MajorTickMark.Enabled = True
            ca.AxisY.MajorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisY.MinorTickMark.LineColor = Color.WhiteSmoke
            ca.AxisY.LineColor = Color.WhiteSmoke
            ca.AxisY.IsStartedFromZero = False
            ca.AxisY.Title = "Y"
            ca.AxisY.TitleFont = New Font("Verdana", 9, FontStyle.Regular)
            ca.AxisY.TitleForeColor = Color.WhiteSmoke
            ca.AxisY.LabelStyle.ForeColor = Color.WhiteSmoke
            ca.AxisY.LabelStyle.Font = New Font("Verdana", 9, FontStyle.Regular)

            ca = Nothing

            With Chart1
                .BackColor = Color.MidnightBlue
                .BackSecondaryColor = Color.MidnightBlue
                .BackHatchStyle = ChartHatchStyle.None
                .BackGradientStyle = GradientStyle.None
                .BorderColor = Color.SlateBlue
                .BorderWidth = 1
                .AntiAliasing = AntiAliasingStyles.All

                Dim t As Title = .Titles.Add("T")
                t.Alignment = ContentAlignment.TopCenter
                t.Font = New Font("Verdana", 12, FontStyle.Regular)
                t.ForeColor = Color.WhiteSmoke


                t.Text = sBeaconName & " Locations Last 24hrs"

                .Width = 600
                .Height = 600

                sPath = gHomeseerPath & slash & "html" & slash & "zalreVex" & slash & "plot" & gChartModulo.ToString & ".png"
                If System.IO.File.Exists(sPath) Then
                    System.IO.File.Delete(sPath)
                End If

                .SaveImage(sPath, ChartImageFormat.Png)
                t = Nothing


            End With
            If iReturn = MqttAppModule.ReturnTypes.HTML Then
                ResetChart()
                Return DisplayChart()
            Else
                ResetChart()
                Return "plot" & gChartModulo & ".png"
            End If


        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "MakeScatter", ex.Message)
            ResetChart()
            Return "<center>Error Generating Scatter Chart " & ex.Message & "</center>"
        End Try


    End Function
    ''' <summary>
    ''' Removes every series and the first chart area and title. Each build adds exactly one area
    ''' and one title, so this leaves Chart1 empty for the next build. Failures are only logged.
    ''' </summary>
    Private Sub ResetChart()
        Try
            Do While Chart1.Series.Count > 0
                Chart1.Series.Remove(Chart1.Series(Chart1.Series.Count - 1))
            Loop
            If Chart1.ChartAreas.Count > 0 Then
                Chart1.ChartAreas.Remove(Chart1.ChartAreas(0))
            End If
            If Chart1.Titles.Count > 0 Then
                Chart1.Titles.Remove(Chart1.Titles(0))
            End If


        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "ResetChart", ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Relative img path to the file last written, numbered by the current gChartModulo, so it must
    ''' be built before the next chart build advances that number.
    ''' </summary>
    Private Function DisplayChart() As String

        Return "<center><p><img src='zalreVex/plot" & gChartModulo.ToString & ".png'></center>"


    End Function
    ''' <summary>
    ''' Checkbox posts carry "checked" when ticked. Any other text, including an empty string,
    ''' counts as unticked.
    ''' </summary>
    Private Function CheckToInteger(sCheck As String) As String
        If sCheck = "checked" Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
End Class
