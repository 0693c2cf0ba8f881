' Manages the plugin's HomeSeer devices and the lookup tables built from them. It registers event
' callbacks, creates or deletes a parent device with its statistics children, and builds the send
' dictionary, parent links and device filter lists from a full device walk. It also builds
' wildcard topics from a template and transforms incoming values with regular expressions or Eval3
' expressions. SetTopicWildcards must run after the template changes and before GetWildcardTopic,
' because the latter only substitutes tokens whose flags are set. The statistics parent and its
' children are tied together through the REFLIST and StatisticsParentRef INI entries as well as
' the associated-device links.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports Microsoft.Win32
Imports Scheduler
Imports System.Text.RegularExpressions
Imports Eval3
Imports HomeSeerAPI
Imports System.Diagnostics
Imports System.Windows.Forms
Partial Module MqttAppModule

#Region "Events"
    '******************************************************************************
    ' RegisterEvents()
    '
    ' Purpose      :    Register for events from HS
    '
    ' Called by    :    HS not sure when
    '******************************************************************************
    ' register  for events with the HS event manager
    '
    Sub RegisterEvents(ByVal iEventType As Integer)
        ' Type 1 is value change, 2 is string change and 3 is log entry; any other number does
        ' nothing. Each flag is set before the callback is registered, so a repeated call with the
        ' same type never registers twice.
        If (iEventType = 1) AndAlso (Not bValueCallbackRegistered) Then
            bValueCallbackRegistered = True
            ' register that we want this event (value change)
            callback.RegisterEventCB(Enums.HSEvent.VALUE_CHANGE, PLUGIN_NAME, "")
        ElseIf (iEventType = 2) AndAlso (Not bStringCallbackRegistered) Then
            bStringCallbackRegistered = True
            ' register that we want this event (speak status string)
            callback.RegisterEventCB(Enums.HSEvent.STRING_CHANGE, PLUGIN_NAME, "")
        ElseIf (iEventType = 3) AndAlso (Not bLogCallbackRegistered) Then
            bLogCallbackRegistered = True
            ' register that we want this event (log entry)
            callback.RegisterEventCB(Enums.HSEvent.Log, PLUGIN_NAME, "")
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Creates a root device whose value 1 means statistics are updating and 0 means suspended,
    ''' with Suspend and Resume buttons to switch between them. It then adopts every ref listed in
    ''' the REFLIST INI entry as a child and stores its own ref in gStatisticsParentRef and the INI
    ''' file.
    ''' </summary>
    Sub AddParentToStatistics()
        Dim oDevice As Scheduler.Classes.DeviceClass

        Dim s As String = "MQTT Statistics"
        ' A new device is created on every call; nothing here looks up or reuses an earlier
        ' parent.
        Dim iRef As Integer = hsCommon.hsNewDevice(s)

        oDevice = hs.GetDeviceByRef(iRef)
        Dim oControlUnpaired As Enums.CAPIControlType = Enums.CAPIControlType.Button
        With oDevice
            .Device_Type_String(hs) = MQTT_STATUS
            .Interface(hs) = PLUGIN_NAME
            .Location(hs) = MQTT_LOCATION
            .Location2(hs) = MQTT_LOCATION2
            ' Clearing flags this device should not have.
            .MISC_Clear(hs, Enums.dvMISC.IS_SECURITY)
            ' Unlike the statistics children, which get NO_LOG set, the parent keeps logging.
            .MISC_Clear(hs, Enums.dvMISC.NO_LOG)
            .MISC_Clear(hs, Enums.dvMISC.USES_CONTROL)
            .MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
            ' Setting flags this device should have.
            .MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            .MISC_Set(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)

            Dim oStatusGraphicPair As HomeSeerAPI.VSVGPairs.VSPair
            ' Status pair for value 0; together with the pair for value 1 it gives the text shown
            ' for each state.
            oStatusGraphicPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

            oStatusGraphicPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            oStatusGraphicPair.Value = 0
            oStatusGraphicPair.Status = "Updating Suspended"
            oStatusGraphicPair.ControlUse = ePairControlUse._Off
            oStatusGraphicPair.Render = oControlUnpaired
            oStatusGraphicPair.Render_Location.Row = 1
            oStatusGraphicPair.Render_Location.Column = 0
            hs.DeviceVSP_AddPair(iRef, oStatusGraphicPair)

            oStatusGraphicPair = New VSVGPairs.VSPair(ePairStatusControl.Status)

            oStatusGraphicPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            oStatusGraphicPair.Value = 1
            oStatusGraphicPair.Status = "Updating Statistics"
            oStatusGraphicPair.ControlUse = ePairControlUse._On
            oStatusGraphicPair.Render = oControlUnpaired
            oStatusGraphicPair.Render_Location.Row = 1
            oStatusGraphicPair.Render_Location.Column = 1
            hs.DeviceVSP_AddPair(iRef, oStatusGraphicPair)

            ' Control pairs turn the values into buttons: Suspend sends 0 and Resume sends 1, laid
            ' out on row 1 in columns 1 and 2.
            oStatusGraphicPair = New VSVGPairs.VSPair(ePairStatusControl.Control)

            oStatusGraphicPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            oStatusGraphicPair.Value = 0
            oStatusGraphicPair.Status = "Suspend"
            oStatusGraphicPair.ControlUse = ePairControlUse._Off
            oStatusGraphicPair.Render = oControlUnpaired
            oStatusGraphicPair.Render_Location.Row = 1
            oStatusGraphicPair.Render_Location.Column = 1

            hs.DeviceVSP_AddPair(iRef, oStatusGraphicPair)

            oStatusGraphicPair = New VSVGPairs.VSPair(ePairStatusControl.Control)

            oStatusGraphicPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            oStatusGraphicPair.Value = 1
            oStatusGraphicPair.Status = "Resume"
            oStatusGraphicPair.ControlUse = ePairControlUse._On
            oStatusGraphicPair.Render = oControlUnpaired
            oStatusGraphicPair.Render_Location.Row = 1
            oStatusGraphicPair.Render_Location.Column = 2

            hs.DeviceVSP_AddPair(iRef, oStatusGraphicPair)

            ' Starting at 1 matches gUpdateStatistics being set to True further down, so the
            ' device state and the flag agree.
            hs.SetDeviceValueByRef(iRef, 1, True)
            .Relationship(hs) = Enums.eRelationship.Parent_Root
        End With
        ' The saved list is wrapped in double quotes, which are stripped before splitting. When
        ' called from CreateStatisticDevices, REFLIST is only written after its loop ends, so at
        ' this point it holds the refs saved by the previous run, or nothing.
        Dim sReflist As String = Replace(hs.GetINISetting("General", REFLIST, "", MQTT_INI_FILE), """", "")
        If sReflist <> "" Then
            ' For example "101,102" becomes refs 101 and 102; CInt converts each piece, so the
            ' list must hold only integers.
            Dim arrDevices() As String = Split(sReflist, ",")
            For iCount As Integer = 0 To arrDevices.Length - 1
                Dim iDevice As Integer = CInt(arrDevices(iCount))
                Dim oAssociatedDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iDevice)
                With oAssociatedDevice
                    ' Any existing associations are removed first, so each listed device ends up
                    ' linked to this parent alone.
                    For Each iItem As Integer In oAssociatedDevice.AssociatedDevices(hs)
                        oAssociatedDevice.AssociatedDevice_Remove(hs, iItem)
                    Next
                    .Relationship(hs) = Enums.eRelationship.Child
                    ' The link is made in both directions: child to parent here, parent to child
                    ' on the next line.
                    .AssociatedDevice_Add(hs, iRef)
                    oDevice.AssociatedDevice_Add(hs, iDevice)
                End With
            Next
        End If
        gStatisticsParentRef = iRef
        ' The parent starts at 1, so updates start with it.
        gUpdateStatistics = True
        ' Saved with surrounding quotes, the same form that REFLIST uses and that is stripped when
        ' read back.
        hs.SaveINISetting("General", "StatisticsParentRef", """" & iRef.ToString & """", MQTT_INI_FILE)
    End Sub
    ''' <summary>
    ''' When gCreateStatusDevices is set, creates one device per name in arrStatisticsDeviceName and
    ''' hangs them all under a single parent. When it is cleared, deletes every device of this
    ''' plugin with the MQTT_STATUS type, and because the parent carries that type too, it is
    ''' deleted as well.
    ''' </summary>
    Sub CreateStatisticDevices()
        Dim i As Integer
        ' arrRefs holds one ref string per statistics name and is joined into REFLIST after the
        ' loop; gStatusRef receives the same refs as integers at the same index.
        Dim arrRefs(arrStatisticsDeviceName.Length - 1) As String
        If gCreateStatusDevices Then
            ' In Build 84 and later, a single ParentDevice will hold all the statistics fields.
            Dim iParentRef As Integer
            Dim oParentDevice As Scheduler.Classes.DeviceClass = Nothing
            ' Starts True, so the first device takes the Else branch below, which clears it; every
            ' later device takes the If branch.
            Dim bMultipleParents As Boolean = True
            Try
                For i = 0 To arrStatisticsDeviceName.Length - 1
                    Dim s As String = arrStatisticsDeviceName(i)
                    Dim iRef As Integer = hsCommon.hsNewDevice(s)
                    arrRefs(i) = iRef.ToString
                    gStatusRef(i) = iRef
                    Dim oDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRef)
                    With oDevice
                        .Device_Type_String(hs) = MQTT_STATUS
                        .Interface(hs) = PLUGIN_NAME
                        .Location(hs) = MQTT_LOCATION
                        .Location2(hs) = MQTT_LOCATION2
                        ' Clearing flags this device should not have.
                        .MISC_Clear(hs, Enums.dvMISC.IS_SECURITY)
                        ' NO_LOG is set on every statistics device, even though it sits among the
                        ' flags being cleared.
                        .MISC_Set(hs, Enums.dvMISC.NO_LOG)
                        .MISC_Clear(hs, Enums.dvMISC.USES_CONTROL)
                        .MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
                        ' Setting flags this device should have.
                        .MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
                        If Not bMultipleParents Then
                            ' Only needed if multipler parents.
                            .MISC_Set(hs, Enums.dvMISC.INCLUDE_POWERFAIL)
                            .MISC_Set(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                            Dim oStatusGraphicPair As HomeSeerAPI.VSVGPairs.VSPair
                            oStatusGraphicPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            ' Later devices get one Range pair covering the full Integer span with
                            ' IncludeValues, so any numeric value is shown as the number itself
                            ' with no prefix or suffix.
                            oStatusGraphicPair.PairType = VSVGPairs.VSVGPairType.Range
                            oStatusGraphicPair.RangeStart = Integer.MinValue
                            oStatusGraphicPair.RangeEnd = Integer.MaxValue
                            oStatusGraphicPair.IncludeValues = True
                            oStatusGraphicPair.ValueOffset = 0
                            oStatusGraphicPair.RangeStatusPrefix = ""
                            oStatusGraphicPair.RangeStatusSuffix = ""
                            oStatusGraphicPair.ControlUse = ePairControlUse.Not_Specified
                            hs.DeviceVSP_AddPair(iRef, oStatusGraphicPair)
                        Else
                            ' If only one Parent - not needed. 
                            bMultipleParents = False
                            .MISC_Clear(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                            Dim oStatusGraphicPair As HomeSeerAPI.VSVGPairs.VSPair
                            oStatusGraphicPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            oStatusGraphicPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            oStatusGraphicPair.Value = 0
                            oStatusGraphicPair.Status = "Offline"
                            oStatusGraphicPair.ControlUse = ePairControlUse.Not_Specified
                            hs.DeviceVSP_AddPair(iRef, oStatusGraphicPair)
                            oStatusGraphicPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            oStatusGraphicPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            oStatusGraphicPair.Value = 1
                            oStatusGraphicPair.Status = ONLINE
                            oStatusGraphicPair.ControlUse = ePairControlUse.Not_Specified
                            hs.DeviceVSP_AddPair(iRef, oStatusGraphicPair)
                            Dim sImagePath As String = "images/HomeSeer/status/"
                            ' Values have to be added in ascending order.
                            Dim oVGPair As VSVGPairs.VGPair
                            oVGPair = New VSVGPairs.VGPair
                            oVGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            oVGPair.Set_Value = 0
                            oVGPair.Graphic = sImagePath & "red.png"
                            hs.DeviceVGP_AddPair(iRef, oVGPair)
                            oVGPair = New VSVGPairs.VGPair
                            oVGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            oVGPair.Set_Value = 1
                            oVGPair.Graphic = sImagePath & "green.png"
                            hs.DeviceVGP_AddPair(iRef, oVGPair)
                            AddParentToStatistics()
                            iParentRef = gStatisticsParentRef

                            oParentDevice = hs.GetDeviceByRef(iParentRef)
                        End If
                        .Relationship(hs) = Enums.eRelationship.Child
                        .AssociatedDevice_Add(hs, iParentRef)
                        oParentDevice.AssociatedDevice_Add(hs, iRef)
                    End With
                    ' Stamps each device with the current time as its last change.
                    hs.SetDeviceLastChange(iRef, Now)

                Next
                ' Written only when every device was created without an exception; for refs 101,
                ' 102 and 103 the stored value is "101,102,103" including the quotes.
                hs.SaveINISetting("General", REFLIST, """" & Join(arrRefs, ",") & """", MQTT_INI_FILE)

            Catch ex As Exception
                ' Any failure ends the loop at that device, so later names get no device and
                ' REFLIST keeps its old value.
                hsCommon.hsWritelogEx(PLUGIN_NAME, "CreateStatusDevice", ex.Message)
            End Try
        Else
            ' Delete the Statistics devices
            Dim arrDevicesToRemove As New List(Of Integer)
            ' Remove all devices that have this Device_Type_String
            Try
                ' Refs are gathered during the walk and deleted only after it finishes, keeping
                ' deletions out of the enumeration.
                Dim oEnum As Scheduler.Classes.clsDeviceEnumeration = hs.GetDeviceEnumerator
                If IsReference(oEnum) Then
                    Dim bEnumerate As Boolean = True
                    Do While bEnumerate
                        bEnumerate = False

                        Dim dv As Scheduler.Classes.DeviceClass
                        Do While Not oEnum.Finished
                            If oEnum.CountChanged Then
                            End If
                            dv = oEnum.GetNext
                            If Not dv Is Nothing Then
                                ' Matching needs both the plugin's interface name and the
                                ' MQTT_STATUS type, so user devices of other types are left alone.
                                If (dv.Interface(hs) = PLUGIN_NAME) AndAlso dv.Device_Type_String(hs) = MQTT_STATUS Then
                                    arrDevicesToRemove.Add(dv.Ref(hs))
                                End If
                            End If
                        Loop
                    Loop
                End If
                For Each iDeviceToRemove As Integer In arrDevicesToRemove
                    hs.DeleteDevice(iDeviceToRemove)
                Next
                oEnum = Nothing
                ' REFLIST is reset to an empty quoted value, so a later AddParentToStatistics
                ' adopts no old refs.
                hs.SaveINISetting("General", REFLIST, """""", MQTT_INI_FILE)
            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_NAME, "CreateStatisticsDevices", ex.Message)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds the four DeviceFilterDictionary lists from every device that has a receive or send
    ''' report passing the current show filters. Each candidate is turned into a
    ''' Location/Location2/Device_Type_String/Interface path and handed to BuildSegmentDictionary
    ''' along with the lists.
    ''' </summary>
    Sub BuildDeviceDictionary(oHSObject As IHSApplication)
        ' Build a dictionary containing all devices that have an entry in the MQTTReceiveDictionary which have at least 2 characters in the scope once
        Dim iLoopCount As Integer = 0
        ' A counter, not a flag, so nested or overlapping builds each add and remove one; it is
        ' clamped at zero on the way out.
        DeviceFilterDictionary_Busy = DeviceFilterDictionary_Busy + 1
        ' On an exception the whole build is retried: iLoopCount goes 0 to 11, giving at most 11
        ' attempts before giving up with whatever the lists hold.
        Do
            Dim bRedo = False
            Try
                For iCount As Integer = 0 To 3
                    ' Lists 0 to 3 are replaced at the start of each attempt, so a failed attempt
                    ' leaves no partial entries behind.
                    DeviceFilterDictionary(iCount) = New List(Of String)
                Next
                Dim oEnum As Scheduler.Classes.clsDeviceEnumeration = hs.GetDeviceEnumerator
                If IsReference(oEnum) Then
                    Dim bEnumerate As Boolean = True
                    Do While bEnumerate
                        bEnumerate = False

                        Dim dv As Scheduler.Classes.DeviceClass
                        Do While Not oEnum.Finished
                            If oEnum.CountChanged Then
                            End If
                            dv = oEnum.GetNext
                            If Not dv Is Nothing Then
                                Dim iRef = dv.Ref(oHSObject)
                                ' A receive device is found in two steps, ref to source name and
                                ' then source name to report; send reports are keyed directly by
                                ' ref below.
                                If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                                    Dim oMQTTReport = MQTTReceiveDictionary(MQTTReceiveRefDictionary(iRef))
                                    ' A device passes if rejected items are shown or it is not
                                    ' rejected, and if MQTT-sourced items are shown or it is
                                    ' accepted while gShowOnlyAccepted is set.
                                    If (gShowRejected OrElse Not oMQTTReport.Reject) AndAlso (gShowMQTTSourced OrElse (oMQTTReport.Accept AndAlso gShowOnlyAccepted)) Then
                                        ' Ok this is a candidate.
                                        Dim sLevel0 As StringBuilder = New StringBuilder
                                        ' For a device in room Kitchen, floor Ground, type Lamp
                                        ' and interface X, the string passed on is
                                        ' Kitchen/Ground/Lamp/X.
                                        sLevel0.Append(dv.Location(oHSObject))
                                        sLevel0.Append("/")
                                        sLevel0.Append(dv.Location2(oHSObject))
                                        sLevel0.Append("/")
                                        sLevel0.Append(dv.Device_Type_String(oHSObject))
                                        sLevel0.Append("/")
                                        sLevel0.Append(dv.Interface(oHSObject))
                                        BuildSegmentDictionary(sLevel0.ToString, DeviceFilterDictionary)
                                        sLevel0 = Nothing
                                    End If
                                ElseIf MQTTSendDictionary.ContainsKey(iRef) Then
                                    Dim oMQTTReport = MQTTSendDictionary(iRef)
                                    ' Same test as the receive branch, except gShowHomeseerSourced
                                    ' takes the place of gShowMQTTSourced.
                                    If (gShowRejected OrElse Not oMQTTReport.Reject) AndAlso (gShowHomeseerSourced OrElse (oMQTTReport.Accept AndAlso gShowOnlyAccepted)) Then
                                        ' Ok this is a candidate.
                                        Dim sLevel0 As StringBuilder = New StringBuilder
                                        sLevel0.Append(dv.Location(oHSObject))
                                        sLevel0.Append("/")
                                        sLevel0.Append(dv.Location2(oHSObject))
                                        sLevel0.Append("/")
                                        sLevel0.Append(dv.Device_Type_String(oHSObject))
                                        sLevel0.Append("/")
                                        sLevel0.Append(dv.Interface(oHSObject))
                                        BuildSegmentDictionary(sLevel0.ToString, DeviceFilterDictionary)
                                        sLevel0 = Nothing
                                    End If
                                End If
                            End If
                        Loop
                    Loop
                End If
                oEnum = Nothing
            Catch ex As Exception
                bRedo = True
                hsCommon.hsWritelogEx(PLUGIN_NAME, "BuildDeviceDictionary", ex.Message)
            End Try
            If Not bRedo Then Exit Do
            iLoopCount = iLoopCount + 1
        Loop Until iLoopCount > 10
        DeviceFilterDictionary_Busy = DeviceFilterDictionary_Busy - 1
        If DeviceFilterDictionary_Busy < 0 Then DeviceFilterDictionary_Busy = 0
    End Sub
    ''' <summary>
    ''' Populate the MQTTSEndDictionary. All MQTT 'send' devices will be here
    ''' </summary>
    ''' <param name="bFromDatabase">
    ''' If false - Devices will be scanned for MQTT control devices and the
    ''' MQTTSendTopic and other attributes will be set
    ''' </param>
    ''' <remarks></remarks>
    Sub PopulateMqttSendDictionary(bFromDatabase As Boolean)
        ' All three collections are cleared before either branch runs, so they are rebuilt from
        ' scratch each time.
        Try
            ' Flush out the dictionary in case called again.
            LogDeviceDictionary.Clear()
            MQTTSendDictionary.Clear()     'Trap for any 'disappearing' devices so they can be deleted. Also, in case called again.
            gWildcardTopicList.Clear()
            If Not bFromDatabase Then
                Dim oEnum As Scheduler.Classes.clsDeviceEnumeration = hs.GetDeviceEnumerator
                If IsReference(oEnum) Then
                    Dim bEnumerate As Boolean = True
                    Do While bEnumerate
                        bEnumerate = False
                        Dim dv As Scheduler.Classes.DeviceClass
                        Do While Not oEnum.Finished
                            If oEnum.CountChanged Then
                            End If
                            dv = oEnum.GetNext
                            If Not dv Is Nothing Then
                                ' Every device owned by another interface goes to AddToMQTTSend;
                                ' the plugin's own devices are only repaired and linked here,
                                ' never added as send devices.
                                If dv.Interface(Nothing) <> PLUGIN_NAME Then
                                    AddToMQTTSend(dv)
                                Else
                                    If dv.Device_Type_String(Nothing) = MQTT_RECEIVE_TYPE Then
                                        ' Receive devices with no address get the root of their
                                        ' source, the text before the first colon:
                                        ' "home/sensor:temp" gives "home/sensor", and a source
                                        ' with no colon is used whole.
                                        If dv.Address(Nothing) = "" Then
                                            Dim iRef As Integer = dv.Ref(Nothing)
                                            If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                                                Dim sSource As String = MQTTReceiveRefDictionary(iRef)
                                                Dim iPos As Integer = InStr(sSource, ":")
                                                Dim sNewSource As String
                                                If iPos > 0 Then
                                                    ' InStr is 1-based, so iPos - 1 is the length of the
                                                    ' text before the colon.
                                                    sNewSource = sSource.Substring(0, iPos - 1)
                                                Else
                                                    sNewSource = sSource
                                                End If
                                                dv.Address(hs) = sNewSource
                                            End If
                                        End If
                                    End If
                                    ' For a root parent, the root name comes from the source of
                                    ' its first associated child; a child source without a colon
                                    ' does not register the parent.
                                    If dv.Relationship(Nothing) = Enums.eRelationship.Parent_Root Then
                                        ' get the first associated device
                                        Dim iDevArray() As Integer = dv.AssociatedDevices(Nothing)
                                        If iDevArray.Length > 0 Then
                                            ' we found that the first associated device
                                            ' set the child value to this ParentRef.
                                            Dim iMQTTReceiveChildRef As Integer = iDevArray(0)
                                            If MQTTReceiveRefDictionary.ContainsKey(iMQTTReceiveChildRef) Then
                                                Dim sSource As String = MQTTReceiveRefDictionary(iMQTTReceiveChildRef)
                                                Dim iPos As Integer = InStr(sSource, ":")
                                                Dim sNewSource As String
                                                If iPos > 0 Then
                                                    ' Always obtain the root name.
                                                    sNewSource = sSource.Substring(0, iPos - 1)
                                                    ' Only the first parent seen for a root name is
                                                    ' recorded; later parents with the same root are
                                                    ' ignored.
                                                    If Not ParentDictionary.ContainsKey(sNewSource) Then
                                                        Dim iRef As Integer = dv.Ref(Nothing)
                                                        ParentDictionary.Add(sNewSource, iRef)
                                                        Dim oMqttReport As MqttReport
                                                        ' An existing receive report for the root name is
                                                        ' reused and overwritten as an accepted parent
                                                        ' record rather than replaced.
                                                        If Not MQTTReceiveDictionary.ContainsKey(sNewSource) Then
                                                            oMqttReport = New MqttReport
                                                            MQTTReceiveDictionary.Add(sNewSource, oMqttReport)
                                                        Else
                                                            oMqttReport = MQTTReceiveDictionary(sNewSource)
                                                        End If
                                                        With oMqttReport
                                                            .PluginDevice = RecordType.Parent
                                                            .Ref = iRef
                                                            .Source = sNewSource
                                                            .Accept = True
                                                        End With
                                                        ' The report is stored through SaveReceive, and the
                                                        ' reverse ref-to-source entry is added only if it is
                                                        ' missing, avoiding a duplicate-key exception.
                                                        SaveReceive(oMqttReport)
                                                        If Not MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                                                            MQTTReceiveRefDictionary.Add(iRef, sNewSource)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Loop
                    Loop
                End If
                oEnum = Nothing
            Else
                ' With bFromDatabase set, no devices are scanned and GetMQTTSend fills the
                ' dictionary instead.
                GetMQTTSend()
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PopulateMqttSendDictionary", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Records which placeholder tokens gWildcardTemplate contains, matched without regard to case.
    ''' GetWildcardTopic relies on these flags, so this must run again whenever the template
    ''' changes.
    ''' </summary>
    Sub SetTopicWildcards()
        gAddressWildcard = (InStr(gWildcardTemplate, ADDRESSx, CompareMethod.Text) <> 0)
        gCodeWildcard = InStr(gWildcardTemplate, CODEx, CompareMethod.Text) <> 0
        gInstanceWildcard = InStr(gWildcardTemplate, INSTANCEx, CompareMethod.Text) <> 0
        gComputerWildcard = InStr(gWildcardTemplate, COMPUTERx, CompareMethod.Text) <> 0
        gRefWildcard = InStr(gWildcardTemplate, REFx, CompareMethod.Text) <> 0
        gRoomWildcard = InStr(gWildcardTemplate, ROOMx, CompareMethod.Text) <> 0
        gFloorWildcard = InStr(gWildcardTemplate, FLOORx, CompareMethod.Text) <> 0
        gTypeWildcard = InStr(gWildcardTemplate, TYPEx, CompareMethod.Text) <> 0
        gNameWildcard = InStr(gWildcardTemplate, NAMEx, CompareMethod.Text) <> 0
        gInterfaceWildcard = InStr(gWildcardTemplate, INTERFACEx, CompareMethod.Text) <> 0
    End Sub
    ''' <summary>
    ''' Builds a topic from gWildcardTemplate by replacing each token flagged present with the
    ''' matching device property, or with gThisComputer for the computer token. A token whose flag
    ''' is False is left as literal text in the result.
    ''' </summary>
    Function GetWildcardTopic(oDevice As Scheduler.Classes.DeviceClass) As String
        Dim sWildcardTopic As String = gWildcardTemplate
        ' The ref is substituted first and starts from the raw template; each later step works on
        ' the result of the one before it.
        If gRefWildcard Then sWildcardTopic = Replace(gWildcardTemplate, REFx, oDevice.Ref(Nothing).ToString, , , CompareMethod.Text)
        If gAddressWildcard Then sWildcardTopic = Replace(sWildcardTopic, ADDRESSx, oDevice.Address(Nothing), , , CompareMethod.Text)
        If gRoomWildcard Then sWildcardTopic = Replace(sWildcardTopic, ROOMx, oDevice.Location(Nothing), , , CompareMethod.Text)
        If gCodeWildcard Then sWildcardTopic = Replace(sWildcardTopic, CODEx, oDevice.Code(Nothing), , , CompareMethod.Text)
        If gInstanceWildcard Then sWildcardTopic = Replace(sWildcardTopic, INSTANCEx, oDevice.InterfaceInstance(Nothing), , , CompareMethod.Text)
        If gComputerWildcard Then sWildcardTopic = Replace(sWildcardTopic, COMPUTERx, gThisComputer, , , CompareMethod.Text)
        If gFloorWildcard Then sWildcardTopic = Replace(sWildcardTopic, FLOORx, oDevice.Location2(Nothing), , , CompareMethod.Text)
        If gTypeWildcard Then sWildcardTopic = Replace(sWildcardTopic, TYPEx, oDevice.Device_Type_String(Nothing), , , CompareMethod.Text)
        If gNameWildcard Then sWildcardTopic = Replace(sWildcardTopic, NAMEx, oDevice.Name(Nothing), , , CompareMethod.Text)
        If gInterfaceWildcard Then sWildcardTopic = Replace(sWildcardTopic, INTERFACEx, oDevice.Interface(Nothing), , , CompareMethod.Text)
        Return sWildcardTopic
    End Function
    Private Function GetFileVersion() As String
        ' The version is read from GALRIRIA.exe in the application folder. If that file is
        ' missing, GetVersionInfo throws, and this function does not catch it.
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(hs.GetAppPath & slash & "GALRIRIA.exe")
        ' FileVersion is the version string from the file's version resource and can be Nothing if
        ' the file has none.
        GetFileVersion = fvi.FileVersion
    End Function
    ''' <summary>
    ''' sRegex holds the pattern at index 0, then either a match number or a replacement at index 1,
    ''' and "1" at index 2 to choose match mode. An empty pattern returns the input unchanged, and
    ''' so does any exception, which is logged.
    ''' </summary>
    Function ApplyRegEx(sRegex() As String, sValueIn As String) As String
        Try
            If sRegex(0) = "" Then
                ' Nothing was specified
                ApplyRegEx = sValueIn
            ElseIf sRegex(2) = "1" Then
                Dim iMatchNumber As Integer
                ' A missing, non-numeric or below-1 match number falls back to 1.
                If IsNumeric(sRegex(1)) Then
                    iMatchNumber = CInt(sRegex(1))
                    If iMatchNumber < 1 Then iMatchNumber = 1
                Else
                    iMatchNumber = 1
                End If
                ' Return the value of the Nth match
                ApplyRegEx = ""
                Dim oRegex As New Regex(sRegex(0))
                ' Each match overwrites the result and counts down. For pattern \d+, number 2 and
                ' input a1b22c333, the first pass gives "1", the second gives "22" and stops
                ' there. If there are fewer matches than requested the last one is returned, and
                ' with none the result stays empty.
                For Each oMatch As Match In oRegex.Matches(sValueIn)
                    ApplyRegEx = oMatch.Value
                    iMatchNumber = iMatchNumber - 1
                    If iMatchNumber <= 0 Then Exit For
                Next
            Else
                Dim sReplace As String = sRegex(1)
                If sReplace = "" Then sReplace = String.Empty
                ' Replace mode swaps every match: pattern \s+ with replacement _ turns "a b  c"
                ' into "a_b_c", and an empty replacement deletes the matches.
                ApplyRegEx = RegularExpressions.Regex.Replace(sValueIn, sRegex(0), sReplace)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "ApplyRegEx " & sValueIn & ", Pattern=" & sRegex(0) & ", Replace=" & sRegex(1) & ", Match=" & sRegex(2), ex.Message)
            ApplyRegEx = sValueIn
        End Try

    End Function
    ''' <summary>
    ''' Parses the text as a VB-syntax Eval3 expression with the plugin's EvalFunctions added, then
    ''' returns its value. When the value is Nothing or any step throws, it logs and returns an
    ''' empty string.
    ''' </summary>
    Function ApplyExpression(sTransformExpression As String) As Object

        ApplyExpression = ""
        Try
            Dim myParser As New Evaluator(eParserSyntax.Vb, False)
            ' Add all the standard HomeSeer functions available in _cHsFunctions.
            myParser.AddEnvironmentFunctions(New EvalFunctions)
            Dim statement As opCode = Nothing

            statement = myParser.Parse(sTransformExpression)

            Dim vValue As Object

            ' Reading statement.value evaluates the parsed expression, so errors at run time as
            ' well as parse errors land in the Catch block.
            vValue = statement.value
            If vValue Is Nothing Then
                hsCommon.hsWritelog(PLUGIN_DEBUG, "Expression " & sTransformExpression & " does not evaluate with input " & sTransformExpression)
            Else
                ApplyExpression = vValue
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "ApplyExression " & sTransformExpression, ex.Message)
        End Try

    End Function
End Module
