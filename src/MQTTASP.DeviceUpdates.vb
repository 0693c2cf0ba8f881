' Handles the edits that the MQTT setup page posts back. It changes the in-memory publish records
' (keyed by device reference) and subscribe records (keyed by topic), saves them through SaveSend
' or SaveReceive, and queues refreshed HTML fragments in divToUpdate under row-prefixed div ids.
' EditRefEntry and PopulatePluginTable choose the record being edited by setting iEditRef and
' sEditTopic. Later calls such as SetMisc, UpdateVGP and UpdateCommandType act on that chosen
' record, so one of those two must run first. The three change-type handlers treat ChangeType as a
' combination of value, string and log flags, and they register the matching event callback only
' once.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls
Imports HomeSeerAPI
Imports Scheduler

Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    'non-saved values

    Private Sub SetMisc(iStatus As Enums.dvMISC, sValue As String)
        ' Works on the device in iEditRef and the subscribe record in sEditTopic, so EditRefEntry
        ' or PopulatePluginTable must already have chosen both. If either is missing, nothing
        ' happens.
        If hs.DeviceExistsRef(iEditRef) Then
            Dim hspiDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iEditRef)
            If hspiDevice IsNot Nothing Then
                If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                    Dim myReceive As MqttReport = MQTTReceiveDictionary(sEditTopic)
                    If sValue = "checked" Then
                        ' Misc is a bit mask. OR with the flag sets that bit and leaves the others
                        ' alone.
                        myReceive.Misc = CInt(iStatus) Or myReceive.Misc
                        SaveReceive(myReceive)
                        ' Mirrors the saved bit onto the HomeSeer device so the two stay the same.
                        hspiDevice.MISC_Set(hs, iStatus)
                    Else
                        ' Clears one bit by ANDing with the complement of the flag. For example,
                        ' Misc 5 (binary 101) with flag 4 becomes 1.
                        myReceive.Misc = Not CInt(iStatus) And myReceive.Misc
                        SaveReceive(myReceive)
                        hspiDevice.MISC_Clear(hs, iStatus)
                    End If
                    ' In popup editing, this records which reference changed so the caller can act
                    ' on it.
                    If bEditPopup Then gEditRefChange = iEditRef.ToString
                End If
            End If
        End If
    End Sub

    Private Function DefaultTopic(ByVal iRef As Integer) As String
        ' An empty template means the topic comes from the publish prefix plus the device's name,
        ' with each "|" turned into "/". A name such as A|B becomes PUBLISH_NAME & "A/B".
        If gDefaultTopicTemplate = "" Then
            Return PUBLISH_NAME & Replace(MQTTName(iRef), "|", "/")
        Else
            Return gDefaultTopicTemplate
        End If
    End Function

    ''' <summary>
    ''' Returns the subscribe topic tied to the entered reference, or "" when there is none or the
    ''' input is rejected. The reason for a rejection is shown through a popmessage page command.
    ''' </summary>
    Private Function EditRefEntry(sValue As String) As String
        Try
            Dim sState As String = ""
            If IsNumeric(sValue) Then
                Dim iRef As Integer = CInt(sValue)
                If hs.DeviceExistsRef(iRef) Then
                    Dim hspiDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                    ' Devices whose interface string differs from the one compared here take the
                    ' publish path. A device that matches goes to the plugin branch below.
                    If Not (hspiDevice.Interface(hs) = "zalreVex") Then
                        iEditRef = iRef
                        Dim myReport As MqttReport
                        If MQTTSendDictionary.ContainsKey(iEditRef) Then
                            myReport = MQTTSendDictionary(iEditRef)
                            sState = myReport.Source
                        Else
                            myReport = New MqttReport
                            ' Before adding to the shared send dictionary, this waits while its
                            ' busy counter is set: up to 100 tries of 10 ms, about one second. It
                            ' then sets the counter to zero whether or not the wait ended early.
                            If MQTTSendDictionary_Busy > 0 Then
                                hsWritelog("zalreVex Debug", "PUBREF Wait")
                                Dim iRetry As Integer = 0
                                While MQTTSendDictionary_Busy > 0 AndAlso iRetry < 100
                                    iRetry += 1
                                    Threading.Thread.Sleep(10)
                                End While
                                hsWritelog("zalreVex Debug", "PUBREF Resume " & iRetry.ToString)
                            End If
                            MQTTSendDictionary_Busy = 0
                            MQTTSendDictionary.Add(iEditRef, myReport)
                        End If
                        With myReport
                            ' Defaults are filled in only for a record that is not yet accepted.
                            ' Re-entering an accepted device keeps its topic, QOS, retain and
                            ' template.
                            If Not .Accept Then
                                .Ref = iEditRef
                                .LastDate = #1/1/1900#
                                .PluginDevice = RecordType.NonPlugin
                                .Accept = True
                                .Reject = False
                                .Express = gExpressModeDefault
                                ' Newly accepted devices publish on value change, so the value
                                ' callback flag is set here together with the record defaults.
                                gValueCallback = True
                                .QOS = gDefaultQOS
                                .Retain = gDefaultRetain
                                .Source = ""
                                .Topic = DefaultTopic(iEditRef)
                                .Template = gDefaultPayloadTemplate
                            End If
                        End With ' myReport
                        SaveSend(myReport)

                        ' Adding or changing a publish record means the send lookup has to be
                        ' rebuilt elsewhere.
                        gSendRebuildNeeded = True
                        'update rows
                        UpdateEditPub(myReport)
                        Dim sTopic As String = myReport.Source
                        ' Only a device that already has a subscribe source gets its subscribe row
                        ' refreshed.
                        If sTopic <> "" Then
                            UpdateEditSub(sTopic)
                            Dim sRow2 As String
                            If ReceiveRowDictionary.ContainsKey(sTopic) Then
                                sRow2 = ReceiveRowDictionary(sTopic)
                            End If
                        End If

                        ' Rows are found through SendRowDictionary. The letter prefix picks the
                        ' column's div inside that row.
                        If SendRowDictionary.ContainsKey(iEditRef) Then
                            Dim sRow1 As String = SendRowDictionary(iEditRef)
                            divToUpdate.Add("B" & sRow1, AcceptEntry(True, sRow1, "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection boxes will appear after 'A' checked."))
                            ' The express cell is redrawn only when the device also subscribes to
                            ' a source topic.
                            If Not (myReport.Source = "") Then
                                divToUpdate.Add("J" & sRow1, ExpressEntry(myReport.Express, sRow1))
                            End If
                            divToUpdate.Add("K" & sRow1, HSTopicEntry(myReport, sRow1))
                        End If
                    Else 'plugin device
                        ' For a plugin device, the publish table is cleared and filled from the
                        ' topic the reference maps to.
                        ClearPubTable()
                        If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                            sState = MQTTReceiveRefDictionary(iRef)
                            PopulatePluginTable(sState)
                        Else
                            pageCommands.Add("popmessage", "No Device has reference " & sValue)
                        End If
                    End If
                Else
                    pageCommands.Add("popmessage", sValue & " is not an existing HS device reference")
                End If
            Else
                pageCommands.Add("popmessage", sValue & " is not a number")
            End If

            Return sState
        Catch ex As Exception
            hsWritelog("zalreVex Debug", "EditRefEntry " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Chooses the subscribe record for topic sValue, creating it if needed, and makes sure it is
    ''' tied to an existing device. It then redraws that topic's row. An empty topic does nothing.
    ''' </summary>
    Private Sub PopulatePluginTable(sValue As String)
        Try
            If sValue <> "" Then
                Dim iRef As Integer
                Dim myReceive As MqttReport
                If MQTTReceiveDictionary.ContainsKey(sValue) Then
                    myReceive = MQTTReceiveDictionary(sValue)
                    iRef = myReceive.Ref
                    ' A topic tied to a non-plugin device that also publishes is edited through
                    ' its publish record, so that record is the one saved below.
                    If myReceive.PluginDevice = RecordType.NonPlugin AndAlso iRef <> -1 Then
                        If MQTTSendDictionary.ContainsKey(iRef) Then
                            myReceive = MQTTSendDictionary(iRef)
                        End If
                    End If
                Else
                    ' An unknown topic gets a new subscribe record marked as a status-only child
                    ' device.
                    myReceive = New MqttReport
                    With myReceive
                        .LastDate = Now
                        .Source = sValue
                        ManageExpress(myReceive)
                        .Express = gExpressModeDefault
                        .StatusType = StatusTypes.StatusOnly
                        .Subscribe = True
                        .PluginDevice = RecordType.Child
                    End With
                    Dim bWait As Boolean = False
                    gDictionaryChangedBy = "PopulatePluginTable"
                    Dim iRetry As Integer = 0
                    ' This is the same bounded wait as for the send dictionary: at most 100 × 10
                    ' ms before the Add.
                    If MQTTReceiveDictionary_Busy > 0 Then
                        bWait = True
                        hsWritelog("zalreVex Debug", "SUBSOURCE Wait")
                        While MQTTReceiveDictionary_Busy > 0 AndAlso iRetry < 100
                            iRetry += 1
                            Threading.Thread.Sleep(10)
                        End While
                    End If
                    MQTTReceiveDictionary.Add(sValue, myReceive)
                    If bWait Then hsWritelog("zalreVex Debug", "SUBSOURCE Resume " & iRetry)
                    ' A new topic changes the subscription set, so the segment data is flagged for
                    ' rebuild.
                    gSegmentRebuildNeeded = True
                End If

                ' Marks this topic as the one being edited. SetMisc, UpdateVGP and
                ' UpdateCommandType act on it.
                sEditTopic = sValue
                iRef = myReceive.Ref
                ' If the stored reference does not name a device, a new one is created. Its second
                ' argument is True only when gNoJSON is 2.
                If hs.DeviceExistsRef(iRef) = False Then
                    iRef = InitNewSensor(sValue, (gNoJSON = 2))
                End If
                myReceive.Ref = iRef
                ' When UpdateRefDictionary returns False, the reference-to-topic mapping is added
                ' here so EditRefEntry can find the topic from the reference.
                If Not UpdateRefDictionary(iRef) Then
                    MQTTReceiveRefDictionary.Add(iRef, sValue)
                End If

                ManageExpress(myReceive)
                SaveReceive(myReceive)

                UpdateEditSub(sEditTopic)

                If ReceiveRowDictionary.ContainsKey(sValue) Then
                    Dim sRow As String = ReceiveRowDictionary(sValue)
                    divToUpdate.Add("B" & sRow, AcceptEntry(True, sRow, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."))
                    divToUpdate.Add("J" & sRow, ExpressEntry(myReceive.Express, sRow))
                    divToUpdate.Add("K" & sRow, TopicEntry(myReceive, sRow))
                    divToUpdate.Add("I" & sRow, iRef.ToString)
                End If
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "PopulatePluginTable", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the page-number box for the history table, followed by " of " and the array length
    ''' minus one. An array of 11 entries shows "of 10", and an empty or missing array shows "Null".
    ''' </summary>
    Private Function HistDisplayRowEntry() As String
        Dim sEntry As String = (New clsJQuery.jqTextBox(MyPageId & "HistPageNum", "text", iHistDisplayRow.ToString, "MQTT Setup", 4, False) With
            {.dialogCaption = "Enter starting row of Association table to be shown",
            .toolTip = "Association table is shown " & iRowPerPage.ToString & " rows at a time.  Enter the starting row"}).Build
        sEntry &= "&nbsp;of "
        If arrHistoryTable IsNot Nothing Then
            If arrHistoryTable.Length > 0 Then
                sEntry &= (arrHistoryTable.Length - 1).ToString
            Else
                sEntry &= "Null"
            End If
        Else
            sEntry &= "Null"
        End If
        Return sEntry
    End Function

    ''' <summary>
    ''' The table is rebuilt first, because the rows and the page counter are both read from the
    ''' rebuilt array.
    ''' </summary>
    Private Sub HistoryTableUpdate()
        BuildHistoryTable()
        divToUpdate.Add("HistWindowDiv", HistoryRows())
        divToUpdate.Add("HistPageNumDiv", HistDisplayRowEntry())
    End Sub

    Private Sub PubListTableUpdate()
        ' With no publish-list selection, the window is left as it is.
        If gPublistSelect <> "" Then
            divToUpdate.Add("PublistWindowDiv", BuildPubListRows())
        End If
    End Sub

    Private Function ChartUpdate(Y1Info As ChartInfo, Y2Info As ChartInfo, iReturn As ReturnTypes) As String
        ' Counts 0 through 9 and then wraps back to 0 on every chart request.
        gChartModulo = (gChartModulo + 1) Mod 10
        If gDebugLog Then hsWritelog("zalreVex Debug", "ChartUpdate Y1=" & Y1Info.Name & ", Title=" & Y1Info.Title)
        ' The series are added before any data is found, and the early returns here and in
        ' MakeChart leave them behind, so each chart starts from an empty one.
        ResetChart()
        Line1info = GetSelectedData(Y1Info, "Line1")
        ' With no data for the first axis, the second axis is never queried and no chart is built.
        If Line1info.Count = 0 Then
            Return "<center>No Data to Plot</center>"
        End If
        Line2Info = GetSelectedData(Y2Info, "Line2")
        If gDebugLog Then
            hsWritelog("zalreVex Debug", "ChartUpdate CountY1" & Line1info.Count.ToString & ", CountY2=" & Line2Info.Count.ToString &
                    "MaxY1=" & Line1info.MaxValue.ToString & ", MinY1=" & Line1info.MinValue.ToString & ", Topic=" & Line1info.Topic)
        End If
        Dim sChartDiv As String = MakeChart(Y1Info, Y2Info, iReturn)
        Return sChartDiv
    End Function

    ''' <summary>
    ''' Works like HistDisplayRowEntry, but reads the association table array and iDisplayRow.
    ''' </summary>
    Private Function DisplayRowEntry() As String

        Dim sEntry As String = (New clsJQuery.jqTextBox(MyPageId & "PageNum", "text", iDisplayRow.ToString, "MQTT Setup", 4, False) With
            {.dialogCaption = "Enter starting row of Association table to be shown",
            .toolTip = "Association table is shown " & iRowPerPage.ToString & " rows at a time.  Enter the starting row"}).Build
        sEntry &= "&nbsp;of "

        If arrAssociationTable IsNot Nothing Then
            If arrAssociationTable.Length > 0 Then
                sEntry &= (arrAssociationTable.Length - 1).ToString
            Else
                sEntry &= "Null"
            End If
        Else
            sEntry &= "Null"
        End If
        Return sEntry

    End Function

    Private Sub AssocTableUpdate()
        ' The obsolete list is emptied before the rebuild so it holds only entries found in this
        ' pass.
        ObsoleteList.Clear()
        BuildAssociationTable()
        divToUpdate.Add("AssocWindowDiv", AssociationRows())
        divToUpdate.Add("PageNumDiv", DisplayRowEntry())
    End Sub

    ''' <summary>
    ''' Picks which filter panels are redrawn. A value of 1 redraws only the association filter, 2
    ''' or more redraws both, and 0 or below redraws only the device filter.
    ''' </summary>
    Private Sub RebuildFilters(iWhichOnes As Integer)
        Dim stb As New StringBuilder()
        If iWhichOnes > 0 Then
            FilterAssociationTable(stb)
            divToUpdate.Add("FilterAssocDiv", stb.ToString)
        End If
        If iWhichOnes <> 1 Then
            ' The same builder is reused, so it is cleared to keep the association HTML out of the
            ' device panel.
            stb.Clear()
            FilterDeviceTable(stb)
            divToUpdate.Add("DeviceAssocDiv", stb.ToString)
        End If
    End Sub

    Private Sub RebuildHistoryFilter()
        Dim stb As New StringBuilder()
        FilterHistoryTable(stb)
        divToUpdate.Add("FilterHistoryDiv", stb.ToString)
    End Sub

    ''' <summary>
    ''' Adds or removes the string flag in ChangeType and keeps the value and log flags. A state
    ''' that already has the requested flag, or already lacks it, is left unchanged. Nothing happens
    ''' when the reference has no publish record.
    ''' </summary>
    Private Sub UpdateDeviceStringChange(iRef As Integer, sValue As String)
        If MQTTSendDictionary.ContainsKey(iRef) Then
            Dim mySend As MqttReport = MQTTSendDictionary(iRef)
            If sValue = "checked" Then
                If mySend.ChangeType = EventChangeType.IgnoreChange Then 'none
                    mySend.ChangeType = EventChangeType.StringChange 'update
                ElseIf mySend.ChangeType = EventChangeType.ValueChange Then 'value
                    mySend.ChangeType = EventChangeType.ValueAndStringChange 'value+update
                ElseIf mySend.ChangeType = EventChangeType.LogChange Then 'log
                    mySend.ChangeType = EventChangeType.StringAndLogChange 'update+log
                ElseIf mySend.ChangeType = EventChangeType.ValueAndLogChange Then 'value+log
                    mySend.ChangeType = EventChangeType.AnyChange 'all
                End If
            Else
                If mySend.ChangeType = EventChangeType.AnyChange Then 'all
                    mySend.ChangeType = EventChangeType.ValueAndLogChange 'value+log
                ElseIf mySend.ChangeType = EventChangeType.StringChange Then 'update
                    mySend.ChangeType = EventChangeType.IgnoreChange 'none
                ElseIf mySend.ChangeType = EventChangeType.ValueAndStringChange Then 'value+update
                    mySend.ChangeType = EventChangeType.ValueChange 'value
                ElseIf mySend.ChangeType = EventChangeType.StringAndLogChange Then 'update+log
                    mySend.ChangeType = EventChangeType.LogChange 'log
                End If
            End If
            ' The string-change callback is registered once, the first time any record needs it.
            ' Unchecking never unregisters it.
            If Not gStringCallback Then
                If mySend.ChangeType = EventChangeType.StringChange OrElse mySend.ChangeType = EventChangeType.StringAndLogChange OrElse
                        mySend.ChangeType = EventChangeType.ValueAndStringChange OrElse mySend.ChangeType = EventChangeType.AnyChange Then
                    gStringCallback = True
                    RegisterEvents(2)
                End If
            End If
            SaveSend(mySend)
        End If
    End Sub

    ''' <summary>
    ''' Adds or removes the log flag in the same way. It also keeps LogDeviceDictionary keyed by the
    ''' device's display name.
    ''' </summary>
    Private Sub UpdateLogChange(iRef As Integer, sValue As String)
        If MQTTSendDictionary.ContainsKey(iRef) Then
            Dim mySend As MqttReport = MQTTSendDictionary(iRef)
            Dim hspiDevice As Scheduler.Classes.DeviceClass
            Dim sDisplayName As String = ""

            If hs.DeviceExistsRef(iRef) Then
                hspiDevice = hs.GetDeviceByRef(iRef)
                If hspiDevice IsNot Nothing Then
                    ' The display name joins Location2, Location and Name with no separator. For
                    ' example, "Up", "Bed" and "Lamp" give "UpBedLamp".
                    sDisplayName = hspiDevice.Location2(hs) & hspiDevice.Location(hs) & hspiDevice.Name(hs)
                End If
            End If

            ' When checking, a state that already includes log, such as LogChange or AnyChange,
            ' matches no branch and stays as it is.
            If sValue = "checked" Then
                If mySend.ChangeType = EventChangeType.IgnoreChange Then 'none
                    mySend.ChangeType = EventChangeType.LogChange 'log
                ElseIf mySend.ChangeType = EventChangeType.ValueChange Then 'value
                    mySend.ChangeType = EventChangeType.ValueAndLogChange 'value+log
                ElseIf mySend.ChangeType = EventChangeType.StringChange Then 'update
                    mySend.ChangeType = EventChangeType.StringAndLogChange 'update+log
                ElseIf mySend.ChangeType = EventChangeType.ValueAndStringChange Then 'value+update
                    mySend.ChangeType = EventChangeType.AnyChange 'all
                End If
                ' A device is listed only when it exists, so an empty display name never becomes a
                ' key.
                If sDisplayName <> "" AndAlso Not LogDeviceDictionary.ContainsKey(sDisplayName) Then
                    LogDeviceDictionary.Add(sDisplayName, iRef)
                End If
            Else
                If mySend.ChangeType = EventChangeType.AnyChange Then 'all
                    mySend.ChangeType = EventChangeType.ValueAndStringChange 'value+update
                ElseIf mySend.ChangeType = EventChangeType.StringAndLogChange Then 'update+log
                    mySend.ChangeType = EventChangeType.StringChange 'update
                ElseIf mySend.ChangeType = EventChangeType.ValueAndLogChange Then 'value+log
                    mySend.ChangeType = EventChangeType.ValueChange 'value
                Else
                    mySend.ChangeType = EventChangeType.IgnoreChange 'none
                End If
                If sDisplayName <> "" AndAlso LogDeviceDictionary.ContainsKey(sDisplayName) Then
                    LogDeviceDictionary.Remove(sDisplayName)
                End If
            End If
            ' The log callback is registered once, with event type 3.
            If Not gLogCallback Then
                If mySend.ChangeType = EventChangeType.LogChange OrElse mySend.ChangeType = EventChangeType.StringAndLogChange OrElse
                        mySend.ChangeType = EventChangeType.ValueAndLogChange OrElse mySend.ChangeType = EventChangeType.AnyChange Then
                    gLogCallback = True
                    RegisterEvents(3)
                End If
            End If
            SaveSend(mySend)
        End If
    End Sub

    ''' <summary>
    ''' Adds or removes the value flag in the same way and registers the value callback with event
    ''' type 1.
    ''' </summary>
    Private Sub UpdateDeviceValueChange(iRef As Integer, sValue As String)
        If MQTTSendDictionary.ContainsKey(iRef) Then
            Dim mySend As MqttReport = MQTTSendDictionary(iRef)
            If sValue = "checked" Then
                If mySend.ChangeType = EventChangeType.IgnoreChange Then 'none
                    mySend.ChangeType = EventChangeType.ValueChange 'value
                ElseIf mySend.ChangeType = EventChangeType.LogChange Then 'log
                    mySend.ChangeType = EventChangeType.ValueAndLogChange 'value+log
                ElseIf mySend.ChangeType = EventChangeType.StringChange Then 'update
                    mySend.ChangeType = EventChangeType.ValueAndStringChange 'value+update
                ElseIf mySend.ChangeType = EventChangeType.StringAndLogChange Then 'update+log
                    mySend.ChangeType = EventChangeType.AnyChange 'all
                End If
            Else
                If mySend.ChangeType = EventChangeType.AnyChange Then 'all
                    mySend.ChangeType = EventChangeType.StringAndLogChange 'update+log
                ElseIf mySend.ChangeType = EventChangeType.ValueChange Then 'value
                    mySend.ChangeType = EventChangeType.IgnoreChange 'none
                ElseIf mySend.ChangeType = EventChangeType.ValueAndStringChange Then 'value+update
                    mySend.ChangeType = EventChangeType.StringChange 'update
                ElseIf mySend.ChangeType = EventChangeType.ValueAndLogChange Then 'value+log
                    mySend.ChangeType = EventChangeType.LogChange 'log
                End If
            End If
            If Not gValueCallback Then
                If mySend.ChangeType = EventChangeType.ValueChange OrElse mySend.ChangeType = EventChangeType.ValueAndLogChange OrElse
                        mySend.ChangeType = EventChangeType.ValueAndStringChange OrElse mySend.ChangeType = EventChangeType.AnyChange Then
                    gValueCallback = True
                    RegisterEvents(1)
                End If
            End If
            SaveSend(mySend)
        End If
    End Sub

    ''' <summary>
    ''' Edits the value-to-name pairs of the subscribe record in sEditTopic. A comma list replaces
    ''' every pair, and a single entry adds, moves or removes one pair.
    ''' </summary>
    Private Sub UpdateVGP(sValue As String)
        If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
            Dim myReceive As MqttReport = MQTTReceiveDictionary(sEditTopic)
            Dim oVGPList As Dictionary(Of String, Integer) = Nothing
            Dim sKey As String = ""
            With myReceive
                Dim arrValues() As String = Split(sValue, ",")
                ' A list of at least two names replaces all pairs. Four or more names make a list
                ' control, and two or three make buttons. For example, "On,Off" gives Button and
                ' "A,B,C,D" gives List.
                If arrValues.Length > 1 Then
                    .ClearVGP()
                    For idx As Integer = 0 To arrValues.Length - 1
                        .AddVGPNew(arrValues(idx).Trim)
                    Next
                    If arrValues.Length > 3 Then
                        .StatusType = StatusTypes.List
                    Else
                        .StatusType = StatusTypes.Button
                    End If
                    divToUpdate.Add("SubTypeEntry", SubTypeEntry(.Ref, .Payload))
                Else

                    ' Single entries: "=x" removes the entry named by the whole string, "name=2"
                    ' or "2=name" assigns 2 to name, and "name=", "name=text" or text without "="
                    ' removes that name.
                    If InStr(sValue, "=") > 0 Then
                        ' A leading "=" means the whole string, "=" included, is passed as the
                        ' name to remove.
                        If sValue.Substring(0, 1) = "=" Then
                            .RemoveVGP(sValue)
                        Else
                            arrValues = Split(sValue, "=")
                            If Not IsNumeric(arrValues(1)) Then
                                ' A number on the left and text on the right are swapped, so
                                ' "2=Name" becomes the pair Name and 2 and is handled like
                                ' "Name=2".
                                If IsNumeric(arrValues(0)) Then '-V 2=MyValue
                                    Dim sTemp As String = arrValues(0)
                                    arrValues(0) = arrValues(1)
                                    arrValues(1) = sTemp
                                Else
                                    ReDim Preserve arrValues(0)
                                End If
                            End If

                            ' The name is removed first so that re-adding it cannot leave two
                            ' entries for the same name.
                            .RemoveVGP(arrValues(0))
                            ' With no number on either side only the name is left: the entry is
                            ' removed and nothing is assigned.
                            If arrValues.Length > 1 Then
                                Dim newValue As Integer = CInt(arrValues(1))
                                'does someother string have this value?
                                oVGPList = .GetVGP
                                ' Each value belongs to one name. The name that holds newValue is
                                ' removed here, and sKey keeps that name after Exit For because it
                                ' is declared outside the loop.
                                If oVGPList.ContainsValue(newValue) Then
                                    For Each sKey In oVGPList.Keys
                                        If oVGPList(sKey) = newValue Then
                                            .RemoveVGP(sKey)
                                            Exit For
                                        End If
                                    Next
                                End If
                                Dim nextSet As New VGPItem
                                nextSet.Topic = arrValues(0)
                                nextSet.Value = newValue
                                .AddVGP(nextSet)
                                ' The displaced name is added back through AddVGPNew instead of
                                ' being dropped. sKey stays "" when no other name held the value.
                                If sKey <> "" Then
                                    .AddVGPNew(sKey)
                                End If
                            End If
                        End If
                    Else
                        .RemoveVGP(sValue)
                    End If
                End If
                ' A record tied to a device is saved through the device property update. A record
                ' with no device is saved directly.
                If .Ref <> -1 Then
                    UpdateDeviceProperties(.Ref, False)
                Else
                    SaveReceive(myReceive)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Maps "1" to "6" onto the same status type number. Any other value sets status type 0 before
    ''' the record is saved and the device properties are refreshed.
    ''' </summary>
    Private Sub UpdateCommandType(sValue As String)
        If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
            Dim myReceive As MqttReport = MQTTReceiveDictionary(sEditTopic)
            Dim iRef As Integer = myReceive.Ref
            Dim iTypeIndex As Integer = 0
            Dim bRefresh As Boolean = True
            If sValue = "1" Then
                iTypeIndex = 1
            ElseIf sValue = "2" Then
                iTypeIndex = 2
            ElseIf sValue = "3" Then
                iTypeIndex = 3
            ElseIf sValue = "4" Then
                iTypeIndex = 4
            ElseIf sValue = "5" Then
                iTypeIndex = 5
            ElseIf sValue = "6" Then
                iTypeIndex = 6
            Else
                bRefresh = False
            End If
            ' This assignment also runs for input that matched no case above, and in that case it
            ' writes 0.
            myReceive.StatusType = iTypeIndex
            SaveReceive(myReceive)
            'change to device properties
            UpdateDeviceProperties(iRef, False)
        End If
    End Sub

End Class
