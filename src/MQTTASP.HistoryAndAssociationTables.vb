' Renders the HTML for the message-history and association sections of the MQTT setup page, and
' builds the SQL that selects history rows. FilterHistoryTable draws twelve pull-downs, six for
' topic segments and six for JSON keys, over the shared gHistoryFilter array. BuildHistoryTable
' turns those filters, the date range, the direction flags and the sort choice into a row query
' and a count query on MQTT_HISTORY, and passes them with arrHistoryTable to PopulateHistoryTable.
' HistoryRows and AssociationRows page through their prebuilt row arrays under cached header
' strings, and clamp the start fields iHistDisplayRow and iDisplayRow in place. Errors are logged,
' and the methods then return an empty string or leave partly written HTML.
Option Strict On
Option Explicit On

Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text


Partial Friend Class MQTTASP
    Inherits clsPageBuilder

    ''' <summary>
    ''' Appends the history filter block to fsg. The first row holds the Clear and Rebuild buttons,
    ''' the second holds topic pull-downs T1 to T6, and the third holds JSON-key pull-downs J1 to
    ''' J6. Each pull-down comes from HistoryDictionary and shows the current gHistoryFilter choice.
    ''' </summary>
    Private Sub FilterHistoryTable(ByVal fsg As StringBuilder)

        Try

            fsg.Append("<p><table  align='center' frame='void'><tr>")
            ' Button ids are prefixed with MyPageId, so each button is tied to this page's id.
            Dim jb As clsJQuery.jqButton = New clsJQuery.jqButton(MyPageId & "ClearHistoryFilter", "Clear Filters", "MQTT Setup", False)
            jb.toolTip = "Press to clear all Topic/JSON pull-down filters"
            Dim jrb As clsJQuery.jqButton = New clsJQuery.jqButton(MyPageId & "RebuildHistoryFilter", "Rebuild Filters", "MQTT Setup", False)
            jrb.toolTip = "Press to reconstruct all Topic/JSON pull-down filters"

            Dim sb As StringBuilder = New StringBuilder()
            sb.Append("Filter Message History by Mqtt Topic and JSON Payload Key")
            sb.Append("&nbsp;")
            sb.Append("&nbsp;")
            sb.Append("&nbsp;")
            sb.Append("&nbsp;")
            sb.Append(jb.Build)
            sb.Append("&nbsp;")
            sb.Append("&nbsp;")
            sb.Append(jrb.Build)
            ' The header cell spans 6 columns to line up with the six pull-down cells in each of
            ' the rows below.
            fsg.Append(hsCommon.FormatCell(sb.ToString, "tableheader", "6", "Center"))
            jb = Nothing
            jrb = Nothing
            sb = Nothing

            fsg.Append("</tr><tr>")

            Dim iWait As Integer
            ' Polls up to 100 times at 10 ms each, about one second, while HistoryDictionary_Busy
            ' is above zero. After that it goes on regardless, and the log records how many polls
            ' were used.
            If (HistoryDictionary_Busy > 0) Then
                hsWritelog("zalreVex Debug", "FilterHistory Wait")
                iWait = 0
                While (HistoryDictionary_Busy > 0 AndAlso iWait < 100)
                    iWait += 1
                    System.Threading.Thread.Sleep(10)
                End While
                hsWritelog("zalreVex Debug", "FilterHistory Resume " & iWait.ToString)
            End If
            Dim sFilter As String = "Filter on Topic Segment # "
            ' The 1-based i picks the segment label and is passed to FilterPulldown as a Short.
            ' gHistoryFilter and HistoryDictionary are read at i - 1, so topic segments use slots
            ' 0 to 5.
            For i As Integer = 1 To 6
                ' A stored choice that its segment dictionary no longer contains is reset to "".
                ' BuildHistoryTable reads the same array, so the stale value stops narrowing the
                ' query. A Nothing filter or a Nothing dictionary is left as it is.
                If (gHistoryFilter(i - 1) Is Nothing OrElse HistoryDictionary(i - 1) Is Nothing OrElse HistoryDictionary(i - 1).Contains(gHistoryFilter(i - 1))) Then
                Else
                    gHistoryFilter(i - 1) = ""
                End If
                fsg.Append(hsCommon.FormatCell("T" & CStr(i) & "&nbsp;" & FilterPulldown(HistoryDictionary, CShort(i), gHistoryFilter(i - 1), "HistoryFilter", sFilter & i.ToString), "tableheader", "1", "Left"))
            Next

            fsg.Append("</tr><tr>")
            sFilter = "Filter on JSON Segment Key # "
            ' JSON keys use slots 6 to 11 and are labelled J1 to J6 through i - 6.
            For i As Integer = 7 To 12
                If (gHistoryFilter(i - 1) Is Nothing OrElse HistoryDictionary(i - 1) Is Nothing OrElse HistoryDictionary(i - 1).Contains(gHistoryFilter(i - 1))) Then
                Else
                    gHistoryFilter(i - 1) = ""
                End If
                fsg.Append(hsCommon.FormatCell("J" & (i - 6).ToString & "&nbsp;" & FilterPulldown(HistoryDictionary, CShort(i), gHistoryFilter(i - 1), "HistoryFilter", sFilter & (i - 6).ToString), "tableheader", "1", "Left"))
            Next

            fsg.Append("</tr></table>")

        Catch ex As Exception
            ' After an exception, fsg keeps everything appended so far, so the page can end up
            ' with an unclosed table.
            hsWritelog("zalreVex Debug", "FilterHistoryTable " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a WHERE clause from gHistoryDates, the inbound and outbound flags and the twelve
    ''' filters. It then forms a count query and a row query on MQTT_HISTORY, ordered by the chosen
    ''' column and then by Sequence, and hands both to PopulateHistoryTable.
    ''' </summary>
    Private Sub BuildHistoryTable()

        Try
            Dim sDates(-1) As String
            Dim dDate1 As DateTime
            Dim dDate2 As DateTime

            Dim sWhere As New StringBuilder()
            Dim sCountQuery As New StringBuilder()

            sWhere.Append(" WHERE ")
            sWhere.Append("(")

            ' gHistoryDates is expected to hold "start,end". A single value is copied into both
            ' slots, so one date selects that day only.
            sDates = Split(gHistoryDates, ",")
            If (sDates.Length = 1) Then
                ReDim Preserve sDates(1)
                sDates(1) = sDates(0)
            End If
            ' Any other count, or an unparsable part, falls back to the last gDaysOfHistory days
            ' through today. An empty gHistoryDates splits into one empty part and ends up here.
            If ((sDates.Length <> 2) OrElse (Not IsDate(sDates(0))) OrElse (Not IsDate(sDates(1)))) Then
                sDates(0) = DateAdd(DateInterval.Day, -gDaysOfHistory, Now).ToShortDateString
                sDates(1) = Now.ToString("yyyy-MM-dd")
            End If

            dDate1 = CDate(sDates(0))
            dDate2 = CDate(sDates(1))
            ' The two dates are swapped if they arrive in reverse order, so the range always runs
            ' from the earlier date to the later one.
            If (dDate1 > dDate2) Then
                Dim dTemp As Date = dDate1
                dDate1 = dDate2
                dDate2 = dTemp
            End If
            ' The end moves to the next day and is compared with "less than". A range ending on
            ' day D therefore includes every time on D. For example, a single date D selects times
            ' from D at midnight up to, but not including, D+1 at midnight.
            dDate2 = DateAdd(DateInterval.Day, 1, dDate2)

            sWhere.Append("(")
            sWhere.Append(SQLDateWhereGE(dDate1))
            sWhere.Append(" AND ")
            sWhere.Append(SQLDateWhereLT(dDate2))
            sWhere.Append(")")

            ' Publish=1 rows are kept when inbound is excluded, and Publish=0 rows are kept when
            ' outbound is excluded. Clearing both flags adds both conditions together.
            If (False = gIncludeInbound) Then
                sWhere.Append(" AND (Publish=1)")
            End If
            If (False = gIncludeOutbound) Then
                sWhere.Append(" AND (Publish=0)")
            End If

            ' The first topic segment must be followed by a slash somewhere in the topic. For
            ' example, "home" matches "home/kitchen/temp". Single quotes are doubled so the value
            ' stays inside the SQL string literal.
            If (gHistoryFilter(0) <> "") Then
                sWhere.Append(" AND (Topic Like '%")
                sWhere.Append(gHistoryFilter(0).Replace("'", "''"))
                sWhere.Append("/%')")
            End If

            ' Segments 2 to 6 must follow a slash, but their position is not checked. T3 set to
            ' "temp" matches any topic containing "/temp", at any depth.
            For i As Integer = 1 To 5
                If (gHistoryFilter(i) <> "") Then
                    sWhere.Append(" AND (Topic Like '%/")
                    sWhere.Append(gHistoryFilter(i).Replace("'", "''"))
                    sWhere.Append("%')")
                End If
            Next

            ' A JSON-key filter matches when the stored payload contains the key text followed
            ' immediately by the literal "^2:".
            For i As Integer = 6 To 11
                If (gHistoryFilter(i) <> "") Then
                    sWhere.Append(" AND (Payload Like '%")
                    sWhere.Append(gHistoryFilter(i).Replace("'", "''"))
                    sWhere.Append("^2:%')")
                End If
            Next

            ' The count query uses the same WHERE text as the row query but has no ORDER BY. The
            ' closing parenthesis here ends the group opened with " WHERE (".
            sCountQuery.Append("SELECT count(*) FROM ")
            sCountQuery.Append("MQTT_HISTORY")
            If (sWhere.Length <> " WHERE (".Length) Then
                sCountQuery.Append(sWhere.ToString)
                sCountQuery.Append(")")
            End If

            Dim sb As System.Text.StringBuilder = New StringBuilder()
            sb.Append("SELECT * FROM ")
            sb.Append("MQTT_HISTORY")
            If (sWhere.Length <> " WHERE (".Length) Then
                sb.Append(sWhere.ToString)
                sb.Append(")")
            End If
            sWhere = Nothing

            sb.Append(" ORDER BY ")
            ' Only these four column names are placed into ORDER BY. Any other sHistSort value
            ' sorts by Sequence alone.
            If (sHistSort = "Topic") OrElse (sHistSort = "Payload") OrElse (sHistSort = "Publish") OrElse (sHistSort = "LastDate") Then
                sb.Append(sHistSort)
                sb.Append(" ")
                sb.Append(sHistDirection)
                sb.Append(",")
            End If
            ' Sequence always comes last as a tiebreaker and uses the same direction. An empty
            ' sHistDirection leaves SQL's default ascending order.
            sb.Append("Sequence")
            sb.Append(" ")
            sb.Append(sHistDirection)

            PopulateHistoryTable(sb.ToString, sCountQuery.ToString, arrHistoryTable)
            sCountQuery = Nothing
            sb = Nothing

        Catch ex As Exception
            hsWritelogEx("zalreVex", "BuildHistoryTable", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns two header rows. The first is a "Message History" title spanning 5 cells. The second
    ''' holds a direction marker and four sort buttons, and the button for the current sHistSort
    ''' column is shown in upper case. If an exception occurs, the result is "".
    ''' </summary>
    Private Function HistoryTableHeader() As String

        Dim sb As StringBuilder = New StringBuilder

        Try
            Dim sTemp As String
            sb.Append("<tr>")
            sb.Append(hsCommon.FormatCell("Message History", "tableheader", "5", "Center"))
            sb.Append("</tr><tr>")
            ' "/\" marks an empty sHistDirection, which ORDER BY treats as ascending. Any other
            ' value shows "\/".
            If (sHistDirection = "") Then
                sTemp = "/\"
            Else
                sTemp = "\/"
            End If
            sb.Append(hsCommon.FormatCell(sTemp, "tableheader", "1", "Center"))
            If (sHistSort = "Publish") Then
                sTemp = "P/S"
            Else
                sTemp = "p/s"
            End If
            Dim jb As clsJQuery.jqButton = New clsJQuery.jqButton(MyPageId & "HistorySortPublish", sTemp, "MQTT Setup", False)
            jb.toolTip = "Sort on Publish or Subscribe"
            sb.Append(hsCommon.FormatCell(jb.Build, "tableheader", "1", "Center"))
            jb = Nothing

            If (sHistSort = "LastDate") Then
                sTemp = "LASTDATE"
            Else
                sTemp = "lastdate"
            End If
            Dim jbLastDate As clsJQuery.jqButton = New clsJQuery.jqButton(MyPageId & "HistorySortLastDate", sTemp, "MQTT Setup", False)
            jbLastDate.toolTip = "Sort on Last Date"
            sb.Append(hsCommon.FormatCell(jbLastDate.Build, "tableheader", "1", "Center"))
            jbLastDate = Nothing

            If (sHistSort = "Topic") Then
                sTemp = "TOPIC"
            Else
                sTemp = "topic"
            End If
            Dim jbTopic As clsJQuery.jqButton = New clsJQuery.jqButton(MyPageId & "HistorySortTopic", sTemp, "MQTT Setup", False)
            jbTopic.toolTip = "Sort on Topic"
            sb.Append(hsCommon.FormatCell(jbTopic.Build, "tableheader", "1", "Center"))
            jbTopic = Nothing

            If (sHistSort = "Payload") Then
                sTemp = "PAYLOAD"
            Else
                sTemp = "payload"
            End If
            Dim jbPayload As clsJQuery.jqButton = New clsJQuery.jqButton(MyPageId & "HistorySortPayload", sTemp, "MQTT Setup", False)
            jbPayload.toolTip = "Sort on Payload"
            sb.Append(hsCommon.FormatCell(jbPayload.Build, "tableheader", "1", "Center"))
            jbPayload = Nothing

            sb.Append("</tr>")

            sTemp = sb.ToString
            sb = Nothing
            HistoryTableHeader = sTemp

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "HistoryTableHeader", ex.Message)
            HistoryTableHeader = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns one page of arrHistoryTable, from iHistDisplayRow through at most iRowPerPage rows,
    ''' under the cached sHistoryTableHeader rather than a freshly built header. iHistDisplayRow is
    ''' written back, so later paging starts from the clamped value.
    ''' </summary>
    Private Function HistoryRows() As String
        Try
            Dim sEndAll As String

            sEndAll = ""
            If (Not arrHistoryTable Is Nothing) Then
                Dim iEndAll As Integer
                ' A start past the end jumps to the last page of iRowPerPage rows. With 25 rows,
                ' 10 per page and a start of 30, rows 15 to 24 are shown.
                If (iHistDisplayRow > arrHistoryTable.Length - 1) Then
                    iEndAll = arrHistoryTable.Length - 1
                    iHistDisplayRow = iEndAll - iRowPerPage + 1
                    ' If the array is shorter than one page, the computed start goes negative and
                    ' is raised to 0, so every row is shown.
                    If (iHistDisplayRow < 0) Then
                        iHistDisplayRow = 0
                    End If
                Else
                    ' A negative start, such as one produced by paging back from the first page,
                    ' is raised to 0.
                    If (iHistDisplayRow < 0) Then
                        iHistDisplayRow = 0
                    End If
                    iEndAll = iHistDisplayRow + iRowPerPage - 1
                    ' A page that would run past the end is shifted back the same way. With 25
                    ' rows and a start of 20, rows 15 to 24 are shown.
                    If (iEndAll > arrHistoryTable.Length - 1) Then
                        iEndAll = arrHistoryTable.Length - 1
                        iHistDisplayRow = iEndAll - iRowPerPage + 1
                        If (iHistDisplayRow < 0) Then
                            iHistDisplayRow = 0
                        End If
                    End If
                End If
                Dim sb As StringBuilder = New StringBuilder
                sb.Append("<p><table  align='center' frame='void'><tr>")
                sb.Append(sHistoryTableHeader)
                ' Rows are appended exactly as stored; each entry is already formatted HTML.
                For i As Integer = iHistDisplayRow To iEndAll
                    sb.Append(arrHistoryTable(i))
                Next i
                sb.Append("</table>")
                sEndAll = sb.ToString
                sb = Nothing

            Else
                ' If there is no array, only the header is rendered, and the start is reset to 0
                ' for the next fill.
                iHistDisplayRow = 0
                Dim sb As StringBuilder = New StringBuilder
                sb.Append("<p><table  align='center' frame='void'><tr>")
                sb.Append(sHistoryTableHeader)
                sb.Append("</table>")
                sEndAll = sb.ToString
                sb = Nothing
            End If
            ' The function result is both assigned and returned, so a normal exit always yields
            ' sEndAll.
            HistoryRows = sEndAll
            Return sEndAll

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "HistoryRows", ex.Message)
            HistoryRows = ""
        End Try
    End Function

    ''' <summary>
    ''' Appends the whole association section to fsg. It shows display checkboxes, the device and
    ''' association filter blocks, a Show button, Prev and Next buttons around a page indicator, and
    ''' the first page of the table. Each part is wrapped in its own named div.
    ''' </summary>
    Private Sub AddAssociations(ByVal fsg As StringBuilder)
        Try
            Dim sb As StringBuilder = New StringBuilder

            ' The table is built first because AssociationRows, further down, pages through
            ' arrAssociationTable.
            BuildAssociationTable()

            With fsg

                .Append("<p><table  width='1000'  align='left' frame='void'><tr>")
                .Append("<td>")

                .Append("<p><table  width='700'  align='center' frame='void'><tr>")
                .Append(hsCommon.FormatCell("Filter Association Table by Category", "tableheader", "2", "Center"))
                .Append("</tr><tr>")

                .Append(hsCommon.FormatCell("Displayed Checkbox Columns", "tablecell", "1", "Left"))
                ' The checkbox labels say "Exclude", so each box is shown checked when its flag,
                ' gRandOcheckboxes or gHandDcheckboxes, is False.
                Dim ocb As New clsJQuery.jqCheckBox(MyPageId & "RandOcheckboxes", "Exclude O & R Columns", "MQTT Setup", True, False)
                ocb.checked = Not gRandOcheckboxes
                ocb.toolTip = "Exclude 'O'bsolete and 'R'eject columns in Association table display for selection of obsolete non-Displayed rows.  When obsolete row is checked it will be removed."
                sb.Append(ocb.Build)
                sb.Append("&nbsp;")
                sb.Append("&nbsp;")
                sb.Append("&nbsp;")
                sb.Append("&nbsp;")
                ocb = New clsJQuery.jqCheckBox(MyPageId & "HandDcheckboxes", "Exclude H & D Columns", "MQTT Setup", True, False)
                ocb.checked = Not gHandDcheckboxes
                ocb.toolTip = "Exclude 'H'istory and 'D'evice columns in Association table display for selection of History filters for subscribed and published topics"
                sb.Append(ocb.Build)
                .Append(hsCommon.FormatCell(sb.ToString, "tablecell", "1", "Left"))

                .Append("</tr><tr>")
                .Append(hsCommon.FormatCell("Rejected Selections", "tablecell", "1", "Left"))
                ocb = New clsJQuery.jqCheckBox(MyPageId & "ShowRejected", "Include Rejected Messages", "MQTT Setup", True, False)
                ' This box is not inverted: checked means gShowRejected is True.
                ocb.checked = gShowRejected
                ocb.toolTip = "Checked overrides the 'R'ejected checkbox on each topic to allow them to be shown in Association Table"
                .Append(hsCommon.FormatCell(ocb.Build, "tablecell", "1", "Left"))

                .Append("</tr><tr>")
                .Append(hsCommon.FormatCell("Accepted Associations", "tablecell", "1", "Left"))
                sb.Clear()
                sb.Append(DivStart("ShowAcceptedDiv", ""))
                sb.Append(ShowAcceptedEntry())
                sb.Append(DivEnd)
                .Append(hsCommon.FormatCell(sb.ToString, "tablecell", "1", "Left"))

                .Append("</tr><tr>")
                .Append(hsCommon.FormatCell("Outbound Selections", "tablecell", "1", "Left"))
                sb.Clear()
                sb.Append(DivStart("ShowNonPluginDiv", ""))
                sb.Append(ShowNonPluginSourcedEntry())
                sb.Append(DivEnd)
                .Append(hsCommon.FormatCell(sb.ToString, "tablecell", "1", "Left"))

                .Append("</tr><tr>")
                .Append(hsCommon.FormatCell("Inbound Selections", "tablecell", "1", "Left"))
                sb.Clear()
                sb.Append(DivStart("ShowPluginDiv", ""))
                sb.Append(ShowPluginSourcedEntry())
                sb.Append(DivEnd)

                .Append(hsCommon.FormatCell(sb.ToString, "tablecell", "1", "Left"))

                .Append("</tr></table>")

                .Append("</tr><tr>")
                .Append("<td>")

                .Append(DivStart("DeviceAssocDiv", ""))
                ' FilterDeviceTable and FilterAssociationTable write directly into fsg, between
                ' the DivStart and DivEnd appended around each call.
                FilterDeviceTable(fsg)
                .Append(DivEnd)

                .Append("</td></tr><tr><td>")

                .Append(DivStart("FilterAssocDiv", ""))
                FilterAssociationTable(fsg)
                .Append(DivEnd)

                .Append("</td></tr><tr><td>")

                sb.Clear()

                .Append("<p><table  align='center' frame='void'><tr>")
                sb.Append(DivStart("ShowAssocDiv", ""))

                Dim jb As clsJQuery.jqButton = New clsJQuery.jqButton(MyPageId & "ShowAssociations", "Show Selected Associations", "MQTT Setup", False)
                jb.toolTip = "Press to show MQTT message and HS Device relationships based upon filters that have been setup"
                sb.Append(jb.Build)
                sb.Append(DivEnd())

                .Append(hsCommon.FormatCell(sb.ToString, "tableheader", "1", "Center"))
                .Append("</tr></table>")

                .Append("</td></tr><tr><td>")

                .Append("<p><table  align='center' frame='void'><tr>")

                jb = New clsJQuery.jqButton(MyPageId & "Prev", "Prev", "MQTT Setup", False)
                jb.toolTip = "Click to display previous " & iRowPerPage.ToString & " rows in Association Table"
                .Append(hsCommon.FormatCell(jb.Build, "tableheader", "1", "Center"))

                sb.Clear()
                sb.Append(DivStart("PageNumDiv", ""))
                ' Rendering the full section always starts the association table at its first row,
                ' before DisplayRowEntry shows the position.
                iDisplayRow = 0
                sb.Append(DisplayRowEntry())
                sb.Append(DivEnd)
                .Append(hsCommon.FormatCell(sb.ToString, "tableheader", "1", "Center"))
                sb = Nothing

                jb = New clsJQuery.jqButton(MyPageId & "Next", "Next", "MQTT Setup", False)
                jb.toolTip = "Click to display next " & iRowPerPage.ToString & " rows in Association Table"
                .Append(hsCommon.FormatCell(jb.Build, "tableheader", "1", "Center"))
                .Append("</tr></table>")

                .Append("</td></tr><tr><td>")

                ' The header is cached in sAssociationTableHeader before AssociationRows runs,
                ' because that function reads the field rather than building the header itself.
                sAssociationTableHeader = AssociationTableHeader()
                .Append(DivStart("AssocWindowDiv", ""))
                .Append(AssociationRows())
                .Append(DivEnd)
                .Append("</td>")

                .Append("</tr></table>")

            End With

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "AddAssociations", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the checkbox for gShowMQTTSourced. AddAssociations places it inside ShowPluginDiv.
    ''' </summary>
    Private Function ShowPluginSourcedEntry() As String
        Dim cb As New clsJQuery.jqCheckBox(MyPageId & "ShowMQTTSourced", "Include Received MQTT Topics", "MQTT Setup", True, False)
        cb.checked = gShowMQTTSourced
        cb.toolTip = "Check to include received MQTT Topics in Association Table to select for HS device creation"

        ShowPluginSourcedEntry = cb.Build
        cb = Nothing

    End Function

    ''' <summary>
    ''' Builds the checkbox for gShowHomeseerSourced. AddAssociations places it inside
    ''' ShowNonPluginDiv.
    ''' </summary>
    Private Function ShowNonPluginSourcedEntry() As String
        Dim cb As New clsJQuery.jqCheckBox(MyPageId & "ShowHomeseerSourced", "Include Non-Plugin HS Devices", "MQTT Setup", True, False)
        cb.checked = gShowHomeseerSourced
        cb.toolTip = "Check to include HS Devices in Association Table to select for publication"

        ShowNonPluginSourcedEntry = cb.Build
        cb = Nothing

    End Function

    ''' <summary>
    ''' Builds the checkbox for gShowOnlyAccepted. AddAssociations places it inside ShowAcceptedDiv.
    ''' </summary>
    Private Function ShowAcceptedEntry() As String
        Dim cb As New clsJQuery.jqCheckBox(MyPageId & "ShowOnlyAccepted", "Show All Associated Only", "MQTT Setup", True, False)
        cb.checked = gShowOnlyAccepted
        cb.toolTip = "Checked hides all devices that have not yet been 'A'ssociated from page"

        ShowAcceptedEntry = cb.Build
        cb = Nothing

    End Function

    ''' <summary>
    ''' Same paging rules as HistoryRows, applied to arrAssociationTable and iDisplayRow; that array
    ''' has an empty slot past its last row, so iEndAll - iRowPerPage starts a full last page. On any
    ''' exception the result is an empty string.
    ''' </summary>
    Private Function AssociationRows() As String
        Try
            Dim sEndAll As String

            sEndAll = ""
            If (Not arrAssociationTable Is Nothing) Then
                Dim iEndAll As Integer
                If (iDisplayRow > arrAssociationTable.Length - 1) Then
                    iEndAll = arrAssociationTable.Length - 1
                    ' For example, 26 entries with 10 rows per page give iEndAll 25 and a start of
                    ' 15. Entries 15 to 25 are appended, which is ten rows plus the empty slot.
                    iDisplayRow = iEndAll - iRowPerPage
                    If (iDisplayRow < 0) Then
                        iDisplayRow = 0
                    End If
                Else
                    If (iDisplayRow < 0) Then
                        iDisplayRow = 0
                    End If
                    iEndAll = iDisplayRow + iRowPerPage - 1
                    If (iEndAll > arrAssociationTable.Length - 1) Then
                        iEndAll = arrAssociationTable.Length - 1
                        iDisplayRow = iEndAll - iRowPerPage
                        If (iDisplayRow < 0) Then
                            iDisplayRow = 0
                        End If
                    End If
                End If
                Dim sb As StringBuilder = New StringBuilder
                sb.Append("<p><table  align='center' frame='void'><tr>")
                sb.Append(sAssociationTableHeader)
                For i As Integer = iDisplayRow To iEndAll
                    sb.Append(arrAssociationTable(i))
                Next i
                sb.Append("</table>")
                sEndAll = sb.ToString
                sb = Nothing

            Else
                ' With no array, only the cached header is shown and iDisplayRow returns to 0.
                iDisplayRow = 0
                Dim sb As StringBuilder = New StringBuilder
                sb.Append("<p><table  align='center' frame='void'><tr>")
                sb.Append(sAssociationTableHeader)
                sb.Append("</table>")
                sEndAll = sb.ToString
                sb = Nothing
            End If
            AssociationRows = sEndAll
            Return sEndAll

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "AssociationRows", ex.Message)
            AssociationRows = ""
        End Try
    End Function

End Class
