' Builds the HTML rows of the MQTT association table from the records in MQTTReceiveDictionary and
' MQTTSendDictionary. The records are first gathered into a SortedDictionary whose key is the
' column named by sSort plus a running counter from iAssocTableSize, and the whole gathering pass
' is repeated when filling throws. The sorted records are then rendered one by one. Each row's tr
' markup goes into arrAssociationTable, a tilde-separated descriptor goes into arrIndex, and its
' row number is recorded in SendRowDictionary by Ref or in ReceiveRowDictionary by Source. At the
' end iAssocTableSize is reset to -1 and bAssociationTableAvailable is set, on the normal path and
' after an exception alike.
Option Explicit On
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports System.Web
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Friend Class MQTTASP
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Reverse Page"

    ''' <summary>
    ''' Reads sSort, gShowOnlyAccepted, gShowMQTTSourced and gShowHomeseerSourced to decide which
    ''' records enter the table and how they are ordered. Only records for which both FillSortRecord
    ''' and FillDeviceRecord return True are kept, and AndAlso means FillDeviceRecord is never
    ''' called for a record that FillSortRecord turned down.
    ''' </summary>
    Private Sub BuildAssociationTableReverse()
        ' Declared outside the retry loop so that the list from the last pass is still in scope
        ' for rendering; each pass replaces it at the top of the loop.
        Dim sList As New SortedDictionary(Of String, MqttReport)(New classes.ReverseSortComparer)

        Try
            Dim iIterations As Integer
            Dim bLoopagain As Boolean
            ' 0 To 10 allows at most eleven passes, and a pass ends the loop unless a caught
            ' exception set bLoopagain. If every pass fails, the partial list left by the last
            ' pass is what gets rendered.
            For iIterations = 0 To 10
                bLoopagain = False
                ' A fresh list each pass drops anything a failed pass had already added, so
                ' records are not doubled on retry. iAssocTableSize is not reset here, so counter
                ' suffixes keep climbing across passes.
                sList = New SortedDictionary(Of String, MqttReport)(New classes.ReverseSortComparer)

                'BUILD SORT LIST
                If MQTTReceiveDictionary.Count > 0 AndAlso (gShowOnlyAccepted OrElse gShowMQTTSourced) Then
                    ' The busy count is raised only while the receive dictionary is being walked.
                    ' It is lowered after the Try whether the walk finished or was caught.
                    MQTTReceiveDictionary_Busy += 1
                    Try

                        ' The sSort branches differ only in the key prefix. The counter appended
                        ' to it keeps records whose prefix ties under separate keys; without it,
                        ' Add would throw on the second record.
                        If sSort = "Accept" Then
                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    ' Receive records whose Ref is in NonPluginSubscriptionList
                                    ' are left out of the table here. The send pass below applies
                                    ' no such filter.
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        ' Example: if Accept prints as "True" and the counter has
                                        ' just become 4, the key is "True4".
                                        sList.Add(myRecord.Accept.ToString & iAssocTableSize.ToString, myRecord)
                                    End If
                                End If

                            Next
                        ElseIf sSort = "History" Then

                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        sList.Add(myRecord.History.ToString & iAssocTableSize.ToString, myRecord)
                                    End If
                                End If

                            Next
                        ElseIf sSort = "Chart" Then

                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        sList.Add(myRecord.Chart.ToString & iAssocTableSize.ToString, myRecord)
                                    End If
                                End If

                            Next
                        ElseIf sSort = "Reject" Then
                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        sList.Add(myRecord.Reject.ToString & iAssocTableSize.ToString, myRecord)
                                    End If
                                End If

                            Next
                        ElseIf sSort = "Express" Then
                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        sList.Add(myRecord.Express.ToString & iAssocTableSize.ToString, myRecord)
                                    End If
                                End If

                            Next

                        ElseIf sSort = "Ref" Then
                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        ' Adding 1000000 gives every Ref from 0 to 8999999 a
                                        ' seven-character prefix. For example, Ref 42 with counter
                                        ' 7 gives "1000042" & "7" = "10000427", so the Ref digits
                                        ' always sit in the same positions ahead of the counter.
                                        sList.Add((1000000 + myRecord.Ref).ToString + iAssocTableSize.ToString, myRecord)
                                    End If
                                End If

                            Next
                        ElseIf sSort = "Payload" Then
                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        ' The space keeps payload and counter apart, so keys stay
                                        ' distinct; a Payload of Nothing counts as "".
                                        Try
                                            iAssocTableSize += 1
                                            ' A failed Add here drops only this record. The
                                            ' counter has already advanced, and the exception is
                                            ' swallowed, so it neither sets bLoopagain nor causes
                                            ' a retry.
                                            sList.Add(myRecord.Payload & " " & iAssocTableSize.ToString, myRecord)
                                        Catch
                                        End Try
                                    End If
                                End If

                            Next
                        ElseIf sSort = "LastDate" Then
                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        ' The OLE Automation date is a Double, so its fraction
                                        ' carries into the text. For example, 45000.25 becomes
                                        ' 1045000.25, and with counter 3 the key is "1045000.253".
                                        sList.Add((1000000 + myRecord.LastDate.ToOADate).ToString + iAssocTableSize.ToString, myRecord)
                                    End If
                                End If

                            Next
                        Else

                            For Each myRecord In MQTTReceiveDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    Dim key As String
                                    If Not NonPluginSubscriptionList.Contains(myRecord.Ref) Then
                                        iAssocTableSize += 1
                                        If myRecord.Source Is Nothing Then
                                            key = iAssocTableSize.ToString
                                        Else
                                            key = myRecord.Source
                                        End If
                                        ' Default ordering keys on Source alone; a Source already
                                        ' in sList gets the counter appended, so Add does not
                                        ' throw. The counter stands in when Source is Nothing,
                                        ' since a Nothing key also throws.
                                        If sList.ContainsKey(key) Then key &= " " & iAssocTableSize.ToString
                                        sList.Add(key, myRecord)
                                    End If
                                End If

                            Next
                        End If
                    Catch ex As Exception
                        ' Setting the flag also skips the send part of this pass, so the next pass
                        ' starts over with the receive records.
                        bLoopagain = True
                        hsWritelogEx("zalreVex Debug", "BuildAssociationTable Receive", ex.Message)
                    End Try
                    MQTTReceiveDictionary_Busy -= 1
                    ' Clamping keeps the shared busy count from going below zero.
                    If MQTTReceiveDictionary_Busy < 0 Then
                        MQTTReceiveDictionary_Busy = 0
                    End If
                End If
                ' The send records are gathered only when the receive part did not fail in this
                ' pass.
                If Not bLoopagain Then

                    ' gShowOnlyAccepted enables both the receive and the send part. Leaving the
                    ' loop here also ends retrying, which is correct because nothing in this pass
                    ' failed.
                    If MQTTSendDictionary.Count <= 0 OrElse (Not gShowOnlyAccepted AndAlso Not gShowHomeseerSourced) Then
                        Exit For
                    End If
                    MQTTSendDictionary_Busy += 1
                    Try


                        If sSort = "Accept" Then
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    ' The send side uses the same key scheme and the same shared
                                    ' counter, so its records interleave with receive records in
                                    ' one sorted list.
                                    sList.Add(myRecord.Accept.ToString & iAssocTableSize.ToString, myRecord)
                                End If

                            Next
                        ElseIf sSort = "History" Then

                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    sList.Add(myRecord.History.ToString & iAssocTableSize.ToString, myRecord)
                                End If

                            Next
                        ElseIf sSort = "Chart" Then
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    sList.Add(myRecord.Chart.ToString & iAssocTableSize.ToString, myRecord)
                                End If

                            Next
                        ElseIf sSort = "Reject" Then
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    sList.Add(myRecord.Reject.ToString & iAssocTableSize.ToString, myRecord)
                                End If

                            Next
                        ElseIf sSort = "Express" Then
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    sList.Add(myRecord.Express.ToString & iAssocTableSize.ToString, myRecord)
                                End If

                            Next

                        ElseIf sSort = "Ref" Then
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    sList.Add((1000000 + myRecord.Ref).ToString + iAssocTableSize.ToString, myRecord)
                                End If

                            Next
                        ElseIf sSort = "Payload" Then
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    Try
                                        iAssocTableSize += 1
                                        ' As on the receive side, a rejected Add here skips only
                                        ' this one record.
                                        sList.Add(myRecord.Payload & " " & iAssocTableSize.ToString, myRecord)
                                    Catch
                                    End Try
                                End If

                            Next
                        ElseIf sSort = "LastDate" Then
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    sList.Add((1000000 + myRecord.LastDate.ToOADate).ToString + iAssocTableSize.ToString, myRecord)
                                End If

                            Next
                        Else
                            For Each myRecord In MQTTSendDictionary.Values
                                If FillSortRecord(myRecord) AndAlso FillDeviceRecord(myRecord) Then
                                    iAssocTableSize += 1
                                    Dim key As String
                                    ' In VB a string compared to "" with = is also True for
                                    ' Nothing. So both a missing and an empty Source fall back to
                                    ' the counter as their key, whereas the receive side tests
                                    ' only Is Nothing.
                                    If myRecord.Source = "" Then
                                        key = iAssocTableSize.ToString
                                    Else
                                        key = myRecord.Source
                                    End If
                                    ' A Source already used as a key, including by a receive
                                    ' record, gets " " and the counter appended. For example, a
                                    ' second "home/temp" with counter 9 becomes "home/temp 9".
                                    If sList.ContainsKey(key) Then key &= " " & iAssocTableSize.ToString
                                    sList.Add(key, myRecord)
                                End If

                            Next
                        End If
                    Catch ex As Exception
                        bLoopagain = True
                        hsWritelogEx("zalreVex Debug", "BuildAssociationTable Send2", ex.Message)
                    End Try
                    MQTTSendDictionary_Busy -= 1
                    If MQTTSendDictionary_Busy < 0 Then
                        MQTTSendDictionary_Busy = 0
                    End If
                End If
                ' Reached after the send part, or directly when the receive part failed and the
                ' send part was skipped.
                If Not bLoopagain Then Exit For
            Next

            ' ReDim takes an upper bound, so Count rows give Count + 1 slots. The rows fill
            ' indexes 0 to Count - 1.
            ReDim arrIndex(sList.Count)
            ReDim arrAssociationTable(sList.Count)
            Dim sb As New StringBuilder
            Dim curr_row As Integer = 0
            Dim sfield As String = ""
            Dim sValue As String = ""
            ' Both lookups are rebuilt from scratch on every build, so they describe only the rows
            ' of this table.
            SendRowDictionary = New Generic.Dictionary(Of Integer, String)
            ReceiveRowDictionary = New Generic.Dictionary(Of String, String)
            Dim sRow As New StringBuilder
            Dim sRowShading As New List(Of String)
            If sList.Count > 0 Then
                If MqttAppModule.gDebugLog Then hsWritelog("zalreVex Debug", "Sort > 0 ")
                'BUILD ASSOCIATION TABLE
                For Each myRecord In sList.Values
                    sRow.Clear()
                    sRow.Append("<tr>")

                    With myRecord
                        ' nr is the zero-based row number taken before the increment. After the
                        ' increment, curr_row - 1 addresses this row's array slots, and curr_row
                        ' Mod 2 alternates between 1 and 0 from the first row on.
                        Dim nr As String = curr_row.ToString
                        curr_row += 1
                        ' myNonPlugin is True only when PluginDevice is 0. Those rows get the send
                        ' layout below, and every other value gets the receive layout.
                        Dim myNonPlugin As Boolean = (.PluginDevice = RecordType.NonPlugin)
                        Dim plabel As String = .Ref.ToString
                        Dim HSREF As Integer = .Ref
                        Dim shade As Integer
                        ' InStr returns 0 when ":" is absent, and also when Source is Nothing or
                        ' empty, so those rows get shade 0.
                        If InStr(.Source, ":") = 0 Then
                            shade = 0
                        Else
                            shade = 1
                        End If
                        Dim rowStyle As String
                        ' NonPluginSubscriptionList membership is tested first and overrides the
                        ' plugin or non-plugin styling. Plugin rows are styled by shade, and the
                        ' other two kinds alternate by row.
                        If NonPluginSubscriptionList.Contains(.Ref) Then
                            rowStyle = MqttAppModule.arrHistoryStyle(curr_row Mod 2)
                        ElseIf Not myNonPlugin Then
                            rowStyle = MqttAppModule.arrPluginStyle(shade)
                        Else
                            rowStyle = MqttAppModule.arrNonPluginStyle(curr_row Mod 2)
                        End If
                        ' Example: Source "a:b" with Ref 12 on a plugin record that is not a
                        ' Parent gives "a:b~12~false~1".
                        arrIndex(curr_row - 1) = .Source & "~" & plabel & "~" & myNonPlugin.ToString.ToLower & "~"
                        If .PluginDevice = RecordType.Parent Then
                            arrIndex(curr_row - 1) &= "Parent"
                        Else
                            arrIndex(curr_row - 1) &= shade.ToString
                        End If
                        ' Each column helper returns cell markup, and FormatCell wraps it with
                        ' this row's style and optional span and alignment.
                        sRow.Append(FormatCell(SequenceColumn(nr, myRecord), rowStyle))
                        'COLUMN: OBSOLETE X BOX ·····················
                        If MqttAppModule.gRandOcheckboxes Then
                            sRow.Append(FormatCell(ObsoleteColumn(nr, False, True), rowStyle))
                            sRow.Append(FormatCell(RejectColumn(nr, myRecord), rowStyle))
                        End If
                        'COLUMN: EXPRESS ····················
                        sRow.Append(FormatCell(ExpressColumn(nr, myRecord), rowStyle))
                        ' Non-plugin records get the send layout in the Else branch. All other
                        ' records get the receive layout, with a topic cell or, for a Parent, one
                        ' spanning cell.
                        If Not myNonPlugin Then
                            ' A Source of Nothing has no row key, and a repeated Source keeps its
                            ' first row, so rendering goes on with the rows after it.
                            If .Source IsNot Nothing AndAlso Not ReceiveRowDictionary.ContainsKey(.Source) Then ReceiveRowDictionary.Add(.Source, nr)
                            'COLUMN: ACCEPT CHECK BOX ····················
                            sRow.Append(FormatCell(AcceptColumn(nr, myRecord, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."), rowStyle))
                            'COLUMN: REF DROPDOWN ····················
                            sRow.Append(FormatCell(RefColumn(nr, myRecord), rowStyle))
                            If .PluginDevice = RecordType.Parent Then
                                arrIndex(curr_row - 1) &= "Parent"
                                Dim mycolspan As Integer
                                ' The span replaces the topic, payload and date cells, plus the
                                ' history and chart cells when that option is on. That is 3 + 2 =
                                ' 5 cells with the option and 3 without, keeping a Parent row as
                                ' wide as the other receive rows.
                                If MqttAppModule.gHandDcheckboxes Then
                                    mycolspan = 5
                                Else
                                    mycolspan = 3
                                End If

                                sb.Clear()
                                ' The div id "K" plus the row number lets the page find this
                                ' Parent row's label by row.
                                sb.Append(clsPageBuilder.DivStart("K" & nr, ""))
                                ' HTML-encoding makes characters such as < or & in the topic show
                                ' as text rather than being read as markup.
                                sb.Append(HttpUtility.HtmlEncode(.Source))
                                sb.Append(clsPageBuilder.DivEnd)
                                sRow.Append(FormatCell(sb.ToString, rowStyle, mycolspan.ToString, "Left"))

                            Else
                                'COLUMN: TOPIC COMMENT ····················
                                sRow.Append(FormatCell(TopicColumn(nr, myRecord), rowStyle, , "Left"))
                                'COLUMN: PAYLOAD COMMENT ····················
                                sRow.Append(FormatCell(PayloadColumn(nr, myRecord), rowStyle, , "Left"))
                                If MqttAppModule.gHandDcheckboxes Then
                                    sRow.Append(FormatCell(HistoryColumn(nr, myRecord), rowStyle, , "Left"))
                                    sRow.Append(FormatCell(ChartColumn(nr, myRecord), rowStyle, , "Left"))

                                End If
                                'COLUMN: DATE COMMENT ····················
                                sRow.Append(FormatCell(DateColumn(nr, myRecord), rowStyle, , "Left"))

                            End If
                        Else
                            ' Maps the device Ref to its row number, so a send row can be found
                            ' from its HomeSeer device reference.
                            SendRowDictionary.Add(HSREF, nr)
                            'COLUMN: ACCEPT CHECK BOX ····················
                            sRow.Append(FormatCell(AcceptColumn(nr, myRecord, "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection boxes will appear after 'A' checked."), rowStyle))
                            sRow.Append(FormatCell(RefColumn(nr, myRecord), rowStyle))
                            sRow.Append(FormatCell(HSTopicColumn(nr, myRecord), rowStyle, , "Left"))
                            sRow.Append(FormatCell(PayloadColumn(nr, myRecord), rowStyle, , "Left"))
                            If MqttAppModule.gHandDcheckboxes Then
                                sRow.Append(FormatCell(HistoryColumn(nr, myRecord), rowStyle, , "Left"))
                                sRow.Append(FormatCell(ChartColumn(nr, myRecord), rowStyle, , "Left"))
                            End If
                            'COLUMN: DATE COMMENT ····················
                            sRow.Append(FormatCell(DateColumn(nr, myRecord), rowStyle, , "Left"))
                        End If
                    End With
                    sRow.Append("</tr>")
                    ' Stored at this row's zero-based slot, which matches the arrIndex entry
                    ' written above.
                    arrAssociationTable(curr_row - 1) = sRow.ToString
                Next
            End If

            ' Resetting the counter to -1 and raising the available flag on this path and in the
            ' Catch below means a build that throws still ends in the same state. Rows already
            ' rendered before the failure stay in the arrays.
            iAssocTableSize = -1
            bAssociationTableAvailable = True
            sList = Nothing
        Catch ex As Exception
            ' Any exception during rendering ends the build here, leaving the later rows of
            ' arrAssociationTable and arrIndex unfilled.
            hsWritelogEx("zalreVex", "BuildAssociationTableReverse ", ex.Message)
            iAssocTableSize = -1
            bAssociationTableAvailable = True
        End Try
    End Sub


#End Region


End Class
