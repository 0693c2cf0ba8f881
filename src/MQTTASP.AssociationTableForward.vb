' Builds the forward association table for the MQTT setup page as one HTML table row per MQTT
' report, kept in arrAssociationTable with a matching descriptor string in arrIndex at the same
' position. Reports come first from MQTTReceiveDictionary and then from MQTTSendDictionary. They
' are ordered by the column named in sSort, using a SortedDictionary whose keys are that column's
' value plus a running counter, and each report is then rendered with the column helper functions.
' The build raises and lowers the two source dictionaries' busy counters while enumerating them,
' rebuilds SendRowDictionary and ReceiveRowDictionary, resets iAssocTableSize to -1 and sets
' bAssociationTableAvailable when finished. ObsoleteHeader separately renders the Obsolete
' column's header from ObsoleteList.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery
Imports HSCF.Serialization

Partial Class MQTTASP
    Inherits clsPageBuilder

    ''' <summary>
    ''' Fills arrAssociationTable and arrIndex and rebuilds the row lookup dictionaries in two
    ''' phases: first it gathers and orders the reports, then it renders them. The counter
    ''' iAssocTableSize is appended to every sort key so that reports sharing a sort value still get
    ''' distinct keys. It takes its starting value from whatever the previous build left, which is
    ''' -1.
    ''' </summary>
    Private Sub BuildAssociationTableForward()
        'Setup forward Association Table
        'Purpose is to associate Plugin Subscription with sort index so when HS selects items the same items are selected on MQTT side.

        Dim SortedAssociationDictionary As New SortedDictionary(Of String, MqttReport)
        Dim fNonPlugin As Boolean
        Dim sbRow As StringBuilder
        Dim sB As StringBuilder
        Dim iRow, i, iColSpan As Integer
        Dim ObsoleteList As List(Of String)
        Dim iIndex As Integer
        Dim sBackColor, sSec, sDiv, sRow As String
        Dim bError As Boolean
        Dim loopC As Integer
        Dim chBox As jqCheckBox
        Dim MqttRep As MqttReport
        Try
            ' Makes up to 11 attempts, each with a fresh sorted dictionary, and stops at the first
            ' attempt in which neither pass threw. If every attempt fails, the dictionary from the
            ' last attempt is rendered as it stands. The counter keeps climbing across attempts,
            ' which only changes the key suffixes.
            For loopC = 0 To 10
                bError = False
                SortedAssociationDictionary = New SortedDictionary(Of String, MqttReport)
                ' The receive pass runs only when received reports exist and either
                ' gShowOnlyAccepted or gShowMQTTSourced is set; if it is skipped, bError stays
                ' False and the send pass still runs.
                If MQTTReceiveDictionary.Count > 0 AndAlso (gShowOnlyAccepted OrElse gShowMQTTSourced) Then
                    'HS device by Subscription Reference, MQTT sent from HS
                    MQTTReceiveDictionary_Busy += 1
                    ' The busy counter is raised before enumerating and lowered after this Try, so
                    ' an exception, such as the dictionary changing during For Each, still lowers
                    ' it; clamping to zero keeps an extra decrement from leaving it negative.
                    Try
                        If sSort = "Accept" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                ' AndAlso means FillDeviceRecord runs only when FillSortRecord
                                ' returned True, and a report joins the table only when both
                                ' return True.
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        ' Receive-side reports whose Ref is in
                                        ' NonPluginSubscriptionList are skipped, and the counter
                                        ' advances only for reports that are added.
                                        iAssocTableSize += 1
                                        ' The key is the Accept value's text plus the counter, so
                                        ' Accept True with counter 7 gives "True7". Sorting groups
                                        ' rows by Accept value, and within a group the counter
                                        ' text is compared as a string, so "True10" comes before
                                        ' "True7".
                                        SortedAssociationDictionary.Add(MqttRep.Accept.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                End If
                            Next
                        ElseIf sSort = "History" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.History.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                End If
                            Next
                        ElseIf sSort = "Chart" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.Chart.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                End If
                            Next
                        ElseIf sSort = "Reject" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.Reject.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                End If
                            Next
                        ElseIf sSort = "Express" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.Express.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                End If
                            Next
                        ElseIf sSort = "Ref" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        iAssocTableSize += 1
                                        ' Adding 1000000 gives every Ref from 0 to 8999999 the
                                        ' same seven digits, so string order matches numeric
                                        ' order. Ref 9 becomes "1000009" and sorts before Ref 12,
                                        ' which becomes "1000012", whereas the raw text "12" would
                                        ' sort before "9". With counter 3, Ref 12 gives the key
                                        ' "10000123".
                                        SortedAssociationDictionary.Add((1000000 + MqttRep.Ref).ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                End If
                            Next
                        ElseIf sSort = "Payload" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        Try
                                            ' A key that cannot be added throws here and is
                                            ' swallowed, so that report is left out silently while
                                            ' the counter has still advanced.
                                            iAssocTableSize += 1
                                            ' The space keeps payload and counter apart, so payload 2
                                            ' with counter 13 and payload 21 with counter 3 give
                                            ' distinct keys; a payload of Nothing counts as "".
                                            SortedAssociationDictionary.Add(MqttRep.Payload & " " & iAssocTableSize.ToString, MqttRep)
                                        Catch
                                        End Try
                                    End If
                                End If
                            Next
                        ElseIf sSort = "LastDate" Then
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        iAssocTableSize += 1
                                        ' LastDate is turned into its OLE Automation day number,
                                        ' offset by 1000000, and written out as text with the
                                        ' counter appended; the order therefore follows that text.
                                        SortedAssociationDictionary.Add((1000000 + MqttRep.LastDate.ToOADate).ToString & iAssocTableSize.ToString,
                                                                        MqttRep)
                                    End If
                                End If
                            Next
                        Else
                            For Each MqttRep In MQTTReceiveDictionary.Values
                                If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                    'Add it to local dictionary
                                    If Not NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                                        iAssocTableSize += 1
                                        ' In the default sort the Source itself is the key; a
                                        ' Source already taken gets the counter appended, so Add
                                        ' does not throw. Rows without a Source fall back to the
                                        ' counter as their key.
                                        If MqttRep.Source Is Nothing Then
                                            SortedAssociationDictionary.Add(iAssocTableSize.ToString, MqttRep)

                                        Else
                                            SortedAssociationDictionary.Add(If(SortedAssociationDictionary.ContainsKey(MqttRep.Source), MqttRep.Source & " " & iAssocTableSize.ToString, MqttRep.Source), MqttRep)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' A failed pass marks the attempt as failed, so the send pass is skipped
                        ' and the outer loop starts again with a new dictionary.
                        bError = True
                        hsWritelogEx("zalreVex Debug", "BuildAssociationTable Receive", ex.Message)
                    End Try
                    MQTTReceiveDictionary_Busy -= 1
                    If MQTTReceiveDictionary_Busy < 0 Then
                        MQTTReceiveDictionary_Busy = 0
                    End If
                End If
                ' The send pass runs only after a receive pass that did not fail, so an attempt
                ' counts as good only when both passes finished.
                If bError = False Then
                    ' The send pass runs when sent reports exist and either gShowOnlyAccepted or
                    ' gShowHomeseerSourced is set. Unlike the receive pass, it adds reports
                    ' without checking NonPluginSubscriptionList.
                    If MQTTSendDictionary.Count > 0 AndAlso (gShowOnlyAccepted OrElse gShowHomeseerSourced) Then
                        'MQTT Device by Subscription Reference, HS sent to MQTT Broker
                        MQTTSendDictionary_Busy += 1
                        Try
                            If sSort = "Accept" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        iAssocTableSize += 1
                                        ' Each sort branch here builds its key the same way as the
                                        ' matching receive branch. The counter continues from the
                                        ' receive pass, so keys stay distinct between the two
                                        ' sources.
                                        SortedAssociationDictionary.Add(MqttRep.Accept.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                Next
                            ElseIf sSort = "History" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.History.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                Next
                            ElseIf sSort = "Chart" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.Chart.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                Next
                            ElseIf sSort = "Reject" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.Reject.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                Next
                            ElseIf sSort = "Express" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add(MqttRep.Express.ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                Next
                            ElseIf sSort = "Ref" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add((1000000 + MqttRep.Ref).ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                Next
                            ElseIf sSort = "Payload" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        Try
                                            iAssocTableSize += 1
                                            ' As on the receive side, a report whose key Add
                                            ' rejects is dropped silently and the counter still
                                            ' moves on.
                                            SortedAssociationDictionary.Add(MqttRep.Payload & " " & iAssocTableSize.ToString, MqttRep)
                                        Catch
                                        End Try

                                    End If
                                Next
                            ElseIf sSort = "LastDate" Then
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        iAssocTableSize += 1
                                        SortedAssociationDictionary.Add((1000000 + MqttRep.LastDate.ToOADate).ToString & iAssocTableSize.ToString, MqttRep)
                                    End If
                                Next
                            Else
                                For Each MqttRep In MQTTSendDictionary.Values
                                    If FillSortRecord(MqttRep) AndAlso FillDeviceRecord(MqttRep) Then
                                        'Add it to local dictionary
                                        iAssocTableSize += 1
                                        ' VB string "=" treats Nothing as equal to "", so this
                                        ' test catches both a missing Source and an empty one.
                                        If MqttRep.Source = "" Then
                                            SortedAssociationDictionary.Add(iAssocTableSize.ToString, MqttRep)

                                        Else
                                            ' A Source not yet used becomes the key on its own; a
                                            ' Source already taken gets a space and the counter
                                            ' appended, for example "home/temp 14".
                                            SortedAssociationDictionary.Add(If(SortedAssociationDictionary.ContainsKey(MqttRep.Source), MqttRep.Source & " " & iAssocTableSize.ToString, MqttRep.Source), MqttRep)
                                        End If
                                    End If
                                Next

                            End If
                        Catch ex As Exception
                            ' The send failure is logged under its own label, and the flag makes
                            ' the outer loop retry.
                            bError = True
                            hsWritelogEx("zalreVex Debug", "BuildAssociationTable Send2", ex.Message)
                        End Try
                        MQTTSendDictionary_Busy -= 1
                        If MQTTSendDictionary_Busy < 0 Then
                            MQTTSendDictionary_Busy = 0
                        End If
                    End If
                End If
                ' Leaving the loop here keeps the first attempt in which neither pass threw.
                If bError = False Then
                    Exit For

                End If
            Next
            ' ReDim drops the old contents and takes Count as the upper bound, giving Count + 1
            ' slots; rows fill slots 0 to Count - 1 and the last slot stays Nothing.
            ReDim arrIndex(SortedAssociationDictionary.Count)

            ReDim arrAssociationTable(SortedAssociationDictionary.Count)


            sB = New StringBuilder
            iRow = 0
            sSec = ""
            sDiv = ""
            ' Both lookups are rebuilt on each build. SendRowDictionary maps a non-plugin report's
            ' Ref to its row number text, and ReceiveRowDictionary maps a plugin report's Source
            ' to its row number text.
            SendRowDictionary = New Dictionary(Of Integer, String)
            ReceiveRowDictionary = New Dictionary(Of String, String)
            sbRow = New StringBuilder
            ObsoleteList = New List(Of String)
            If SortedAssociationDictionary.Count > 0 Then
                If gDebugLog Then hsWritelog("zalreVex Debug", "Sort > 0 ")
                ' Enumerating the sorted dictionary's values returns reports in ascending key
                ' order, so row numbers follow the sort chosen in sSort.
                For Each MqttRep In SortedAssociationDictionary.Values
                    sbRow.Clear()
                    sbRow.Append("<tr>")

                    fNonPlugin = False
                    ' fNonPlugin is True only when PluginDevice is 0. Those rows take the send layout
                    ' further down and are keyed by Ref in SendRowDictionary.
                    If MqttRep.PluginDevice = RecordType.NonPlugin Then fNonPlugin = True

                    With MqttRep
                        ' sRow is taken before the increment, so it is zero-based and equals the
                        ' array slot iRow - 1; every column helper receives it as the row's
                        ' identifier.
                        sRow = iRow.ToString

                        iRow += 1
                        iIndex = .Ref
                        'HS Device by Subscription Reference, MQTT sent from HS device
                        If NonPluginSubscriptionList.Contains(MqttRep.Ref) Then
                            ' Rows in NonPluginSubscriptionList alternate colors by the parity of
                            ' iRow after the increment, so the first row, with iRow 1, takes
                            ' arrHistoryStyle(1).
                            sBackColor = arrHistoryStyle(iRow Mod 2)
                        Else
                            If fNonPlugin = False Then
                                ' Plugin rows are colored by whether Source contains a colon
                                ' rather than by alternating; InStr returns 0 for a Source of
                                ' Nothing, so such rows take style 0.
                                sBackColor = arrPluginStyle(If(InStr(.Source, ":", CompareMethod.Binary) = 0, 0, 1))
                            Else
                                sBackColor = arrNonPluginStyle(iRow Mod 2)
                            End If
                        End If


                        ' The same colon test sets the marker that ends the arrIndex entry for
                        ' rows that are not parents.
                        If InStr(.Source, ":", CompareMethod.Binary) = 0 Then
                            i = 0
                        Else
                            i = 1
                        End If
                        ' Entry format is Source~Ref~fNonPlugin~marker. For example, Source
                        ' "home/temp", Ref 12, fNonPlugin False and no colon give
                        ' "home/temp~12~false~0".
                        arrIndex(iRow - 1) = .Source & "~" & iIndex.ToString & "~" & fNonPlugin.ToString.ToLower & "~"
                        ' Parent rows end their entry with "Parent" instead of the colon marker,
                        ' so Source "home", Ref 5 and fNonPlugin False give "home~5~false~Parent".
                        If MqttRep.PluginDevice = RecordType.Parent Then
                            arrIndex(iRow - 1) = arrIndex(iRow - 1) & "Parent"
                        Else
                            arrIndex(iRow - 1) = arrIndex(iRow - 1) & i.ToString
                        End If

                        ' Cells are appended in the same order as the table's columns, so any
                        ' column added or moved here must match the header row.
                        sbRow.Append(hsCommon.formatCell(SequenceColumn(sRow, MqttRep), sBackColor, "1", "Center"))

                        ' The Obsolete and Reject cells appear only when gRandOcheckboxes is set;
                        ' the Obsolete cell is built from the row number and two fixed flags, not
                        ' from the report.
                        If gRandOcheckboxes Then
                            sbRow.Append(hsCommon.formatCell(ObsoleteColumn(sRow, False, True), sBackColor, "1", "Center"))
                            sbRow.Append(hsCommon.formatCell(RejectColumn(sRow, MqttRep), sBackColor, "1", "Center"))
                        End If

                        sbRow.Append(hsCommon.formatCell(ExpressColumn(sRow, MqttRep), sBackColor, "1", "Center"))
                        ' Plugin rows take the receive layout with TopicColumn. Non-plugin rows
                        ' take the send layout with HSTopicColumn and a different Accept tooltip.
                        If fNonPlugin = False Then
                            ' A Source of Nothing has no row key, and a repeated Source keeps its
                            ' first row, so the build goes on with the rows after it.
                            If .Source IsNot Nothing AndAlso Not ReceiveRowDictionary.ContainsKey(.Source) Then ReceiveRowDictionary.Add(.Source, sRow)
                            sbRow.Append(hsCommon.formatCell(AcceptColumn(sRow, MqttRep, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."), sBackColor, "1", "Center"))
                            sbRow.Append(hsCommon.formatCell(RefColumn(sRow, MqttRep), sBackColor, "1", "Center"))
                            ' A parent row has one merged cell in place of the topic through date
                            ' cells. That cell spans 5 columns (Topic, Payload, History, Chart,
                            ' Date) when gHandDcheckboxes is set, or 3 (Topic, Payload, Date) when
                            ' it is not, so parent rows keep the same width as the other rows.
                            If MqttRep.PluginDevice = RecordType.Parent Then
                                If gHandDcheckboxes = True Then
                                    iColSpan = 5
                                Else
                                    iColSpan = 3
                                End If

                                sB.Clear()
                                sB.Append(DivStart("K" & sRow, ""))
                                ' Source is HTML-encoded, so characters such as < or & in a topic
                                ' show as text and do not break the markup.
                                sB.Append(HttpUtility.HtmlEncode(.Source))
                                sB.Append(DivEnd)

                                sbRow.Append(hsCommon.formatCell(sB.ToString, sBackColor, iColSpan.ToString, "Left"))
                            Else
                                sbRow.Append(hsCommon.formatCell(TopicColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                                sbRow.Append(hsCommon.formatCell(PayloadColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                                If gHandDcheckboxes Then
                                    sbRow.Append(hsCommon.formatCell(HistoryColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                                    sbRow.Append(hsCommon.formatCell(ChartColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                                End If
                                sbRow.Append(hsCommon.formatCell(DateColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                            End If
                        Else
                            'HS Device by Subscription Reference, MQTT sent from HS device
                            SendRowDictionary.Add(iIndex, sRow)
                            ' SendRowDictionary.Add on the line above throws if this Ref is
                            ' already present, which stops the build in the outer handler.
                            sbRow.Append(hsCommon.formatCell(AcceptColumn(sRow, MqttRep, "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection boxes will appear after 'A' checked."), sBackColor, "1", "Center"))
                            sbRow.Append(hsCommon.formatCell(RefColumn(sRow, MqttRep), sBackColor, "1", "Center"))
                            sbRow.Append(hsCommon.formatCell(HSTopicColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                            sbRow.Append(hsCommon.formatCell(PayloadColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                            If gHandDcheckboxes Then
                                sbRow.Append(hsCommon.formatCell(HistoryColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                                sbRow.Append(hsCommon.formatCell(ChartColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                            End If
                            sbRow.Append(hsCommon.formatCell(DateColumn(sRow, MqttRep), sBackColor, "1", "Left"))
                        End If
                    End With
                    sbRow.Append("</tr>")
                    ' The finished row goes into the same slot as its arrIndex entry, so the two
                    ' arrays stay parallel by row number.
                    arrAssociationTable(iRow - 1) = sbRow.ToString
                Next
            End If
            ' Resetting the counter to -1 gives the next build its starting point, and the flag
            ' tells readers that the arrays have been rebuilt.
            iAssocTableSize = -1
            bAssociationTableAvailable = True
            SortedAssociationDictionary = Nothing
            chBox = Nothing

        Catch ex As Exception
            ' When the build fails, the same reset and flag are applied, and any rows rendered
            ' before the failure remain in the arrays.
            hsWritelogEx("zalreVex", "BuildAssociationTableForward ", ex.Message)
            iAssocTableSize = -1
            bAssociationTableAvailable = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns the header cell for the Obsolete column: a Delete Marked button when ObsoleteList
    ''' holds any entries, otherwise the single letter "o".
    ''' </summary>
    Private Function ObsoleteHeader() As String
        'build header for the Obsolete column

        Dim bMarkedFound As Boolean = ObsoleteList.Count > 0
        Dim sb As New StringBuilder
        sb.Append(DivStart("V", ""))
        If bMarkedFound Then
            ' The button's id is the page id with "ObsoleteButton" appended, so it is unique to
            ' this page.
            Dim hButton As New jqButton(Me.MyPageId & "ObsoleteButton", "Delete<br>Marked", "MQTT Setup", False)
            hButton.toolTip = "Click to delete all rows marked as obsolete"
            sb.Append(hButton.Build)
            hButton = Nothing
        Else
            ' With nothing marked, the header shows just a letter in place of the delete button.
            sb.Append("o")
        End If

        ObsoleteHeader = sb.ToString
        sb = Nothing
    End Function


End Class
