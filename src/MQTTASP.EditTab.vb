' Builds the HTML edit form for one MQTT mapping record and appends it to a page being assembled,
' either as a popup or inline. AddEditEntry first picks which record to show: in popup mode
' numeric sEditSelect text is treated as a device reference and looked up in MQTTSendDictionary
' and then MQTTReceiveRefDictionary, and other text is treated as a subscribe topic in
' MQTTReceiveDictionary. It then writes a top row with reference, topic and delete controls. Once
' a reference or topic is known, it adds either a publish-oriented form for a non-plugin device or
' a subscription form for a plugin device. Each field comes from its own entry-building method and
' is wrapped in a div whose id mostly matches that method's name. The method reads class state set
' elsewhere: bEditPopup, sEditSelect, iEditRef and sEditTopic.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Convert
Imports Scheduler
Imports System.Web.HttpUtility
Imports HomeSeerAPI


Partial Friend Class MQTTASP
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Add and Edit Devices"
    ''' <summary>
    ''' Appends to fs one outer table holding the edit form for a single MqttReport, and returns
    ''' nothing else. oMQTTIn, when given, seeds the record and its PluginDevice value picks the
    ''' form; without it a new MqttReport and the value 1 are used. In popup mode a dictionary match
    ''' found from sEditSelect replaces the seeded record, so the argument's record is kept only
    ''' when nothing matches.
    ''' </summary>
    Private Sub AddEditEntry(fs As StringBuilder, Optional oMQTTIn As MqttReport = Nothing)
        ' Scratch buffer reused for every field: filled with a div and its control, copied into a
        ' table cell, then cleared before the next field.
        Dim sbEdit As New StringBuilder()
        Dim sEditRef As String = ""
        Dim iSelectRef As Integer = -1
        Dim sEditName As String = ""
        ' Only the value 0 later selects the non-plugin form, so 1 and any other nonzero
        ' PluginDevice value, including other RecordType values, take the subscription branch.
        Dim iSourcePlugin As Integer = 1
        ' A fresh record is created up front so the property reads below have an object when no
        ' argument is passed; an argument replaces it.
        Dim oMQTTEntry As New MqttReport
        If Not oMQTTIn Is Nothing Then
            oMQTTEntry = oMQTTIn
            iSourcePlugin = oMQTTIn.PluginDevice
        End If

        Dim sRefIndexString As String = ""

        ' A Ref of -1 leaves the reference field empty, e.g. for a topic-only subscription with no
        ' HS device yet.
        If oMQTTEntry.Ref <> -1 Then
            sRefIndexString = oMQTTEntry.Ref.ToString
        End If

        Try
            With fs
                ' Only the popup path resolves the record from sEditSelect; the inline form
                ' renders the argument as given.
                If bEditPopup Then
                    'selection is either a HS Device Reference or a Subscribe Topic
                    If IsNumeric(sEditSelect) Then
                        sEditRef = sEditSelect
                        ' IsNumeric accepts text such as "12.5", which CInt turns into 12 because
                        ' it rounds half to even.
                        iSelectRef = CInt(sEditSelect)
                        ' A ref found in MQTTSendDictionary is a non-plugin publish record, so
                        ' iSourcePlugin is forced to 0; the name taken is its subscribe Source,
                        ' which is empty for publish-only records.
                        If MQTTSendDictionary.ContainsKey(iSelectRef) Then
                            oMQTTEntry = MQTTSendDictionary(iSelectRef)
                            iSourcePlugin = 0
                            sEditName = MQTTSendDictionary(iSelectRef).Source
                            sRefIndexString = sEditRef
                        ElseIf MQTTReceiveRefDictionary.ContainsKey(iSelectRef) Then
                            sEditName = MQTTReceiveRefDictionary(iSelectRef)
                            sRefIndexString = sEditRef
                            ' If the topic has no receive record, the earlier record stays, while
                            ' the reference field still shows the selected ref.
                            If MQTTReceiveDictionary.ContainsKey(sEditName) Then oMQTTEntry = MQTTReceiveDictionary(sEditName)
                        End If
                    Else
                        ' Topic text such as "home/temp" is looked up directly; the reference
                        ' field is filled only when the found record has a Ref other than -1.
                        sEditName = sEditSelect
                        If MQTTReceiveDictionary.ContainsKey(sEditName) Then
                            oMQTTEntry = MQTTReceiveDictionary(sEditName)
                            If oMQTTEntry.Ref <> -1 Then
                                sRefIndexString = oMQTTEntry.Ref.ToString
                            End If
                        End If
                    End If
                    ' The popup outer table is 700 wide and centred, while the inline one is 1000
                    ' wide and left-aligned; both hold a single cell that wraps all inner tables.
                    .Append("<p><table  width='700'  align='center' frame='void'><tr>")
                Else
                    .Append("<p><table  width='1000'  align='left' frame='void'><tr>")
                End If

                'Perform Edit of HS Device change plugin behaviors
                .Append("<td>")
                'starts at setup with a new Device Reference or Subscription Topic Name
                .Append("<p><table  width='700'  align='center' frame='void'><tr>")
                ' The header spans the three cells that follow: reference entry, topic entry and
                ' delete button.
                .Append(hsCommon.FormatCell("Start with Either Existing Device Ref or Subscribe Topic", "tableheader", "3", "Center"))
                .Append("</tr><tr>")
                ' Each control is wrapped in a div with its own id, so the markup of one field
                ' stays separate from its neighbours.
                sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("ManRefEntry", ""))
                sbEdit.Append(ManRefEntry(sRefIndexString))
                sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                .Append(hsCommon.FormatCell(sbEdit.ToString, "tablecell", "1", "Left"))
                sbEdit.Clear()

                sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("ManSourceEntry", ""))
                ' The topic entry is prefilled from the record's Source, which is empty for a new
                ' record or a publish-only one.
                sbEdit.Append(ManSourceEntry(oMQTTEntry.Source))
                sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                .Append(hsCommon.FormatCell(sbEdit.ToString, "tablecell", "1", "Left"))
                sbEdit.Clear()

                sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("DeleteManButtonDiv", ""))
                ' The delete control receives the whole record rather than one property, and its
                ' div id does not follow the method-name pattern used elsewhere.
                sbEdit.Append(DeleteButtonEntry(oMQTTEntry))
                sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                .Append(hsCommon.FormatCell(sbEdit.ToString, "tablecell", "1", "Left"))
                'end of row
                Dim iEditRefDefined As Integer
                ' The change-association row appears only when both are set, e.g. iEditRef 42 with
                ' sEditTopic "home/temp"; an iEditRef of -1 or an empty topic hides it.
                If iEditRef <> -1 AndAlso sEditTopic <> "" Then
                    iEditRefDefined = 1
                Else
                    iEditRefDefined = 0
                End If

                ' iEditRefDefined is an Integer used as a condition. With Option Strict Off, 1
                ' counts as True and 0 as False.
                If iEditRefDefined Then
                    ' The label takes one column and the ChangeEntry control two, matching the
                    ' three-column header above.
                    .Append("</tr><tr>")
                    .Append(hsCommon.FormatCell("Change association between HS Device Reference and MQTT Subscribe Topic", "tablecell", "1", "Left"))
                    sbEdit.Clear()
                    sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("ChangeEntry", ""))
                    sbEdit.Append(ChangeEntry())
                    sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                    .Append(hsCommon.FormatCell(sbEdit.ToString, "tablecell", "2", "Left"))
                End If
                ' This closes the top table in every case; the outer cell stays open until after
                ' the detail forms.
                .Append("</tr></table>")
                'end of initial row


                If sRefIndexString <> "" OrElse oMQTTEntry.Source <> "" Then
                    'other options depend on whether device is reference or subscription
                    Dim oHeaderNameNorm() As String
                    Dim oHeaderNameRev() As String

                    ' Ends the first outer cell and opens a second row and cell, so the detail
                    ' table stacks below the top controls.
                    .Append("</td></tr><tr><td>")

                    ' Value 0 selects the non-plugin device form, and every other value shows the
                    ' subscription form.
                    If iSourcePlugin = 0 Then
                        'edit of non plugin device releated to mqtt
                        Dim sTitle As String
                        'row2
                        If oMQTTEntry.Source <> "" Then
                            'subscribe and Publish edit of non-plugin device
                            sTitle = "Edit of Non-Plugin HS Device to Subscribe (Inbound) and Publish (Outbound) on Event Change"
                            ' With a subscribe topic both schemes are the same array, so publish
                            ' and subscribe rows share one colouring.
                            oHeaderNameNorm = arrHistoryStyle
                            oHeaderNameRev = arrHistoryStyle
                        Else
                            'publish setup (no sub) for non plugin device
                            sTitle = "Edit of Non-Plugin HS Device to Publish (Outbound) on Event Change"
                            ' Without a topic the publish rows use arrNonPluginStyle and the
                            ' subscribe-topic row uses arrPluginStyle, which sets that one row
                            ' apart. Indexes 0 and 1 of each array alternate from row to row, so
                            ' both arrays need at least two entries.
                            oHeaderNameNorm = arrNonPluginStyle
                            oHeaderNameRev = arrPluginStyle
                        End If
                        .Append("<p><table  width='700'  align='center' frame='void'><tr>")
                        .Append(hsCommon.FormatCell(sTitle, "tableheader", "2", "Center"))
                        'start basic setup of non-plugin device  this is the publish definition
                        .Append("</tr><tr>")
                        'note that there are two different header color schemes used, a normal and a reversed
                        'This depends on whether they are adjactent rows and are meant to highlight whether
                        'the different edit fields are subscribe or publish related

                        .Append(hsCommon.FormatCell("Existing HS Device Reference", oHeaderNameNorm(0), "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("PubRefEntry", ""))
                        ' The reference is editable only when iEditRef is -1; otherwise it is
                        ' shown as plain text, so it cannot be changed in this form.
                        If iEditRef = -1 Then
                            sbEdit.Append(PubRefEntry(sRefIndexString))
                        Else
                            sbEdit.Append(sRefIndexString)
                        End If
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(0), "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("HS Event Trigger", oHeaderNameNorm(1), "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("PubChangeEntry", ""))
                        ' PubChangeEntry receives the full record, unlike the neighbouring fields
                        ' that each get one property.
                        sbEdit.Append(PubChangeEntry(oMQTTEntry))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(1), "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("MQTT Publish (status) Topic", oHeaderNameNorm(1), "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("PubTopicEntry", ""))
                        sbEdit.Append(PubTopicEntry(oMQTTEntry.Topic))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(1), "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("MQTT Publish Payload Template", oHeaderNameNorm(0), "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("PubTemplateEntry", ""))
                        sbEdit.Append(PubTemplateEntry(oMQTTEntry.Template))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(0), "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("MQTT Publish QOS", oHeaderNameNorm(1), "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("PubQOSEntry", ""))
                        sbEdit.Append(PubQOSEntry(oMQTTEntry.QOS))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(1), "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("MQTT Publish Retain", oHeaderNameNorm(0), "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("PubRetainEntry", ""))
                        sbEdit.Append(PubRetainEntry(oMQTTEntry.Retain))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(0), "1", "Left"))

                        'end of basic setup of non-plugin device

                        'add subscribe to change event capability
                        .Append("</tr><tr>")
                        ' The subscribe topic row is shown for every non-plugin record, so a topic
                        ' can be added to a publish-only one; it uses the reversed scheme.
                        .Append(hsCommon.FormatCell("MQTT Subscribe (control) Topic", oHeaderNameRev(1), "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("PubSubEntry", ""))
                        sbEdit.Append(PubSubEntry(oMQTTEntry.Source))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameRev(1), "1", "Left"))

                        ' The regex and expression rows appear only once the record has a
                        ' subscribe topic.
                        If oMQTTEntry.Source <> "" Then
                            Dim oRegexInputs() As String
                            ' Regex must hold at least three entries: match pattern, replace
                            ' pattern and operation. A shorter array throws, which the Catch below
                            ' logs.
                            oRegexInputs = oMQTTEntry.Regex
                            .Append("</tr><tr>")
                            .Append(hsCommon.FormatCell("Payload RegEx Match Pattern", oHeaderNameNorm(0), "1", "Left"))
                            sbEdit.Clear()
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubPatternEntry", ""))
                            sbEdit.Append(SubPatternEntry(oRegexInputs(0)))
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                            .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(0), "1", "Left"))

                            .Append("</tr><tr>")
                            .Append(hsCommon.FormatCell("Payload RegEx Replace Pattern", oHeaderNameNorm(1), "1", "Left"))
                            sbEdit.Clear()
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubReplaceEntry", ""))
                            sbEdit.Append(SubReplaceEntry(oRegexInputs(1)))
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                            .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(1), "1", "Left"))

                            .Append("</tr><tr>")
                            .Append(hsCommon.FormatCell("Payload RegEx Operation", oHeaderNameNorm(0), "1", "Left"))
                            sbEdit.Clear()
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubExtractEntry", ""))
                            sbEdit.Append(SubExtractEntry(oRegexInputs(2)))
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                            .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(0), "1", "Left"))

                            .Append("</tr><tr>")
                            .Append(hsCommon.FormatCell("Expression", oHeaderNameNorm(1), "1", "Left"))
                            sbEdit.Clear()
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubExpressionEntry", ""))
                            ' Non-plugin records show only the Transform expression, not the
                            ' filter, rate and accumulator fields of the plugin form.
                            sbEdit.Append(SubExpressionEntry(oMQTTEntry.Transform.Expression))
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                            .Append(hsCommon.FormatCell(sbEdit.ToString, oHeaderNameNorm(1), "1", "Left"))
                        End If
                        ' Closes the detail table and opens one more row and cell; the closing
                        ' tags shared by both branches end that cell and the outer table.
                        .Append("</tr></table>")
                        .Append("</td></tr><tr><td>")

                    Else
                        'edit setup or edit of subscription to a mqtt topic
                        .Append("<p><table  width='700'  align='center' frame='void'><tr>")
                        ' The plugin form uses fixed class names, alternating tablerowUplugineven
                        ' and tablerowUpluginodd for each row.
                        .Append(hsCommon.FormatCell("Edit Setup or Edit of Subscription (Inbound) to a MQTT Topic", "tableheader", "2", "Center"))
                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("MQTT Subscribe Topic", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubSourceEntry", ""))
                        sbEdit.Append(SubSourceEntry(oMQTTEntry.Source))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))

                        Dim sRegexIn() As String
                        ' As in the non-plugin form, the first three Regex entries are read here,
                        ' so the array needs at least three items.
                        sRegexIn = oMQTTEntry.Regex
                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Payload RegEx Match Pattern", "tablerowUpluginodd", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubPatternEntry", ""))
                        sbEdit.Append(SubPatternEntry(sRegexIn(0)))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Payload RegEx Replace Pattern", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubReplaceEntry", ""))
                        sbEdit.Append(SubReplaceEntry(sRegexIn(1)))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Payload RegEx Operation", "tablerowUpluginodd", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubExtractEntry", ""))
                        sbEdit.Append(SubExtractEntry(sRegexIn(2)))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))

                        Dim oTransform As Transform
                        ' Numeric Transform settings are passed to the entry methods as text
                        ' through ToString.
                        oTransform = oMQTTEntry.Transform

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Low Pass Filter", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubLowPassEntry", ""))
                        sbEdit.Append(SubLowPassEntry(oTransform.FilterSensitivity.ToString))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Expression", "tablerowUpluginodd", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubExpressionEntry", ""))
                        sbEdit.Append(SubExpressionEntry(oTransform.Expression))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))


                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Add Rate Device", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubRateEntry", ""))
                        ' The rate entry takes device, sensitivity and interval together;
                        ' RateInterval is converted to Integer before ToString, so the field gets
                        ' its numeric form.
                        sbEdit.Append(SubRateEntry(oTransform.RateDevice.ToString, oTransform.RateSensitivity.ToString, CType(oTransform.RateInterval, Integer).ToString))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Add Accum Device", "tablerowUpluginodd", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubAccumEntry", ""))
                        ' The accumulator entry takes the device setting and the reset setting as
                        ' text.
                        sbEdit.Append(SubAccumEntry(oTransform.AccumDevice.ToString, oTransform.AccumReset.ToString))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))
                        ' Only the local variable is cleared; the record still holds its
                        ' Transform.
                        oTransform = Nothing


                        .Append("</tr><tr>")
                        ' A section header row separates plugin-device settings from the filter
                        ' fields above, and the blank second cell keeps the table at two columns.
                        .Append(hsCommon.FormatCell("Settings for Plugin Device", "tableheader", "1", "Left"))
                        .Append(hsCommon.FormatCell("&nbsp;", "tablerowUplugineven", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("HS Device Publish Topic", "tablerowUpluginodd", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubTopicEntry", ""))
                        sbEdit.Append(SubTopicEntry(oMQTTEntry.Topic))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("HS Device Control/Status UI", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubTypeEntry", ""))
                        ' SubTypeEntry gets both the device reference and the stored payload, so a
                        ' record with Ref -1 still gets a control.
                        sbEdit.Append(SubTypeEntry(oMQTTEntry.Ref, oMQTTEntry.Payload))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("HS Device VSP List", "tablerowUpluginodd", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubVGPEntry", ""))
                        ' SubVGPEntry takes no value from the record.
                        sbEdit.Append(SubVGPEntry)
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("HS Device MISC Properties", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubMiscEntry", ""))
                        sbEdit.Append(SubMiscEntry(oMQTTEntry.Misc))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))

                        'add parent selection capability here
                        If oMQTTEntry.PluginDevice <> RecordType.Parent Then
                            .Append("</tr><tr>")
                            .Append(hsCommon.FormatCell("Grouping Parent Ref", "tablerowUpluginodd", "1", "Left"))
                            sbEdit.Clear()
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubParentEntry", ""))
                            ' As in UpdateEditSub: a child device shows its first associated device.
                            Dim sParentRef As String = ""
                            ' sParentRef stays empty unless Ref names an existing device whose
                            ' relationship is Child and that has at least one associated device;
                            ' for example, a child associated with refs 17 and 23 shows 17.
                            If hs.DeviceExistsRef(oMQTTEntry.Ref) Then
                                Dim oChild As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(oMQTTEntry.Ref)
                                If oChild.AssociatedDevices_Count(hs) > 0 AndAlso oChild.Relationship(hs) = Enums.eRelationship.Child Then sParentRef = oChild.AssociatedDevices(hs)(0).ToString
                            End If
                            sbEdit.Append(SubParentEntry(sParentRef))
                            sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                            .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))
                        End If

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Publish Payload Template", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubPayloadEntry", ""))
                        sbEdit.Append(SubPayloadEntry(oMQTTEntry.Template))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Publish QOS", "tablerowUpluginodd", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubQOSEntry", ""))
                        sbEdit.Append(SubQOSEntry(oMQTTEntry.QOS))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUpluginodd", "1", "Left"))

                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Publish Retain Flag", "tablerowUplugineven", "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("SubRetainEntry", ""))
                        sbEdit.Append(SubRetainEntry(oMQTTEntry.Retain))
                        sbEdit.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUplugineven", "1", "Left"))


                        'Settings for non-Plugin devices
                        .Append("</tr><tr>")
                        ' This header starts the non-plugin section inside the plugin form, again
                        ' with a blank cell to keep two columns.
                        .Append(hsCommon.FormatCell("Settings for Non-Plugin Device", "tableheader", "1", "Left"))
                        .Append(hsCommon.FormatCell("&nbsp;", "tablerowUplugineven", "1", "Left"))
                        'subscribe and publish customization
                        .Append("</tr><tr>")
                        .Append(hsCommon.FormatCell("Control non-Plugin HS Device", "tablerowUscriptodd" _
                                            , "1", "Left"))
                        sbEdit.Clear()
                        sbEdit.Append(DivStart("SubRefEntry", ""))
                        sbEdit.Append("HS Device Reference Number&nbsp;")
                        ' Unlike the fields above, this reference field always starts empty
                        ' instead of being prefilled from the record.
                        sbEdit.Append(SubRefEntry(""))
                        sbEdit.Append(DivEnd())
                        .Append(hsCommon.FormatCell(sbEdit.ToString, "tablerowUscriptodd", "1", "Left"))
                        ' The buffer is released here because no field after this point uses it.
                        sbEdit = Nothing
                        .Append("</tr><tr>")
                        ' A colspan of 12 stretches the note across the whole row, whatever the
                        ' column count.
                        .Append(hsCommon.FormatCell("Note additional customization of buttton text, display graphics, button/number relationships etc. is done via HS Device Management Page by clicking on the Device Name link and using the Status Graphic and Configuration tabs", "tablecell", "12", "Left"))

                        .Append("</tr></table>")
                    End If
                End If
                ' Closes the outer cell for both branches and for the case with no detail form.
                .Append("</td>")

                .Append("</tr></table>")
            End With
            sbEdit = Nothing
        Catch ex As Exception
            ' On any exception only the message is logged, and the caller gets no error. fs keeps
            ' whatever markup was appended so far, which can leave tables unclosed.
            hsCommon.hsWritelogEx("zalreVex", "AddMQTTPluginDevices", ex.Message)
        End Try
    End Sub

#End Region

End Class
