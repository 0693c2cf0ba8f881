' Builds the HTML fragments for the MQTT setup page, each function returning the markup of one
' control made with the clsJQuery helpers and named from MyPageId plus a letter or fixed field
' name. The row builders (ExpressEntry, AcceptEntry, HSTopicEntry, RefEntry, TopicEntry) take an
' MqttReport and a row index, so a row's controls share one index behind different letter
' prefixes. The Man, Pub and Sub builders fill single fields of the edit form and use the shared
' bEditPopup, sEditTopic and iEditRef state. Most builders catch any exception, log it with the
' function name and input, and return an empty string, so the page still renders with that control
' missing.
Imports System.Text
Imports System.Web
Imports Scheduler

Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Returns the Express check box for one row. There is no Try here, so a failure propagates to
    ''' the caller. arrIndex must hold a non-empty value for sIndex, because an empty value makes
    ''' Substring start at -1 and throw.
    ''' </summary>
    Private Function ExpressEntry(ByVal bExpress As Boolean, ByVal sIndex As String) As String
        Dim jqxp As New clsJQuery.jqCheckBox(MyPageId & "L" & sIndex, "", "MQTT Setup", True, False)
        jqxp.checked = bExpress
        ' The name given to the constructor carries MyPageId, but the id is then replaced by just
        ' the letter and the row index.
        jqxp.id = "L" & sIndex
        jqxp.toolTip = "Check to assign this Topic to Express mode where only update of HS Device will occur.  No other support such as event actions or history will occur in Express mode."
        ' Only the last character of the row's arrIndex value is tested. A value ending in "1"
        ' renders the box disabled, and any other last character leaves it enabled.
        If arrIndex(sIndex).Substring(arrIndex(sIndex).Length - 1, 1) = "1" Then jqxp.enabled = False
        ExpressEntry = jqxp.Build
        jqxp = Nothing
    End Function
    ''' <summary>
    ''' Same pattern as ExpressEntry with prefix "A", but the tooltip comes from the caller and the
    ''' box is never disabled.
    ''' </summary>
    Private Function AcceptEntry(ByVal bAccept As Boolean, ByVal sIndex As String, ByVal sToolTip As String) As String
        Dim jqx As New clsJQuery.jqCheckBox(MyPageId & "A" & sIndex, "", "MQTT Setup", True, False)
        jqx.checked = bAccept
        jqx.id = "A" & sIndex
        jqx.toolTip = sToolTip
        AcceptEntry = jqx.Build
        jqx = Nothing
    End Function
    ''' <summary>
    ''' Always writes the device name. Only when Accept is set does it add three text boxes for the
    ''' row: C holds the subscribed command topic (Source), T the publish topic and D the payload
    ''' template.
    ''' </summary>
    Private Function HSTopicEntry(ByVal oMQTT As MqttReport, ByVal sIndex As String) As String
        'entry side Device data
        Try
            With oMQTT
                Dim sBuild As New StringBuilder
                sBuild.Append("Dev: " & MQTTName(.Ref))
                If .Accept Then
                    sBuild.Append("<br>")
                    sBuild.Append("Command HS Device on subscribed Topic:")
                    sBuild.Append("<br>")

                    Dim jqText As New clsJQuery.jqTextBox(MyPageId & "C" & sIndex, "text", .Source, "MQTT Setup", 40, False)
                    jqText.dialogCaption = "Enter subscription Topic that will command HS Device changes"
                    jqText.toolTip = "Received message Topic to command HS Device to change.  Received Payload will be the command"
                    sBuild.Append(jqText.Build)
                    sBuild.Append("<br>")
                    Dim sTopic As String
                    ' An empty Topic is shown pre-filled with the global default template. The
                    ' default is only displayed here and is not written back to the record.
                    If .Topic = String.Empty Then
                        sTopic = MqttAppModule.gDefaultTopicTemplate
                    Else
                        sTopic = .Topic
                    End If
                    sBuild.Append("Publish message on Device change using Topic:")
                    sBuild.Append("<br>")

                    jqText = New clsJQuery.jqTextBox(MyPageId & "T" & sIndex, "text", sTopic, "MQTT Setup", 40, False)
                    jqText.dialogCaption = "Enter Topic when HS Device changes"
                    jqText.toolTip = "Substitutions are $$NAME:,$$ROOM;$$FLOOR;$$COMPUTER:,$$INTERFACE:,$$INSTANCE:,$$TYPE:,$$ADDRESS:,$$CODE:,$$REF: and those in the payload list"
                    sBuild.Append(jqText.Build)
                    jqText = Nothing
                    sBuild.Append("<br>")
                    sBuild.Append("Encode Payload per template:")
                    sBuild.Append("<br>")
                    jqText = New clsJQuery.jqTextBox(MyPageId & "D" & sIndex, "text", oMQTT.Template, "MQTT Setup", 40, False)
                    jqText.dialogCaption = "Enter Payload substitution pattern"
                    jqText.toolTip = "Substitutions are $$VALUE:,$$STRING:,$$STATUS:,$$PAYLOAD:,$$TOPIC:,$$DATE:,$$TIME: and those in status Topic list"
                    sBuild.Append(jqText.Build)
                    jqText = Nothing

                End If
                HSTopicEntry = sBuild.ToString
                sBuild = Nothing
            End With
        Catch ex As Exception
            ' On any failure the row's HS cell renders empty instead of breaking the whole table.
            hsCommon.hsWritelogEx("zalreVex", "HSTopicEntry " & sIndex, ex.Message)
            HSTopicEntry = ""
        End Try
    End Function
    ''' <summary>
    ''' Builds a three-way QoS radio group whose posted values are "0", "1" and "2". sKey is used as
    ''' the full control name, so callers must add MyPageId themselves.
    ''' </summary>
    Private Function AddQOS(ByVal iQOS As Integer, ByVal sKey As String) As String
        Dim jqrQOS As New clsJQuery.jqRadioButton(sKey, "MQTT Setup", False)
        jqrQOS.values.Add("&nbsp;At Most&nbsp;&nbsp;", CByte(0).ToString)
        jqrQOS.values.Add("At Least&nbsp;&nbsp;", CByte(1).ToString)
        jqrQOS.values.Add("&nbsp;Exactly", CByte(2).ToString)
        jqrQOS.buttonset = False
        ' Any value other than 0 or 1 selects "2". For example iQOS = 5 or -1 both show Exactly.
        If iQOS = 0 Then jqrQOS.checked = "0" Else If iQOS = 1 Then jqrQOS.checked = "1" Else jqrQOS.checked = "2"
        jqrQOS.toolTip = "Select among the three levels of Quality Of Service"
        AddQOS = jqrQOS.Build
        jqrQOS = Nothing
    End Function
    ''' <summary>
    ''' Produces one of three things for a row: an edit button labelled with the Ref, a small text
    ''' box for entering an existing Ref, or an empty string. There is no Try, so failures reach the
    ''' caller.
    ''' </summary>
    Private Function RefEntry(ByVal oMQTT As MqttReport, ByVal sIndex As String) As String

        Dim iRef As Integer = oMQTT.Ref
        Dim sText As String = iRef.ToString
        Dim iShow As Integer
        'suppress any MQTT device text entry
        If oMQTT.PluginDevice <> RecordType.NonPlugin AndAlso sText = "-1" Then iShow = 0 Else iShow = 1
        ' iShow is an Integer used as a condition, so 0 is False and 1 is True.
        If iShow Then
            'this will support other Plugins which use topic(s) to control Device status
            Dim jButton As New clsJQuery.jqButton("E" & sIndex, sText, "MQTT Setup", False)
            jButton.includeClickFunction = True
            If oMQTT.PluginDevice <> RecordType.NonPlugin Then
                ' Plugin records open by topic. JavaScriptStringEncode escapes quotes and
                ' backslashes so the topic can sit inside the single-quoted script literal.
                ' Non-plugin records open by their numeric Ref text.
                jButton.functionToCallOnClick = "PluginPopup('MQTT Setup?Edit=" & HttpUtility.JavaScriptStringEncode(oMQTT.Source) & "')"
            Else
                jButton.functionToCallOnClick = "NonPluginPopup('MQTT Setup?Edit=" & sText & "')"
            End If
            jButton.toolTip = "Click to populate device properties and Edit in popup window"
            RefEntry = jButton.Build
            jButton = Nothing
        ElseIf oMQTT.PluginDevice = RecordType.Child Then
            Dim jTextBox As New clsJQuery.jqTextBox(MyPageId & "N" & sIndex, "text", "", "MQTT Setup", 4, False)
            jTextBox.dialogCaption = "Enter Existing HS Device Ref"
            jTextBox.toolTip = "Enter an existing HS device to associate this subscribed topic.  This can be the Ref of a non-plugin device or it can be the Ref of another zalreVex device to associate multiple MQTT topics to the same HS device. If new HS device is to be created then check the 'A' box"
            RefEntry = jTextBox.Build
            jTextBox = Nothing
        Else
            RefEntry = ""
        End If
    End Function
    ''' <summary>
    ''' Builds the topic cell: an optional device line, the HTML-encoded subscribed topic and, when
    ''' Accept is set, the S box for the publish topic.
    ''' </summary>
    Private Function TopicEntry(ByVal oMQTT As MqttReport, ByVal sIndex As String) As String
        Try
            With oMQTT
                ' Parent rows show only the HTML-encoded topic and offer no editable
                ' fields.
                If .PluginDevice = RecordType.Parent Then
                    TopicEntry = HttpUtility.HtmlEncode(.Source)
                    Exit Function
                End If
                Dim sBuild As New StringBuilder
                Dim sValue As String = arrIndex(sIndex)
                ' A colon in the subscribed topic marks a JSON-keyed sub-topic. Such rows are
                ' indented with non-breaking spaces so they sit under their parent topic.
                Dim bSplit As Boolean = InStr(oMQTT.Source, ":") <> 0

                Dim sSpace As String = "&nbsp;&nbsp;"
                Dim sLine As String
                ' The device line depends on Accept and Ref. Accept=True with Ref=-1 gives no
                ' device line. Ref=12 with Accept=False gives "Dev: name" with no break before
                ' "Sub:". Ref=12 with Accept=True gives "Dev: name<br>".
                If Not .Accept AndAlso .Ref = -1 Then
                    sLine = ""
                Else
                    If .Ref > -1 Then
                        ' For split topics the indent goes before the device line as well as
                        ' before "Sub:", so both lines align.
                        If bSplit Then sBuild.Append(sSpace)
                        sLine = "Dev: " & MQTTName(.Ref)
                        If .Accept Then sLine &= "<br>"
                    Else
                        sLine = ""
                    End If
                End If
                sBuild.Append(sLine)
                If bSplit Then sBuild.Append(sSpace)
                sBuild.Append("Sub: ")
                ' Encoding lets topic characters such as < or & display literally instead of being
                ' read as markup.
                sBuild.Append(HttpUtility.HtmlEncode(.Source))
                If .Accept Then
                    Dim jqText As New clsJQuery.jqTextBox(MyPageId & "S" & sIndex, "text", .Topic, "MQTT Setup", 40, False)
                    jqText.dialogCaption = "Enter Topic when HS commands Device"
                    jqText.toolTip = "Enter Topic published when HS commands Device"
                    sBuild.Append("<br>")
                    If bSplit Then sBuild.Append(sSpace)
                    sBuild.Append("Pub: the following Topic on Device command")
                    sBuild.Append("<br>")
                    ' The text box line gets a single space, not the double indent used on the
                    ' label lines.
                    If bSplit Then sBuild.Append("&nbsp;")
                    sBuild.Append(jqText.Build)
                    jqText = Nothing
                End If
                sValue = sBuild.ToString
                sBuild = Nothing
                TopicEntry = sValue
            End With
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "TopicEntry " & sIndex, ex.Message)
            TopicEntry = ""
        End Try

    End Function
    ''' <summary>
    ''' Inside the edit popup the Ref is shown as plain, uneditable text. Otherwise a four-character
    ''' ManRef box is rendered after the same "Ref:" label.
    ''' </summary>
    Private Function ManRefEntry(ByVal sText As String) As String
        Try
            If bEditPopup Then Return "Ref:&nbsp;" & sText
            Dim jqRef As New clsJQuery.jqTextBox(MyPageId & "ManRef", "text", sText, "MQTT Setup", 4, False)
            jqRef.dialogCaption = "Enter Device Reference"
            jqRef.toolTip = "Enter existing HS unique reference number (DeviceRef)"
            Dim sBuild As String = "Ref:&nbsp;" & jqRef.Build
            jqRef = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ManRefEntry " & sText, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' In the popup the topic is read-only and HTML-encoded. Otherwise it is editable in the
    ''' ManSource box.
    ''' </summary>
    Private Function ManSourceEntry(ByVal sSource As String) As String
        Try
            If bEditPopup Then Return "Sub:&nbsp;" & HttpUtility.HtmlEncode(sSource)
            Dim jqSource As New clsJQuery.jqTextBox(MyPageId & "ManSource", "text", sSource, "MQTT Setup", 45, False)
            jqSource.dialogCaption = "Enter MQTT Topic"
            jqSource.toolTip = "Enter subscription topic.  Use : for JSON keys."
            Dim sBuild As String = "Sub:&nbsp;" & jqSource.Build
            jqSource = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ManSourceEntry " & sSource, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns nothing inside the popup. Otherwise it returns an empty ChangeSourceRef box whose
    ''' tooltip quotes the current sEditTopic and iEditRef, so those shared fields must already
    ''' describe the record being edited.
    ''' </summary>
    Private Function ChangeEntry() As String
        Try
            If bEditPopup Then Return ""
            Dim jqCText As New clsJQuery.jqTextBox(MyPageId & "ChangeSourceRef", "text", "", "MQTT Setup", 45, False)
            jqCText.dialogCaption = "Enter new MQTT Subscribe Topic or new HS Device Ref"
            jqCText.toolTip = "Change the association between subscribe topic " & sEditTopic & " and " & iEditRef.ToString & ". Enter either a new subscribe Topic or a new non-plugin Device Reference."
            Dim sBuild As String = jqCText.Build
            jqCText = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "ChangeEntry", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The Pub and Sub field builders use fixed control names with no row index, so the page can
    ''' hold only one set of these fields at a time.
    ''' </summary>
    Private Function PubRefEntry(ByVal sText As String) As String
        Try
            Dim jqRef As New clsJQuery.jqTextBox(MyPageId & "PubRef", "text", sText, "MQTT Setup", 4, False)
            jqRef.dialogCaption = "Enter Device Reference"
            jqRef.toolTip = "Enter existing HS unique reference number (DeviceRef) that is not a zalreVex Device"
            Dim sBuild As String = jqRef.Build
            jqRef = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "PubRefEntry " & sText, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The box is pre-filled with the record's publish topic, and the tooltip lists the
    ''' substitution tokens it accepts.
    ''' </summary>
    Private Function PubTopicEntry(ByVal sStatusTopic As String) As String
        Try
            Dim jqStat As New clsJQuery.jqTextBox(MyPageId & "PubTopic", "text", sStatusTopic, "MQTT Setup", 65, False)
            jqStat.dialogCaption = "Enter MQTT Publish Topic that will be published on HS Device change"
            jqStat.toolTip = "Substitutions are $$NAME:,$$ROOM:,$$FLOOR:,$$COMPUTER:,$$INTERFACE:,$$INSTANCE:,$$TYPE:,$$ADDRESS:,$$CODE:,$$REF: and those in the payload list"
            Dim sBuild As String = jqStat.Build
            jqStat = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "PubTopicEntry " & sStatusTopic, ex.Message)
            Return ""
        End Try
    End Function
    Private Function PubSubEntry(ByVal sSubscribeTopic As String) As String
        Try
            Dim jqPay As New clsJQuery.jqTextBox(MyPageId & "PubSub", "text", sSubscribeTopic, "MQTT Setup", 65, False)
            jqPay.dialogCaption = "Enter MQTT Subscription Topic"
            jqPay.toolTip = "Enter MQTT Topic that when received will command HS Device change"
            Dim sBuild As String = jqPay.Build
            jqPay = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "PubSubEntry " & sSubscribeTopic, ex.Message)
            Return ""
        End Try
    End Function
    Private Function PubTemplateEntry(ByVal sPayloadTemplate As String) As String
        Try
            Dim jqPay As New clsJQuery.jqTextBox(MyPageId & "PubTemplate", "text", sPayloadTemplate, "MQTT Setup", 65, False)
            jqPay.dialogCaption = "Enter MQTT Payload Template send when HS Device Changes"
            jqPay.toolTip = "Substitutions are $$VALUE:,$$STRING:,$$STATUS:,$$PAYLOAD:,$$TOPIC:,$$DATE:,$$TIME: and those in status Topic list"
            Dim sBuild As String = jqPay.Build
            jqPay = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "PubTemplateEntry " & sPayloadTemplate, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Turns the record's ChangeType into three check boxes: Value, Log and String. AnyChange
    ''' checks all three, and each combined type checks its two parts. For example ValueAndLogChange
    ''' checks Value and Log but not String.
    ''' </summary>
    Private Function PubChangeEntry(ByVal oMQTT As MqttReport) As String
        Try
            Dim bDevice As Boolean
            Dim bLog As Boolean
            Dim bValue As Boolean
            ' With no record, as for a new entry, only Value Change starts checked.
            If oMQTT Is Nothing Then
                bValue = True
                bLog = False
                bDevice = False
            Else
                With oMQTT
                    bValue = (.ChangeType = EventChangeType.ValueChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.ValueAndLogChange) OrElse (.ChangeType = EventChangeType.AnyChange)
                    bDevice = (.ChangeType = EventChangeType.StringChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.StringAndLogChange) OrElse (.ChangeType = EventChangeType.AnyChange)
                    bLog = (.ChangeType = EventChangeType.LogChange OrElse .ChangeType = EventChangeType.ValueAndLogChange OrElse .ChangeType = EventChangeType.StringAndLogChange) OrElse (.ChangeType = EventChangeType.AnyChange)
                End With
            End If
            Dim jqc As New StringBuilder
            ' The boxes render in the order Value, Log, String. bDevice carries the String flag.
            Dim jqEvent As New clsJQuery.jqCheckBox(MyPageId & "PubValueChange", "Value Change Event", "MQTT Setup", True, False)
            jqEvent.checked = bValue
            jqEvent.toolTip = "Check to publish on DeviceValue change"
            jqc.Append(jqEvent.Build)
            jqc.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

            jqEvent = New clsJQuery.jqCheckBox(MyPageId & "PubLogChange", "Log", "MQTT Setup", True, False)
            jqEvent.checked = bLog
            jqEvent.toolTip = "Check to use log event.  This is used if Device update without a value change is needed."
            jqc.Append(jqEvent.Build)
            jqc.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

            jqEvent = New clsJQuery.jqCheckBox(MyPageId & "PubStringChange", "String Change Event", "MQTT Setup", True, False)
            jqEvent.checked = bDevice
            jqEvent.toolTip = "Check to publish on DeviceString change"
            jqc.Append(jqEvent.Build)
            Dim sBuild As String = jqc.ToString
            jqc = Nothing
            jqEvent = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "PubChangeEntry", ex.Message)
            Return ""
        End Try
    End Function
    Private Function PubQOSEntry(ByVal iQOS As Byte) As String
        Try
            ' The Byte QoS widens to Integer for AddQOS. Any failure inside AddQOS is logged here
            ' with the QoS value.
            Return AddQOS(iQOS, MyPageId & "PubQOS")
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "PubQOSEntry " & iQOS.ToString, ex.Message)
            Return ""
        End Try
    End Function
    Private Function PubRetainEntry(ByVal bRetain As Boolean) As String
        Try
            Dim jqrR As New clsJQuery.jqRadioButton(MyPageId & "PubRetain", "MQTT Setup", False)
            jqrR.values.Add("Do not retain", "0")
            jqrR.values.Add("&nbsp;Retain at broker", "1")
            jqrR.buttonset = False
            ' The posted value is "1" for retain and "0" for do not retain.
            If bRetain Then jqrR.checked = "1" Else jqrR.checked = "0"
            Dim sBuild As String = jqrR.Build
            jqrR = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "PubRetainEntry " & bRetain.ToString, ex.Message)
            Return ""
        End Try
    End Function
    Private Function SubSourceEntry(ByVal sSource As String) As String
        Try
            ' Only encodes the topic for read-only display, so the subscribed topic cannot be
            ' edited through this field.
            Return HttpUtility.HtmlEncode(sSource)
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubSourceEntry " & sSource, ex.Message)
            Return ""
        End Try
    End Function
    Private Function SubPatternEntry(ByVal sPattern As String) As String
        Try
            Dim jqRecv As New clsJQuery.jqTextBox(MyPageId & "SubPattern", "text", sPattern, "MQTT Setup", 65, False)
            jqRecv.dialogCaption = "RegEx Match Pattern"
            jqRecv.toolTip = "Enter regular expression match pattern to be used on received payload"
            ' The result is set through the function name rather than Return, and it is returned
            ' when the Try block completes.
            SubPatternEntry = jqRecv.Build
            jqRecv = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubPatternEntry " & sPattern, ex.Message)
            Return ""
        End Try
    End Function
    Private Function SubReplaceEntry(ByVal sReplace As String) As String
        Try
            Dim jqRecv As New clsJQuery.jqTextBox(MyPageId & "SubReplace", "text", sReplace, "MQTT Setup", 65, False)
            jqRecv.dialogCaption = "RegEx Replace Pattern"
            jqRecv.toolTip = "Enter regular expression replace pattern to be used on received MQTT Payload"
            SubReplaceEntry = jqRecv.Build
            jqRecv = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubReplaceEntry " & sReplace, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Posted value "0" means replace the match with the replace pattern, and "1" means extract the
    ''' match. sMatch is passed through unchanged as the selected value.
    ''' </summary>
    Private Function SubExtractEntry(ByVal sMatch As String) As String
        Try
            Dim jqrMatch As New clsJQuery.jqRadioButton(MyPageId & "SubExtract", "MQTT Setup", False)
            jqrMatch.values.Add("Replace Match Pattern with Replace Pattern", "0")
            jqrMatch.values.Add("&nbsp;Extract Match Pattern", "1")
            jqrMatch.toolTip = "Extract or Replace of Regular Expression on received MQTT Payload before storing in HS device"
            jqrMatch.buttonset = False
            jqrMatch.checked = sMatch
            Dim sBuild As String = jqrMatch.Build
            jqrMatch = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubExtractEntry " & sMatch, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Pre-fills the SubRef box only when the input names an existing device whose interface is not
    ''' "zalreVex". Otherwise the box starts blank.
    ''' </summary>
    Private Function SubRefEntry(ByVal sRefIn As String) As String
        Try
            Dim iRef As Integer
            Dim sRef As String
            ' IsNumeric accepts decimals, which CInt then rounds, so "7.6" looks up device 8. A
            ' numeric string too large for Integer makes CInt throw, which is logged and returns
            ' "".
            If IsNumeric(sRefIn) Then
                iRef = CInt(sRefIn)
                Dim oDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                If oDev Is Nothing Then
                    sRef = ""
                ElseIf oDev.Interface(hs) = "zalreVex" Then
                    sRef = ""
                Else
                    sRef = sRefIn
                End If
            Else
                sRef = ""
            End If
            Dim jqRef As New clsJQuery.jqTextBox(MyPageId & "SubRef", "text", sRef, "MQTT Setup", 4, False)
            jqRef.dialogCaption = "Enter Device Ref"
            jqRef.toolTip = "If associating subscription topic with an existing non-Plugin device then enter the existing Device Ref otherwise leave blank"
            Dim sBuild As String = jqRef.Build
            jqRef = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubRefEntry " & sRefIn, ex.Message)
            Return ""
        End Try
    End Function
    Private Function SubTopicEntry(ByVal sTopic As String) As String
        Try
            Dim jqa As New clsJQuery.jqTextBox(MyPageId & "SubTopic", "text", sTopic, "MQTT Setup", 65, False)
            jqa.dialogCaption = "Enter MQTT Topic"
            jqa.toolTip = "Substitutions are $$NAME:,$$ROOM:,$$FLOOR:,$$COMPUTER:,$$INTERFACE:,$$INSTANCE:,$$TYPE:,$$ADDRESS:,$$CODE:,$$REF: and those in the pub payload list"
            Dim sBuild As String = jqa.Build
            jqa = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubTopicEntry " & sTopic, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Wraps the box in a sentence that states the 0.00 to 1.00 range. The range is shown only as
    ''' text and is not checked here.
    ''' </summary>
    Private Function SubLowPassEntry(ByVal sFilter As String) As String
        Try
            Dim jqsq As New clsJQuery.jqTextBox(MyPageId & "FilterSensitivity", "text", sFilter, "MQTT Setup", 4, False)
            jqsq.dialogCaption = "Enter Filter Sensitivity"
            jqsq.toolTip = "Smooth payload value using low pass filter with sensitivity ranging from 0.00 for payload ignored to 1.00 for no smoothing"
            Dim sBuild As String = "Filter sensitivity of " & jqsq.Build & " (range is 0.00 to 1.00 (most sensitive))"
            jqsq = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubLowPassEntry " & sFilter, ex.Message)
            Return ""
        End Try
    End Function
    Private Function SubExpressionEntry(ByVal sExpression As String) As String
        Try
            ' The expression box is 65 characters wide like the other long fields, and its tooltip
            ' shows $$PAYLOAD: as the value being transformed.
            Dim jqsq As New clsJQuery.jqTextBox(MyPageId & "Expression", "text", sExpression, "MQTT Setup", 65, False)
            jqsq.dialogCaption = "Enter Expression"
            jqsq.toolTip = "Numerically transform payload (e.g. $$PAYLOAD: * 2.54 to convert centimeter to inches). Use replacement variables, math operators and functions."
            Dim sBuild As String = jqsq.Build
            jqsq = Nothing
            Return sBuild
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "SubExpressionEntry " & sExpression, ex.Message)
            Return ""
        End Try
    End Function
End Class
