' Builds the plug-in's setup-page HTML for publication lists, publishes those lists over MQTT, and
' turns chart query strings into chart settings. A publication list is a ".pub" file in gDataPath
' whose first four non-empty lines are substitution values and whose remaining lines are
' Topic=Payload messages. BuildPubListRows reads the file, fills arrPublistSubstitution and,
' through PublistRow, rebuilds arrPubList. PublishPublist then reads those two arrays, so it
' publishes whatever the last rebuild loaded. BuildChart merges a chart saved in zalreVex.ini with
' query-string overrides into two ChartInfo values and hands them to ChartUpdate.
Imports System.Web
Imports System.IO
Imports System.Collections.Specialized
Imports Scheduler
Imports HomeSeerAPI
Imports System.Text

Partial Class MQTTASP
    Inherits clsPageBuilder

#Region "Setup page"

    ''' <summary>
    ''' Returns an empty string when the report has no Source, so the caller renders no delete
    ''' button. Otherwise the label and tooltip depend on PluginDevice, which decides whether a
    ''' referenced device is removed along with the topic.
    ''' </summary>
    Private Function DeleteButtonEntry(oMQTT As MqttReport) As String
        If oMQTT.Source = "" Then Return ""
        Dim sLabel As String
        Dim tip As String
        Dim cButton As clsJQuery.jqButton
        Dim sOut As String
        If oMQTT.PluginDevice Then
            sLabel = "Delete Sub and Ref"
            tip = "Press to remove the subscription topic from database and referenced device from HS"
        Else
            sLabel = "Delete Sub Topic"
            tip = "Press to remove the subscription topic from database"
        End If
        ' Every delete button shares the id MyPageId & "ManDelete", so the postback handler cannot
        ' tell buttons apart by id.
        cButton = New clsJQuery.jqButton(MyPageId & "ManDelete", sLabel, "MQTT Setup", False)
        cButton.toolTip = tip
        sOut = cButton.Build
        cButton = Nothing
        Return sOut
    End Function

    ''' <summary>
    ''' Displays the Publications header tr for PostBackProcessPage
    ''' </summary>
    Private Sub AddPubList(fsg As StringBuilder)
        Dim oPubButton As clsJQuery.jqButton
        Dim fs As New StringBuilder
        Dim i As Integer

        With fsg
            .Append("<p><table  width='1000'  align='left' frame='void'><tr>")
            .Append("<td>")

            ' The inner 700-wide table sits in the first cell of the outer 1000-wide table; the
            ' execute button and the list window follow in later rows of the outer table.
            .Append("<p><table  width='700'  align='center' frame='void'><tr>")
            .Append(hsCommon.FormatCell("Publication List Selections", "tableheader", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Select Existing Publication List", "tablecell", "1", "Left"))
            fs.Clear()
            ' Each control is wrapped in a named div, such as PublistSelectDiv, PublistNewDiv or
            ' PublistSub1 to PublistSub4, so that a later page update can replace it by div id.
            fs.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("PublistSelectDiv", ""))
            fs.Append(PubListSelect(""))
            fs.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)
            .Append(hsCommon.FormatCell(fs.ToString, "tablecell", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Create New Publication List", "tablecell", "1", "Left"))
            With fs
                .Clear()
                .Append(PageBuilderAndMenu.clsPageBuilder.DivStart("PublistNewDiv", ""))
                .Append(PublistNewEntry())
                .Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)
                fsg.Append(hsCommon.FormatCell(.ToString, "tablecell", "1", "Left"))
            End With

            ' Builds four substitution rows. Row i shows gPublistSubstitution(i - 1), so that
            ' array must hold at least four entries.
            For i = 1 To 4
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("Substitution for $$" & i.ToString & ":", "tablecell", "1", "Left"))
                With fs
                    .Clear()
                    .Append(PageBuilderAndMenu.clsPageBuilder.DivStart("PublistSub" & i.ToString, ""))
                    .Append(PublistSubstitutionEntry(i, gPublistSubstitution(i - 1)))
                    .Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)
                    fsg.Append(hsCommon.FormatCell(.ToString, "tablecell", "1", "Left"))
                End With
            Next

            With fsg
                .Append("</tr></table>")
                .Append("</td></tr><tr><td>")

                .Append("<p><table  align='center' frame='void'><tr>")
                ' Builds only the button; publishing happens when its postback reaches
                ' PublishPublist.
                oPubButton = New clsJQuery.jqButton(MyPageId & "ExecutePublist", "Execute Publication List", "MQTT Setup", False)
                oPubButton.toolTip = "Press to publish list of messages"
                .Append(hsCommon.FormatCell(oPubButton.Build, "tableheader", "1", "Center"))
                .Append("</tr></table>")
                .Append("</td></tr><tr><td>")

                ' PublistWindowDiv starts empty and serves as the placeholder for the rows of the
                ' selected list.
                .Append(PageBuilderAndMenu.clsPageBuilder.DivStart("PublistWindowDiv", ""))
                .Append(PageBuilderAndMenu.clsPageBuilder.DivEnd)
                .Append("</td>")
            End With
            .Append("</tr></table>")
        End With

        oPubButton = Nothing
        fs = Nothing
    End Sub

    ''' <summary>
    ''' Returns the filename as string for all *.pub file suitable for dropdown
    ''' </summary>
    Private Function PubListSelect(sSelected As String) As String
        oSortedChartDictionary = New SortedDictionary(Of String, String)
        Try
            ' Drops the last character of gDataPath, which is expected to be a trailing separator.
            ' An empty gDataPath makes Substring throw, which leads to the logged empty return
            ' below.
            Dim oDirPath As New DirectoryInfo(gDataPath.Substring(0, gDataPath.Length - 1))
            Dim oFiles As FileInfo() = oDirPath.GetFiles("*.pub")
            Dim oFI As FileInfo

            ' The SortedSet sorts the names and drops duplicates. For example, b.pub and a.pub
            ' yield the options "", "a", "b".
            Dim publistAry As New SortedSet(Of String)
            For Each oFI In oFiles
                publistAry.Add(System.IO.Path.GetFileNameWithoutExtension(oFI.Name))
            Next
            oDirPath = Nothing

            oFiles = Nothing
            Dim fs As New StringBuilder
            Dim sOut As String
            Dim sPubList As String

            Dim oPubListName As New clsJQuery.jqDropList(MyPageId & "PublistSelected", "MQTT Setup", False)

            ' A blank first option is always present; it is preselected when no name is passed in.
            If sSelected = "" Then
                oPubListName.AddItem("", "", True)
            Else
                oPubListName.AddItem("", "", False)
            End If

            For Each sPubList In publistAry

                If sSelected = sPubList Then
                    oPubListName.AddItem(sPubList, sPubList, True)
                Else
                    oPubListName.AddItem(sPubList, sPubList, False)
                End If
            Next
            oPubListName.toolTip = "Select file that contains the list of messages to be published"
            fs.Append(oPubListName.Build)
            sOut = fs.ToString
            fs = Nothing
            Return sOut
        Catch ex As Exception
            ' On any failure the dropdown is replaced by an empty string, so the page shows no
            ' list selector.
            hsCommon.hsWritelogEx("zalreVex", "PubListSelect, Selected=" & sSelected, ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds all rows of the selected Pub List or creates new file, adds new one line
    ''' </summary>
    Private Function BuildPubListRows() As String
        Dim imax As Integer

        Dim sFileName As String
        Dim sRow As String
        Dim iRowCount As Integer

        sFileName = gDataPath & gPublistSelect & ".pub"
        ' Starts at -4 so that counts -4 to -1 map to the four substitution slots 0 to 3. Message
        ' rows then start at index 0.
        iRowCount = -4
        Try
            ' Rejects any name that resolves outside the data folder, for example one containing
            ' "..\".
            If Not IsInDataPath(sFileName) Then
                Throw New UnauthorizedAccessException("Publication list must be located in the data folder")
            End If
            Dim fs As New StringBuilder
            fs.Append("<p><table  width='700'  align='center' frame='void'><tr>")
            ' A missing file is created empty, and the old substitution values are kept because
            ' the reset below only runs for an existing file.
            If Not File.Exists(sFileName) Then
                File.CreateText(sFileName).Close()
                sRow = ""
            Else
                ' Clears the four slots so that a file with fewer than four header lines does not
                ' inherit values from the previously loaded list.
                For imax = 0 To 3
                    arrPublistSubstitution(imax) = ""
                Next
                Using sw As StreamReader = New StreamReader(sFileName, System.Text.Encoding.UTF8)
                    sRow = sw.ReadLine()
                    ' Reading stops at the first empty line, so any lines after a blank line are
                    ' never loaded or published.
                    While Not String.IsNullOrEmpty(sRow)
                        If iRowCount < 0 Then
                            ' The value is the text after the first "=". For "$$1:=kitchen", InStr
                            ' returns 5 and Substring(5) gives "kitchen". A line with no "=" loses
                            ' only its first character.
                            imax = InStr(sRow, "=")
                            If imax = 0 Then imax = 1
                            arrPublistSubstitution(iRowCount + 4) = sRow.Substring(imax)
                            ' Queues the refreshed substitution box for div PublistSub1 to
                            ' PublistSub4 so that the page shows the values read from the file.
                            divToUpdate.Add("PublistSub" & (iRowCount + 5).ToString, PublistSubstitutionEntry(iRowCount + 5, arrPublistSubstitution(iRowCount + 4)))
                        Else
                            ' Message lines become rows 0, 1, 2 and so on, and PublistRow stores
                            ' each line in arrPubList at the same index.
                            fs.Append(PublistRow(iRowCount, sRow))
                        End If
                        iRowCount += 1
                        sRow = sw.ReadLine()
                    End While
                End Using
            End If

            ' A file with fewer than four lines leaves the count negative, so the trailing row is
            ' clamped to index 0.
            If iRowCount < 0 Then iRowCount = 0
            ' Always appends one extra row holding the final empty or null read; this row lets the
            ' user add a new message line.
            fs.Append(PublistRow(iRowCount, sRow))
            fs.Append("</tr></table>")
            Dim sOut = fs.ToString
            fs = Nothing
            Return sOut
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "BuildPublishRows " & sFileName, ex.Message)
            ' The error text is returned in place of the rows, so it appears on the page where the
            ' table would be.
            Return ex.Message & " while using " & sFileName
        End Try
    End Function

    ''' <summary>
    ''' The base folder is the full path of gDataPath, or of the current directory when gDataPath is
    ''' empty.
    ''' </summary>
    Private Function IsInDataPath(sFileName As String) As Boolean
        Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(gDataPath), ".", gDataPath))
        ' The trailing separator stops a sibling folder from matching; for example, base
        ' "C:\data\" does not prefix "C:\data2\x.pub".
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then sBase &= Path.DirectorySeparatorChar
        ' The comparison ignores case, in keeping with case-insensitive Windows paths.
        Return Path.GetFullPath(sFileName).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The textbox id ends in "Q" plus the row index, so a postback edit of that box names the row
    ''' it changes.
    ''' </summary>
    Private Function PublistRow(iRow As Integer, sIn As String) As String
        Dim oTextBox As New clsJQuery.jqTextBox(MyPageId & "Q" & iRow.ToString, "text", sIn, "MQTT Setup", 92, False)
        oTextBox.dialogCaption = "Edit row Topic=Payload"
        oTextBox.toolTip = "Each row contains one message in format Topic=Payload and can contain $$1:, $$2:, $$3: or $$4: substitution variables"
        With New StringBuilder
            .Append("<tr>")
            .Append(hsCommon.FormatCell(oTextBox.Build, "tablecell", "1", "Left"))
            .Append("</tr>")
            Dim sOut = .ToString
            ' ReDim Preserve resizes arrPubList to exactly iRow + 1 entries. Because rows are
            ' built in ascending order from 0, each rebuild also truncates any longer list left
            ' from a previous file.
            ReDim Preserve arrPubList(iRow)
            arrPubList(iRow) = sIn
            oTextBox = Nothing
            Return sOut
        End With
    End Function

    ''' <summary>
    ''' Executes PostBackPage list of commands using gPublistSelect = name of pub file
    ''' </summary>
    Private Sub PublishPublist()
        Dim sLine As String
        Dim isep As Integer
        Dim itop As Integer
        Dim sTopic As String
        Dim sPayload As String

        Try
            If gDebugLog Then
                hsCommon.hsWritelog("zalreVex Debug", "PublishPublist " & (arrPubList Is Nothing).ToString)
            End If
            ' arrPubList is only null before any list has been loaded; once rows are built it
            ' holds at least the trailing empty row.
            If arrPubList Is Nothing Then
                pageCommands.Add("popmessage", "No items in Publication List file " & gPublistSelect)
                Exit Sub
            End If

            For itop = 0 To arrPubList.Length - 1
                sLine = arrPubList(itop)                                    'cycle individual record
                ' Replaces "$$n:" with substitution slot n - 1. An empty slot leaves the token in
                ' the text unchanged.
                For isep = 0 To arrPublistSubstitution.Length - 1
                    If Not arrPublistSubstitution(isep) = "" Then
                        sLine = Replace(sLine, "$$" & (isep + 1).ToString & ":", arrPublistSubstitution(isep))
                    End If
                Next
                ' Splits at the first "=". For "home/$$1:/light=ON" with slot 0 set to "kitchen",
                ' the topic is "home/kitchen/light" and the payload is "ON". Lines without "=",
                ' including the trailing empty row, are skipped.
                isep = InStr(sLine, "=")
                If isep > 0 Then
                    sPayload = sLine.Substring(isep)
                    sTopic = sLine.Substring(0, isep - 1)
                    If gDebugLog Then
                        hsCommon.hsWritelog("zalreVex Debug", "PublishPublist " & sTopic & "=" & sPayload)
                    End If
                    ' The payload is sent as UTF-8 bytes with the global default QoS and retain
                    ' flag. Each message in a list uses the same settings.
                    oMQTTClient.Publish(sTopic, System.Text.Encoding.UTF8.GetBytes(sPayload), gDefaultQOS, gDefaultRetain)
                End If

            Next
        Catch ex As Exception
            ' One Try wraps the whole loop, so a failure on any line stops the remaining messages
            ' from being sent.
            hsCommon.hsWritelogEx("zalreVex Debug", "PublishPublist", ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' sTitle names the query key holding the chart name. The result comes from ChartUpdate, or is
    ''' an empty string on any error, including a StartDate or EndDate that CDate cannot parse.
    ''' </summary>
    Private Function BuildChart(sQueryString As String, sTitle As String, iReturn As ReturnTypes) As String
        Try
            Dim oNVC As NameValueCollection = HttpUtility.ParseQueryString(sQueryString)
            Dim fInfo1 As New ChartInfo
            Dim fInfo2 As ChartInfo
            Dim fSavedChart As Boolean = False 'when true, a chart saved in the CHART section is used
            Dim fInternal As Boolean = True
            Dim dateAry As DateTime()

            Dim sChartName As String
            Dim sPart As String

            If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "BuildChart " & sQueryString & ", Return=" & iReturn.ToString)
            ' sTitle names the query key holding the chart name, which is looked up in the CHART
            ' section of zalreVex.ini.
            sChartName = oNVC(sTitle)
            Dim schart As String = hs.GetINISetting("CHART", sChartName, "", "zalreVex.ini")

            ' There are four cases. If no name is given, the query parameters are used. If the
            ' name is not in the ini and HTML is requested, a default chart is built. If the name
            ' is not in the ini and another return type is requested, the query parameters are
            ' used. If the name is found in the ini, the saved chart is used.
            If Not sChartName = "" Then
                If schart = "" Then
                    If iReturn = ReturnTypes.HTML Then 'invoked build_page.asp from browser with invalid Title, empty strings are ok, the define a url for a chart
                        fInfo1.Name = sChartName
                        fInfo1.Axis = 0
                        fInfo1.YMin = ""
                        fInfo1.YMax = ""
                        fInfo1.XMax = Now.ToString("yyyy-MM-dd HH:mm:ss")
                        ' When HTML is requested for an unknown name, the default chart spans from
                        ' the start of 2018 to now.
                        fInfo1.XMin = #1/1/2018#.ToString("yyyy-MM-dd HH:mm:ss")
                        fInfo1.Title = sChartName
                        fInfo2.Name = ""
                        ' Clearing fInternal keeps both later blocks from running, so this default
                        ' chart reaches ChartUpdate unchanged.
                        fInternal = False
                    End If
                Else
                    fSavedChart = True
                End If
            End If

            If fSavedChart Then 'a chart saved in the CHART section
                ' The saved value has the form "{key:value,key:value}". Values cannot contain
                ' commas, because the split on commas would break them apart.
                Dim sChartSetting As String = schart.Substring(1, schart.Length - 2)  'strip leading and trailing "{" "}"
                Dim arrChartParts As String() = Split(sChartSetting, ",")                                    'Put parts of sChartSetting into multiple String entries

                Dim sCDate(3) As String
                Dim sCTitle(1) As String
                Dim sCMin(1) As String
                Dim sCMax(1) As String
                For Each sPart In arrChartParts                        'define for chart 1 or 2 
                    Dim sChKey As String
                    Dim sChValue As String
                    Dim i As Integer

                    ' Splits each part at its first colon only, so "ChartStartTime:08:00" gives
                    ' the key "ChartStartTime" and the value "08:00". A part with an empty key is
                    ' ignored.
                    i = InStr(sPart, ":")
                    If i > 1 Then
                        sChKey = sPart.Substring(0, i - 1)
                        ' A part ending in a colon yields an empty value instead of calling
                        ' Substring past the end.
                        If i < sPart.Length Then
                            sChValue = sPart.Substring(i)
                        Else
                            sChValue = ""
                        End If
                        Select Case sChKey
                            Case "ChartDates"
                                ' Dashes in the saved dates become commas before the dates are
                                ' passed to MakeDateRange.
                                sCDate(0) = Replace(sChValue, "-", ",")
                            Case "ChartStartTime"
                                sCDate(1) = sChValue
                            Case "ChartEndTime"
                                sCDate(2) = sChValue
                            Case "Duration"
                                sCDate(3) = sChValue
                            Case "ChartTopic1"
                                ' A non-empty query value overrides the saved one. The override
                                ' only applies when the ini part list contains the matching key.
                                If oNVC("Y1") = "" Then
                                    sCTitle(0) = sChValue
                                Else
                                    sCTitle(0) = oNVC("Y1")
                                End If
                            Case "ChartTopic2"
                                If oNVC("Y2") = "" Then
                                    sCTitle(1) = sChValue
                                Else
                                    sCTitle(1) = oNVC("Y2")
                                End If
                            Case "ChartMin1"
                                If oNVC("Y1Min") = "" Then
                                    sCMin(0) = sChValue
                                Else
                                    sCMin(0) = oNVC("Y1Min")
                                End If
                            Case "ChartMax1"
                                If oNVC("Y1Max") = "" Then
                                    sCMax(0) = sChValue
                                Else
                                    sCMax(0) = oNVC("Y1Max")
                                End If
                            Case "ChartMin2"
                                If oNVC("Y2Min") = "" Then
                                    sCMin(1) = sChValue
                                Else
                                    sCMin(1) = oNVC("Y2Min")
                                End If
                            Case "ChartMax2"
                                If oNVC("Y2Max") = "" Then
                                    sCMax(1) = sChValue
                                Else
                                    sCMax(1) = oNVC("Y2Max")
                                End If
                        End Select
                    End If
                Next
                ' StartDate and EndDate from the query override the saved range. The Duration from
                ' the query replaces the saved duration.
                dateAry = MakeDateRange(sCDate(0), sCDate(1), sCDate(2))        'could be 2 real dates or blank strings if empty

                If Not oNVC("StartDate") = "" Then                              'reset start date if we get a date from page
                    dateAry(0) = CDate(oNVC("StartDate"))
                End If

                If Not oNVC("EndDate") = "" Then                                'reset end date if we get a date from page
                    dateAry(1) = CDate(oNVC("EndDate"))
                End If

                If Not oNVC("Duration") = "" Then
                    sCDate(3) = oNVC("Duration")
                End If
                ' The overridden dates are passed on as strings together with the duration. The
                ' two dates GetChartDates returns become the X-axis bounds.
                Dim dTimes() As Date = GetChartDates(CStr(dateAry(0)), CStr(dateAry(1)), sCDate(3))       'convert duration into dateAry from ini file
                fInfo1.Name = sCTitle(0)
                fInfo1.Axis = 0
                fInfo1.YMin = sCMin(0)
                fInfo1.YMax = sCMax(0)
                ' Both X bounds use "yyyy-MM-dd HH:mm:ss", the same format as the default-chart
                ' branch.
                fInfo1.XMax = dTimes(1).ToString("yyyy-MM-dd HH:mm:ss")
                fInfo1.XMin = dTimes(0).ToString("yyyy-MM-dd HH:mm:ss")
                fInfo1.Title = sChartName

                ' The second series is drawn on axis 1 and shares the X range of the first, so
                ' both series cover the same time span.
                fInfo2.Name = sCTitle(1)
                fInfo2.Axis = 1
                fInfo2.YMin = sCMin(1)
                fInfo2.YMax = sCMax(1)
                fInfo2.XMax = fInfo1.XMax
                fInfo2.XMin = fInfo1.XMin
                fInfo2.Title = sChartName
            End If
            ' When the chart is built purely from the query, the query dates and duration are sent
            ' straight to GetChartDates, and the titles are left empty.
            If Not fSavedChart AndAlso fInternal Then
                dateAry = GetChartDates(oNVC("StartDate"), oNVC("EndDate"), oNVC("Duration"))       'convert duration into dateAry
                fInfo1.Name = oNVC("Y1")
                fInfo1.Axis = 0
                fInfo1.YMin = oNVC("Y1Min")
                fInfo1.YMax = oNVC("Y1Max")
                fInfo1.XMax = dateAry(1).ToString("yyyy-MM-dd HH:mm:ss")
                fInfo1.XMin = dateAry(0).ToString("yyyy-MM-dd HH:mm:ss")
                fInfo1.Title = ""
                fInfo2.Name = oNVC("Y2")
                fInfo2.Axis = 1
                fInfo2.YMin = oNVC("Y2Min")
                fInfo2.YMax = oNVC("Y2Max")
                fInfo2.XMax = fInfo1.XMax
                fInfo2.XMin = fInfo1.XMin
                fInfo2.Title = ""
                dateAry = Nothing
            End If

            oNVC = Nothing
            ' By this point fInfo1 and fInfo2 have been filled by exactly one of the three
            ' branches. ChartUpdate formats the result according to iReturn.
            Return ChartUpdate(fInfo1, fInfo2, iReturn)


        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "BuildChart", ex.Message)
            Return ""
        End Try
    End Function


End Class
