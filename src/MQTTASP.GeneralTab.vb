' Renders the general settings tab of the MQTTASP page as HTML and appends it to a StringBuilder
' that the caller supplies. GeneralSetup opens one outer table and fills four rows of it in a
' fixed order: general management, broker connection, inbound subscription settings and outbound
' publish settings. Each row holds a two-column table of label and control pairs. Every control's
' starting state comes from a module-level setting whose name begins with g, and each control is
' built by a clsJQuery helper. Every control gets an id made of MyPageId plus a fixed suffix, so
' those suffixes must stay unique within the page.
Option Strict Off
Option Explicit On

#Region "Imports"
Imports System.IO
Imports System.Data.Common
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Microsoft.VisualBasic
#End Region

Partial Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Appends into fsg and returns nothing, so the caller decides where the markup goes. The table
    ''' and row tags are opened and closed by separate Append calls, which means the order of these
    ''' calls must stay balanced for the HTML to nest correctly.
    ''' </summary>
    Private Sub GeneralSetup(ByVal fsg As StringBuilder)
        ' chk marks the selected item in the security drop list, s is a scratch builder that is
        ' cleared and reused for multi-control cells, and str holds the security protocol names.
        Dim chk As Boolean
        Dim s As New StringBuilder
        Dim str() As String

        With fsg
            ' Opens the outer table and its first row and cell; they are closed only by the final
            ' three Appends of the method, and each section in between ends by closing its own
            ' table and opening the next outer row and cell.
            .Append("<p><table  width='1000'  align='left' frame='void'><tr>")
            .Append("<td>")

            ' general settings
            .Append("<p><table  width='700'  align='center' frame='void'><tr>")
            ' The header spans two columns so that every row below it lines up as a label cell on
            ' the left and a control cell on the right.
            .Append(FormatCell("zalreVex Management", "tableheader", 2, "Center"))
            .Append("</tr><tr>")
            .Append(FormatCell("Debug File at \Data\zalreVex\zalreVex.txt", "tablecell", 1, "Left"))
            ' The variable chkDebug is reused for every checkbox in the method, not only the debug
            ' one; each New replaces the previous instance after its Build output has been
            ' appended.
            Dim chkDebug As New clsJQuery.jqCheckBox(Me.MyPageId & "DebugLog", "&nbsp;Enable General Debug&nbsp;", "MQTT Setup", True, False)
            chkDebug.checked = gDebugLog
            chkDebug.toolTip = "Check to generate debug output in \data\zalreVex_debug.txt"
            .Append(FormatCell(chkDebug.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Backup Databases at \Data\zalreVex", "tablecell", 1, "Left"))
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "BackupDatabase", "&nbsp;Create zalreVex Database Backup on Restarts&nbsp;", "MQTT Setup", True, False)
            chkDebug.checked = gBackupDatabase
            chkDebug.toolTip = "Database contains setup information, backup can be used to restore to a prior setup"
            .Append(FormatCell(chkDebug.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("zalreVex Status Devices", "tablecell", 1, "Left"))
            ' Radio groups here map a Boolean setting to the string values "0" and "1", and the If
            ' block below selects the matching option, so True always shows the second choice.
            Dim rd As New clsJQuery.jqRadioButton(Me.MyPageId & "CreateStatusDevices", "MQTT Setup", False)
            rd.values.Add("Show Statistics only in zalreVex Statistics Tab<br>", "0")
            rd.values.Add("Show Statistics in HS Devices and  zalreVex Statistics Tab", "1")
            rd.buttonset = False
            If (gCreateStatusDevices) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Statistics are shown on zalreVex Page with the option of also creating HS devices to show each statistic individually"
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("History Retention", "tablecell", 1, "Left"))
            ' s is cleared before each reuse so that markup built for an earlier cell does not
            ' carry into this one.
            s.Clear()
            ' The last numeric argument is the input width, 4 characters here, which is enough for
            ' a day count; per the tooltip, 0 means no history.
            Dim txt As New clsJQuery.jqTextBox(Me.MyPageId & "DaysOfHistory", "text", gDaysOfHistory.ToString, "MQTT Setup", 4, False)
            txt.dialogCaption = "Enter number of days of message and device history to be retained"
            txt.toolTip = "History can be viewed via chart and message history can be viewed from History tab, use 0 if history is not needed"
            s.Append("Retain for&nbsp;")
            s.Append(txt.Build())
            s.Append("&nbsp;Days")
            .Append(FormatCell(s.ToString, "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Pub-Sub Message History", "tablecell", 1, "Left"))
            ' The four history checkboxes are joined with <br> inside one cell so that they stack
            ' under a single label.
            s.Clear()
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "RetainPublishHistory", "Retain history of published messages", "MQTT Setup", True, False)
            chkDebug.checked = gRetainPublishHistory
            chkDebug.toolTip = "Check to include all published messages in the history database"
            s.Append(chkDebug.Build())
            s.Append("<br>")
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "RetainAcceptedSubscribeHistory", "Retain history of Accepted subscribed messages", "MQTT Setup", True, False)
            chkDebug.checked = gRetainAcceptedSubscribeHistory
            chkDebug.toolTip = "Check to include all Associated messages in the history database"
            s.Append(chkDebug.Build())
            s.Append("<br>")
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "RetainSubscribeHistory", "Retain history of not-Accepted subscribed messages", "MQTT Setup", True, False)
            chkDebug.checked = gRetainSubscribeHistory
            chkDebug.toolTip = "Check to include all non-Associated messages in the history database"
            s.Append(chkDebug.Build())
            s.Append("<br>")
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "RetainCheckedHistory", "Retain history of topics marked with H checkbox on Association tab", "MQTT Setup", True, False)
            chkDebug.checked = gRetainCheckedHistory
            chkDebug.toolTip = "Check to include all History checked messages in the history database"
            s.Append(chkDebug.Build())
            .Append(FormatCell(s.ToString, "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("HS Device History", "tablecell", 1, "Left"))
            ' Same Boolean-to-"0"/"1" pattern: gDeviceHistoryAll True selects "Save history of all
            ' devices", and False limits history to devices marked in the D column.
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "DeviceHistoryAll", "MQTT Setup", False)
            rd.values.Add("Save history of only devices marked with D column checkbox<br>", "0")
            rd.values.Add("Save history of all devices<br>", "1")
            rd.buttonset = False
            If (gDeviceHistoryAll) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Select between saving all devices or saving only those explicitly identified on Association tab D(evice) column"
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            ' Closes the general section's table, then the outer cell and row, and opens the next
            ' outer row and cell for the broker section.
            .Append("</tr></table>")
            .Append("</td></tr><tr><td>")

            ' broker operations
            .Append("<p><table  width='700'  align='center' frame='void'><tr>")
            .Append(FormatCell("MQTT Broker Operations", "tableheader", 2, "Center"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Broker Name or IP Address", "tablecell", 1, "Left"))
            ' txt is reassigned for each text field; the width of 60 allows long host names.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTBroker", "text", gMQTTBroker, "MQTT Setup", 60, False)
            txt.toolTip = "MQTT Broker (e.g. Mosquitto) network name or IP address"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Broker Port", "tablecell", 1, "Left"))
            ' gMQTTBrokerPort is passed without CStr, which Option Strict Off allows even if it is
            ' not already a String.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTBrokerPort", "text", gMQTTBrokerPort, "MQTT Setup", 5, False)
            txt.toolTip = "Optional if port other than 1883 is being used by Broker"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Client ID", "tablecell", 1, "Left"))
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTCLIENTID", "text", gMQTTClientID, "MQTT Setup", 60, False)
            txt.toolTip = "zalreVex Client ID to uniquely identify zalreVex as the source of messages"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            ' The drop list option values are array positions, so the stored gMQTTBrokerSSL is an
            ' index into str below, not a protocol name.
            Dim dl As New clsJQuery.jqDropList(Me.MyPageId & "MQTTBrokerSSL", "MQTT Setup", False)
            ' The order of this array defines the saved values: 0 is None, 1 is SSLv3, 2 is
            ' TLSv1_0, 3 is TLSv1_1 and 4 is TLSv1_2, so reordering or inserting entries would
            ' change what existing saved settings mean.
            str = {uPLibrary.Networking.M2Mqtt.MqttSslProtocols.None.ToString, uPLibrary.Networking.M2Mqtt.MqttSslProtocols.SSLv3.ToString, _
            uPLibrary.Networking.M2Mqtt.MqttSslProtocols.TLSv1_0.ToString, uPLibrary.Networking.M2Mqtt.MqttSslProtocols.TLSv1_1.ToString, uPLibrary.Networking.M2Mqtt.MqttSslProtocols.TLSv1_2.ToString}
            For indx As Integer = 0 To str.Length - 1
                ' chk is True only for the entry whose index equals the saved setting; for
                ' example, gMQTTBrokerSSL = 4 preselects TLSv1_2, and a value outside 0 to 4
                ' preselects nothing.
                chk = (indx = gMQTTBrokerSSL)
                dl.AddItem(str(indx), CStr(indx), chk)
            Next
            dl.toolTip = "Select the communication security used by the Broker"
            .Append(FormatCell("MQTT Broker Security", "tablecell", 1, "Left"))
            .Append(FormatCell(dl.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Broker caCert File", "tablecell", 1, "Left"))
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTBrokerCACert", "text", gMQTTBrokerCaCert, "MQTT Setup", 75, False)
            txt.dialogCaption = "Full path to caCert File"
            txt.toolTip = "Enter full filename path for caCert used by the Broker"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Client Cert File", "tablecell", 1, "Left"))
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTBrokerClientCert", "text", gMQTTBrokerClientCert, "MQTT Setup", 75, False)
            txt.dialogCaption = "Full path to Client Cert File"
            txt.toolTip = "Enter full filename path for Client Certificate"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Client Key Password", "tablecell", 1, "Left"))
            ' The input type "password" makes the browser mask the typed characters instead of
            ' showing them as plain text.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTBrokerClientCertPW", "password", gMQTTBrokerClientCertPW, "MQTT Setup", 75, False)
            txt.dialogCaption = "Client Key password (if exists)"
            txt.toolTip = "Enter password for Client Key Certificate"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Broker Username", "tablecell", 1, "Left"))
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTBrokerUsername", "text", gMQTTBrokerUsername, "MQTT Setup", 20, False)
            txt.toolTip = "Optional username expected by MQTT broker is this security implemented by broker"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Broker Password<br>", "tablecell", 1, "Left"))
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "MQTTBrokerPassword", "password", gMQTTBrokerPassword, "MQTT Setup", 20, False)
            txt.toolTip = "Optional password expected by MQTT broker is this security implemented by broker"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("MQTT Broker Connection", "tablecell", 1, "Left"))
            ' When checked, this flag shows that the plugin is set to stay disconnected from the
            ' broker; it reflects the current gDisconnect value when the page is built.
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "Disconnect", "&nbsp;Disconnect from MQTT Broker&nbsp;", "MQTT Setup", True, False)
            chkDebug.checked = gDisconnect
            chkDebug.toolTip = "Check to disconnect from MQTT Broker and no longer subscribe"
            .Append(FormatCell(chkDebug.Build(), "tablecell", 1, "Left"))
            ' Closes the broker section's table and opens the next outer row and cell for the
            ' subscription section.
            .Append("</tr></table>")
            .Append("</td></tr><tr><td>")

            ' subscription settings
            .Append("<p><table  width='700'  align='center' frame='void'><tr>")
            .Append(FormatCell("Inbound (Subscription) Management", "tableheader", 2, "Center"))
            .Append("</tr><tr>")

            .Append(FormatCell("Topic Discovery", "tablecell", 1, "Left"))
            ' The option order is reversed from the setting's name: gNoDiscovery True selects "1",
            ' which means listening only for associated topics, and False selects "0", which means
            ' discovering all topics.
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "NoDiscovery", "MQTT Setup", False)
            rd.values.Add("Discover Published MQTT Messages<br>", "0")
            rd.values.Add("Listen for Only Associated Messages&nbsp;&nbsp;", "1")
            rd.buttonset = False
            If (gNoDiscovery) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Discover listens for all (#) topics otherwise subscribe to only Associated topics"
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Inhibit Topic Discovery", "tablecell", 1, "Left"))
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "DisableNewDevices", "&nbsp;&nbsp;Disable New Topic Recognition", "MQTT Setup", True, False)
            chkDebug.checked = gDisableNewDevices
            chkDebug.toolTip = "Prevent new topics from being discovered"
            .Append(FormatCell(chkDebug.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Wildcard Non-Plugin Control Template", "tablecell", 1, "Left"))
            ' The template text box and the radio group below share one cell; both are built first
            ' and joined with & when the cell is appended.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "WildcardTemplate", "text", gWildcardTemplate, "MQTT Setup", 75, False)
            txt.toolTip = "Enter template for auto-association of non-plugin devices with topics using $$REF: for device reference (e.g. HS/$$REF:/cmnd)"
            ' The suffix "WilidcardWhen" is the id this radio group is built with, so anything
            ' matching on it must use the same spelling.
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "WilidcardWhen", "MQTT Setup", False)
            rd.values.Add("&nbsp;Associate Topic to HS Device upon receipt of control Topic<br>", "0")
            rd.values.Add("&nbsp;Associate all non-plugin HS Devices immediately", "1")
            rd.buttonset = False
            If (gWildcardWhen) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Device to Topic associations can be automatically done only when a topic is received or can be done for all non-plugin HS Devices each time the HS Devices are enumerated which is upon startup or use of Enumerate button on General Tab.  Once associated they can only be disassociated on a Device-by-Device basis on Association Tab."
            ' Concatenates the two built controls so that the template field sits directly above
            ' its timing choice.
            .Append(FormatCell(txt.Build & rd.Build, "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Echo", "tablecell", 1, "Left"))
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "Echo", "MQTT Setup", False)
            rd.values.Add("Do not process echo of transmitted topics<br>", "0")
            rd.values.Add("Include transmitted topics in Association tab reception list<br>", "1")
            rd.buttonset = False
            If (gEcho) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Identify if need to have transmitted topics to be wrapped around and seen as potential subscription topics"
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("JSON Decoding", "tablecell", 1, "Left"))
            ' This radio group has three options, and gNoJSON is compared as a number rather than
            ' used as a Boolean.
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "NoJSON", "MQTT Setup", False)
            rd.values.Add("Decode Payload JSON into individual HS Devices<br>", "0")
            rd.values.Add("Place full Payload into HS Device<br>", "1")
            rd.values.Add("Create both Parent full payload and Child JSON keys", "2")
            rd.buttonset = False
            ' The nested If maps 2 to "2" and 1 to "1", and every other value falls back to "0";
            ' for example, gNoJSON = 5 shows "Decode Payload JSON".
            If (gNoJSON = 2) Then
                rd.checked = "2"
            Else
                If (gNoJSON = 1) Then
                    rd.checked = "1"
                Else
                    rd.checked = "0"
                End If
            End If
            rd.toolTip = "Parse JSON payloads into individual items or leave JSON payload as single DeviceString item in HS"
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")
            .Append(FormatCell("Express Mode", "tablecell", 1, "Left"))
            ' gExpressModeDefault sets the default for the E column: True selects "1", store only,
            ' and False selects "0", full support.
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "ExpressMode", "MQTT Setup", False)
            rd.values.Add("Default accepted Topics to full support<br>", "0")
            rd.values.Add("Default accepted Topics to only store in HS device<br>", "1")
            rd.buttonset = False
            If (gExpressModeDefault) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "This setting defines the default setting for the Association tab 'E'xpress column checkbox.  Full support or Express. When a Topic is associated then the 'E' checkbox will be set to this default option."
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")
            ' A separate builder, st, collects the four Express feature checkboxes, so s is left
            ' free for later use.
            Dim st As New StringBuilder
            .Append(FormatCell("Express Mode Features", "tablecell", 1, "Left"))
            ' Each Express feature checkbox is built, appended to st and followed by <br>, except
            ' the last one, so they stack in one cell without a trailing break.
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "ExpressJSON", "&nbsp;&nbsp;Decode JSON into separate HS Devices", "MQTT Setup", True, False)
            chkDebug.checked = gExpressJSON
            chkDebug.toolTip = "If Payload is JSON-encoded then decode into separate HS devices rather than storing payload in DeviceString"
            st.Append(chkDebug.Build())
            st.Append("<br>")
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "ExpressType", "&nbsp;&nbsp;Honor setup of device type and use VSP and Color Picker", "MQTT Setup", True, False)
            chkDebug.checked = gExpressType
            chkDebug.toolTip = "If Edit tab has been definded payload to be color picker, button, or list then convert payload to DevcieValue rather than storing in DeviceString"
            st.Append(chkDebug.Build())
            st.Append("<br>")
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "ExpressExpressions", "&nbsp;&nbsp;Process regular and arithmetic expressions", "MQTT Setup", True, False)
            chkDebug.checked = gExpressExpressions
            chkDebug.toolTip = "Regular and arithmetic expressions will be included to transform received payloads before storing in HS Device"
            st.Append(chkDebug.Build())
            st.Append("<br>")
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "ExpressTrigger", "&nbsp;&nbsp;Process Topic event triggers and script callbacks", "MQTT Setup", True, False)
            chkDebug.checked = gExpressTriggers
            chkDebug.toolTip = "Ability to trigger an event or generate a script callback based upon a received Topic"
            st.Append(chkDebug.Build())
            .Append(FormatCell(st.ToString, "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Obsolete Topics", "tablecell", 1, "Left"))
            ' The initial text is empty, so this field always renders blank; it takes a topic to
            ' act on rather than showing a stored setting.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "ObsoleteTopic", "text", "", "MQTT Setup", 60, False)
            txt.dialogCaption = "Enter Topic to be removed"
            txt.toolTip = "Enter a topic to be removed from zalreVex database.  If Topic is again received it will be restored to database.  MQTT wildcard symbols + and # can be used to identify Topic range, but be careful.  For example, 'test/topic/#' will remove all Topics that start with 'test/topic'.  To remove a Topic with JSON payload then use # at end of Topic."
            ' The text box is placed in the middle of a sentence so that the label reads around
            ' the input field.
            .Append(FormatCell("Remove Topic&nbsp;" & txt.Build & "&nbsp;records from database and tables", "tablecell", 1, "Left"))
            .Append("</tr><tr>")
            .Append(FormatCell("Receive Queue Depth", "tablecell", 1, "Left"))
            ' CStr turns the numeric depth into the text box's initial string; a width of 2 fits
            ' values up to 99.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "ReceiveQueueDepth", "text", CStr(gReceiveQueueDepth), "MQTT Setup", 2, False)
            txt.toolTip = "Enter maximum number of received messages to be processed immediately ('queue depth')"
            .Append(FormatCell("Process no more than&nbsp;" & txt.Build() & "&nbsp;received message at a time", "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Receive Queue Interval", "tablecell", 1, "Left"))
            ' Works together with the queue depth above: this interval in milliseconds applies
            ' only while the queue is over that depth.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "ReceiveQueueInterval", "text", CStr(gReceiveQueueInterval), "MQTT Setup", 2, False)
            txt.toolTip = "Enter number of milliseconds to wait to process received messages when queue is above 'queue depth' threshold"
            .Append(FormatCell("Yield CPU for&nbsp;" & txt.Build() & "&nbsp;milliseconds when queue is above depth limit", "tablecell", 1, "Left"))
            ' Closes the subscription section's table and opens the final outer row and cell for
            ' the publish section.
            .Append("</tr></table>")
            .Append("</td></tr><tr><td>")

            ' publish settings
            .Append("<p><table  width='700'  align='center' frame='void'><tr>")
            .Append(FormatCell("Outbound (Publish) Management", "tableheader", 2, "Center"))
            .Append("</tr><tr>")

            .Append(FormatCell("Default Topic Template", "tablecell", 1, "Left"))
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "DefaultTopicTemplate", "text", gDefaultTopicTemplate, "MQTT Setup", 75, False)
            ' An empty value here makes the tooltip's default of computer/plug-in/location/name
            ' apply.
            txt.toolTip = "Blank for computer/plug-in/location/name or formatted text including substitution variables"
            .Append(FormatCell(txt.Build, "tablecell", 1, "Left"))
            .Append("</tr><tr>")
            .Append(FormatCell("Default Payload Template", "tablecell", 1, "Left"))
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "DefaultPayloadTemplate", "text", gDefaultPayloadTemplate, "MQTT Setup", 75, False)
            txt.toolTip = "Blank for Device Value/String or formatted text including substitution variables"
            .Append(FormatCell(txt.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Default QOS", "tablecell", 1, "Left"))
            ' AddQOS receives the current default QOS and the control id, and the string it
            ' returns is placed directly in the control cell.
            .Append(FormatCell(AddQOS(gDefaultQOS, Me.MyPageId & "DefaultQOS"), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Default Message Retain", "tablecell", 1, "Left"))
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "DefaultRetain", "MQTT Setup", False)
            rd.values.Add("&nbsp;Do Not Retain at Broker<br>", "0")
            rd.values.Add("&nbsp;Retain at Broker", "1")
            rd.buttonset = False
            ' gDefaultRetain True preselects "Retain at Broker".
            If (gDefaultRetain) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Flag to send to broker to retain or not retain messages per MQTT protocol"
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Publish Periodic Status", "tablecell", 1, "Left"))
            ' A value of 0 means status is published only when it changes, as the tooltip states;
            ' the width of 2 allows up to 99 minutes.
            txt = New clsJQuery.jqTextBox(Me.MyPageId & "PeriodicStatusMinutes", "text", CStr(gPeriodicStatusMinutes), "MQTT Setup", 2, False)
            txt.toolTip = "Enter number of minutes between periodic status reporting.  0 to publish only on status change."
            .Append(FormatCell("Every&nbsp;" & txt.build() & "&nbsp;Minutes", "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("URI Encode Topic", "tablecell", 1, "Left"))
            ' Inverted naming again: gDontHTMLEncodeSpace True selects "1", which sends topics
            ' unencoded.
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "DontHTMLEncodeSpace", "MQTT Setup", False)
            rd.values.Add("&nbsp;Encode with URI encoding such as %20 for space<br>", "0")
            rd.values.Add("&nbsp;Send unencoded", "1")
            rd.buttonset = False
            If (gDontHTMLEncodeSpace) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Spaces are not recommended in topics, but are legal.  This option will send the space as ' ' or '%20'.  URI encoding applies to all special characters and not just space."
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("Topic Prefix", "tablecell", 1, "Left"))
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "STAT", "Add STAT/ prefix to Topic on Device change", "MQTT Setup", True, False)
            chkDebug.checked = gPrefixStat
            chkDebug.toolTip = "Check to prefix defined Topic with 'STAT/' when publishing due to Device change.  This is TASMOTA convention."
            ' s still holds the history checkboxes' markup from the general section, so it must be
            ' cleared here or that markup would be repeated in this cell.
            s.Clear()
            s.Append(chkDebug.Build)
            s.Append("<br>")
            ' The INFO checkbox is appended under the STAT one with a <br>, giving two prefix
            ' choices in one cell.
            chkDebug = New clsJQuery.jqCheckBox(Me.MyPageId & "INFO", "Add INFO/ prefix to Topic during periodic reporting", "MQTT Setup", True, False)
            chkDebug.checked = gPrefixInfo
            chkDebug.toolTip = "Check to prefix defined Topic with 'INFO/' when publishing withough Device change.  This is TASMOTA convention."
            s.Append(chkDebug.Build)
            .Append(FormatCell(s.ToString, "tablecell", 1, "Left"))
            .Append("</tr><tr>")
            .Append(FormatCell("HS Device Discovery", "tablecell", 1, "Left"))
            ' gNoEnumeration True selects "1", so enumeration runs only when the button below is
            ' pressed.
            rd = New clsJQuery.jqRadioButton(Me.MyPageId & "NoEnumeration", "MQTT Setup", False)
            rd.values.Add("Enumerate HS Devices during startup&nbsp;&nbsp;<br>", "0")
            rd.values.Add("Enumerate HS Devices only with Button", "1")
            rd.buttonset = False
            If (gNoEnumeration) Then
                rd.checked = "1"
            Else
                rd.checked = "0"
            End If
            rd.toolTip = "Enumeration makes HS Devices visible on Association table for ease of associating HS Devices with MQTT Topics for publishing"
            .Append(FormatCell(rd.Build(), "tablecell", 1, "Left"))
            .Append("</tr><tr>")

            .Append(FormatCell("HS Device Enumeration", "tablecell", 1, "Left"))
            ' A jqButton has no stored state, so unlike the other controls it takes no g setting.
            Dim bt As New clsJQuery.jqButton(Me.MyPageId & "PopulateMQTT", "Enumerate Non-Plugin Devices", "MQTT Setup", False)
            bt.toolTip = "Use button to refresh HS devices listed in Association table"
            .Append(FormatCell(bt.Build(), "tablecell", 1, "Left"))
            ' These closing tags end, in order, the publish table, the outer cell, and the outer
            ' row and table opened at the start of the method.
            .Append("</tr></table>")
            .Append("</td>")
            .Append("</tr></table>")

        ' Clears the local references to the control builders and the scratch builder once all
        ' markup is in fsg; fsg itself is left untouched for the caller.
        txt = Nothing
        chkDebug = Nothing
        bt = Nothing
        rd = Nothing
        s = Nothing
        End With

    End Sub

End Class
