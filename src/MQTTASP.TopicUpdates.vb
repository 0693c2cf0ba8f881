' Handles edits made on the MQTT configuration web page. Each Update method takes a subscription
' source or a device Ref plus the entered value, changes the matching record in
' MQTTReceiveDictionary (keyed by source topic) or MQTTSendDictionary (keyed by device Ref), and
' saves it. It then queues HTML fragments in divToUpdate and pop-up text in pageCommands for the
' page to redraw. Linking a subscription to an existing device ties the receive record to a send
' record by copying the source into the send record and setting Accept. Changes that affect
' routing only set flags such as gSendRebuildNeeded, gSegmentRebuildNeeded and gValueCallback, and
' iEditRef and sEditTopic track which record the edit panels show.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Scheduler
Imports HomeSeerAPI
Imports System.Web
Imports System.Web.UI

Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' An empty sRef detaches the subscription from its device, and a numeric sRef attaches it to
    ''' an existing device whose Interface is not zalreVex. Any other input, or a failed check,
    ''' falls through to the pop-up at the end.
    ''' </summary>
    Private Sub UpdateSubRef(oMQTT As MqttReport, sRef As String)
        Dim sTopic As String = oMQTT.Source
        Dim bOK As Boolean = False

        ' The empty-ref branch always counts as success, even when the subscription had nothing to
        ' detach.
        If sRef = "" Then
            bOK = True
            Dim iRef As Integer = oMQTT.Ref
            ' The current Ref is found among the send records only when the subscription was tied
            ' to a non-plugin device. Only then is there a publish record to undo.
            If MQTTSendDictionary.ContainsKey(iRef) Then 'Unassociate regular device
                oMQTT.PluginDevice = RecordType.Child
                ' UpdateRefDictionary gets the old Ref before it is overwritten with -1, since
                ' afterwards the old value would be lost.
                UpdateRefDictionary(oMQTT.Ref) 'Remove old Ref reference
                oMQTT.Ref = -1
                oMQTT.Accept = False
                SaveReceive(oMQTT)
                Dim oPub As MqttReport = MQTTSendDictionary(iRef)
                With oPub
                    .Source = ""
                    .Topic = ""
                    .Accept = False
                    ' Accept was just set to False, so this call resets the publish edit panel and
                    ' sets iEditRef to -1 rather than showing the record.
                    UpdateEditPub(oPub)
                    .PluginDevice = RecordType.NonPlugin
                End With
                SaveSend(oPub)

                If SendRowDictionary.ContainsKey(iRef) Then
                    Dim sRow As String = SendRowDictionary(iRef)
                    ' The publish row is redrawn only if it is currently on the page.
                    divToUpdate.Add("K" & sRow, HSTopicEntry(oPub, sRow))
                End If
                UpdateEditPub(oPub)

                gSendRebuildNeeded = True
            End If

            ' The subscription row is redrawn in both branches so the accept box, expression,
            ' topic and Ref cells match the changed record.
            If ReceiveRowDictionary.ContainsKey(sTopic) Then
                Dim sRow As String = ReceiveRowDictionary(sTopic)
                divToUpdate.Add("B" & sRow, AcceptEntry(False, sRow, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."))
                divToUpdate.Add("J" & sRow, ExpressEntry(oMQTT.Express, sRow))
                divToUpdate.Add("K" & sRow, HSTopicEntry(oMQTT, sRow))
                divToUpdate.Add("I" & sRow, RefEntry(oMQTT, sRow))
            End If

        ElseIf (IsNumeric(sRef)) Then
            Dim iRef As Integer = CInt(sRef)

            If hs.DeviceExistsRef(iRef) Then
                Dim oSend As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)

                If Not oSend Is Nothing Then
                    ' Devices whose Interface is zalreVex are refused here and reach the pop-up
                    ' because bOK stays False.
                    If oSend.Interface(hs) <> "zalreVex" Then
                        bOK = True
                        Dim oldRef As Integer = oMQTT.Ref
                        ' The device and parent link of the old Ref are removed, and the old Ref
                        ' is dropped from the Ref lookup, before the new Ref is stored. This keeps
                        ' the old Ref from still pointing at this subscription.
                        DeleteDeviceAndParentLink(oldRef)
                        UpdateRefDictionary(oldRef) 'Remove old Ref reference
                        oMQTT.Ref = iRef
                        oMQTT.PluginDevice = RecordType.NonPlugin
                        ' Any stored Ref record for the new device is deleted before the
                        ' subscription is saved, so the device does not remain registered under
                        ' two records.
                        DeleteRefRecord(iRef)
                        SaveReceive(oMQTT)

                        If ReceiveRowDictionary.ContainsKey(sTopic) Then
                            Dim sRow As String = ReceiveRowDictionary(sTopic)
                            divToUpdate.Add("B" & sRow, AcceptEntry(False, sRow, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."))
                            divToUpdate.Add("J" & sRow, ExpressEntry(oMQTT.Express, sRow))
                            divToUpdate.Add("K" & sRow, HSTopicEntry(oMQTT, sRow))
                            divToUpdate.Add("I" & sRow, RefEntry(oMQTT, sRow))
                        End If

                        Dim oPub As MqttReport = Nothing
                        If MQTTSendDictionary.ContainsKey(iRef) Then
                            oPub = MQTTSendDictionary(iRef)
                        Else
                            ' AddToMQTTSend may still leave no entry for iRef, so the dictionary
                            ' is checked again and oPub can remain Nothing.
                            AddToMQTTSend(oSend)
                            If MQTTSendDictionary.ContainsKey(iRef) Then
                                oPub = MQTTSendDictionary(iRef)
                            End If
                        End If

                        If Not oPub Is Nothing Then
                            ' The send record takes the subscription's source and topic. When that
                            ' topic is empty, DefaultTopic(iRef) is used so the publish record
                            ' always gets a topic.
                            oPub.Source = oMQTT.Source
                            oPub.Topic = oMQTT.Topic
                            If oPub.Topic = "" Then
                                oPub.Topic = DefaultTopic(iRef)
                            End If
                            oPub.Accept = True
                            gValueCallback = True
                            gSendRebuildNeeded = True
                            If SendRowDictionary.ContainsKey(iRef) Then
                                Dim sRow As String = SendRowDictionary(iRef)
                                divToUpdate.Add("K" & sRow, HSTopicEntry(oPub, sRow))
                            End If
                            UpdateEditPub(oPub)
                        End If
                    End If
                End If
            End If
        End If

        If bOK = False Then
            pageCommands.Add("popmessage", "Entered Device Reference does not exist or is owned by zalreVex plugin")
        End If
    End Sub
    ''' <summary>
    ''' Links the subscription sSource to the device Ref typed in sValue, and returns False when the
    ''' Ref is rejected. The receive record is updated only if sSource is known, but the edit state
    ''' at the end is set on every accepted Ref.
    ''' </summary>
    Private Function UpdateRefNumber(sSource As String, sValue As String) As Boolean
        Dim iRef As Integer
        Dim bOK As Boolean = False
        If IsNumeric(sValue) Then
            iRef = CInt(sValue)
            ' Both a non-numeric value and an unknown Ref leave bOK False and end in the pop-up.
            If hs.DeviceExistsRef(iRef) Then bOK = True
        End If

        If bOK = False Then
            pageCommands.Add("popmessage", "Entered Device Reference does not exist")
            Return False
        Else
            Dim PDevice As Integer = RecordType.Child
            Dim sPubTopic As String = ""
            ' A Ref that already has a send record is a non-plugin device, so PDevice becomes
            ' NonPlugin. Its current publish topic is kept as the first candidate.
            If MQTTSendDictionary.ContainsKey(iRef) = True Then
                Dim oPub As MqttReport = MQTTSendDictionary(iRef)
                Dim sStoredSource As String = oPub.Source
                sPubTopic = oPub.Topic
                PDevice = RecordType.NonPlugin
                ' A send record already bound to a different subscription is not taken over. Its
                ' Ref box is redrawn from the stored record, so the rejected number disappears
                ' from the page.
                If sStoredSource <> "" AndAlso sStoredSource <> sSource Then
                    pageCommands.Add("popmessage", "Ref " & sValue & " has already been associated with subscription " & sStoredSource)
                    Dim iRow As Integer = CInt(ReceiveRowDictionary(sSource))
                    divToUpdate.Add("I" & iRow, RefEntry(MQTTReceiveDictionary(sSource), CStr(iRow)))
                    Return False
                End If
            End If
            Dim sOtherTopic As String = ""
            Dim oOtherSub As MqttReport = Nothing
            Dim sTemplate As String = gDefaultPayloadTemplate
            Dim iChange As Integer = EventChangeType.ValueChange
            If MQTTReceiveDictionary.ContainsKey(sSource) = True AndAlso hs.DeviceExistsRef(iRef) Then
                Dim ESub As MqttReport = MQTTReceiveDictionary(sSource)
                ESub.Ref = iRef
                ' MQTTReceiveRefDictionary keeps the first source seen for a Ref. A second
                ' subscription on the same Ref only fetches that other subscription, so its
                ' settings can be reused below.
                If MQTTReceiveRefDictionary.ContainsKey(iRef) = False Then
                    MQTTReceiveRefDictionary.Add(iRef, sSource)
                Else
                    sOtherTopic = MQTTReceiveRefDictionary(iRef)
                    oOtherSub = MQTTReceiveDictionary(sOtherTopic)
                End If
                ESub.Accept = True
                ESub.PluginDevice = PDevice
                ' For a non-plugin device the publish topic is picked in this order: the
                ' subscription's own topic, then the existing publish topic, then
                ' DefaultTopic(iRef). For example, an empty subscription topic and no send record
                ' give DefaultTopic(iRef).
                If PDevice = RecordType.NonPlugin Then
                    If oOtherSub Is Nothing Then
                        If ESub.Topic = "" Then
                            If sPubTopic = "" Then
                                sPubTopic = DefaultTopic(iRef)
                            End If
                        Else
                            sPubTopic = ESub.Topic
                        End If
                    Else
                        ' When another subscription already uses this Ref, its template, topic and
                        ' change type are copied into the publish record. This keeps both
                        ' subscriptions publishing the same way.
                        sTemplate = oOtherSub.Template
                        sPubTopic = oOtherSub.Topic
                        iChange = oOtherSub.ChangeType
                    End If
                    ' The Ref record is deleted before the send record is made or fetched. When no
                    ' send record exists yet, AddToMQTTSend is expected to create one from the
                    ' device.
                    DeleteRefRecord(iRef)
                    If MQTTSendDictionary.ContainsKey(iRef) = False Then
                        Dim oDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                        AddToMQTTSend(oDev)
                    End If
                    If MQTTSendDictionary.ContainsKey(iRef) = True Then
                        ' From here ESub refers to the send record, so the SaveReceive call after
                        ' this block is given the send record in this branch.
                        ESub = MQTTSendDictionary(iRef)
                        ESub.Source = sSource
                        ESub.Topic = sPubTopic
                        ESub.PluginDevice = RecordType.NonPlugin
                        ESub.Template = sTemplate
                        ESub.Accept = True
                        ESub.ChangeType = iChange
                        gValueCallback = True
                        gSendRebuildNeeded = True
                    End If
                ElseIf oOtherSub IsNot Nothing Then
                    ' The other subscription's settings are copied into a clone under this source,
                    ' and its transform and VGP are saved under the new source key. Without one,
                    ' the subscription itself keeps the Ref.
                    ESub = oOtherSub.Clone
                    ESub.Source = sSource
                    Dim tXForm As Transform = ESub.Transform
                    If tXForm.AccumDevice <> -1 OrElse tXForm.RateDevice <> -1 OrElse tXForm.Expression <> "" OrElse tXForm.FilterSensitivity <> 1 Then 'Save transform if there is an expression, Rate Conversion, Accumulator device or filter
                        SaveTransform(sSource, tXForm)
                    End If
                    ' The VGP is always saved under the new source, but the transform only when
                    ' one of its four settings differs from the no-device, empty-expression,
                    ' filter-of-1 state.
                    SaveVGP(sSource, ESub.GetVGP)
                End If
                SaveReceive(ESub)
            End If 'Source Does Not Exist, can't associate Ref with unknown Source

            ' These assignments run even when sSource was not found, so the edit panel targets
            ' this Ref and source either way.
            iEditRef = iRef
            sEditTopic = sSource
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a device label from Location2, Location and Name joined by "|" with spaces turned
    ''' into underscores. For example, "First Floor", "Kitchen" and "Ceiling Lamp" give
    ''' First_Floor|Kitchen|Ceiling_Lamp. An empty Location2 with Location "Kitchen" gives
    ''' |Kitchen|Ceiling_Lamp, because the "|" is added before Location regardless.
    ''' </summary>
    Private Function MQTTName(iRef As Integer) As String
        Dim sRet As String = ""
        ' Negative Refs and Refs with no device both give "Unknown".
        If iRef > -1 Then
            Dim dev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
            If Not dev Is Nothing Then
                With dev
                    If .Location2(hs) <> "" Then
                        sRet = .Location2(hs)
                    End If
                    If .Location(hs) <> "" Then
                        sRet = sRet & "|" & .Location(hs)
                    End If
                    If sRet <> "" Then
                        sRet = sRet & "|" & .Name(hs)
                    Else
                        sRet = .Name(hs)
                    End If
                End With
            Else
                sRet = "Unknown"
            End If
        Else
            sRet = "Unknown"
        End If
        Return Replace(sRet, " ", "_")
    End Function

    ''' <summary>
    ''' Stores the entered text as the subscription's payload template. An unknown source is
    ''' ignored, and errors are logged rather than raised.
    ''' </summary>
    Private Sub UpdateSubPayload(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) = True Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                oRec.Template = sValue
                SaveReceive(oRec)
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdateSubPayload " & sSource, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets or clears the parent of the subscription's device. A negative number asks for a new
    ''' parent, an existing root device links to it, and an empty value detaches the device. A
    ''' non-numeric, non-empty value changes nothing.
    ''' </summary>
    Private Sub UpdateSubParent(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) = True Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                Dim iChildRef As Integer = oRec.Ref
                Dim iParentRef As Integer
                If IsNumeric(sValue) Then
                    iParentRef = CInt(sValue)
                    ' A negative entry becomes 0, and 0 means a new parent device is created
                    ' further down.
                    If iParentRef < 0 Then
                        iParentRef = 0
                    Else
                        If hs.DeviceExistsRef(iParentRef) Then
                            Dim oPar As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iParentRef)
                            ' Only a device whose relationship is Parent_Root is accepted as a
                            ' parent. Anything else becomes -1, so no link is made and only the
                            ' pop-up appears.
                            If oPar.Relationship(hs) <> Enums.eRelationship.Parent_Root Then
                                iParentRef = -1
                                pageCommands.Add("popmessage", sValue & " is not a valid parent device reference")
                            End If
                            oPar = Nothing
                        Else
                            iParentRef = -1
                            pageCommands.Add("popmessage", sValue & " does not exist")
                        End If
                    End If
                    If iParentRef = 0 Then
                        ' InStr is 1-based, so the address is the text before the first colon.
                        ' "home/temp:state" gives an iColon of 10 and a substring of length 9,
                        ' "home/temp". With no colon, the whole source is used.
                        Dim iColon As Integer = InStr(sSource, ":")
                        Dim sAddress As String
                        If iColon > 0 Then
                            sAddress = sSource.Substring(0, iColon - 1)
                        Else
                            sAddress = sSource
                        End If
                        iParentRef = UseNextVirtualDevice(sSource, sAddress, "MQTT_Receive", iParentRef, True)
                    End If
                    If iParentRef > 0 Then
                        ' The link is written on both devices: the child gets the Child
                        ' relationship and the parent's Ref, and the parent gets the child's Ref.
                        With hs.GetDeviceByRef(iChildRef)
                            .Relationship(hs) = Enums.eRelationship.Child
                            .AssociatedDevice_Add(hs, iParentRef)
                        End With
                        With hs.GetDeviceByRef(iParentRef)
                            .AssociatedDevice_Add(hs, iChildRef)
                        End With

                        divToUpdate.Add("SubParentEntry", SubParentEntry(iParentRef.ToString))
                    End If
                Else
                    If sValue = "" Then
                        Dim iRef As Integer = oRec.Ref
                        If hs.DeviceExistsRef(iRef) Then
                            Dim devc As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                            If devc.Relationship(hs) = Enums.eRelationship.Child Then
                                ' The first associated device is taken as the parent. An empty or
                                ' missing list throws inside this Try and is swallowed, so the
                                ' child is still reset below.
                                Dim aAssoc() As Integer
                                Try
                                    aAssoc = devc.AssociatedDevices(hs)
                                    iParentRef = aAssoc(0)
                                    If hs.DeviceExistsRef(iParentRef) Then
                                        Dim devp As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iParentRef)
                                        devp.AssociatedDevice_Remove(hs, iRef)
                                        devp = Nothing
                                    End If
                                Catch ex As Exception

                                End Try
                                ' The child is reset to Not_Set with no associations, whether or
                                ' not the parent side could be updated.
                                devc.Relationship(hs) = Enums.eRelationship.Not_Set
                                devc.AssociatedDevice_ClearAll(hs)
                                devc = Nothing
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdateSubParent " & sSource, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes sValue the command topic of the send record for iRef. Any receive record already on
    ''' that topic is taken out of MQTTReceiveDictionary first, so only this send record answers to
    ''' it.
    ''' </summary>
    Private Sub UpdateCommandTopic(iRef As Integer, sValue As String)
        If MQTTSendDictionary.ContainsKey(iRef) = True Then
            Dim oSend As MqttReport = MQTTSendDictionary(iRef)
            If MQTTReceiveDictionary.ContainsKey(sValue) Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sValue)
                ' A plugin-owned record on that topic has its device and parent link and its
                ' source record deleted. A non-plugin record only loses its source and is saved
                ' again when it still has a Ref.
                If oRec.PluginDevice <> RecordType.NonPlugin Then
                    Dim iOtherRef As Integer = oRec.Ref
                    If iOtherRef <> -1 Then DeleteDeviceAndParentLink(iOtherRef)
                    DeleteSourceRecord(sValue)
                Else
                    oRec.Source = ""
                    If oRec.Ref <> -1 Then SaveSend(oRec)
                End If
                MQTTReceiveDictionary.Remove(sValue)
            End If
            ' UpdateExpress is called while oSend.Source still holds the old topic, so it receives
            ' both the old and the new value.
            UpdateExpress(oSend.Source, sValue, oSend)
            oSend.Source = sValue
            SaveSend(oSend)
            ' The send record itself is registered as the receive entry for the new topic, so
            ' messages on that topic reach this record.
            If MQTTReceiveDictionary.ContainsKey(sValue) = False Then MQTTReceiveDictionary.Add(sValue, oSend)
            gSendRebuildNeeded = True
        End If
    End Sub
    ''' <summary>
    ''' An empty entry resets the publish topic to DefaultTopic(iRef) instead of leaving it blank.
    ''' The send routes are then flagged for rebuild.
    ''' </summary>
    Private Sub UpdateStatusTopic(iRef As Integer, sValue As String)
        If MQTTSendDictionary.ContainsKey(iRef) = True Then
            Dim oPub As MqttReport = MQTTSendDictionary(iRef)
            If sValue = "" Then
                oPub.Topic = DefaultTopic(iRef)
            Else
                oPub.Topic = sValue
            End If
            SaveSend(oPub)
            gSendRebuildNeeded = True
        End If

    End Sub
    ''' <summary>
    ''' Only the template changes here. No rebuild flag is set, unlike a topic change.
    ''' </summary>
    Private Sub UpdatePayloadTopic(iRef As Integer, sValue As String)
        If MQTTSendDictionary.ContainsKey(iRef) = True Then
            Dim oPub As MqttReport = MQTTSendDictionary(iRef)
            oPub.Template = sValue
            SaveSend(oPub)
        End If

    End Sub
    ''' <summary>
    ''' After the topic is stored, the device properties for the record's Ref are refreshed and the
    ''' segment rebuild flag is raised.
    ''' </summary>
    Private Sub UpdatePluginTopic(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) = True Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                oRec.Topic = sValue
                SaveReceive(oRec)
                Dim iRef As Integer = oRec.Ref
                UpdateDeviceProperties(iRef, False)
                gSegmentRebuildNeeded = True
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdatePluginTopic " & sSource, ex.Message)
        End Try
    End Sub

    Private Sub UpdateCommandQOS(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) = True Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                ' CByte throws on non-numeric text or values outside 0 to 255. The exception is
                ' only logged, and the record keeps its old QOS.
                oRec.QOS = CByte(sValue)
                SaveReceive(oRec)
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdateCommandQOS " & sSource, ex.Message)
        End Try
    End Sub

    Private Sub UpdateCommandRetain(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) = True Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                ' Only the exact text "1" turns retain on, and any other value turns it off.
                oRec.Retain = (sValue = "1")
                SaveReceive(oRec)
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdateCommandRetain " & sSource, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Regex holds pattern at index 0, replace at 1 and match at 2. The array is written back so
    ''' the property setter runs, and an array shorter than three throws and is only logged.
    ''' </summary>
    Private Sub UpdateMatch(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) = True Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                Dim sArray() As String
                sArray = oRec.Regex
                sArray(2) = sValue
                oRec.Regex = sArray
                SaveReceive(oRec)
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdateMatch " & sSource, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Works like UpdateMatch, but for the replace text at index 1.
    ''' </summary>
    Private Sub UpdateReplace(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) = True Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                Dim sArray() As String
                sArray = oRec.Regex
                sArray(1) = sValue
                oRec.Regex = sArray
                SaveReceive(oRec)
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdateReplace " & sSource, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works like UpdateMatch, but for the pattern at index 0.
    ''' </summary>
    Private Sub UpdatePattern(sSource As String, sValue As String)
        Try
            If MQTTReceiveDictionary.ContainsKey(sSource) Then
                Dim oRec As MqttReport = MQTTReceiveDictionary(sSource)
                Dim sArray() As String
                sArray = oRec.Regex
                sArray(0) = sValue
                oRec.Regex = sArray
                SaveReceive(oRec)
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "UpdatePattern " & sSource, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML status line for the broker connection and updates the shared online and
    ''' offline flags from the client's state. On an error, the exception message is returned as the
    ''' status text.
    ''' </summary>
    Private Function ConnectTime() As String
        Dim sRet As String
        Try
            Dim sStatus As String = ""
            If oMQTTClient Is Nothing Then
                sStatus = "Client Null"
                gOnline = False
                ' gOfflineTime is set only when the state first turns offline. Repeated calls
                ' while disconnected keep the start time of the outage.
                If Not gOffline Then
                    gOfflineTime = Now
                    gOffline = True
                End If
            Else
                If oMQTTClient.IsConnected = False Then
                    sStatus = "Client Disconnected"
                    gOnline = False
                    If Not gOffline Then
                        gOfflineTime = Now
                        gOffline = True
                    End If
                Else
                    gOffline = False
                    gOnline = True
                End If
            End If
            Dim sbStat As New StringBuilder
            With sbStat
                If Not gOnline Then
                    .Append("<img src='/images/disabled.gif'>&nbsp;&nbsp;")
                    .Append("Last Online @ ")
                    ' The 1/1/1900 value of gOnlineTime is read as never having connected.
                    ' gOnlineTime is not set here.
                    If gOnlineTime = #1/1/1900# Then
                        .Append("Never")
                    Else
                        .Append(gOnlineTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    End If
                Else
                    .Append("Online @ " & gOnlineTime.ToString("yyyy-MM-dd HH:mm:ss"))
                End If
                ' An offline state adds a second line with the offline time. Otherwise the minutes
                ' since gOnlineTime are appended.
                If gOffline Then
                    .Append("<br>")
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Offline&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;@ " & gOfflineTime.ToString("yyyy-MM-dd HH:mm:ss"))
                Else
                    .Append(" for ")
                    .Append(DateDiff(DateInterval.Minute, gOnlineTime, Now).ToString)
                    .Append(" minutes")
                End If
            End With
            sRet = sbStat.ToString
            sbStat = Nothing
        Catch ex As Exception
            hsWritelogEx("zalreVex", "ConnectTime " & (Not oMQTTClient Is Nothing).ToString, ex.Message)
            sRet = ex.Message
        End Try

        Return sRet
    End Function


    ''' <summary>
    ''' Empties the manual entry boxes for source and Ref.
    ''' </summary>
    Private Sub ClearManTable()
        divToUpdate.Add("ManSourceEntry", ManSourceEntry(""))
        divToUpdate.Add("ManRefEntry", ManRefEntry(""))
    End Sub
    ''' <summary>
    ''' Resets the publish panel to blanks and the global default template, QOS and retain.
    ''' </summary>
    Private Sub ClearPubTable()
        divToUpdate.Add("PubRefEntry", PubRefEntry(""))
        divToUpdate.Add("PubTopicEntry", PubTopicEntry(""))
        divToUpdate.Add("PubChangeEntry", PubChangeEntry(Nothing))
        divToUpdate.Add("PubTemplateEntry", PubTemplateEntry(gDefaultPayloadTemplate))
        divToUpdate.Add("PubQOSEntry", PubQOSEntry(gDefaultQOS))
        divToUpdate.Add("PubRetainEntry", PubRetainEntry(gDefaultRetain))
        divToUpdate.Add("PubSubEntry", PubSubEntry(""))
    End Sub
    ''' <summary>
    ''' Resets every subscription panel field. Misc, QOS and retain fall back to their defaults, and
    ''' the rate and accumulator boxes get "-1", the same value the transform test treats as no
    ''' device.
    ''' </summary>
    Private Sub ClearSubTable()
        divToUpdate.Add("SubSourceEntry", SubSourceEntry(""))
        divToUpdate.Add("SubPatternEntry", SubPatternEntry(""))
        divToUpdate.Add("SubReplaceEntry", SubReplaceEntry(""))
        divToUpdate.Add("SubExtractEntry", SubExtractEntry(""))
        divToUpdate.Add("SubTopicEntry", SubTopicEntry(""))
        divToUpdate.Add("SubMiscEntry", SubMiscEntry(DEFAULTMISC))
        divToUpdate.Add("SubParentEntry", SubParentEntry(""))
        divToUpdate.Add("SubTypeEntry", SubTypeEntry(-1, ""))
        divToUpdate.Add("SubVGPEntry", SubVGPEntry())
        divToUpdate.Add("SubPayloadEntry", SubPayloadEntry(""))
        divToUpdate.Add("SubQOSEntry", SubQOSEntry(gDefaultQOS))
        divToUpdate.Add("SubRetainEntry", SubRetainEntry(gDefaultRetain))
        divToUpdate.Add("SubLowPassEntry", SubLowPassEntry(""))
        divToUpdate.Add("SubRateEntry", SubRateEntry("-1", "", "2"))
        divToUpdate.Add("SubExpressionEntry", SubExpressionEntry(""))
        divToUpdate.Add("SubAccumEntry", SubAccumEntry("-1", "2"))
    End Sub

    ''' <summary>
    ''' An accepted record fills the publish and manual panels and becomes the edited Ref. Otherwise
    ''' iEditRef is -1 and the publish panel is cleared.
    ''' </summary>
    Private Sub UpdateEditPub(oMQTT As MqttReport)
        If oMQTT.Accept Then
            iEditRef = oMQTT.Ref
            divToUpdate.Add("PubRefEntry", PubRefEntry(CStr(oMQTT.Ref)))
            divToUpdate.Add("PubTopicEntry", PubTopicEntry(oMQTT.Topic))
            divToUpdate.Add("PubChangeEntry", PubChangeEntry(oMQTT))
            divToUpdate.Add("PubTemplateEntry", PubTemplateEntry(oMQTT.Template))
            divToUpdate.Add("PubQOSEntry", PubQOSEntry(oMQTT.QOS))
            divToUpdate.Add("PubRetainEntry", PubRetainEntry(oMQTT.Retain))
            divToUpdate.Add("PubSubEntry", PubSubEntry(oMQTT.Source))
            divToUpdate.Add("ManSourceEntry", ManSourceEntry(oMQTT.Source))
            divToUpdate.Add("ManRefEntry", ManRefEntry(iEditRef.ToString))

        Else
            iEditRef = -1
            ClearPubTable()
        End If
    End Sub
End Class
