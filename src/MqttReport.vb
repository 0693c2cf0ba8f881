' Turns incoming MQTT topics into HomeSeer devices and keeps each device in step with its topic's
' receive settings. InitNewSensor takes the part of the topic before the first colon as the device
' address. When asked, it first builds a parent device for that part, then creates the device
' through UseNextVirtualDevice and records the ref-to-topic link in MQTTReceiveRefDictionary.
' UpdateDeviceProperties follows that link back to the topic's MqttReport in
' MQTTReceiveDictionary, rebuilds the device's status pairs for the item's status type, saves the
' item and copies its Misc flags onto the device. MqttReport holds one topic's settings, including
' the VGP list the list and button builders use.
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI

Partial Friend Class MQTTASP
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Creates the HS device for a newly received topic, creating its parent device first when requested.
    ''' </summary>
    ''' <returns>Device Ref, or -1 when the device could not be created</returns>
    Public Function InitNewSensor(sMTopic As String, bCreateParentDevice As Boolean) As Integer
        ' Stays -1 unless a parent is created, and UseNextVirtualDevice treats -1 as "no parent"
        ' and makes the new device standalone.
        Dim iRefParent As Integer = -1
        Dim sDevAddress As String
        Dim sTopicParent As String = ""
        sDevAddress = ""

        Try
            If bCreateParentDevice Then
                'Create Parent Device
                Dim idx As Integer = InStr(sMTopic, ":")
                ' InStr is 1-based and returns 0 when there is no colon, so a topic without a
                ' colon never gets a parent even when bCreateParentDevice is True.
                If idx > 0 Then

                    ' Because InStr counts from 1, idx - 1 is the number of characters before the
                    ' colon; for "home/temp:1" idx is 10 and Substring(0, 9) gives "home/temp".
                    sTopicParent = sMTopic.Substring(0, idx - 1)
                    iRefParent = CreateParent(sTopicParent)
                    ' The receive page's ref and accept cells for the parent topic are queued for
                    ' refresh only when that topic already has both a page row and a receive item.
                    If ReceiveRowDictionary.ContainsKey(sTopicParent) AndAlso MQTTReceiveDictionary.ContainsKey(sTopicParent) Then
                        Dim sRowID As String = ReceiveRowDictionary.Item(sTopicParent)
                        divToUpdate.Add("I" & sRowID, RefEntry(MQTTReceiveDictionary.Item(sTopicParent), sRowID))
                        divToUpdate.Add("B" & sRowID, AcceptEntry(True, sRowID, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."))
                    End If

                End If
            End If

            'Create the HS device for the topic
            Dim idx1 As Integer = InStr(sMTopic, ":")
            Dim sTopicName As String
            If idx1 > 0 Then
                ' Same split as for the parent: the text before the first colon becomes the device
                ' address, and the whole topic is used when there is no colon.
                sTopicName = sMTopic.Substring(0, idx1 - 1)
            Else
                sTopicName = sMTopic
            End If
            ' The full topic, suffix included, goes in for naming and location, while the
            ' colon-free name becomes the address; with iRefParent still -1 the device is created
            ' standalone.
            Dim iNewRef As Integer = UseNextVirtualDevice(sMTopic, sTopicName, "MQTT_Receive", iRefParent, False)

            If iNewRef <> -1 Then
                ' When UpdateRefDictionary returns False the ref-to-topic link is added here,
                ' which UpdateDeviceProperties needs to find the topic's receive item.
                If Not UpdateRefDictionary(iNewRef) Then
                    MQTTReceiveRefDictionary.Add(iNewRef, sMTopic)
                End If
            End If

            ' Passing True lets a button topic whose VGP list holds a single entry be expanded
            ' into a two-state pair.
            UpdateDeviceProperties(iNewRef, True)
            Return iNewRef

        Catch ex As Exception
            ' A failure is logged and reported with the same -1 that UseNextVirtualDevice returns
            ' when it cannot create the device.
            hsCommon.hsWritelogEx("zalreVex", "InitNewSensor", ex.Message)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Refreshes the properties of an HS device from the receive configuration of its MQTT topic.
    ''' </summary>
    Public Sub UpdateDeviceProperties(iRef As Integer, bCompleteButtonPair As Boolean)
        Try
            Dim iStatusType As Integer = 0
            Dim bConstainSet As Boolean
            Dim hscDev As Scheduler.Classes.DeviceClass
            ' Nothing changes unless the device exists, its ref is linked to a topic, and that
            ' topic has a receive item.
            If hs.DeviceExistsRef(iRef) Then
                hscDev = hs.GetDeviceByRef(iRef)
                With hscDev
                    If MQTTReceiveRefDictionary.ContainsKey(iRef) Then

                        Dim sTopic As String = MQTTReceiveRefDictionary.Item(iRef)
                        If MQTTReceiveDictionary.ContainsKey(sTopic) Then
                            Dim ReceiveItem As MqttReport = MQTTReceiveDictionary.Item(sTopic)
                            iStatusType = ReceiveItem.StatusType
                            ' A non-empty Topic on the receive item forces SHOW_VALUES on and
                            ' STATUS_ONLY off in the item's Misc further down.
                            bConstainSet = (ReceiveItem.Topic <> "")

                            ' GetVGP hands back the item's own dictionary, so this is read before
                            ' the device's pairs are cleared and rebuilt from it.
                            Dim oVGPList As Dictionary(Of String, Int32) = ReceiveItem.GetVGP()
                            ' Value/status pairs are always wiped so each builder starts from an
                            ' empty device, but graphics pairs are wiped only when the item's Misc
                            ' has NO_GRAPHICS_DISPLAY.
                            hs.DeviceVSP_ClearAll(iRef, True)
                            If (ReceiveItem.Misc And Enums.dvMISC.NO_GRAPHICS_DISPLAY) <> 0 Then
                                hs.DeviceVGP_ClearAll(iRef, True)
                            End If

                            If bConstainSet Then
                                ' The Or is parenthesised, so the result is the old flags plus
                                ' SHOW_VALUES, minus STATUS_ONLY. The change is made on the item
                                ' itself, so it is saved below and applied to the device by the
                                ' flag block.
                                ReceiveItem.Misc = (ReceiveItem.Misc Or Enums.dvMISC.SHOW_VALUES) And Not Enums.dvMISC.STATUS_ONLY
                            End If

                            If iStatusType = StatusTypes.List Then
                                ListType(iRef, bConstainSet, oVGPList, ReceiveItem)
                            ElseIf iStatusType = StatusTypes.StatusOnly Then
                                SetInitialProperties(ReceiveItem, iRef)
                            ElseIf iStatusType = StatusTypes.Button Then
                                ' With one entry and completion requested, that single key is
                                ' split by GetPairs into two labels given the values 0 and 1. If
                                ' GetPairs returns fewer than two elements, the indexing throws
                                ' and the catch logs it.
                                If oVGPList.Count = 1 AndAlso bCompleteButtonPair Then
                                    Dim sKey As String = ""
                                    Dim iVal As Integer
                                    ' The loop only reads the first, and here only, key before
                                    ' exiting.
                                    For Each sKey In oVGPList.Keys
                                        iVal = oVGPList.Item(sKey)
                                        Exit For
                                    Next
                                    Dim aVGPpair As String() = GetPairs(sKey)
                                    Dim oVGPList1 As New Dictionary(Of String, Int32)
                                    oVGPList1.Add(aVGPpair(0), 0)
                                    oVGPList1.Add(aVGPpair(1), 1)
                                    ButtonType(iRef, bConstainSet, oVGPList1, ReceiveItem)
                                Else
                                    ' Otherwise ButtonType gets a copy, so whatever it does to its
                                    ' dictionary does not touch the item's own VGP list.
                                    Dim oVGPList1 As New Dictionary(Of String, Int32)
                                    For Each oItem As KeyValuePair(Of String, Int32) In oVGPList
                                        oVGPList1.Add(oItem.Key, oItem.Value)
                                    Next
                                    ButtonType(iRef, bConstainSet, oVGPList1, ReceiveItem)
                                End If

                            ElseIf iStatusType = StatusTypes.Number Then
                                NumberType(iRef, bConstainSet, ReceiveItem)
                            ElseIf iStatusType = StatusTypes.ColorPicker Then
                                ColorPickerType(iRef, bConstainSet, ReceiveItem)
                            ElseIf iStatusType = StatusTypes.ColorXY Then
                                ' ColorXY is built by the same routine as ColorPicker.
                                ColorPickerType(iRef, bConstainSet, ReceiveItem)
                            Else
                                ' Any other status type, including values outside the ones tested
                                ' above, is built as text.
                                TextType(iRef, bConstainSet, ReceiveItem)
                            End If
                            ' Saved after the builder has run and Misc has been adjusted, so the
                            ' stored item carries both.
                            Database.SaveReceive(ReceiveItem)

                            'Update Misc Flags
                            Dim iMiscFlags As Int32 = ReceiveItem.Misc
                            ' Each of the six flags below is set on the device when its bit is in
                            ' Misc and cleared otherwise, so the device matches the item for these
                            ' six. Other device flags are left as they are.
                            If (iMiscFlags And Enums.dvMISC.NO_STATUS_DISPLAY) <> 0 Then
                                .MISC_Set(hs, Enums.dvMISC.NO_STATUS_DISPLAY)
                            Else
                                .MISC_Clear(hs, Enums.dvMISC.NO_STATUS_DISPLAY)
                            End If
                            If (iMiscFlags And Enums.dvMISC.NO_GRAPHICS_DISPLAY) <> 0 Then
                                .MISC_Set(hs, Enums.dvMISC.NO_GRAPHICS_DISPLAY)
                            Else
                                .MISC_Clear(hs, Enums.dvMISC.NO_GRAPHICS_DISPLAY)
                            End If
                            If (iMiscFlags And Enums.dvMISC.AUTO_VOICE_COMMAND) <> 0 Then
                                .MISC_Set(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                            Else
                                .MISC_Clear(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                            End If
                            If (iMiscFlags And Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE) <> 0 Then
                                .MISC_Set(hs, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
                            Else
                                .MISC_Clear(hs, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
                            End If
                            If (iMiscFlags And Enums.dvMISC.SHOW_VALUES) <> 0 Then
                                .MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
                            Else
                                .MISC_Clear(hs, Enums.dvMISC.SHOW_VALUES)
                            End If
                            If (iMiscFlags And Enums.dvMISC.STATUS_ONLY) <> 0 Then
                                .MISC_Set(hs, Enums.dvMISC.STATUS_ONLY)
                            Else
                                .MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
                            End If
                        End If
                    End If
                End With
            End If
            hscDev = Nothing
        Catch ex As Exception
            ' The ref is included in the log entry, and no exception leaves this method.
            hsCommon.hsWritelogEx("zalreVex", "UpdateDeviceProperties Ref=" & iRef.ToString, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Grab HS Device, Assign it to sensor, and Associate it to parent if applicable
    ''' </summary>
    ''' <returns>Device Ref</returns>
    Public Function UseNextVirtualDevice(sTopic As String, sAddress As String, sType As String, iParentRef As Integer, bIsParent As Boolean) As Integer
        Dim sLoc As String = ""
        Dim sLoc2 As String = ""
        Dim sName As String = ""
        Try
            ' Only a topic with at least one "/" gives a name and location. For
            ' "home/kitchen/temp:1" the name is "temp:1" (the last level) and the location is
            ' "home". A single-level topic leaves the name and both locations empty.
            Dim aHeirarchy() As String = Split(sTopic, "/")
            If aHeirarchy.Length > 1 Then
                sName = aHeirarchy(UBound(aHeirarchy))
                sLoc = aHeirarchy(0)
                sLoc2 = ""
            End If

            ' The device is created under the name found above, which is empty for a single-level
            ' topic.
            Dim iNewRef = hs.NewDeviceRef(sName)
            With CType(hs.GetDeviceByRef(iNewRef), Scheduler.Classes.DeviceClass)
                .Device_Type_String(hs) = sType
                .Interface(hs) = "zalreVex"
                .Location(hs) = sLoc
                .Location2(hs) = sLoc2
                .Address(hs) = sAddress
                ' Parent_Root wins when bIsParent is set. A parent ref other than -1 makes a
                ' child, and anything else is standalone.
                If bIsParent Then
                    .Relationship(hs) = Enums.eRelationship.Parent_Root
                ElseIf iParentRef <> -1 Then
                    .Relationship(hs) = Enums.eRelationship.Child
                    ' The association is added on both devices, so the child lists the parent and
                    ' the parent lists the child.
                    .AssociatedDevice_Add(hs, iParentRef)
                    With CType(hs.GetDeviceByRef(iParentRef), Scheduler.Classes.DeviceClass)
                        .AssociatedDevice_Add(hs, iNewRef)
                    End With
                Else
                    .Relationship(hs) = Enums.eRelationship.Standalone
                End If
            End With
            ' The last-change time is stamped so the new device does not start with an unset
            ' change date.
            hs.SetDeviceLastChange(iNewRef, Now)
            Return iNewRef
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex", "UseNextVirtualDevice", ex.Message)
            Return -1
        End Try
    End Function

End Class

''' <summary>
''' Settings for one MQTT topic, held in MQTTReceiveDictionary and read by UpdateDeviceProperties.
''' Retain, QOS and Template take their defaults from the global defaults at the moment each
''' instance is created.
''' </summary>
Friend Class MqttReport
    Private sSource As String = ""
    Private dLastDate As DateTime = Now
    Private sSubaddress As String = ""
    Private sTopic As String = ""
    Private sKey As String = ""
    Private sPayload As String = ""
    Private bAccept As Boolean = False
    Private bReject As Boolean = False
    Private bHistory As Boolean = False
    Private bChart As Boolean = False
    Private iPluginDevice As Integer = 0
    Private bSubscribe As Boolean = False
    Private bRetain As Boolean = gDefaultRetain
    Private sRegex() As String = New String() _
        {"",
         "",
         "0"}
    ''' <summary>
    ''' Maps a label (the key) to its integer value. Keys are unique by Dictionary rules, but only
    ''' AddVGPNew keeps the values unique; AddVGP stores whatever value it is given.
    ''' </summary>
    Private VGPList As New Dictionary(Of String, Int32)
    Private iStatusType As Integer = StatusTypes.StatusOnly
    Private iQOS As Byte = gDefaultQOS
    Private iRef As Integer = -1
    ''' <summary>
    ''' Set by every change made through AddVGP, ClearVGP, AddVGPNew and a successful RemoveVGP; in
    ''' this class it is reset only through the VGPIsDirty property.
    ''' </summary>
    Private bVGPIsDirty As Boolean = False
    Private bExpress As Boolean = False
    Private iMisc As Integer = DEFAULTMISC
    Private sTemplate As String = gDefaultPayloadTemplate
    ''' <summary>
    ''' The rate and accumulation device refs start at -1, the same "no device" value used for refs
    ''' elsewhere in this file.
    ''' </summary>
    Private oTransform As New Transform With {
        .RateDevice = -1,
        .RateSensitivity = 0.75,
        .RateInterval = RateIntervals.PerHour,
        .AccumDevice = -1,
        .AccumReset = 2,
        .AccumMidnight = 0,
        .FilterSensitivity = 1,
        .Expression = ""}
    Private iChangeType As Integer = EventChangeType.ValueChange


#Region "VGP Control"
    Public Property VGPIsDirty As Boolean
        Get
            Return bVGPIsDirty
        End Get
        Set(value As Boolean)
            bVGPIsDirty = value
        End Set
    End Property

    ''' <summary>
    ''' Returns -1 for a label that is not in the list, which cannot be told apart from a label
    ''' stored with the value -1.
    ''' </summary>
    Public Function VGPValue(sTopic As String) As Integer
        If VGPList.ContainsKey(sTopic) Then
            Return VGPList.Item(sTopic)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Removing first makes a repeated topic replace its old value instead of throwing from
    ''' Dictionary.Add, and the list is marked dirty either way.
    ''' </summary>
    Public Sub AddVGP(VGP As VGPItem)

        If VGPList.ContainsKey(VGP.Topic) Then
            VGPList.Remove(VGP.Topic)
        End If

        VGPList.Add(VGP.Topic, VGP.Value)
        bVGPIsDirty = True
    End Sub
    Public Sub ClearVGP()
        VGPList.Clear()
        bVGPIsDirty = True
    End Sub
    ''' <summary>
    ''' The dirty flag is raised only when an entry was actually removed.
    ''' </summary>
    Public Sub RemoveVGP(sItem As String)
        If VGPList.ContainsKey(sItem) Then
            VGPList.Remove(sItem)
            bVGPIsDirty = True
        End If
    End Sub
    ''' <summary>
    ''' The new value is the current count, so with two entries the new one gets 2, or the next
    ''' number above it that no entry holds. Dictionary.Add throws if sItem is already present.
    ''' </summary>
    Public Sub AddVGPNew(sItem As String)
        Dim iValue As Integer = VGPList.Count
        While VGPList.ContainsValue(iValue)
            iValue += 1
        End While
        VGPList.Add(sItem, iValue)
        bVGPIsDirty = True
    End Sub

    ''' <summary>
    ''' Returns the live dictionary rather than a copy, so changes made through it do not raise
    ''' VGPIsDirty.
    ''' </summary>
    Public ReadOnly Property GetVGP() As Dictionary(Of String, Int32)
        Get
            Return VGPList
        End Get
    End Property
#End Region

#Region "Publics to table"

    Public Property Transform As Transform
        Get
            Return oTransform
        End Get
        Set(value As Transform)
            oTransform = value
        End Set
    End Property
    Public Property ChangeType As Integer
        Get
            Return iChangeType
        End Get
        Set(value As Integer)
            iChangeType = value
        End Set
    End Property

    Public Property Ref As Integer
        Get
            Return iRef
        End Get
        Set(value As Integer)
            iRef = value
        End Set
    End Property
    ''' <summary>
    ''' Bit flags from dvMISC. UpdateDeviceProperties may add SHOW_VALUES and drop STATUS_ONLY
    ''' before copying six of these bits onto the device.
    ''' </summary>
    Public Property Misc As Integer
        Get
            Return iMisc
        End Get
        Set(value As Integer)
            iMisc = value
        End Set
    End Property

    Public Property QOS() As Byte
        Get
            Return iQOS
        End Get
        Set(ByVal Value As Byte)
            iQOS = Value
        End Set
    End Property
    ''' <summary>
    ''' UpdateDeviceProperties compares this against StatusTypes to pick a builder, and any
    ''' unmatched value is built as text.
    ''' </summary>
    Public Property StatusType As Integer
        Get
            Return iStatusType
        End Get
        Set(value As Integer)
            iStatusType = value
        End Set
    End Property

    Public Property Subscribe As Boolean
        Get
            Return bSubscribe
        End Get
        Set(ByVal Value As Boolean)
            bSubscribe = Value
        End Set
    End Property

    Public Property Retain As Boolean
        Get
            Return bRetain
        End Get
        Set(value As Boolean)
            bRetain = value
        End Set
    End Property
    Public Property PluginDevice As Integer
        Get
            Return iPluginDevice
        End Get
        Set(value As Integer)
            iPluginDevice = value
        End Set
    End Property
    Public Property Accept As Boolean
        Get
            Return bAccept
        End Get
        Set(value As Boolean)
            bAccept = value
        End Set
    End Property
    Public Property Chart() As Boolean
        Get
            Return bChart
        End Get
        Set(ByVal Value As Boolean)
            bChart = Value
        End Set
    End Property
    Public Property History As Boolean
        Get
            Return bHistory
        End Get
        Set(value As Boolean)
            bHistory = value
        End Set
    End Property

    Public Property Reject As Boolean
        Get
            Return bReject
        End Get
        Set(value As Boolean)
            bReject = value
        End Set
    End Property
    Public Property Express() As Boolean
        Get
            Return bExpress
        End Get
        Set(ByVal Value As Boolean)
            bExpress = Value
        End Set
    End Property
    Public Property Regex() As String()
        Get
            Return sRegex
        End Get
        Set(ByVal Value As String())
            sRegex = Value
        End Set
    End Property

    Public Property Source() As String
        Get
            Return sSource
        End Get
        Set(ByVal Value As String)
            sSource = Value
        End Set
    End Property

    Public Property Template() As String
        Get
            Return sTemplate
        End Get
        Set(ByVal Value As String)
            sTemplate = Value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, UpdateDeviceProperties forces SHOW_VALUES on and STATUS_ONLY off in Misc.
    ''' </summary>
    Public Property Topic() As String
        Get
            Return sTopic
        End Get
        Set(value As String)
            sTopic = value
        End Set
    End Property

    Public Property LastDate() As DateTime
        Get
            Return dLastDate
        End Get
        Set(ByVal Value As DateTime)
            dLastDate = Value
        End Set
    End Property

    Public Property Payload() As String
        Get
            Return sPayload
        End Get
        Set(ByVal Value As String)
            sPayload = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' MemberwiseClone is shallow, so the clone shares the VGP dictionary, the Regex array and the
    ''' Transform object with the original, and a change to any of them shows in both.
    ''' </summary>
    Public Function Clone() As MqttReport
        Return Me.MemberwiseClone()
    End Function

End Class
