' Connects the host automation system to an MQTT broker through the IPlugInAPI contract. InitIO
' prepares folders, loads the host's stored triggers and actions, starts the hardware side and
' registers web pages. Device control requests from the host become MQTT publishes, and watched
' device value, string and log changes are queued for a separate consumer. The class provides one
' event action that publishes "Topic=Payload" text and three trigger kinds: topic received, topic
' timeout and broker connection. Triggers and actions are kept in synchronized SortedLists keyed
' "K<UID>_<evRef>" and round-trip to the host as BinaryFormatter bytes in DataIn and DataOut.
Imports System.IO
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Communication
Imports System.Runtime.Serialization.Formatters.Binary
Imports uPLibrary
Imports GALRIRIA.classes

Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI

    ''' <summary>
    ''' Page name passed to every jqTextBox and jqRadioButton built by ActionBuildUI and
    ''' TriggerBuildUI.
    ''' </summary>
    Const Pagename As String = "Events"


    ''' <summary>
    ''' Result of an action lookup. Result False usually comes with ActObj Nothing. GetActions is
    ''' the exception: if Add_Update_Action throws, it returns the new object with Result False.
    ''' </summary>
    Friend Structure strAction
        Dim ActObj As MyMqttAction
        Dim Result As Boolean
    End Structure
    ''' <summary>
    ''' Counts reads of Name, capped at 10. Nothing else in this class reads it.
    ''' </summary>
    Private iStatusCount As Integer = 0

    ''' <summary>
    ''' The numeric values match the host's TANumber for the three trigger kinds (1, 2, 3). Unknown
    ''' (0) marks a lookup that found or built nothing.
    ''' </summary>
    Friend Enum eTriggerType
        OneReceive = 1
        TwoTimeout = 2
        ThreeConnect = 3
        Unknown = 0
    End Enum

    ''' <summary>
    ''' TrigObj holds a MyTrigger1MqttReceive, MyTrigger2MqttTimeout or MyTrigger3MqttConnect, as
    ''' WhichTrigger says. Callers cast on WhichTrigger, so the two must agree.
    ''' </summary>
    Friend Structure strTrigger
        Dim WhichTrigger As eTriggerType
        ''' <summary>
        ''' TriggerFromInfo and TriggerFromData fill this from the stored object's TriggerUID.
        ''' GetTrigs always overwrites it with the host's TrigInfo.UID.
        ''' </summary>
        Dim UID As Integer
        Dim TrigObj As Object
        Dim Result As Boolean
    End Structure

    ''' <summary>
    ''' Builds both lookup lists. The *_Sync lists are the unsynchronized stores, and all reads and
    ''' writes below go through the Synchronized wrappers colTrigs and colActs.
    ''' </summary>
    Public Sub New()
        colTrigs_Sync = New SortedList
        colTrigs = SortedList.Synchronized(colTrigs_Sync)
        colActs_Sync = New SortedList
        colActs = SortedList.Synchronized(colActs_Sync)
    End Sub


    ''' <summary>
    ''' Lets scripts call any public method of this class by name. Unknown names are logged and give
    ''' Nothing, and any exception, including one thrown inside the called method, is logged and
    ''' also gives Nothing.
    ''' </summary>
    Public Function PluginFunction(proc As String, parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginFunction
        Try


            Dim MethodInfo As System.Reflection.MethodInfo
            Dim Type As System.Type
            Type = Me.GetType()
            ' GetMethod(String) matches public methods only and is case-sensitive. A name with
            ' several overloads throws AmbiguousMatchException, which the Catch turns into a log
            ' entry.
            MethodInfo = Type.GetMethod(proc)
            If MethodInfo Is Nothing Then
                hsWritelog("zalreVex", "PluginFunction Method " & proc & " does not exist in this plugin.")
                Return Nothing
            End If

            ' Both methods take the whole parms array as their single parameter. MethodInfo.Invoke
            ' would spread parms over separate parameters, so these two are called directly.
            If proc = "SendMqttMessage" Then
                Return SendMqttMessage(parms)
            ElseIf proc = "RegisterTopicReceivedScript" Then
                Return RegisterTopicReceivedScript(parms)
            End If

            ' For all other methods each element of parms becomes one argument, so the array
            ' length must equal the method's parameter count.
            Return MethodInfo.Invoke(Me, parms)
        Catch ex As Exception
            hsWritelog("zalreVex", "PluginFunction Error in PluginProc: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads any public property by name. parms are the index arguments for indexed properties such
    ''' as TriggerName(1), and are Nothing for plain ones.
    ''' </summary>
    Public Function PluginPropertyGet(proc As String, parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginPropertyGet
        Try


            Dim PropertyInfo As System.Reflection.PropertyInfo
            Dim Type As System.Type
            Type = Me.GetType()

            PropertyInfo = Type.GetProperty(proc)
            If PropertyInfo Is Nothing Then
                hsWritelog("zalreVex", "Property " & proc & " does not exist in this plugin.")
                Return Nothing
            End If

            Return PropertyInfo.GetValue(Me, parms)
        Catch ex As Exception
            hsWritelog("zalreVex", "PluginPropertyGet Error in PluginPropertyGet: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes a property by reflection with no index arguments, so only non-indexed writable
    ''' properties such as ActionAdvancedMode can be set this way. Failures are logged, not thrown.
    ''' </summary>
    Public Sub PluginPropertySet(proc As String, value As Object) Implements HomeSeerAPI.IPlugInAPI.PluginPropertySet
        Try

            Dim PropertyInfo As System.Reflection.PropertyInfo
            Dim Type As System.Type
            Type = Me.GetType()
            PropertyInfo = Type.GetProperty(proc)

            If PropertyInfo Is Nothing Then
                hsWritelog("zalreVex", "Property " & proc & " does not exist in this plugin.")
            End If
            PropertyInfo.SetValue(Me, value, Nothing)
        Catch ex As Exception
            hsWritelog("zalreVex", "PluginPropertySet Error in PluginPropertySet: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the fixed plug-in name. Each read also bumps iStatusCount until it reaches 10.
    ''' </summary>
    Public ReadOnly Property Name As String Implements HomeSeerAPI.IPlugInAPI.Name
        Get
            If iStatusCount < 10 Then iStatusCount += 1
            Return "zalreVex"
        End Get
    End Property

    Public ReadOnly Property HSCOMPort As Boolean Implements HomeSeerAPI.IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property

    Public Function Capabilities() As Integer Implements HomeSeerAPI.IPlugInAPI.Capabilities
        ' Declares the plug-in as an I/O plug-in only.
        Return CType(HomeSeerAPI.Enums.eCapabilities.CA_IO, Integer)
    End Function

    Public Function AccessLevel() As Integer Implements HomeSeerAPI.IPlugInAPI.AccessLevel
        Return 1
    End Function

    ''' <summary>
    ''' Reports OK on every call, without looking at the broker connection or any other state.
    ''' </summary>
    Public Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IPlugInAPI.InterfaceStatus
        Dim es As New HomeSeerAPI.IPlugInAPI.strInterfaceStatus
        es.intStatus = IPlugInAPI.enumInterfaceStatus.OK
        Return es
    End Function

    Public Function SupportsMultipleInstances() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function

    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    Public Function InstanceFriendlyName() As String Implements HomeSeerAPI.IPlugInAPI.InstanceFriendlyName
        InstanceFriendlyName = ""
    End Function

    ''' <summary>
    ''' Runs the one-time startup. It returns the empty ThisVersion on success and the exception
    ''' text when any step throws.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements HomeSeerAPI.IPlugInAPI.InitIO
        Dim ThisVersion As String = ""
        Dim PVersion As String
        Dim HSPIEXE As String
        Try
            ' gIOEnabled makes the block run once per process. A later call skips setup but still
            ' reports success.
            If gIOEnabled = False Then
                gHomeseerPath = My.Application.Info.DirectoryPath

                ' A program path without a backslash is treated as the Linux layout. This choice
                ' sets the separator and the gnuplot executable name used elsewhere.
                If InStr(gHomeseerPath, "\") = 0 Then
                    slash = "/"
                    gLinux = True
                    gGNUPlot = "gnuplot"
                Else
                    slash = "\"
                    gLinux = False
                    gGNUPlot = "wgnuplot.exe"
                    HSPIEXE = gHomeseerPath & slash & "bin" & slash & "zalreVex"
                End If

                ' gDataPath and GNUPath end with the separator, so callers append bare file names.
                ' For example, the move loop below builds gDataPath & fi.Name.
                gDataPath = gHomeseerPath & slash & "Data" & slash & "zalreVex" & slash
                GNUPath = gHomeseerPath & slash & "bin" & slash & "zalreVex" & slash
                ' Always uses forward slashes, whatever separator the host uses; for example,
                ' "C:\HS3" gives "C:/HS3/Data/zalreVex/".
                GNUDataPath = Replace(gHomeseerPath, slash, "/") & "/Data/zalreVex/"

                Try
                    ' Currently runs with a '.' for the decimal delimiter
                    Const Dec As Boolean = True
                    If Dec = True Then
                        gDecimal = "."
                    Else
                        gDecimal = ","
                    End If
                Catch ex As Exception
                    gDecimal = "."
                End Try

                CreateFolders(gHomeseerPath & slash & "Data" & slash & "x")
                CreateFolders(gDataPath & "x")
                CreateFolders(gHomeseerPath & slash & "html" & slash & "x")
                CreateFolders(gHomeseerPath & slash & "html" & slash & "zalreVex" & slash & "x")

                'Move data files from root of "Data" to gDataPath -- treat as one directoryinfo for both source and files
                Try

                        ' Moves legacy "zalreVex*.*" files from the root Data folder into
                        ' gDataPath. If the data folder already has a file of that name, the root
                        ' copy is deleted instead, so the data-folder copy wins. For example,
                        ' Data\zalreVex.ini is deleted when Data\zalreVex\zalreVex.ini exists. An
                        ' exception stops the remaining moves and is logged, and startup carries
                        ' on.
                        Dim di As New IO.DirectoryInfo(gHomeseerPath & slash & "Data")
                        Dim aryFi As IO.FileInfo() = di.GetFiles("zalreVex*.*")
                        Dim d As String = gDataPath
                        Dim fi As IO.FileInfo

                        For Each fi In aryFi
                            If File.Exists(d & fi.Name) Then
                                File.Delete(fi.FullName)
                            Else
                                fi.MoveTo(d & fi.Name)
                            End If
                        Next
                        di = Nothing
                        fi = Nothing
                        aryFi = Nothing

                Catch ex As Exception
                    hsWritelogEx("zalreVex", "Move Data Folder ", ex.Message)
                End Try

                ' Loads the host's stored triggers first, then actions, into colTrigs and colActs.
                ' InitializeTriggers also starts the timeout timers. InitHW(port) runs after both
                ' lists are filled, and the web pages are registered last.
                InitializeTriggers()
                InitializeActions()
                InitHW(port)
                RegisterWebPage(MQTT_PAGE)
                RegisterWebPage(BLE_PAGE)
                RegisterWebPage(MQTT_DOC_PAGE)
                RegisterConfigPage(MQTT_PAGE)
            End If
            ' Both flags are set only when everything above finished. If an exception is thrown
            ' earlier, the Catch returns first and neither flag is set, so the next InitIO call
            ' repeats the setup.
            gIOEnabled = True

            gInitComplete = True

        Catch ex As Exception
            Return ex.Message
        End Try

        Return ThisVersion
    End Function

    ''' <summary>
    ''' Registers a page with the host and adds a menu link for it. Errors are logged and the page
    ''' is left unregistered.
    ''' </summary>
    Sub RegisterWebPage(ByVal link As String, Optional ByVal linktext As String = "", Optional ByVal page_title As String = "")
        Dim wpd As HomeSeerAPI.WebPageDesc
        Try
            ' The page is registered under the plug-in name and Instance before its link
            ' description is built.
            hs.RegisterPage(link, "zalreVex", Instance)

            If linktext = "" Then
                linktext = link
            End If
            ' Underscores become spaces in the visible text. For example, link "My_Page" with no
            ' linktext shows "My Page" followed by Instance, and the title defaults to the same
            ' text.
            linktext = linktext.Replace("_", " ")
            If page_title = "" Then
                page_title = linktext
            End If
            wpd = New HomeSeerAPI.WebPageDesc
            wpd.plugInName = "zalreVex"
            wpd.link = link
            wpd.linktext = linktext & Instance
            wpd.page_title = page_title & Instance
            callback.RegisterLink(wpd)
        Catch ex As Exception
            hsWritelogEx("zalreVex", "RegisterWebPage", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the plug-in's single configuration link, which points at the page given in link
    ''' (MQTT_PAGE at startup).
    ''' </summary>
    Private Sub RegisterConfigPage(ByVal link As String)
        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc
            wpd.link = "zalreVex"
            wpd.linktext = "zalreVex Config"
            wpd.page_title = "zalreVex Config"
            wpd.plugInName = "zalreVex"
            ' This second assignment replaces the "zalreVex" set above, so the registered link
            ' is the argument.
            wpd.link = link
            wpd.plugInInstance = Instance

            callback.RegisterConfigLink(wpd)
        Catch ex As Exception
            hsWritelogEx("zalreVex", "RegisterWebPage", ex.Message)
        End Try
    End Sub

    '--- System controls
    ' 
    Public Function RaisesGenericCallbacks() As Boolean Implements HomeSeerAPI.IPlugInAPI.RaisesGenericCallbacks
        Return True
    End Function

    ''' <summary>
    ''' Formats a packed 0xRRGGBB integer as six upper-case hex digits. Inputs above 16777215 or
    ''' below zero produce a nibble outside 0–15, and Letter then throws IndexOutOfRangeException.
    ''' </summary>
    Private Function DecimalToRGB(ByVal iColor As Integer) As String
        Dim Letter(15) As String
        Letter(0) = "0"
        Letter(1) = "1"
        Letter(2) = "2"
        Letter(3) = "3"
        Letter(4) = "4"
        Letter(5) = "5"
        Letter(6) = "6"
        Letter(7) = "7"
        Letter(8) = "8"
        Letter(9) = "9"
        Letter(10) = "A"
        Letter(11) = "B"
        Letter(12) = "C"
        Letter(13) = "D"
        Letter(14) = "E"
        Letter(15) = "F"
        ' Assumes RGB, decimal value up to 16777215
        ' HtmlColor = R * 256 * 256 + G * 256 + B

        Dim R, G, B, Leftover As Integer


        ' Worked example: 16711935 gives R = 255 with remainder 255, then G = 0 with remainder
        ' 255, so B = 255. Each byte is then split by 16 into two nibbles, giving "FF00FF".
        R = Math.DivRem(iColor, 65536, Leftover)
        G = Math.DivRem(Leftover, 256, Leftover)
        B = Leftover

        Dim R1, R2, G1, G2, B1, B2 As Integer

        B1 = Math.DivRem(B, 16, B2)
        G1 = Math.DivRem(G, 16, G2)
        R1 = Math.DivRem(R, 16, R2)

        Return (Letter(R1) & Letter(R2) & Letter(G1) & Letter(G2) & Letter(B1) & Letter(B2))

    End Function

    ''' <summary>
    ''' Host entry point for device control requests. For each control the MqttReport is found by
    ''' ref, a text payload (sCAPI) is built according to StatusType, and CommandControllableDevice
    ''' publishes it. Controls are handled in list order, and an exception stops the rest of the
    ''' list.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl)) Implements HomeSeerAPI.IPlugInAPI.SetIOMulti
        Dim CC As CAPI.CAPIControl
        Dim iRef As Integer = 0
        Dim bNumber As Boolean = False
        Dim sCAPI As String = ""
        Dim sKey As String
        ' Sub process the HomeSeer Action item and save it in our own list
        '
        Try

            For Each CC In colSend

                iRef = CC.Ref
                If gDebugLog Then hsWritelog("zalreVex Debug", "SetIOMulti " & iRef.ToString & ", oCAPI.ControlType=" & CC.ControlType.ToString)

                ' iUpdateStatistics defines when HomeSeer starts up processing statistics.
                ' Statistics processing is disabled to allow all plugins enough time to start up
                ' iStatistics used to force a HomeSeer Statistics update (verbose) in each INI file

                If iRef = gStatisticsParentRef Then
                    ' Any nonzero control value on the statistics parent device turns statistics
                    ' updates on; zero turns them off. The device keeps the value, which InitSettings
                    ' reads at the next start.
                    gUpdateStatistics = (CC.ControlValue <> 0)
                    hs.SetDeviceValueByRef(iRef, CC.ControlValue, True)
                End If

                ' MQTTReceiveRefDictionary maps a device ref to the topic key of
                ' MQTTReceiveDictionary. A ref missing from it falls through to the parent check
                ' below.
                If MQTTReceiveRefDictionary.ContainsKey(iRef) Then

                    ' Ref should be associated with an MQTTReceive
                    ' MQTTRecieveRefDictionary(iRef) provides the Topic key to the MQTTReceive table
                    sKey = MQTTReceiveRefDictionary(iRef)
                    If MQTTReceiveDictionary.ContainsKey(sKey) Then

                        Dim bPublish As Boolean = False
                        Dim oMQTT As MqttReport
                        oMQTT = MQTTReceiveDictionary(sKey)

                        ' condition for topic reporting
                        If oMQTT.StatusType = StatusTypes.Button OrElse oMQTT.StatusType = StatusTypes.List Then
                            bPublish = True
                        End If

                        If bPublish Then
                            ' A template containing "$$value", matched case-insensitively, gets
                            ' the numeric control value. Otherwise the template gets the pair's
                            ' label text.
                            If InStr(oMQTT.Template, "$$value", CompareMethod.Text) > 0 Then

                                ' Double.ToString uses the current culture, so under a
                                ' decimal-comma culture the value 1.5 becomes "1,5".
                                Dim dValue As Double = CC.ControlValue
                                sCAPI = dValue.ToString
                                If oMQTT.Chart Then
                                    ' Chart history is recorded only for reports with Chart set,
                                    ' and only in the numeric branches.
                                    Database.SaveRef(iRef, CC.ControlValue)
                                End If

                            Else
                                sCAPI = CC.Label
                            End If

                        Else

                            ' Handle Control Types appropriately
                            ' status types: value, label, string, on/off, hexadecimal, decimal

                            If oMQTT.StatusType = StatusTypes.Number Then ' This MQTTReceive is saved as a value only # is number
                                Dim dValue2 As Double = CC.ControlValue
                                sCAPI = dValue2.ToString
                                If oMQTT.Chart Then
                                    Database.SaveRef(iRef, CC.ControlValue)
                                End If
                            ElseIf oMQTT.StatusType = StatusTypes.Text Then
                                ' Save the simple string sent by the MQTT device as the HomeSeer device's string value
                                sCAPI = CC.ControlString
                            ElseIf oMQTT.StatusType = StatusTypes.ColorXY Then
                                ' convert the CC.ControlString RGB to decimal and JSON structure
                                sCAPI = RGB_Dec(CC.ControlString)
                            ElseIf oMQTT.StatusType = StatusTypes.ColorPicker Then
                                ' ColorPicker controls arrive as bare hex such as "ff8000" and are
                                ' sent as "#ff8000".
                                sCAPI = "#" & CC.ControlString
                            Else
                                hsWritelog("zalreVex", "SetIOMulti Control type " & CC.ControlType.ToString & " not recognized for device " & iRef.ToString)
                                ' An unrecognized status type ends the whole call, so controls
                                ' after this one in colSend are not processed.
                                Exit Sub
                            End If

                        End If
                            ' sCAPI is the raw value; CommandControllableDevice wraps it in the
                            ' report's template and picks the topic.
                            CommandControllableDevice(iRef, sCAPI)
                    End If

                Else
                    ' Not a device from the MQTTReceive table -- may be a parent VSPair device
                    If ParentDictionary.ContainsValue(iRef) Then
                            ' Command Parent with Label
                            sCAPI = CC.Label
                            CommandControllableDevice(iRef, sCAPI)
                    End If

                End If

            Next

        Catch ex As Exception
            ' Logs the ref and the last built value. The remaining controls in colSend are
            ' dropped.
            hsWritelogEx("zalreVex Debug", "SetIOMulti Ref=" & iRef.ToString & ", bNumber=" & bNumber.ToString & ", Value=" & sCAPI, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Converts an *HEX* string representing an RGB color to BRANELOR-formatted JSON color command. Do not use this
    ''' method on strings containing decimal-formatted RGB color data as it will not work correctly in
    ''' that case.
    ''' </summary>
    ''' <param name="sRGB"></param>
    ''' <returns></returns>
    Private Function RGB_Dec(ByVal sRGB As String) As String
        ' Each pair of hex digits becomes a decimal 0–255. For example, "ff8000" yields
        ' {"color":{"r":255,"g":128,"b":0}}. Input that is not exactly six characters keeps the
        ' "00" defaults for all three parts. Non-hex characters throw FormatException, which
        ' reaches SetIOMulti's Catch.
        Dim r As String = "00"
        Dim g As String = "00"
        Dim b As String = "00"

        ' HTML colors format for hex: #rrggbb
        ' JSON color format for integer: {r,g,b} Values from 0 to 255
        If sRGB.Length = 6 Then     'commands always sent with hex value like 'ff0000' = red, 00ff00 = green....
            r = Convert.ToInt32(sRGB.Substring(0, 2), 16).ToString()
            g = Convert.ToInt32(sRGB.Substring(2, 2), 16).ToString()
            b = Convert.ToInt32(sRGB.Substring(4, 2), 16).ToString()
        End If
        Return "{" & Chr(34) & "color" & Chr(34) & ":{" & Chr(34) & "r" & Chr(34) & ":" & r & "," & Chr(34) & "g" & Chr(34) & ":" & g & "," & Chr(34) & "b" & Chr(34) & ":" & b & "}}"
    End Function
    ''' <summary>
    ''' Publishes one control value for a device in the receive table, then queues a refresh record
    ''' for it. Refs outside MQTTReceiveRefDictionary do nothing.
    ''' </summary>
    Private Sub CommandControllableDevice(ByVal iRef As Integer, ByVal sCAPI As String)
        Dim Sensor, PubTopic As String
        Dim rp As MqttAppModule.RefreshPair
        ' With no broker client the request is silently dropped, with no log entry and no refresh
        ' record.
        If oMQTTClient Is Nothing Then

            Exit Sub
        End If
        Try
            If MQTTReceiveRefDictionary.ContainsKey(iRef) Then

                ' Ref should be associated with an MQTTReceive
                ' MQTTreceivedicRefDictionary(iRef) provides the Topic key to the MQTTReceive table
                Sensor = MQTTReceiveRefDictionary(iRef)
                Dim oMQTT As MqttReport
                oMQTT = MQTTReceiveDictionary(Sensor)
                With oMQTT
                    ' A non-empty Template is expanded around sCAPI by ExpandedPayload. Without a
                    ' template, the raw value is the payload.
                    If .Template <> "" Then
                        Sensor = ExpandedPayload(.Template, oMQTT, True, sCAPI)
                    Else
                        Sensor = sCAPI
                    End If
                    ' If the expanded Topic is empty, the report's Source is used. If both are
                    ' empty, nothing is published, but the debug log and refresh record still
                    ' follow.
                    PubTopic = ExpandedTopic(.Topic, oMQTT)
                    If PubTopic = "" Then PubTopic = .Source
                    If PubTopic <> "" Then
                        ' StatPublish receives topic, payload and History before the broker
                        ' publish, using the same values.
                        StatPublish(PubTopic, Sensor, .History)

                            ' Uses the per-report QOS and Retain, not the plug-in defaults that
                            ' HandleAction uses.
                            oMQTTClient.Publish(PubTopic, System.Text.Encoding.UTF8.GetBytes(Sensor), .QOS, .Retain)

                    End If
                    If gDebugLog Then hsWritelog("zalreVex Debug", "CommandControllableDevice " & PubTopic & "=" & Sensor)
                End With

                ' The refresh record is keyed by the device ref as text and stamped in 24-hour
                ' "yyyy-MM-dd HH:mm:ss" form, for example "2024-01-31 14:05:09" for that moment.
                rp = New MqttAppModule.RefreshPair
                rp.Key = iRef.ToString
                rp.LastDate = Now.ToString("yyyy-MM-dd HH:mm:ss")
                rp.Payload = Sensor

                AddToSendRefreshQueue(rp)

            End If
        Catch ex As Exception
            ' Only the ref and command are logged; the exception text is not.
            hsWritelog("zalreVex Debug", "CommandControllableDevice Ref=" & iRef.ToString & ", Command=" & sCAPI)
        End Try
    End Sub


    ''' <summary>
    ''' Saves state when the host stops. A failure while saving is logged and does not stop
    ''' gShutdown from being set.
    ''' </summary>
    Public Sub ShutdownIO() Implements HomeSeerAPI.IPlugInAPI.ShutdownIO
        'Verified that this event occurs when HS stops
        hsWritelog("zalreVex Debug", "Shutdown IO")
        Try
            Try
                ' Clearing the client first makes any later CommandControllableDevice or
                ' SendMqttMessage call exit early.
                oMQTTClient = Nothing
                Dim sb As New StringBuilder
                ' Saves LastTriggerStringDictionary as key=value pairs joined by "|". For example,
                ' entries a/b→1 and c→on are saved as "a/b=1|c=on".
                If LastTriggerStringDictionary.Count > 0 Then

                    Dim bFirst As Boolean = True
                    For Each kvp As KeyValuePair(Of String, String) In LastTriggerStringDictionary
                        If Not bFirst Then
                            sb.Append("|")
                        End If
                        bFirst = False
                        sb.Append(kvp.Key)
                        sb.Append("=")
                        sb.Append(kvp.Value)
                    Next
                Else
                    ' An empty dictionary saves two double-quote characters instead of an empty
                    ' value.
                    sb.Append(Chr(34))
                    sb.Append(Chr(34))
                End If

                hs.SaveINISetting("General", "LASTTRIGGERS", sb.ToString, "zalreVex.ini")
                sb = Nothing

                ' Host devices and events are saved before the plug-in's message dictionaries. An
                ' exception in either skips what follows it in this block.
                hs.SaveEventsDevices()
                Database.SaveMessageDictionaries()
            Catch ex As Exception
                hsWritelog("zalreVex", "ShutdownIO could not save devices")
            End Try

            gShutdown = True
        Catch ex As Exception
            hsWritelog("zalreVex", "Error ending zalreVex Plug-In")
        End Try
    End Sub

    ''' <summary>
    ''' Host notification handler. It picks a device ref and new value from VALUE_CHANGE,
    ''' STRING_CHANGE or "Device Control" log events. When the device is watched, it queues the ref
    ''' and value for a consumer on another thread. Nothing is published here directly.
    ''' </summary>
    Public Sub HSEvent(ByVal EventType As HomeSeerAPI.Enums.HSEvent, ByVal parms() As Object) Implements HomeSeerAPI.IPlugInAPI.HSEvent
        Dim iRefApplies As Integer
        Dim sChangedValue As String
        Try
            ' Debug logging joins EventType and every parameter with "| ".
            If gDebugLog Then
                Dim sb As New StringBuilder
                sb.Append(EventType.ToString)
                For i As Integer = 0 To parms.Length - 1
                    sb.Append("| ")
                    sb.Append(parms(i).ToString)
                Next
                hsWritelog("zalreVex Debug", "HSEvent " & sb.ToString)
                sb = Nothing
            End If

            ' Value changes copy parms(2) into sChangedValue; "0" stays only when nothing is
            ' queued.
            sChangedValue = "0"
            Dim bPublish As Boolean = False
            If EventType = HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE Then  ' Device Changed By API

                ' For VALUE_CHANGE the device ref is parms(4) and the new value is parms(2). Only
                ' refs in MQTTSendDictionary are considered.
                iRefApplies = parms(4)
                If MQTTSendDictionary.ContainsKey(iRefApplies) Then
                    With MQTTSendDictionary(iRefApplies)
                        ' An accepted device is queued when its ChangeType includes value
                        ' changes (1, 3, 5, 6); string changes (64 below) need 2, 3, 5 or 7.
                        ' Chart and gDeviceHistoryAll queue every value change of a listed
                        ' device for its chart history.
                        If gDeviceHistoryAll OrElse .Chart _
                            OrElse (.Accept AndAlso (.ChangeType = EventChangeType.ValueChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.ValueAndLogChange OrElse .ChangeType = EventChangeType.AnyChange)) Then

                            ' Boolean with one value setting -- could be enhanced
                            sChangedValue = parms(2).ToString
                            bPublish = True
                        End If
                    End With
                End If

            ElseIf EventType = HomeSeerAPI.Enums.HSEvent.STRING_CHANGE Then     ' Device Changed by Client

                ' For STRING_CHANGE the ref is parms(3) and the new string is parms(2). Here Chart
                ' and gDeviceHistoryAll do not force queuing, so only an accepted device with a
                ' string-type ChangeType is queued.
                iRefApplies = parms(3)
                If MQTTSendDictionary.ContainsKey(iRefApplies) Then
                    With MQTTSendDictionary(iRefApplies)
                        If .Accept AndAlso (.ChangeType = EventChangeType.StringChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.StringAndLogChange OrElse .ChangeType = EventChangeType.AnyChange) Then

                            sChangedValue = parms(2).ToString
                            bPublish = True
                        End If
                    End With
                End If

            ElseIf EventType = HomeSeerAPI.Enums.HSEvent.LOG Then   ' Log Event
                ' For LOG events, parms(2) is the log type and parms(3) is the message text, which
                ' is split on single spaces.
                Dim sType As String = parms(2)
                If sType = "Device Control" Then

                    Dim saDevice() As String
                    saDevice = Split(parms(3), " ")

                    ' index 1 = branelor0
                    ' index 2 = 1a
                    ' index 6 = "Off"
                    ' Build a key from index 1/2/3
                    ' Look it up in LogDeviceDictionary to get device
                    If saDevice.Length > 6 Then
                        ' The key joins tokens 1, 2 and 3 with nothing between them. For example,
                        ' tokens "A", "1a" and "X" make "A1aX". The key must be in
                        ' LogDeviceDictionary to give a ref.
                        Dim sLogDevice As String = saDevice(1) & saDevice(2) & saDevice(3)
                        If LogDeviceDictionary.ContainsKey(sLogDevice) Then
                            iRefApplies = LogDeviceDictionary(sLogDevice)
                            If saDevice(6).Length > 2 Then

                                ' Build the sChangedValue by removing the first and last quotes "Off"
                                sChangedValue = saDevice(6).Substring(1, saDevice(6).Length - 2)
                                bPublish = True
                            End If
                        End If

                    End If

                End If

            End If

            ' Queues a (ref, value) pair only when one of the branches above accepted the event.
            If bPublish Then
                ' Add object to Event Queue

                Dim HSEventArgs As New KeyValuePair(Of Integer, String)(iRefApplies, sChangedValue)
                ' Enqueue and Set happen under the queue's SyncRoot, so the consumer never sees
                ' the signal without the item.
                SyncLock oHSEventCollection.SyncRoot
                    oHSEventCollection.Enqueue(HSEventArgs)
                    oEventQueueWaiting.Set()
                End SyncLock

            End If

        Catch ex As Exception
            hsWritelogEx("zalreVex", "HSEvent", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polling is not supported; the host gets Nothing for every device.
    ''' </summary>
    Public Function PollDevice(ByVal dvref As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo Implements HomeSeerAPI.IPlugInAPI.PollDevice
        ' zalreVex does not support polling
        Return Nothing
    End Function

    ' Return the "device pages", HTML pages that shows the settings for a particular device
    Public Function GenPage(ByVal link As String) As String Implements HomeSeerAPI.IPlugInAPI.GenPage

        Return Nothing
    End Function

    Public Function PagePut(ByVal data As String) As String Implements HomeSeerAPI.IPlugInAPI.PagePut
        ' No PUT commands used by this page
        Return Nothing
    End Function

    ' Return the "Web Page" HTML
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements HomeSeerAPI.IPlugInAPI.GetPagePlugin

        ' Serves the plug-in's web pages. Each request gets a page object stored in
        ' WebPageDictionary under a time-based PageId, which PostBackProc later uses to route
        ' postbacks. This method only adds entries and never removes them.
        Dim PageId As String

        If pageName = "MQTT Doc" Then
            ' gShowHelp is set when the "MQTT Doc" page is requested and is not cleared here.
            gShowHelp = True
        End If

        ' PageId is "I" plus the 12-hour clock time hhmmssfff. For example, 14:05:09.123 gives
        ' "I020509123". Two requests with the same id, in the same millisecond or twelve hours
        ' apart, share the stored page object.
        PageId = "I" & Replace(Replace(Now.ToString("hh:mm:ss.fff"), ":", ""), ".", "")
        ' "BLE" gets a BLEASP page. Every other page name, including unknown ones, is served by
        ' MQTTASP, so the final Return is never reached.
        If pageName = "BLE" Then
            Dim ASP As BLEASP
            If WebPageDictionary.ContainsKey(PageId) Then
                ASP = WebPageDictionary(PageId)
            Else
                ASP = New BLEASP
                ASP.PageId = PageId
                WebPageDictionary.Add(PageId, ASP)
            End If
            Return ASP.GetPagePlugin(pageName, user, userRights, queryString)

        Else
            Dim ASP As MQTTASP
            If WebPageDictionary.ContainsKey(PageId) Then
                ASP = WebPageDictionary(PageId)
            Else
                ASP = New MQTTASP
                ASP.PageId = PageId
                WebPageDictionary.Add(PageId, ASP)
            End If
            Return ASP.GetPagePlugin(pageName, user, userRights, queryString)
        End If

        Return "Unknown Page " & pageName
    End Function

    ''' <summary>
    ''' Routes a postback to the first stored page object whose PageId occurs anywhere in the posted
    ''' data. It calls that object's postBackProc late-bound and returns "" when no id matches.
    ''' </summary>
    Public Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements HomeSeerAPI.IPlugInAPI.PostBackProc

        ' Makes a postback call for each page that is pulled in the page() routine in our web pages
        For Each kvp As KeyValuePair(Of String, Object) In WebPageDictionary
            If InStr(data, kvp.Key) > 0 Then
                If Not kvp.Value Is Nothing Then
                    Return kvp.Value.postBackProc(pageName, data, user, userRights)
                End If
            End If
        Next

        Return ""
    End Function

#Region "Add Events"

    ''' <summary>
    ''' The plug-in offers no event conditions, so the host never treats its triggers as conditions.
    ''' </summary>
    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.HasConditions
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Condition is always False and writes are ignored.
    ''' </summary>
    Public Property Condition(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.Condition
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            'nop
        End Set
    End Property

#End Region

#Region "Devices"

    ''' <summary>
    ''' Device config support is reported on, but ConfigDevice below returns an empty page.
    ''' </summary>
    Public Function SupportsConfigDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDevice
        Return True
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Public Function SupportsAddDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsAddDevice
        Return True
    End Function

    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn Implements HomeSeerAPI.IPlugInAPI.ConfigDevicePost
        ' CallbackOnce is returned for every post, whatever the data.
        Return HomeSeerAPI.Enums.ConfigDevicePostReturn.CallbackOnce
    End Function

    ' Respond with the configuration web page for this device
    ' User and userRights give the user's name and rights
    ' new is true if this is a brand new device just created by the user
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements HomeSeerAPI.IPlugInAPI.ConfigDevice
        ' Device configuration web page is implemented in MQTTASP
        Return ""
    End Function

#End Region

#Region "Search"

    ''' <summary>
    ''' Search is not supported; the host gets Nothing.
    ''' </summary>
    Public Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As HomeSeerAPI.SearchReturn() Implements HomeSeerAPI.IPlugInAPI.Search
        Return Nothing
    End Function

#End Region

#Region "Speak Proxy"

    Public Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String) Implements HomeSeerAPI.IPlugInAPI.SpeakIn
        ' Do nothing

    End Sub

#End Region

#Region "Action"


    ''' <summary>
    ''' The plug-in has one action, so only TANumber 1 with a positive event ref counts as valid.
    ''' </summary>
    Friend Function ValidActionInfo(ByVal ActionInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        If ActionInfo.TANumber <> 1 Then Return False
        If ActionInfo.evRef <= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Looks up a cached action by the UID/event-ref key and returns it with Result True. Any miss
    ''' returns Result False with no object.
    ''' </summary>
    Friend Function ActionFromInfo(ByVal ActionInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As strAction
        Dim LookUp As String = ""

        ' The key is "K" followed by the UID, "_" and the event ref; for example, UID 12 and
        ' evRef 7 give "K12_7". Add_Update_Action, TriggerFromInfo and
        ' Add_Update_Trigger build keys the same way.
        LookUp = "K" & ActionInfo.UID.ToString & "_" & ActionInfo.evRef.ToString

        If colActs IsNot Nothing Then
            ' The non-generic SortedList indexer returns Nothing for a missing key. If the entry
            ' is removed between ContainsKey and the read, sa is Nothing and the method reports a
            ' miss instead of throwing.
            If colActs.ContainsKey(LookUp) Then

                ' Check for the nothing type to prevent Error when key value has been removed without threading protection
                Dim sa As MyMqttAction = Nothing
                sa = colActs(LookUp)
                If Not sa Is Nothing Then
                    ActionFromInfo.ActObj = sa
                    ActionFromInfo.Result = True
                    Exit Function
                End If
            End If
        End If
        ActionFromInfo.Result = False
        ActionFromInfo.ActObj = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Backing value for ActionAdvancedMode; the host sets it, and nothing in this class reads it
    ''' otherwise.
    ''' </summary>
    Private mvarActionAdvanced As Boolean

    Public Property ActionAdvancedMode() As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionAdvancedMode
        Get
            Return mvarActionAdvanced
        End Get
        Set(ByVal value As Boolean)
            mvarActionAdvanced = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the edit box for an action's "Topic=Payload" text. The box id must match the key
    ''' ActionProcessPostUI searches for.
    ''' </summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionBuildUI
        'display/put query for the topic=payload text to be sent

        Dim sMessage As String
        Dim stVarId As String

        ' GetActions may create and cache an empty action when neither the list nor DataIn holds
        ' one, so showing the editor registers the action.
        Dim actMQTT As strAction = GetActions(ActInfo, ActInfo.DataIn)
        If Not actMQTT.Result Then Return "Unknown Mqtt Action"

        Dim ThisAction As MyMqttAction = actMQTT.ActObj
        If ThisAction Is Nothing Then Return "Unknown Mqtt Action"

        stVarId = ThisAction.ActionUID.ToString

        ' Use label as the text box ID used between client and server
        sMessage = ThisAction.MqttMessage

        ' The id is "MqttAction_" + ActionUID + sUnique. For example, UID 12 with sUnique "a1"
        ' gives "MqttAction_12a1". The box is 80 characters wide.
        Dim cTxtbox As New clsJQuery.jqTextBox("MqttAction_" & stVarId & sUnique, "", sMessage, Pagename, 80, True)

        Dim statusBuild As New StringBuilder
        statusBuild.Append("Enter with format Topic=Payload")
        statusBuild.Append(cTxtbox.Build())

        Return statusBuild.ToString
    End Function

    ''' <summary>
    ''' An action counts as configured when its text contains "=". An empty or Nothing MqttMessage
    ''' makes InStr return 0, so the result is False.
    ''' </summary>
    Public Function ActionConfigured(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionConfigured
        Dim actMQTT As strAction = GetActions(ActInfo, ActInfo.DataIn)
        If actMQTT.ActObj Is Nothing Then Return False
        Dim ThisAction As MyMqttAction = actMQTT.ActObj
        Return InStr(ThisAction.MqttMessage, "=") > 0
    End Function

    Public Function ActionReferencesDevice(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionReferencesDevice
        Return False
    End Function

    ''' <summary>
    ''' Describes the action by splitting at the first "=". The result is "" when no action object
    ''' is found.
    ''' </summary>
    Public Function ActionFormatUI(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionFormatUI
        Dim actMQTT As strAction = GetActions(ActInfo, ActInfo.DataIn)
        If Not actMQTT.ActObj Is Nothing Then
            Dim oAction As MyMqttAction = actMQTT.ActObj
            Dim ms As String = oAction.MqttMessage
            oAction = Nothing
            Dim stb As New StringBuilder
            ' Example: "home/light=ON" has "=" at position 11. Substring(0, 10) gives topic
            ' "home/light" and Substring(11) gives payload "ON".
            Dim n As Integer = InStr(ms, "=")
            If n = 0 Then
                stb.Append("No action because not entered as Topic=Payload")
            Else
                stb.Append("Send Mqtt Message Topic ")
                stb.Append(Chr(34))
                stb.Append(ms.Substring(0, n - 1))
                stb.Append(Chr(34))
                stb.Append(" with Payload ")
                stb.Append(Chr(34))
                stb.Append(ms.Substring(n))
                stb.Append(Chr(34))
            End If
            Return stb.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Only action number 1 has a name; any other number gets "".
    ''' </summary>
    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.ActionName
        Get
            If ActionNumber = 1 Then
                Return "Send Mqtt Message"
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Saves an action edited in the UI. The posted "Topic=Payload" text goes into the cached
    ''' action, which is serialized into DataOut for the host to store.
    ''' </summary>
    Public Function ActionProcessPostUI(ByVal PostData As Specialized.NameValueCollection, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.ActionProcessPostUI
        'The action is serialized into a byte array and sent back to the server using the DataOut parameter

        Dim stmreturn As New HomeSeerAPI.IPlugInAPI.strMultiReturn
        Dim sActionUID As String = ActInfo.UID.ToString
        stmreturn.sResult = ""
        ' DataOut starts as the incoming bytes, so a post without the action's key returns the
        ' stored action unchanged.
        stmreturn.DataOut = ActInfo.DataIn
        stmreturn.TrigActInfo = ActInfo
        If PostData Is Nothing Then Return stmreturn
        If PostData.Count < 1 Then Return stmreturn

        With PostData
            Try
                Dim sKey As String
                Dim bFound As Boolean = False


                Dim sTopic As String = ""
                Dim sPayload As String = ""

                For Each sKey In .Keys
                    If sKey Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sKey.Trim) Then Continue For

                    ' The first key containing "MqttAction_" + UID wins, and its value is the
                    ' whole "Topic=Payload" text.
                    If InStr(sKey, "MqttAction_" & sActionUID) > 0 Then
                        bFound = True

                        sPayload = PostData(sKey)
                        Exit For

                    End If

                Next

                If bFound Then
                    ' Create the action object and call the serialization routine

                    Dim ac As strAction = GetActions(stmreturn.TrigActInfo, ActInfo.DataIn)
                    Dim oAction As MyMqttAction = ac.ActObj

                    ' Action Only properties and Trigger Actions
                    With oAction
                        .ActionUID = ActInfo.UID
                        .ActionInfo = ActInfo
                        .MqttMessage = sPayload
                    End With

                    Try
                        ' The object is cached in colActs first and serialized second. If
                        ' serialization fails, the cache holds the new text while DataOut keeps
                        ' the old bytes.
                        Add_Update_Action(oAction)
                        If Not SerializeActionObject(oAction, stmreturn.DataOut) Then
                            stmreturn.sResult = "zalreVex Error, Serialization failed. Signal Action not added."
                        End If
                    Catch ex As Exception
                        hsWritelog("zalreVex", "ActionPostUI " & ex.Message)
                    End Try

                End If

                Return stmreturn
            Catch ex As Exception
                stmreturn.sResult = "ERROR, Exception in ActionPost UI " & ex.Message
                Return stmreturn
            End Try
        End With
        Return stmreturn

    End Function


    ''' <summary>
    ''' Serializes an action with BinaryFormatter and replaces bteOut with the stream's bytes. It
    ''' returns False, after logging, when ObjIn is Nothing or serialization throws.
    ''' </summary>
    Private Function SerializeActionObject(ByRef ObjIn As MyMqttAction, ByRef bteOut() As Byte) As Boolean
        ' convert the object into a byte array
        ' homeseer stores the byte array in the registry
        If ObjIn Is Nothing Then Return False
        Dim m As New MemoryStream
        Dim b As New BinaryFormatter
        Try
            b.Serialize(m, ObjIn)
            ReDim bteOut(m.Length - 1)
            bteOut = m.ToArray
            Return True
        Catch ex As Exception
            hsWritelog("zalreVex", "SerializeOActionbject " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try
    End Function




    ''' <summary>
    ''' Rebuilds an action from stored bytes. It returns False for empty input, for bytes that hold
    ''' another type (InvalidCastException, not logged) and for other errors (logged).
    ''' </summary>
    Private Function DeSerializeActionObject(ByRef bteIn() As Byte, ByRef ObjOut As MyMqttAction) As Boolean
        ' convert the byte array into an object
        ' homeseer stores the byte array in the registry
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        ' ObjOut must be non-Nothing on entry even though it is replaced. Callers therefore pass a
        ' fresh New MyMqttAction.
        If ObjOut Is Nothing Then Return False
        Dim b As New BinaryFormatter
        Dim o As Object
        Try
            ObjOut = Nothing
            Dim m As New MemoryStream(bteIn)
            o = b.Deserialize(m)
            If o Is Nothing Then Return False
            ObjOut = CType(o, MyMqttAction)
            If ObjOut Is Nothing Then Return False
            Return True
        Catch ex As InvalidCastException
            Return False
        Catch ex As Exception
            hsWritelog("zalreVex", "DeserializeActionObject " & ex.Message)
            Return False
        End Try

    End Function

    Public Function ActionCount() As Integer Implements HomeSeerAPI.IPlugInAPI.ActionCount
        Return 1
    End Function

    ''' <summary>
    ''' Runs the action. It splits the stored text at the first "=", replaces $$ codes in the
    ''' payload with dates, times or device data, publishes with the default QoS and retain, and
    ''' records the send. It returns True only after that path completes.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.HandleAction
        'execute the action structure
        Try

            Dim act As strAction = GetActions(ActInfo, ActInfo.DataIn)
            If act.Result Then


                Dim iPos As Integer
                Dim oAction As MyMqttAction
                oAction = act.ActObj
                Dim sMessage As String
                sMessage = oAction.MqttMessage
                ' The topic is everything before the first "=" and the payload is everything
                ' after, so a payload may itself contain "=".
                iPos = InStr(sMessage, "=")   ' topic=payload
                If iPos > 0 Then

                    Dim sPayload As String = sMessage.Substring(iPos)
                    Dim iStart As Integer
                    Dim iStartData As Integer
                    Dim iRef As Integer

                    ' Each pass replaces the first "$$" code. The loop stops when no "$$" is left,
                    ' the code is unknown, or a device code lacks its closing "):". Later codes
                    ' are then left as they are.
                    Do        ' Replace $$ code words with actual status from devices and internals

                        iStart = InStr(sPayload, "$$")
                        If iStart = 0 Then Exit Do

                        ' Searches for "):" starting six characters past the "$$". iStartData is
                        ' the 1-based position of the ":" after ")", or 1 when none is found.
                        iStartData = InStr(iStart + 6, sPayload, "):") + 1

                        Dim sIdentifier As String

                        If iStartData > 1 Then
                            ' Worked example for "$$DVR:(123):" at iStart 1: "):" is found at
                            ' position 11, so iStartData is 12. The identifier is Substring(7, 12
                            ' - 1 - 8 = 3), which is "123".
                            sIdentifier = sPayload.Substring(iStart + 6, iStartData - iStart - 8)

                        Else
                            sIdentifier = ""
                        End If

                        Dim sType As String

                        ' The four characters after "$$", upper-cased, select the code. For
                        ' example, "$$dvr:(...)" gives "DVR:". A payload too short for four
                        ' characters throws, and the action is logged and reports False.
                        sType = sPayload.Substring(iStart + 1, 4).ToUpper

                        Select Case sType
                            Case "DATE"
                                ' "$$DATE" (six characters) is replaced by the long date and
                                ' "$$TIME" by the long time. Both use the current culture.
                                sPayload = sPayload.Substring(0, iStart - 1) & Now.ToString("D") & sPayload.Substring(iStart + 5)
                            Case "TIME"
                                sPayload = sPayload.Substring(0, iStart - 1) & Now.ToString("T") & sPayload.Substring(iStart + 5)
                            ' The third letter selects how the device is found: C by device code,
                            ' A by address and R by numeric ref. A missing "):" ends the
                            ' substitutions.
                            Case "DVC:", "DSC:", "DTC:"
                                If iStartData = 1 Then Exit Do
                                iRef = hs.DeviceExistsCode(sIdentifier)
                            Case "DTA:", "DSA:", "DVA:"
                                If iStartData = 1 Then Exit Do
                                iRef = hs.DeviceExistsAddress(sIdentifier, False)

                            Case "DTR:", "DSR:", "DVR:"
                                If iStartData = 1 Then Exit Do
                                ' Val reads leading digits only. For example, "123abc" gives 123,
                                ' and a non-numeric identifier gives 0.
                                iRef = Val(sIdentifier)
                            Case Else
                                Exit Do
                        End Select
                        ' The second letter selects the data: V for value, S for status text, T
                        ' for string. DATE and TIME give "A" and "I" here; they are already
                        ' replaced above, so they are skipped.
                        Dim sCommand  As String = sType.Substring(1, 1)
                        If sCommand <> "A" AndAlso sCommand <> "I" Then

                            If hs.DeviceExistsRef(iRef) Then
                                If sCommand = "V" Then
                                    Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                                    If Not dv Is Nothing Then
                                        sIdentifier = dv.devValue(hs).ToString
                                    Else
                                        sIdentifier = ""
                                    End If
                                ElseIf sCommand = "S" Then
                                    Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                                    If Not dv Is Nothing Then
                                        ' S gives the value-status pair text shown for the
                                        ' device's current value.
                                        sIdentifier = hs.DeviceVSP_GetStatus(iRef, dv.devValue(hs), ePairStatusControl.Status)   ' This is PairControlStatus
                                    Else
                                        sIdentifier = ""
                                    End If
                                ElseIf sCommand = "T" Then
                                    sIdentifier = hs.DeviceString(iRef)
                                Else
                                    sIdentifier = "?"
                                End If
                            Else
                                ' A device that is not found, or an unknown data letter, is
                                ' written into the payload as "?".
                                sIdentifier = "?"
                            End If
                            ' Splices the text in place of the whole "$$...:(id):" code. The
                            ' payload after the closing ":" is kept, so "t=$$DVR:(123):C" becomes
                            ' "t=" followed by the value and "C".
                            sPayload = sPayload.Substring(0, iStart - 1) & sIdentifier & sPayload.Substring(iStartData)
                        End If
                    Loop
                    
                    Dim sTopic As String = sMessage.Substring(0, iPos - 1)

                    If sTopic <> "" Then
                            ' A blank topic skips the publish, but the counters, last-publish
                            ' fields and refresh record below are still updated.
                            oMQTTClient.Publish(sTopic, System.Text.Encoding.UTF8.GetBytes(sPayload), gDefaultQOS, gDefaultRetain)

                    End If
                    If gDebugLog Then hsWritelog("zalreVex Debug", "Handle Action " & sTopic & "=" & sPayload)
                    ' The counters and the last topic and payload are updated for every run that
                    ' reaches this point.
                    gPublishCount += 1
                    gPublishCountToday += 1
                    gLastPublishTopic = sTopic
                    gLastPublishPayload = sPayload
                    Dim rp As New MqttAppModule.RefreshPair
                    ' The refresh key is the ref from the last device code replaced, or 0 when the
                    ' payload had none.
                    rp.Key = iRef.ToString
                    rp.LastDate = Now.ToString("yyyy-MM-dd HH:mm:ss")
                    rp.Payload = sPayload

                    AddToSendRefreshQueue(rp)

                    Return True
                Else
                    hsWritelog("zalreVex", "HandleAction MQTT Message " & sMessage & " does not contain = topic/payload separator")
                End If


            End If

            ' Also reached when GetActions finds nothing or the text has no "=". An exception is
            ' logged and the implicit Function result False is returned.
            Return False

        Catch ex As Exception
            hsWritelogEx("zalreVex", "HandleAction", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Finds or creates the action for an event in three stages. It first looks in colActs by UID
    ''' and evRef, then decodes DataIn, then creates an empty action for valid info. Only the
    ''' created action is added to colActs here.
    ''' </summary>
    Private Function GetActions(ByVal ActionInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByRef DataIn() As Byte) As strAction
        Dim bAddAction As Boolean = False
        If ValidActionInfo(ActionInfo) Then

            GetActions = ActionFromInfo(ActionInfo)
            If GetActions.Result Then
                Dim ea As MyMqttAction = GetActions.ActObj
                If Not ea Is Nothing Then
                    GetActions = Nothing
                    GetActions.ActObj = ea
                    GetActions.Result = True
                    Return GetActions
                End If
            End If
        End If

        If Not bAddAction Then
            ' Only byte arrays longer than 20 are decoded, and an action whose ActionUID is 0 is
            ' rejected.
            If DataIn IsNot Nothing AndAlso DataIn.Length > 20 Then
                GetActions = ActionFromData(DataIn)
                If GetActions.Result Then
                    Dim oDataAction As MyMqttAction = GetActions.ActObj
                    If Not oDataAction Is Nothing Then
                        If Not oDataAction.ActionUID = 0 Then
                            GetActions = Nothing
                            GetActions.ActObj = oDataAction
                            GetActions.Result = True
                            Return GetActions
                        End If
                    End If
                End If
            End If
        End If

        If Not bAddAction Then
            ' A valid info with nothing cached or stored gets a new action with empty text. It is
            ' cached at once so later lookups find it by key.
            If ValidActionInfo(ActionInfo) Then
                Dim ea2 As New MyMqttAction
                ea2.ActionUID = ActionInfo.UID
                ea2.ActionInfo = ActionInfo
                Try
                    Add_Update_Action(ea2)
                Catch ex As Exception
                    GetActions = Nothing
                    GetActions.ActObj = ea2
                    GetActions.Result = False
                    Return GetActions
                End Try
                GetActions = Nothing
                GetActions.ActObj = ea2
                GetActions.Result = True
                Return GetActions
            End If
        End If

        GetActions = Nothing
        GetActions.ActObj = Nothing
        GetActions.Result = False
        Return GetActions

    End Function

    ''' <summary>
    ''' Wraps DeSerializeActionObject in a strAction. Nothing, empty or undecodable data gives
    ''' Result False with no object.
    ''' </summary>
    Friend Function ActionFromData(ByRef Data() As Byte) As strAction
        Dim bResult As Boolean
        ActionFromData.Result = False
        If Data Is Nothing Then
            Return ActionFromData
        End If
        If Data.Length < 1 Then
            Return ActionFromData
        End If

        bResult = False
        Dim oAction As New MyMqttAction
        Try
            bResult = DeSerializeActionObject(Data, oAction)
        Catch ex As Exception
            bResult = False
        End Try

        If bResult Then
            ActionFromData.ActObj = oAction
            ActionFromData.Result = True
            Return ActionFromData
        Else
            ActionFromData.ActObj = Nothing
            ActionFromData.Result = False
            Return ActionFromData
        End If

        Return ActionFromData
    End Function

    ''' <summary>
    ''' Loads every action the host has stored for the plug-in into colActs. Actions decoded from
    ''' DataIn reach the cache only through this call.
    ''' </summary>
    Private Sub InitializeActions()
        Dim ActionInfoArray() As HomeSeerAPI.IPlugInAPI.strTrigActInfo
        ActionInfoArray = callback.GetActions("zalreVex")
        Dim ActionInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo
        Dim act As strAction
        For Each ActionInfo In ActionInfoArray
            act = GetActions(ActionInfo, ActionInfo.DataIn)
            If act.Result Then
                If Not act.ActObj Is Nothing Then
                    Add_Update_Action(act.ActObj)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Caches an action under "K" + ActionUID + "_" + ActionInfo.evRef, replacing any earlier
    ''' entry. Objects that are not MyMqttAction are ignored.
    ''' </summary>
    Private Sub Add_Update_Action(ByVal Act As Object)
        If Act Is Nothing Then Exit Sub

        Dim LookUp As String = ""

        Dim oAction As MyMqttAction = Nothing

        Try
            oAction = CType(Act, MyMqttAction)
        Catch ex As Exception
            oAction = Nothing
        End Try

        If Not oAction Is Nothing Then

            ' ActionUID below 1 is ignored, so an unset action is never cached.
            If oAction.ActionUID < 1 Then Exit Sub
            LookUp = "K" & oAction.ActionUID.ToString & "_" & oAction.ActionInfo.evRef.ToString
            ' SortedList.Add throws on a duplicate key, so an existing entry is removed first to
            ' turn the add into a replace.
            If colActs.ContainsKey(LookUp) Then
                SyncLock colActs.SyncRoot
                    colActs.Remove(LookUp)
                End SyncLock
            End If
            colActs.Add(LookUp, oAction)
            Exit Sub
        End If

    End Sub

#End Region

#Region "Trigger"

    ''' <summary>
    ''' Valid trigger info needs a positive evRef and TANumber 1, 2 or 3. Exit Function returns the
    ''' default False for evRef 0 or below.
    ''' </summary>
    Friend Function ValidTrigInfo(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        If (TrigInfo.evRef <= 0) Then Exit Function
        If (TrigInfo.TANumber > 0) AndAlso (TrigInfo.TANumber < 4) Then
            Return True
        Else
            Return False
        End If
    End Function 'ValidTrigInfo


    ''' <summary>
    ''' Looks up a cached trigger by the UID/evRef key and reports its kind from the object's
    ''' runtime type. A missing key, a Nothing entry or any other type gives Unknown.
    ''' </summary>
    Friend Function TriggerFromInfo(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As strTrigger
        Dim LookUp As String = ""

        LookUp = "K" & TrigInfo.UID.ToString & "_" & TrigInfo.evRef.ToString
        If colTrigs IsNot Nothing Then
            If colTrigs.ContainsKey(LookUp) Then
                ' Check for the nothing type to prevent Error when key value has been removed without threading protection
                Dim oa As Object = Nothing
                oa = colTrigs(LookUp)
                If Not oa Is Nothing Then
                    TriggerFromInfo.Result = False
                    ' The UID set here is replaced below by the stored object's own TriggerUID.
                    TriggerFromInfo.UID = TrigInfo.UID
                    If TypeOf oa Is MyTrigger1MqttReceive Then
                        TriggerFromInfo.WhichTrigger = eTriggerType.OneReceive
                        TriggerFromInfo.TrigObj = oa
                        TriggerFromInfo.UID = CType(oa, MyTrigger1MqttReceive).TriggerUID
                        TriggerFromInfo.Result = True
                        If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerTrigFromInfo ID=" & oa.TriggerUID.ToString & ", Topic=" & oa.SourceAddress & ", Payload=" & oa.Payload)

                        Return TriggerFromInfo
                    ElseIf TypeOf oa Is MyTrigger2MqttTimeout Then

                        TriggerFromInfo.WhichTrigger = eTriggerType.TwoTimeout
                        TriggerFromInfo.TrigObj = oa
                        TriggerFromInfo.UID = CType(oa, MyTrigger2MqttTimeout).TriggerUID
                        TriggerFromInfo.Result = True
                        Return TriggerFromInfo

                    ElseIf TypeOf oa Is MyTrigger3MqttConnect Then

                        TriggerFromInfo.WhichTrigger = eTriggerType.ThreeConnect
                        TriggerFromInfo.TrigObj = oa
                        TriggerFromInfo.UID = CType(oa, MyTrigger3MqttConnect).TriggerUID
                        TriggerFromInfo.Result = True
                        Return TriggerFromInfo
                    End If
                End If

            End If
        End If
        TriggerFromInfo.WhichTrigger = eTriggerType.Unknown
        TriggerFromInfo.Result = False
        TriggerFromInfo.TrigObj = Nothing
        Return TriggerFromInfo
    End Function 'TriggerFromInfo


    ''' <summary>
    ''' Decoding for timeout triggers. It follows the same rules as the receive and connect versions
    ''' below: empty input or a Nothing ObjOut gives False, and a wrong stored type gives False
    ''' without logging.
    ''' </summary>
    Private Function DeSerializeTimeoutTrigger(ByRef bteIn() As Byte, ByRef ObjOut As MyTrigger2MqttTimeout) As Boolean

        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False
        Dim b As New BinaryFormatter

        Try
            ObjOut = Nothing
            Dim m As New MemoryStream(bteIn)
            Dim Ob As MyTrigger2MqttTimeout
            ' any legacy timout triggers 
            Ob = CType(b.Deserialize(m), MyTrigger2MqttTimeout)
            If Ob Is Nothing Then Return False
            ObjOut = Ob
            If ObjOut Is Nothing Then Return False
            Return True
        Catch ex As InvalidCastException
            Return False
        Catch ex As Exception
            hsWritelog("zalreVex", "DeSerializeTimeoutTrigger " & ex.Message)
            Return False
        End Try

    End Function

    Private Function DeSerializeReceiveTrigger(ByRef bteIn() As Byte, ByRef ObjOut As MyTrigger1MqttReceive) As Boolean

        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False
        Dim b As New BinaryFormatter  ' Binary Formatter will IGNORE the new properties and use the prior set

        Try
            ObjOut = Nothing
            Dim m As New MemoryStream(bteIn)
            Dim OR1 As MyTrigger1MqttReceive
            OR1 = CType(b.Deserialize(m), MyTrigger1MqttReceive)
            If OR1 Is Nothing Then Return False
            ObjOut = OR1
            If ObjOut Is Nothing Then Return False
            Return True
        Catch ex As InvalidCastException
            Return False
        Catch ex As Exception
            hsWritelog("zalreVex", "DeSerializeReceiveTrigger " & ex.Message)
            Return False
        End Try

    End Function
    Private Function DeSerializeConnectTrigger(ByRef bteIn() As Byte, ByRef ObjOut As MyTrigger3MqttConnect) As Boolean

        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False
        Dim b As New BinaryFormatter  ' Binary Formatter will IGNORE the new properties and use the prior set

        Try
            ObjOut = Nothing
            Dim m As New MemoryStream(bteIn)
            Dim OR1 As MyTrigger3MqttConnect
            OR1 = CType(b.Deserialize(m), MyTrigger3MqttConnect)
            If OR1 Is Nothing Then Return False
            ObjOut = OR1
            If ObjOut Is Nothing Then Return False
            Return True
        Catch ex As InvalidCastException
            Return False
        Catch ex As Exception
            hsWritelog("zalreVex", "DeSerializeConnectTrigger " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Each SerializeXTrigger function converts its trigger type to bytes with BinaryFormatter and
    ''' replaces bteOut with the stream's bytes. Errors are logged and return False.
    ''' </summary>
    Private Function SerializeReceiveTrigger(ByRef ObjIn As MyTrigger1MqttReceive, ByRef bteOut() As Byte) As Boolean

        If ObjIn Is Nothing Then Return False

        Dim m As New MemoryStream
        Dim b As New BinaryFormatter
        Try
            b.Serialize(m, ObjIn)
            ReDim bteOut(m.Length - 1)
            bteOut = m.ToArray

            Return True
        Catch ex As Exception
            hsWritelog("zalreVex", "SerializeReceiveTrigger " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try

    End Function


    Private Function SerializeTimeoutTrigger(ByRef ObjIn As MyTrigger2MqttTimeout, ByRef bteOut() As Byte) As Boolean

        If ObjIn Is Nothing Then Return False

        Dim m As New MemoryStream
        Dim b As New BinaryFormatter
        Try
            b.Serialize(m, ObjIn)
            ReDim bteOut(m.Length - 1)
            bteOut = m.ToArray
            Return True
        Catch ex As Exception
            hsWritelog("zalreVex", "SerializeTimeoutTrigger " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try

    End Function

    Private Function SerializeConnectTrigger(ByRef ObjIn As MyTrigger3MqttConnect, ByRef bteOut() As Byte) As Boolean

        If ObjIn Is Nothing Then Return False

        Dim m As New MemoryStream
        Dim b As New BinaryFormatter
        Try
            b.Serialize(m, ObjIn)
            ReDim bteOut(m.Length - 1)
            bteOut = m.ToArray
            Return True
        Catch ex As Exception
            hsWritelog("zalreVex", "SerializeConnectTrigger " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Decodes stored trigger bytes by trying receive, then connect, then timeout. The first type
    ''' that deserializes and casts wins. Empty data, or data matching none of the three, returns
    ''' Unknown with Result False.
    ''' </summary>
    Friend Function TriggerFromData(ByRef Data() As Byte) As strTrigger
        ' There is no separate triggerFromData for a single trigger
        Dim bResult As Boolean
        TriggerFromData.WhichTrigger = eTriggerType.Unknown
        TriggerFromData.Result = False
        If Data Is Nothing Then Return TriggerFromData
        If Data.Length < 1 Then Return TriggerFromData
        bResult = False

        Dim a As New MyTrigger1MqttReceive

        Try
            bResult = DeSerializeReceiveTrigger(Data, a)
        Catch ex As Exception
            bResult = False
        End Try

        ' Will use ReceiveTrigger as the default
        ' try this before attempting a timeout trigger

        If bResult Then
            TriggerFromData.WhichTrigger = eTriggerType.OneReceive
            TriggerFromData.TrigObj = a
            TriggerFromData.UID = a.TriggerUID
            TriggerFromData.Result = True
            If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerTriggerFromData ID=" & a.TriggerUID.ToString & ", Topic=" & a.SourceAddress & ", Payload=" & a.Payload)
            Return TriggerFromData
        End If


        ' The connect and timeout attempts run only when the receive attempt failed.
        Dim conn As New MyTrigger3MqttConnect

        Try
            bResult = DeSerializeConnectTrigger(Data, conn)
        Catch ex As Exception
            conn = Nothing
        End Try

        If bResult Then
            TriggerFromData.WhichTrigger = eTriggerType.ThreeConnect
            TriggerFromData.TrigObj = conn
            TriggerFromData.UID = conn.TriggerUID
            TriggerFromData.Result = True
            Return TriggerFromData
        End If


        Dim a1 As New MyTrigger2MqttTimeout

        Try
            bResult = DeSerializeTimeoutTrigger(Data, a1)
        Catch ex As Exception
            a1 = Nothing
        End Try

        If bResult Then

            TriggerFromData.WhichTrigger = eTriggerType.TwoTimeout

            TriggerFromData.TrigObj = a1
            TriggerFromData.UID = a1.TriggerUID
            TriggerFromData.Result = True

        End If

        ' Trigger object should be the last test


        Return TriggerFromData
    End Function


    ''' <summary>
    ''' Accepts only trigger numbers 1 and 2. GetTrigs uses it in the fallback for info without a
    ''' valid event ref.
    ''' </summary>
    Friend Function ValidTrig(ByVal TrigIn As Integer) As Boolean
        If (TrigIn > 0) AndAlso (TrigIn < 3) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reports True for every trigger; the timeout trigger is driven by its timer instead.
    ''' </summary>
    Public Function TriggerTrue(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerTrue
        ' Not used by ZALREVEX -- timeout event is driven from a timer process
        Return True
    End Function 'TriggerTrue

    Public ReadOnly Property HasTriggers As Boolean Implements HomeSeerAPI.IPlugInAPI.HasTriggers
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' No trigger has sub-triggers.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements HomeSeerAPI.IPlugInAPI.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.SubTriggerName
        Get
            ' Name for events within the comboboxes of HomeSeer UI
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Stores a trigger under "K" &amp; TriggerUID &amp; "_" &amp; evRef, replacing any entry with that key.
    ''' Objects with a TriggerUID below 1 are ignored. Adding a receive or timeout trigger rebuilds
    ''' the trigger list through BuildTriggerList; adding a connect trigger does not.
    ''' </summary>
    Public Sub Add_Update_Trigger(ByVal Trig As Object)

        ' Specific Trigger object is created by the UI and can be passed in
        ' alternatively, only a trigger info object can be passed in and this routine
        ' will map that to a MyTrigger object

        If Trig Is Nothing Then Exit Sub

        Dim LookUp As String = ""

        Try

            ' Each Add or Update Examines the current object and determines how to best set the Item

            If TypeOf Trig Is MyTrigger1MqttReceive Then

                Dim eiTrig1 As MyTrigger1MqttReceive = Nothing
                Try
                    eiTrig1 = CType(Trig, MyTrigger1MqttReceive)
                Catch ex As Exception
                    eiTrig1 = Nothing
                End Try

                If Not eiTrig1 Is Nothing Then

                    If eiTrig1.TriggerUID < 1 Then Exit Sub
                    ' Receive and connect triggers build their key from their own EvRef; timeout
                    ' triggers use TrigInfo.evRef. The matching field must be set before the call,
                    ' or the object is stored under evRef 0.
                    LookUp = "K" & eiTrig1.TriggerUID.ToString & "_" & eiTrig1.EvRef.ToString
                    ' SortedList.Add throws on a duplicate key, so the old entry is removed first
                    ' to make this a replace.
                    If colTrigs.ContainsKey(LookUp) Then
                        SyncLock colTrigs.SyncRoot
                            colTrigs.Remove(LookUp)
                        End SyncLock
                    End If
                    colTrigs.Add(LookUp, eiTrig1)
                    BuildTriggerList()
                    If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerAddUpdate ID=" & eiTrig1.TriggerUID.ToString & ", Topic=" & eiTrig1.SourceAddress & ", Payload=" & eiTrig1.Payload)

                End If

            ElseIf TypeOf Trig Is MyTrigger2MqttTimeout Then
                Dim eiTrig2 As MyTrigger2MqttTimeout = Nothing
                Try
                    eiTrig2 = CType(Trig, MyTrigger2MqttTimeout)
                Catch ex As Exception
                    eiTrig2 = Nothing
                End Try

                If Not eiTrig2 Is Nothing Then

                    If eiTrig2.TriggerUID < 1 Then Exit Sub
                    LookUp = "K" & eiTrig2.TriggerUID.ToString & "_" & eiTrig2.TrigInfo.evRef.ToString
                    If colTrigs.ContainsKey(LookUp) Then
                        SyncLock colTrigs.SyncRoot
                            colTrigs.Remove(LookUp)
                        End SyncLock
                    End If
                    colTrigs.Add(LookUp, eiTrig2)
                    BuildTriggerList()
                End If

            ElseIf TypeOf Trig Is MyTrigger3MqttConnect Then

                Dim eiTrig3 As MyTrigger3MqttConnect = Nothing
                Try
                    eiTrig3 = CType(Trig, MyTrigger3MqttConnect)
                Catch ex As Exception
                    eiTrig3 = Nothing
                End Try

                If Not eiTrig3 Is Nothing Then

                    If eiTrig3.TriggerUID < 1 Then Exit Sub
                    LookUp = "K" & eiTrig3.TriggerUID.ToString & "_" & eiTrig3.EvRef.ToString
                    If colTrigs.ContainsKey(LookUp) Then
                        SyncLock colTrigs.SyncRoot
                            colTrigs.Remove(LookUp)
                        End SyncLock
                    End If
                    colTrigs.Add(LookUp, eiTrig3)
                End If

            End If

        Catch ex As Exception
            hsWritelog("zalreVex", "Add_Update_Trigger " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Stage 1 looks in colTrigs by UID and evRef. Stage 2 decodes DataIn. Stage 3 creates a new
    ''' trigger of the TANumber kind and caches it. Every success returns the host's TrigInfo.UID as
    ''' UID.
    ''' </summary>
    Private Function GetTrigs(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByRef DataIn() As Byte) As strTrigger
        ' GetTrigs return trig object from  datain if avail;datin gets updated on return to UI
        ' if not avail get the triggerinfo and check its validity
        ' if valid check the hash value for the key/value pair; get it if avail
        ' if valid but not in the hash, create a new one.
        Dim bAddTrigger As Boolean = False
        Dim et As MyTrigger1MqttReceive = Nothing
        Dim eiTrig2 As MyTrigger2MqttTimeout = Nothing
        Dim conn As MyTrigger3MqttConnect = Nothing
        bAddTrigger = False
        Dim eTriggerResult As eTriggerType = eTriggerType.Unknown

        If ValidTrigInfo(TrigInfo) Then

            GetTrigs = TriggerFromInfo(TrigInfo)

            If GetTrigs.WhichTrigger <> eTriggerType.Unknown AndAlso GetTrigs.Result Then
                If GetTrigs.WhichTrigger = eTriggerType.OneReceive Then
                    et = GetTrigs.TrigObj
                    If Not et Is Nothing Then
                        GetTrigs = Nothing
                        GetTrigs.TrigObj = et
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.WhichTrigger = eTriggerType.OneReceive
                        GetTrigs.Result = True

                        If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerGeteTrig ID=" & et.TriggerUID.ToString & ", Topic=" & et.SourceAddress & ", Payload=" & et.Payload)
                        Return GetTrigs
                    End If
                ElseIf GetTrigs.WhichTrigger = eTriggerType.TwoTimeout Then

                    eiTrig2 = GetTrigs.TrigObj
                    If Not eiTrig2 Is Nothing Then
                        GetTrigs = Nothing
                        GetTrigs.TrigObj = eiTrig2
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.WhichTrigger = eTriggerType.TwoTimeout
                        GetTrigs.Result = True
                        Return GetTrigs
                    End If
                ElseIf GetTrigs.WhichTrigger = eTriggerType.ThreeConnect Then

                    conn = GetTrigs.TrigObj
                    If Not conn Is Nothing Then
                        GetTrigs = Nothing
                        GetTrigs.TrigObj = conn
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.WhichTrigger = eTriggerType.ThreeConnect
                        GetTrigs.Result = True
                        Return GetTrigs
                    End If

                End If
            End If

        End If
        ' ensure the configuration gets saved and properly reloaded on next transition.
        If Not bAddTrigger Or eTriggerResult = eTriggerType.Unknown Then

            ' Stored bytes must be longer than 20 and decode to a trigger with a nonzero
            ' TriggerUID. A decoded trigger is returned without being cached; InitializeTriggers
            ' caches it.
            If DataIn IsNot Nothing AndAlso DataIn.Length > 20 Then

                GetTrigs = TriggerFromData(DataIn)

                If GetTrigs.WhichTrigger <> eTriggerType.Unknown AndAlso GetTrigs.Result Then

                    If GetTrigs.WhichTrigger = eTriggerType.OneReceive Then

                        et = CType(GetTrigs.TrigObj, MyTrigger1MqttReceive)
                        If Not et Is Nothing Then
                            If Not et.TriggerUID = 0 Then
                                GetTrigs = Nothing
                                GetTrigs.TrigObj = et
                                GetTrigs.UID = TrigInfo.UID
                                GetTrigs.WhichTrigger = eTriggerType.OneReceive
                                GetTrigs.Result = True
                                If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerGeteTrig2 ID=" & et.TriggerUID.ToString & ", Topic=" & et.SourceAddress & ", Payload=" & et.Payload)
                                Return GetTrigs
                            End If
                        End If
                    ElseIf GetTrigs.WhichTrigger = eTriggerType.TwoTimeout Then

                        eiTrig2 = CType(GetTrigs.TrigObj, MyTrigger2MqttTimeout)
                        If Not eiTrig2 Is Nothing Then
                            If Not eiTrig2.TriggerUID = 0 Then
                                GetTrigs = Nothing
                                GetTrigs.TrigObj = eiTrig2
                                GetTrigs.UID = TrigInfo.UID
                                GetTrigs.WhichTrigger = eTriggerType.TwoTimeout
                                GetTrigs.Result = True
                                Return GetTrigs
                            End If
                        End If
                    ElseIf GetTrigs.WhichTrigger = eTriggerType.ThreeConnect Then

                        conn = CType(GetTrigs.TrigObj, MyTrigger3MqttConnect)
                        If Not conn Is Nothing Then
                            If Not conn.TriggerUID = 0 Then
                                GetTrigs = Nothing
                                GetTrigs.TrigObj = conn
                                GetTrigs.UID = TrigInfo.UID
                                GetTrigs.WhichTrigger = eTriggerType.ThreeConnect
                                GetTrigs.Result = True
                                Return GetTrigs
                            End If
                        End If

                    End If

                End If

            End If
        End If

        ' Valid info with nothing cached or stored creates an empty trigger of the requested kind
        ' and caches it. Receive and connect triggers get EvRef, and timeout triggers get the
        ' whole TrigInfo.
        If Not bAddTrigger Or eTriggerResult = eTriggerType.Unknown Then
            If ValidTrigInfo(TrigInfo) Then
                Dim sDesignator As String = ""
                sDesignator = "K" & TrigInfo.UID.ToString & "_" & TrigInfo.evRef.ToString
                Select Case TrigInfo.TANumber
                    Case 1
                        et = New MyTrigger1MqttReceive
                        et.TriggerUID = TrigInfo.UID
                        et.EvRef = TrigInfo.evRef
                        Try
                            Add_Update_Trigger(et)
                        Catch
                        End Try

                        GetTrigs = Nothing
                        GetTrigs.TrigObj = et
                        GetTrigs.WhichTrigger = eTriggerType.OneReceive
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.Result = True
                        If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerGeteTrig3 ID=" & et.TriggerUID.ToString & ", Topic=" & et.SourceAddress & ", Payload=" & et.Payload)
                        Return GetTrigs
                    Case 2
                        eiTrig2 = New MyTrigger2MqttTimeout
                        With eiTrig2
                            .TriggerUID = TrigInfo.UID
                            .TrigInfo = TrigInfo
                            ' A new timeout trigger treats "now" as its last reception, so its
                            ' countdown starts at creation.
                            .LastReceievedDate = Now
                        End With
                        Try
                            Add_Update_Trigger(eiTrig2)
                        Catch
                        End Try

                        GetTrigs = Nothing
                        GetTrigs.TrigObj = eiTrig2
                        GetTrigs.WhichTrigger = eTriggerType.TwoTimeout
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.Result = True
                        Return GetTrigs
                    Case 3
                        conn = New MyTrigger3MqttConnect
                        With conn
                            .TriggerUID = TrigInfo.UID
                            .EvRef = TrigInfo.evRef
                            .TrigInfo = TrigInfo

                        End With
                        Try
                            Add_Update_Trigger(conn)
                        Catch
                        End Try

                        GetTrigs = Nothing
                        GetTrigs.TrigObj = conn
                        GetTrigs.WhichTrigger = eTriggerType.ThreeConnect
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.Result = True
                        Return GetTrigs

                    Case Else
                        GetTrigs = Nothing
                        GetTrigs.TrigObj = Nothing
                        GetTrigs.WhichTrigger = eTriggerType.Unknown
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.Result = False
                        Return GetTrigs
                End Select
            End If

            ' Info with evRef 0 or below can still produce a receive or timeout trigger. It has no
            ' evRef, so Add_Update_Trigger stores it under key "K<UID>_0".
            If ValidTrig(TrigInfo.TANumber) Then
                Select Case TrigInfo.TANumber
                    Case 1
                        et = New MyTrigger1MqttReceive
                        et.TriggerUID = TrigInfo.UID
                        Try
                            Add_Update_Trigger(et)
                        Catch
                        End Try

                        GetTrigs = Nothing
                        GetTrigs.TrigObj = et
                        GetTrigs.WhichTrigger = eTriggerType.OneReceive
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.Result = True
                        If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerGeteTrig4 ID=" & et.TriggerUID.ToString & ", Topic=" & et.SourceAddress & ", Payload=" & et.Payload)
                        Return GetTrigs
                    Case 2
                        eiTrig2 = New MyTrigger2MqttTimeout
                        eiTrig2.TriggerUID = TrigInfo.UID
                        Try
                            Add_Update_Trigger(eiTrig2)
                        Catch
                        End Try
                        ' Set after caching. The cached entry is the same object, so the flag
                        ' applies to it as well.
                        If TrigInfo.SubTANumber = 2 Then eiTrig2.SubTrigger2 = True

                        GetTrigs = Nothing
                        GetTrigs.TrigObj = eiTrig2
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.WhichTrigger = eTriggerType.TwoTimeout
                        GetTrigs.Result = True
                        Return GetTrigs
                    Case 3
                        conn = New MyTrigger3MqttConnect
                        conn.TriggerUID = TrigInfo.UID
                        Try
                            Add_Update_Trigger(conn)
                        Catch
                        End Try

                        GetTrigs = Nothing
                        GetTrigs.TrigObj = conn
                        GetTrigs.WhichTrigger = eTriggerType.ThreeConnect
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.Result = True
                        Return GetTrigs

                    Case Else
                        GetTrigs = Nothing
                        GetTrigs.TrigObj = Nothing
                        GetTrigs.WhichTrigger = eTriggerType.Unknown
                        GetTrigs.UID = TrigInfo.UID
                        GetTrigs.Result = False
                        Return GetTrigs
                End Select
            End If
        End If

        ' Reached when the info is invalid and ValidTrig rejects its number. The result is Unknown
        ' with Result False.
        GetTrigs = Nothing
        GetTrigs.TrigObj = Nothing
        GetTrigs.WhichTrigger = eTriggerType.Unknown
        GetTrigs.UID = TrigInfo.UID
        GetTrigs.Result = False
        Return GetTrigs
    End Function 'GetTrigs

#End Region

#Region "TriggerUI"

    ' Respond to the UI ITriggers 
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerBuildUI

        ' see ActionBuildUI for additional details

        Try


            ' Trigger 1: topic box (50 wide) and optional payload box (20 wide). The ids
            ' "MqttTopic_" and "MqttPayload_" + UID + sUnique are what TriggerProcessPostUI looks
            ' for.
            If TrigInfo.TANumber = 1 Then

                Dim TrigRes As strTrigger
                ' UID is a every changing counter, evRef is a maybe negative number
                Dim ointTrig1 As MyTrigger1MqttReceive

                TrigRes = GetTrigs(TrigInfo, TrigInfo.DataIn)
                If TrigRes.Result AndAlso TrigRes.WhichTrigger = eTriggerType.OneReceive AndAlso TrigRes.TrigObj IsNot Nothing Then

                    ointTrig1 = Nothing
                    ointTrig1 = CType(TrigRes.TrigObj, MyTrigger1MqttReceive)

                    If Not ointTrig1 Is Nothing Then

                        ' A trigger with Condition set shows no editor.
                        If ointTrig1.Condition Then Return ""

                        Dim sUID As String
                        sUID = TrigInfo.UID.ToString

                        ' Topic Name Input Text Box
                        ' <input name="MqttTopic_{ #}" id="MqttTopic_{ #}"  type="text" value="{string value}">

                        Dim cTxtbox As New clsJQuery.jqTextBox("MqttTopic_" & sUID & sUnique, "", ointTrig1.SourceAddress, Pagename, 50, True)
                        cTxtbox.toolTip = "enter the subscription topic which can include wildcard '#' or '+' syntax"

                        Dim sb1 As New StringBuilder
                        sb1.Append("Mqtt Topic")
                        sb1.Append(cTxtbox.Build())

                        ' Expected payload input box
                        Dim cptxtbox As New clsJQuery.jqTextBox("MqttPayload_" & sUID & sUnique, "", ointTrig1.Payload, Pagename, 20, True)
                        sb1.Append("&nbsp;[optional] and Payload contains")
                        cptxtbox.toolTip = "enter payload text to match or special word 'change' for any change from prior reception"
                        sb1.Append(cptxtbox.Build())
                        If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerBuildUI ID=" & ointTrig1.TriggerUID.ToString & ", Topic=" & ointTrig1.SourceAddress & ", TrigInfoUID= " & TrigInfo.UID.ToString & ", Payload=" & ointTrig1.Payload & ", Unique=" & sUnique)

                        Return sb1.ToString
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End If

            ' Trigger 2: topic box (80 wide) and a 4-character minutes box, posted as
            ' "MqttTimeout_" + UID + sUnique.
            If TrigInfo.TANumber = 2 Then

                Dim TrigRes As strTrigger
                ' UID is a every changing counter, evRef is a maybe negative number
                Dim ointTrig2 As MyTrigger2MqttTimeout

                TrigRes = GetTrigs(TrigInfo, TrigInfo.DataIn)
                If TrigRes.Result AndAlso TrigRes.WhichTrigger = eTriggerType.TwoTimeout AndAlso TrigRes.TrigObj IsNot Nothing Then

                    ointTrig2 = Nothing
                    ointTrig2 = CType(TrigRes.TrigObj, MyTrigger2MqttTimeout)

                    If Not ointTrig2 Is Nothing Then
                        If ointTrig2.Condition Then Return ""


                        Dim sUID As String
                        sUID = TrigInfo.UID.ToString
                        Dim sb As New StringBuilder

                        ' Topic Name Input Text Box
                        ' <input name="MqttTopic_{ #}" id="MqttTopic_{ #}"  type="text" value="{string value}">
                        Dim cTxtbox As New clsJQuery.jqTextBox("MqttTopic_" & sUID & sUnique, "", ointTrig2.SourceAddress, Pagename, 80, True)

                        Dim sTimeStamp As String = ""
                        ' A timeout of 0 shows an empty box instead of "0".
                        If ointTrig2.Timeout <> 0 Then sTimeStamp = ointTrig2.Timeout.ToString

                        Dim ctxtbox2 As New clsJQuery.jqTextBox("MqttTimeout_" & sUID & sUnique, "", sTimeStamp, Pagename, 4, True)

                        sb.Append("MQTT Topic")
                        sb.Append(cTxtbox.Build())
                        sb.Append("&nbsp;not received within&nbsp;")
                        sb.Append(ctxtbox2.Build())
                        sb.Append(" Minutes")

                        Return sb.ToString
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End If

            ' Trigger 3: a radio choice posted as "MqttConnect_" + UID + sUnique. Any other
            ' TANumber gets an empty editor.
            If TrigInfo.TANumber = 3 Then
                Dim TrigRes As strTrigger

                TrigRes = GetTrigs(TrigInfo, TrigInfo.DataIn)

                If TrigRes.Result AndAlso TrigRes.WhichTrigger = eTriggerType.ThreeConnect AndAlso TrigRes.TrigObj IsNot Nothing Then

                    Dim ointConn As MyTrigger3MqttConnect

                    ointConn = Nothing
                    ointConn = CType(TrigRes.TrigObj, MyTrigger3MqttConnect)

                    If Not ointConn Is Nothing Then
                        If ointConn.Condition Then Return ""


                        Dim sUID As String
                        Dim sConnect As String
                        sUID = TrigInfo.UID.ToString
                        Dim rConnect As New clsJQuery.jqRadioButton("MqttConnect_" & sUID & sUnique, Pagename, True)
                        If ointConn.Connected Then
                            sConnect = "1"
                        Else
                            sConnect = "0"
                        End If

                        ' Value "0" means disconnect and "1" means connect. TriggerProcessPostUI
                        ' reads only "1" as connected.
                        rConnect.values.Add("Disconnects from Broker", "0")
                        rConnect.values.Add("Connects to Broker", "1")
                        If sConnect = "0" Then
                            rConnect.checked = "0"
                        Else

                            rConnect.checked = "1"
                        End If

                        Return rConnect.Build
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If

            Else
                Return ""
            End If

        Catch ex As Exception
            hsWritelogEx("zalreVex", "TriggerUI", ex.Message)
            Return ""
        End Try

    End Function

    '  This routine determines it the event is properly configured
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerConfigured
        Get
            ' Receive triggers need a topic. Timeout triggers need a topic and a positive number
            ' of minutes. Connect triggers are always configured, and an unknown trigger is not.
            Dim ts As strTrigger
            Dim evrec1 As MyTrigger1MqttReceive
            Dim evtim2 As MyTrigger2MqttTimeout

            ts = GetTrigs(TrigInfo, TrigInfo.DataIn)

            If ts.TrigObj Is Nothing Then Return False

            If ts.WhichTrigger = eTriggerType.OneReceive Then
                evrec1 = CType(ts.TrigObj, MyTrigger1MqttReceive)
                Return (Not evrec1.SourceAddress = "")
            ElseIf ts.WhichTrigger = eTriggerType.TwoTimeout Then
                evtim2 = CType(ts.TrigObj, MyTrigger2MqttTimeout)

                Return ((Not evtim2.SourceAddress = "") And evtim2.Timeout > 0)

            ElseIf ts.WhichTrigger = eTriggerType.ThreeConnect Then


                    Return True

            End If

            Return False
        End Get
    End Property


    Public Function TriggerReferencesDevice(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerReferencesDevice
        Return False
    End Function

    ''' <summary>
    ''' Describes the trigger for the event list and returns "" when GetTrigs yields no known kind.
    ''' </summary>
    Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerFormatUI
        ' Formatted string value to display the event for the web page
        Dim ts As strTrigger
        Dim evrec1 As MyTrigger1MqttReceive
        Dim evtim2 As MyTrigger2MqttTimeout

        ts = GetTrigs(TrigInfo, TrigInfo.DataIn)

        If ts.WhichTrigger = eTriggerType.OneReceive Then
            evrec1 = CType(ts.TrigObj, MyTrigger1MqttReceive)
            If evrec1.Payload = "" Then
                Return "MQTT Topic " & Chr(34) & evrec1.SourceAddress & Chr(34) & " received"
            Else
                Return "MQTT Topic " & Chr(34) & evrec1.SourceAddress & Chr(34) & " received with Payload " & Chr(34) & evrec1.Payload & Chr(34)
            End If

        ElseIf ts.WhichTrigger = eTriggerType.TwoTimeout Then
            evtim2 = CType(ts.TrigObj, MyTrigger2MqttTimeout)
            ' Example: topic "home/door" with 15 minutes reads: MQTT Topic "home/door" not
            ' received within 15 minutes.
            Return "MQTT Topic " & Chr(34) & evtim2.SourceAddress & Chr(34) & " not received within " & evtim2.Timeout.ToString & " minutes"

        ElseIf ts.WhichTrigger = eTriggerType.ThreeConnect Then
            Dim evconn As MyTrigger3MqttConnect
            evconn = CType(ts.TrigObj, MyTrigger3MqttConnect)

            If Not evconn.Connected Then
                Return "HS Disconnects from MQTT Broker"
            Else
                Return "HS Connects to MQTT Broker"
            End If

        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Names for trigger numbers 1–3; any other number gets "".
    ''' </summary>
    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.TriggerName
        Get
            If TriggerNumber = 1 Then Return "Mqtt Topic Received"
            If TriggerNumber = 2 Then Return "Mqtt Topic Timeout"
            If TriggerNumber = 3 Then Return "Mqtt Broker Connection"
            Return ""
        End Get
    End Property

    ' Parse POST DATA.
    Public Function TriggerProcessPostUI(ByVal PostData As Specialized.NameValueCollection, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.TriggerProcessPostUI

        ' the system passes a complete trig info
        ' the PostData dictionary contains a list of checkboxes, pull downs , text items with the corresponding values
        ' The incoming "sKey" defines the keyname parsed from the dictionary
        ' stmreturn tracks success, failure, display data change, and the serialized trigger object.

        Dim stmreturn As New HomeSeerAPI.IPlugInAPI.strMultiReturn

        ' stin is used to uniquely associate the postitem back to the function in the UI
        Dim stin As String = TrigInfo.UID.ToString ' This is the number associated with the trigger (and action) at the top of the list

        ' DataOut starts as the stored bytes, so a post that changes nothing returns them
        ' unchanged.
        stmreturn.sResult = ""
        stmreturn.DataOut = TrigInfo.DataIn  ' Updated trigger object to return

        stmreturn.TrigActInfo = TrigInfo

        Dim TrigRes As strTrigger = GetTrigs(stmreturn.TrigActInfo, TrigInfo.DataIn)
        ' If GetTrigs cannot produce a trigger, DataOut is cleared and the message is returned to
        ' the host.
        If Not TrigRes.Result Then
            stmreturn.DataOut = Nothing
            stmreturn.sResult = "No trigger object was created by zalreVex - not enough information provided."
            Return stmreturn
        End If

        If PostData Is Nothing Then Return stmreturn
        If PostData.Count < 1 Then Return stmreturn

        With PostData

            Try
                Dim sKey As String

                Dim bEventDetectedTopic As Boolean = False
                Dim bEventDetectedConnect As Boolean = False
                Dim bEventDetectedTimeout As Boolean = False

                Dim bEventDetectedPayload As Boolean = False
                Dim bConnected As Boolean = False

                Dim sTopic As String = ""
                Dim sPayload As String = ""


                Dim sTimeout As String = ""


                '  Note each loop to find that portion of the command associated with the key
                For Each sKey In .Keys
                    ' Every key is checked against all four prefixes, and a later matching key
                    ' overwrites an earlier value. The match is by substring, with the trigger's
                    ' UID directly after the prefix.
                    If sKey Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sKey.Trim) Then Continue For

                    'sKey = MqttTopic_{ #}
                    If InStr(sKey, "MqttTopic_" & stin) > 0 Then
                        bEventDetectedTopic = True
                        sTopic = PostData(sKey)
                    End If
                    If InStr(sKey, "MqttTimeout_" & stin) > 0 Then
                        bEventDetectedTimeout = True
                        sTimeout = PostData(sKey)
                    End If
                    If InStr(sKey, "MqttPayload_" & stin) > 0 Then
                        bEventDetectedPayload = True
                        sPayload = PostData(sKey)
                    End If

                    If InStr(sKey, "MqttConnect_" & stin) > 0 Then
                        bEventDetectedConnect = True
                        ' Only the posted value "1" means connected; anything else means
                        ' disconnected.
                        bConnected = (PostData(sKey) = "1")
                    End If
                Next

                ' Nothing is saved unless a topic box or the connect radio was posted. A payload-
                ' or timeout-only post returns the old bytes.
                If bEventDetectedTopic OrElse bEventDetectedConnect Then

                    ' all of these routines do the add/update with the object updated thru reference from the serialized object
                    Dim ok1 As Boolean
                    If TrigRes.WhichTrigger = eTriggerType.ThreeConnect Then

                        Dim conn As MyTrigger3MqttConnect
                        conn = CType(TrigRes.TrigObj, MyTrigger3MqttConnect)
                        With conn
                            ' The UID and evRef from the host are copied onto the object so its
                            ' cache key matches the current event.
                            .TriggerUID = TrigInfo.UID
                            .EvRef = TrigInfo.evRef
                            .Connected = bConnected
                        End With


                        Try
                            Add_Update_Trigger(conn)
                            ok1 = SerializeConnectTrigger(conn, stmreturn.DataOut)
                            If Not ok1 Then stmreturn.sResult = "zalreVex Error, Serialization failed. Signal Trigger not added."

                        Catch ex As Exception
                            hsWritelog("zalreVex", "TriggerPostUI(3) " & ex.Message)
                        End Try

                    ElseIf TrigRes.WhichTrigger = eTriggerType.OneReceive Then
                        Dim evrec1 As MyTrigger1MqttReceive
                        evrec1 = CType(TrigRes.TrigObj, MyTrigger1MqttReceive)
                        With evrec1
                            .TriggerUID = TrigInfo.UID
                            .EvRef = TrigInfo.evRef
                            .SourceAddress = sTopic
                            .Payload = sPayload
                        End With
                        If gDebugLog Then hsWritelog("zalreVex Debug", "ReceiveTriggerPostUI ID=" & TrigInfo.UID.ToString & ", Topic=" & sTopic)
                        Try
                            Add_Update_Trigger(evrec1)
                            ok1 = SerializeReceiveTrigger(evrec1, stmreturn.DataOut)
                            If Not ok1 Then stmreturn.sResult = "zalreVex Error, Serialization failed. Signal Trigger not added."
                        Catch ex As Exception
                            hsWritelog("zalreVex", "TriggerPostUI(1) " & ex.Message)
                        End Try

                    Else

                        Dim evtim2 As MyTrigger2MqttTimeout
                        evtim2 = CType(TrigRes.TrigObj, MyTrigger2MqttTimeout)
                        With evtim2
                            .TriggerUID = TrigInfo.UID
                            .TrigInfo = TrigInfo
                            .LastReceievedDate = Now
                            .SourceAddress = sTopic
                            ' A numeric text is rounded to an Integer by CInt. For example, "2.5"
                            ' gives 2 and "3.5" gives 4. A non-numeric text gives 0, which
                            ' TriggerConfigured treats as not configured.
                            If IsNumeric(sTimeout) Then
                                .Timeout = CInt(sTimeout)
                            Else
                                .Timeout = 0
                            End If

                        End With

                        Try
                            Add_Update_Trigger(evtim2)
                            ' A new or changed timeout starts its countdown now, not only at the next start.
                            If Not MqttTimeoutTimerDictionary.ContainsKey(evtim2.TriggerUID) Then MqttTimeoutTimerDictionary.Add(evtim2.TriggerUID, New MqttTimeoutTimer With {.UID = evtim2.TriggerUID})
                            If evtim2.Timeout > 0 Then MqttTimeoutTimerDictionary(evtim2.TriggerUID).Start(evtim2.Timeout)
                            ok1 = SerializeTimeoutTrigger(evtim2, stmreturn.DataOut)
                            If Not ok1 Then stmreturn.sResult = "zalreVex Error, Serialization failed. Signal Trigger not added."
                        Catch ex As Exception
                            hsWritelog("zalreVex", "TriggerPostUI(2) " & ex.Message)
                        End Try

                    End If

                End If

                Return stmreturn

            Catch ex As Exception
                stmreturn.sResult = "ERROR, Exception in Trigger UI of zalreVex: " & ex.Message
                Return stmreturn
            End Try
        End With
        Return stmreturn
    End Function


    ' This function is called once by HomeSeer and returns the number of trigger variations for this plug-in
    Public ReadOnly Property TriggerCount() As Integer Implements HomeSeerAPI.IPlugInAPI.TriggerCount
        Get
            ' return the number of different types of triggers we control
            Return 3
        End Get
    End Property


    ' Initialize any Triggers previously created MyTrigger type data
    Private Sub InitializeTriggers()
        ' uid is used as the key
        Try
            ' Loads every trigger the host has stored for the plug-in into colTrigs and starts the
            ' timeout timers. An exception stops the loop and is logged, so triggers after it are
            ' not loaded.
            Dim TrigInfoArray() As HomeSeerAPI.IPlugInAPI.strTrigActInfo

            TrigInfoArray = callback.GetTriggers("zalreVex")
            Dim TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo
            Dim trig As strTrigger
            Dim trg1 As MyTrigger1MqttReceive
            Dim trg2 As MyTrigger2MqttTimeout
            Dim trg3 As MyTrigger3MqttConnect
            For Each TrigInfo In TrigInfoArray
                ' GetTrigs may already cache a trigger. The Add_Update_Trigger calls below add the
                ' ones decoded from DataIn, which GetTrigs does not cache.
                trig = GetTrigs(TrigInfo, TrigInfo.DataIn)
                If trig.Result AndAlso Not trig.TrigObj Is Nothing Then
                    If trig.WhichTrigger = eTriggerType.OneReceive Then
                        trg1 = CType(trig.TrigObj, MyTrigger1MqttReceive)

                        Add_Update_Trigger(trg1)
                        ElseIf trig.WhichTrigger = eTriggerType.TwoTimeout Then

                        trg2 = CType(trig.TrigObj, MyTrigger2MqttTimeout)


                        Add_Update_Trigger(trg2)
                        ' trig.UID is the host's TrigInfo.UID, because GetTrigs sets it that way.
                        Dim uid As Integer = trig.UID
                        ' There is one timer per timeout-trigger UID. A UID already in
                        ' MqttTimeoutTimerDictionary keeps its existing timer, and UID 0 gets
                        ' none.
                        If Not uid = 0 AndAlso
                            Not MqttTimeoutTimerDictionary.ContainsKey(uid) Then

                            Dim mtt As New MqttTimeoutTimer
                            mtt.UID = uid
                            MqttTimeoutTimerDictionary.Add(uid, mtt)
                            MqttTimeoutTimerDictionary(uid).Start(trg2.Timeout)
                        End If

                    ElseIf trig.WhichTrigger = eTriggerType.ThreeConnect Then
                        trg3 = CType(trig.TrigObj, MyTrigger3MqttConnect)
                        Add_Update_Trigger(trg3)

                    End If
                End If
            Next
        Catch ex As Exception
            hsWritelog("zalreVex", "InitializeTriggers " & ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Publishes directly from a script. The four strings are topic, payload, QoS name and retain
    ''' flag. It returns -1 for no client, a wrong argument count or an empty topic or payload, and
    ''' otherwise returns Publish's result.
    ''' </summary>
    Public Function SendMqttMessage(ByVal sArray() As String) As Integer
        If oMQTTClient Is Nothing OrElse sArray.Length <> 4 Then Return -1
        Dim bRetain As Boolean
        Dim nQOS As Byte
        Dim sTopic, sPayload, sQOS, sCase As String

        ' topic = mqtt/sender/iSent
        ' payload = Hello???,some special string
        '{0, "AT_MOST_ONCE")
        '{1, "AT_LEAST_ONCE")
        '{2, "EXACTLY_ONCE")

        sQOS = sArray(2)
        ' Names are matched case-insensitively. "AT_MOST_ONCE" gives 0 and "AT_LEAST_ONCE" gives
        ' 1; any other text, including "EXACTLY_ONCE" or a misspelling, gives 2.
        sCase = UCase(sQOS)
        If sCase = "AT_MOST_ONCE" Then
            nQOS = 0
        ElseIf sCase = "AT_LEAST_ONCE" Then
            nQOS = 1
        Else
            nQOS = 2
        End If

        ' Only "true", in any letter case, retains the message. For example, {"a/b", "on",
        ' "at_least_once", "True"} publishes "on" at QoS 1 and retained.
        bRetain = UCase(sArray(3)) = "TRUE"

        sTopic = sArray(0)
        sPayload = sArray(1)
        If sTopic <> "" AndAlso sPayload <> "" Then
            Return oMQTTClient.Publish(sTopic, System.Text.Encoding.UTF8.GetBytes(sPayload), nQOS, bRetain)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Registers a callback for when a message gets posted to an associated topic
    ''' </summary>
    ''' <param name="parms">Array of strings containing the script path, callback function name and topic string</param>
    ''' <returns></returns>
    Public Function RegisterTopicReceivedScript(ByVal parms As Object()) As Integer
        ' Needs exactly three arguments: script, function and topic. A Nothing element compares
        ' equal to "" under late binding, so it counts as blank.
        If parms Is Nothing OrElse parms.Length <> 3 OrElse parms(0) = "" OrElse parms(1) = "" OrElse parms(2) = "" Then
            hsWritelog("zalreVex", "Syntax for RegisterTopicReceivedScript needs three non-blank parameter [script.vb, function, topic].")
            Return -1
        End If

        Dim ReceivedScript As ReceivedScriptsClass
        Dim sScriptsPath As String

        ' Process RegisterReceivedScript
        ReceivedScript = New ReceivedScriptsClass With {
            .Name = LCase(parms(0)),
            .Func = CStr(parms(1)),
            .Topic = CStr(parms(2))
        }

        ' The script name is lower-cased and ".vb" is added when it has no extension. For example,
        ' "MyScript" becomes "myscript.vb".
        If Path.GetExtension(ReceivedScript.Name) = "" Then ReceivedScript.Name = ReceivedScript.Name & ".vb"

        ' check that the script is in the scripts directory
        sScriptsPath = hs.GetAppPath() & slash & "Scripts" & slash
        Dim strScriptfiles as string
        Dim astrScriptfiles as string()

        ' hs.RecurseFiles gives the files under the Scripts folder as one comma-separated string.
        ' The registration is accepted only when one entry equals the Scripts path plus the name,
        ' compared case-insensitively.
        strScriptfiles = hs.RecurseFiles(sScriptsPath)
        astrScriptfiles = strScriptfiles.Split(",")

        If Array.Find(astrScriptfiles, Function(x) x.ToLower = sScriptsPath.ToLower & ReceivedScript.Name.ToLower) Is Nothing Then
            hsWritelog("zalreVex", "RegisterTopicReceivedScript Error: The script file '" & ReceivedScript.Name & "' was not found in the scripts folder; registration failed.")
            Return -1
        End If

        ' Now check that it's not already registered:
        If ReceivedScripts.Find(Function(x) x.Name = ReceivedScript.Name And x.Func = ReceivedScript.Func And x.Topic = ReceivedScript.Topic) IsNot Nothing Then
            hsWritelog("zalreVex", "MQTT received script callback for " & Join(parms, ";") & " has previously been registered.")
            Return -1
        End If

        ' A registration whose name, function and topic all equal an existing entry was rejected
        ' above. The name is compared lower-cased, while function and topic are compared
        ' case-sensitively.
        ReceivedScripts.Add(ReceivedScript)

        If gDebugLog Then hsWritelog("zalreVex Debug", "Registered MQTT received script callback for script: '" & ReceivedScript.Name & "', function: '" & ReceivedScript.Func & "', topic: '" & ReceivedScript.Topic & "'")

        ' Returns 1 after adding the registration and -1 on every failure path.
        Return 1

    End Function

#End Region


End Class
