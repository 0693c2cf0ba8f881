' Builds the HTML filter bars for the MQTT association page and decides which report rows pass the
' current filters. FilterDeviceTable and FilterAssociationTable each write a header row with clear
' and rebuild buttons, then one drop-down per filter slot built by FilterPulldown. Before building
' each drop-down they clear any stored selection in gDeviceFilter or gFilter that is missing from
' the matching dictionary list. Both first wait up to about one second for the dictionary busy
' counter to reach zero. FillSortRecord and FillDeviceRecord are row predicates: they apply the
' rejected and accepted switches, then test a MqttReport against those same shared filter arrays.
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports System.Web
Imports System.Threading

Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Writes a four-column table: a header cell with both buttons, then one Room, Floor, Type and
    ''' Interface pull-down fed from DeviceFilterDictionary slots 0 to 3.
    ''' </summary>
    Private Sub FilterDeviceTable(ByVal fsg As StringBuilder)
        Dim iSegment As Integer
        Dim sBuf As StringBuilder

        ' Label order matches the gDeviceFilter slots that FillDeviceRecord compares against
        ' Location, Location2, Device_Type_String and Interface.
        Dim DeviceFilterLabel() As String = {"Room", "Floor", "Type", "Interface"}

        Dim iWait As Integer

        fsg.Append( _
        "<p><table " +
        " align='center' frame='void'>" +
        "<tr>")

        ' Button ids combine MyPageId with a fixed suffix, which keeps them distinct from the
        ' topic-filter buttons built in FilterAssociationTable.
        Dim jbClear As New clsJQuery.jqButton(MyPageId & "ClearDeviceFilter", "Clear Filters", "MQTT Setup", False)
        jbClear.toolTip = "Press to clear all device pull-down filters"
        Dim jbRebuild As New clsJQuery.jqButton(MyPageId & "RebuildDeviceFilter", "Rebuild Filters", "MQTT Setup", False)
        jbRebuild.toolTip = "Press to reconstruct all device pull-down filters"
        sBuf = New StringBuilder
        sBuf.Append("Filter Association Table by HS Device Categories")
        sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;")
        sBuf.Append(jbClear.Build)
        sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;")
        sBuf.Append(jbRebuild.Build)
        ' The header cell spans four columns so it sits above the four pull-down cells below it.
        fsg.Append(FormatCell(sBuf.ToString, "tableheader", "4", "Center"))
        jbClear = Nothing : jbRebuild = Nothing
        sBuf = Nothing
        fsg.Append("</tr><tr>")

        ' Polls every 10 ms for at most 100 rounds, so the wait is about one second at most. After
        ' that, rendering goes on even if the counter is still above zero, and the logged count
        ' shows how many rounds passed.
        If DeviceFilterDictionary_Busy > 0 Then
            hsWritelog("zalreVex Debug", "FilterDevice Wait")

            iWait = 0
            While (DeviceFilterDictionary_Busy > 0) AndAlso (iWait < 100)
                iWait += 1
                Thread.Sleep(10)
            End While
            hsWritelog("zalreVex Debug", "FilterDevice Resume " & iWait.ToString)
        End If

        iSegment = 1
        Do While iSegment <= 4
            ' A stored selection that is no longer in its list is reset to empty. The pull-down
            ' then never shows a choice it lacks, and FillDeviceRecord stops filtering on it. For
            ' example, if gDeviceFilter(0) is "Kitchen" but that list lacks "Kitchen", Room shows
            ' the blank entry.
            If (gDeviceFilter(iSegment - 1) = "") OrElse (DeviceFilterDictionary(iSegment - 1).Contains(gDeviceFilter(iSegment - 1))) Then
                ' this filter is inclusive
            Else
                ' this filter is not inclusive
                gDeviceFilter(iSegment - 1) = ""
            End If
            ' iSegment is one-based here; FilterPulldown subtracts one to index the list, and the
            ' control ids become DevicexFilter1 to DevicexFilter4.
            fsg.Append(FormatCell( _
                 DeviceFilterLabel(iSegment - 1) & "&nbsp;" & _
                 FilterPulldown(DeviceFilterDictionary, iSegment, gDeviceFilter(iSegment - 1), "DevicexFilter", "Filter on HS Device Property " & DeviceFilterLabel(iSegment - 1)), "tableheader", "1", "Left"))
            iSegment += 1
        Loop

        fsg.Append("</table>")

    End Sub
    ''' <summary>
    ''' Same layout with six columns. Row one holds T1 to T6 for topic segments in gFilter slots 0
    ''' to 5, and row two holds J1 to J6 for JSON keys in slots 6 to 11, all from SegmentDictionary.
    ''' </summary>
    Private Sub FilterAssociationTable(ByVal fsg As StringBuilder)
        Dim iSegment As Integer
        Dim sBuf As StringBuilder
        Dim sPrefix As String

        fsg.Append( _
            "<p><table " +
            " align='center' frame='void'>" +
                "<tr>")

        Dim jbClear As New clsJQuery.jqButton(MyPageId & "ClearTopicFilter", "Clear Filters", "MQTT Setup", False)
        jbClear.toolTip = "Press to clear all Topic/JSON pull-down filters"
        Dim jbRebuild As New clsJQuery.jqButton(MyPageId & "RebuildTopicFilter", "Rebuild Filters", "MQTT Setup", False)
        jbRebuild.toolTip = "Press to reconstruct all Topic/JSON pull-down filters"
        sBuf = New StringBuilder
        sBuf.Append("Filter Association Table by Mqtt Topic and JSON Payload Key")
        sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;")
        sBuf.Append(jbClear.Build)
        sBuf.Append("&nbsp;") : sBuf.Append("&nbsp;")
        sBuf.Append(jbRebuild.Build)
        ' The header spans six columns to match the six pull-downs in each row below.
        fsg.Append(FormatCell(sBuf.ToString, "tableheader", "6", "Center"))
        jbClear = Nothing : jbRebuild = Nothing
        sBuf = Nothing
        fsg.Append("</tr><tr>")

        sPrefix = "Filter on Topic Segment # "
        ' The wait sits in its own Try, so a failure while waiting is logged and the pull-downs
        ' are still built.
        Try
            If SegmentDictionary_Busy > 0 Then
                hsWritelog("zalreVex Debug", "FilterSegment Wait")

                Dim iWait As Integer = 0
                While (SegmentDictionary_Busy > 0) AndAlso (iWait < 100)
                    iWait += 1
                    Thread.Sleep(10)
                End While
                hsWritelog("zalreVex Debug", "FilterSegment Resume " & iWait.ToString)
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "FilterAssociationTable1", ex.Message)
        End Try
        Try
            iSegment = 1
            Do While iSegment <= 6
                If (gFilter(iSegment - 1) = "") OrElse (SegmentDictionary(iSegment - 1).Contains(gFilter(iSegment - 1))) Then
                    ' this filter is inclusive
                Else
                    ' this filter is not inclusive
                    gFilter(iSegment - 1) = ""
                End If
                fsg.Append(FormatCell( _
                     "T" & CStr(iSegment) & "&nbsp;" & _
                     FilterPulldown(SegmentDictionary, iSegment, gFilter(iSegment - 1), "SegmentFilter", sPrefix & iSegment.ToString), "tableheader", "1", "Left"))
                iSegment += 1
            Loop

            fsg.Append("</tr><tr>")

            sPrefix = "Filter on JSON Segment Key # "
            ' Slots 7 to 12 give control ids SegmentFilter7 to SegmentFilter12, distinct from the
            ' topic pull-downs. Labels and tooltips subtract 6 to show J1 to J6.
            iSegment = 7
            Do While iSegment <= 12
                If (gFilter(iSegment - 1) = "") OrElse (SegmentDictionary(iSegment - 1).Contains(gFilter(iSegment - 1))) Then
                    ' this filter is inclusive
                Else
                    ' this filter is not inclusive
                    gFilter(iSegment - 1) = ""
                End If

                fsg.Append(FormatCell( _
                    "J" & CStr(iSegment - 6) & "&nbsp;" & _
                    FilterPulldown(SegmentDictionary, iSegment, gFilter(iSegment - 1), "SegmentFilter", sPrefix & (iSegment - 6).ToString), "tableheader", "1", "Left"))

                iSegment += 1
            Loop
            fsg.Append("</table>")
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "FilterAssociationTable2", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the HTML of one jqDropList whose id is MyPageId, sName and iSegment joined, or an
    ''' empty string if anything throws.
    ''' </summary>
    Private Function FilterPulldown(ByVal arrDictionary() As List(Of String), ByVal iSegment As Short, ByVal sSelected As String, ByVal sName As String, ByVal sToolTip As String) As String
        Dim Control As New StringBuilder
        Dim sDict As String
        Dim sItem As String
        Dim ddl As clsJQuery.jqDropList

        Try
            With Control
                ddl = New clsJQuery.jqDropList(MyPageId & sName & iSegment.ToString, "MQTT Setup", False)
                ' A blank entry always comes first as the no-filter choice; it is selected when
                ' nothing is chosen.
                If sSelected = "" Then
                    ddl.AddItem("", "", True)
                Else
                    ddl.AddItem("", "", False)
                End If
                ' A list that is Nothing or empty yields a drop-down holding only the blank entry.
                If (Not arrDictionary(iSegment - 1) Is Nothing) AndAlso (arrDictionary(iSegment - 1).Count > 0) Then
                    ' The SortedSet drops duplicates and orders the items. For example, the list
                    ' {"b", "a", "b"} yields the entries "", "a" and "b".
                    Dim al As New SortedSet(Of String)
                    For Each key As String In arrDictionary(iSegment - 1)
                        al.Add(key)
                    Next
                    For Each sItem In al
                        ' Only an exact string match is marked selected, and the set holds each
                        ' value once.
                        If sSelected = sItem Then
                            ddl.AddItem(sItem, sItem, True)
                        Else
                            ddl.AddItem(sItem, sItem, False)
                        End If
                    Next
                    al = Nothing
                End If
                ddl.toolTip = sToolTip
                .Append(ddl.Build)
                sDict = .ToString
            End With
            Control = Nothing
            Return sDict
        Catch ex As Exception
            hsWritelogEx("zalreVex", "FilterPulldown", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the report row should be shown under the topic and JSON-key filters.
    ''' </summary>
    Private Function FillSortRecord(oMqttReport As MqttReport) As Boolean
        ' True when any gFilter slot holds text. Without this, the per-segment loops below would
        ' run for nothing.
        Dim bFilterProperty As Boolean = (Join(gFilter, "") <> "")
        Dim arrSegment() As String
        Dim arrKey() As String
        Dim iFound As Integer
        Dim i As Integer

        Dim sTopic As String
        Dim bAny As Boolean
        Try
            With oMqttReport
                ' if the topic is rejected and do not want to show rejected, dump this record
                If (.Reject AndAlso gShowRejected = False) Then
                    Return False
                End If
                If (gShowOnlyAccepted) AndAlso ((.Accept) = False) Then
                    Return False
                End If

                ' if there are no topic/json filter properties, include this record
                If bFilterProperty = False Then
                    Return True
                End If

                ' Source is tested before Topic, and the first candidate that passes returns True
                ' at once. An empty candidate is skipped; each other one starts from bAny True.
                For iSource As Integer = 0 To 1
                    bAny = True
                    If iSource = 0 Then
                        sTopic = .Source
                    Else
                        sTopic = .Topic
                    End If
                    If sTopic <> "" Then
                        ' Text before the first colon is the slash-separated topic, and text after
                        ' it holds colon-separated JSON keys. For example,
                        ' "home/kitchen/temp:sensor:value" gives the topic "home/kitchen/temp" and
                        ' the keys "sensor" and "value".
                        iFound = InStr(sTopic, ":")
                        If iFound > 0 Then
                            sTopic = Microsoft.VisualBasic.Left(sTopic, iFound - 1)
                        End If
                        For iCtr As Integer = 0 To 5
                            If gFilter(iCtr) <> "" Then
                                ' do compare only when compare segment is not blank
                                If sTopic <> "" Then
                                    arrSegment = Split(sTopic, "/")
                                    ' Padding to six elements makes arrSegment(iCtr) exist for
                                    ' short topics. A padded slot never equals a non-empty filter,
                                    ' so a T4 filter on "home/kitchen/temp" rejects the candidate.
                                    ReDim Preserve arrSegment(5)
                                    If gFilter(iCtr) <> arrSegment(iCtr) Then
                                        bAny = False
                                        Exit For
                                    End If
                                Else
                                    ' if data is null, suppress the row
                                    bAny = False
                                    Exit For
                                End If
                            End If
                        Next
                        If bAny Then
                            If iFound > 0 Then
                                ' The key text is taken from the original Source or Topic, because
                                ' sTopic was cut at the colon. iFound still holds that colon's
                                ' position in the same string. With no colon, any non-empty J
                                ' filter suppresses the row.
                                sTopic = Mid(If(iSource = 0, .Source, .Topic), iFound + 1)
                            Else
                                sTopic = ""
                            End If
                            For i = 6 To 11
                                If gFilter(i) <> "" Then
                                    If Not sTopic = "" Then
                                        ' do compare only when compare segment is not blank
                                        arrKey = Split(sTopic, ":")
                                        ReDim Preserve arrKey(5)
                                        ' Slot 6 maps to the first key after the colon. For
                                        ' example, gFilter(7) = "value" matches
                                        ' "home/kitchen/temp:sensor:value".
                                        If gFilter(i) <> arrKey(i - 6) Then
                                            bAny = False
                                            Exit For
                                        End If
                                    Else
                                        ' if data is null, suppress the row
                                        bAny = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        ' A passing Source returns at once without testing Topic; if neither
                        ' candidate passes, the loop ends at Return False.
                        If bAny Then Return True
                    End If
                Next iSource
            End With
            Return False
        Catch ex As Exception
            ' Any exception hides the row rather than showing it unfiltered.
            hsWritelogEx("zalreVex", "FillSortRecord", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the report's device matches every non-empty device category filter, after
    ''' the same reject and accept checks used in FillSortRecord.
    ''' </summary>
    Private Function FillDeviceRecord(oMqttReport As MqttReport) As Boolean
        Dim bFilterProperty As Boolean = (Join(gDeviceFilter, "") <> "")
        Dim hsDev As Scheduler.Classes.DeviceClass
        Dim iRef As Integer

        Try
            With oMqttReport
                ' if the topic is rejected and do not want to show rejected, dump this record
                If (.Reject) AndAlso (gShowRejected = False) Then
                    Return False
                End If
                If (gShowOnlyAccepted = True) AndAlso (.Accept = False) Then
                    Return False
                End If

                iRef = .Ref
                ' A Ref of -1 skips the device lookup, and the row shows only when every device
                ' filter is empty.
                If iRef = -1 Then
                    Return Not bFilterProperty
                End If
            End With

            ' if there are no device category filter properties, include this record
            hsDev = hs.GetDeviceByRef(iRef)
            ' The same rule applies when HomeSeer returns no device for the Ref.
            If hsDev Is Nothing Then
                Return Not bFilterProperty
            End If

            ' Each non-empty slot must equal the device property exactly, and the first mismatch
            ' rejects the row. Slot order matches the Room, Floor, Type and Interface labels used
            ' in FilterDeviceTable.
            If gDeviceFilter(0) <> "" Then
                If gDeviceFilter(0) <> hsDev.Location(Nothing) Then
                    hsDev = Nothing
                    Return False
                End If
            End If

            If gDeviceFilter(1) <> "" Then
                If gDeviceFilter(1) <> hsDev.Location2(Nothing) Then
                    hsDev = Nothing
                    Return False
                End If
            End If

            If gDeviceFilter(2) <> "" Then
                If gDeviceFilter(2) <> hsDev.Device_Type_String(Nothing) Then
                    hsDev = Nothing
                    Return False
                End If
            End If

            If gDeviceFilter(3) <> "" Then
                If gDeviceFilter(3) <> hsDev.Interface(Nothing) Then
                    hsDev = Nothing
                    Return False
                End If
            End If
            hsDev = Nothing
            Return True

        Catch ex As Exception
            hsWritelogEx("zalreVex", "FillDeviceRecord", ex.Message)
            Return False
        End Try
    End Function
End Class
