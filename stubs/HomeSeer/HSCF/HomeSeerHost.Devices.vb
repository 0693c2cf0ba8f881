' Stand-in for the HomeSeer server (not the real HomeSeer): its devices, their value/status and
' value/graphic pairs and controls, kept in memory and saved by SaveEventsDevices to
' Data/HomeSeerDevices.bin, which is read again at the next start.

Imports System.Collections.Generic
Imports System.IO
Imports HomeSeerAPI
Imports HSCF.Serialization
Imports Scheduler.Classes

Namespace HSCF.Communication.ScsServices.Service

    Partial Public Class HomeSeerHost

        Private ReadOnly mDevLock As New Object
        Private ReadOnly mDevices As New SortedDictionary(Of Integer, DeviceClass)
        ' Holds LastRef and the event parts; its device list is only filled while saving.
        Private mData As New HostData

        Private ReadOnly Property DataFile As String
            Get
                Return Path.Combine(mAppPath, "Data", "HomeSeerDevices.bin")
            End Get
        End Property

        Private Sub LoadData()
            Try
                Dim data As HostData = HostData.LoadFrom(DataFile)
                If data Is Nothing Then Return
                For Each dv As DeviceClass In data.Devices
                    mDevices(dv.mRef) = dv
                    data.LastRef = Math.Max(data.LastRef, dv.mRef)
                Next
                data.Devices.Clear()
                mData = data
                WriteLog("HomeSeer", mDevices.Count & " devices loaded from " & DataFile)
            Catch ex As Exception
                WriteLog("HomeSeer", "Could not load " & DataFile & ", starting without devices: " & ex.Message)
            End Try
        End Sub

        Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices
            Try
                SyncLock mDevLock
                    mData.Devices.AddRange(mDevices.Values)
                    Try
                        mData.SaveTo(DataFile)
                    Finally
                        mData.Devices.Clear()
                    End Try
                End SyncLock
            Catch ex As Exception
                WriteLog("HomeSeer", "Could not save devices: " & ex.Message)
            End Try
        End Sub

        Private Function Device(ref As Integer) As DeviceClass
            SyncLock mDevLock
                Dim dv As DeviceClass = Nothing
                mDevices.TryGetValue(ref, dv)
                Return dv
            End SyncLock
        End Function

        Private Function DeviceCount() As Integer
            SyncLock mDevLock
                Return mDevices.Count
            End SyncLock
        End Function

        ''' <summary>A copy of the device list in ref order.</summary>
        Friend Function AllDevices() As List(Of DeviceClass)
            SyncLock mDevLock
                Return New List(Of DeviceClass)(mDevices.Values)
            End SyncLock
        End Function

        Public Function NewDeviceRef(name As String) As Integer Implements IHSApplication.NewDeviceRef
            SyncLock mDevLock
                mData.LastRef += 1
                mDevices(mData.LastRef) = New DeviceClass(mData.LastRef, name)
                Return mData.LastRef
            End SyncLock
        End Function

        Public Function GetDeviceByRef(ref As Integer) As DeviceClass Implements IHSApplication.GetDeviceByRef
            Return Device(ref)
        End Function

        Public Function GetDeviceEnumerator() As clsDeviceEnumeration Implements IHSApplication.GetDeviceEnumerator
            Return New clsDeviceEnumeration(AllDevices(), AddressOf DeviceCount)
        End Function

        Public Function DeviceExistsRef(ref As Integer) As Boolean Implements IHSApplication.DeviceExistsRef
            Return Device(ref) IsNot Nothing
        End Function

        Public Function DeviceExistsCode(code As String) As Integer Implements IHSApplication.DeviceExistsCode
            If String.IsNullOrEmpty(code) Then Return -1
            For Each dv As DeviceClass In AllDevices()
                If String.Equals(dv.mCode, code, StringComparison.OrdinalIgnoreCase) Then Return dv.mRef
            Next
            Return -1
        End Function

        Public Function DeviceExistsAddress(address As String, caseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddress
            If String.IsNullOrEmpty(address) Then Return -1
            Dim cmp As StringComparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each dv As DeviceClass In AllDevices()
                If String.Equals(dv.mAddress, address, cmp) Then Return dv.mRef
            Next
            Return -1
        End Function

        ''' <summary>Removes the device and its ref from the other devices' associations.</summary>
        Public Function DeleteDevice(ref As Integer) As Boolean Implements IHSApplication.DeleteDevice
            SyncLock mDevLock
                If Not mDevices.Remove(ref) Then Return False
                For Each dv As DeviceClass In mDevices.Values
                    dv.AssociatedDevice_Remove(Me, ref)
                Next
            End SyncLock
            Return True
        End Function

        Public Function DeviceValue(ref As Integer) As Double Implements IHSApplication.DeviceValue
            Dim dv As DeviceClass = Device(ref)
            Return If(dv Is Nothing, 0, dv.mValue)
        End Function

        ''' <summary>Sets the value; when it changed (and trigger is True) VALUE_CHANGE goes to the
        ''' registered plug-ins with parms {1024, address, new value, old value, ref}. The last change
        ''' time is set when the value changed or the device lacks SET_DOES_NOT_CHANGE_LAST_CHANGE.</summary>
        Public Sub SetDeviceValueByRef(ref As Integer, value As Double, trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing Then Return
            Dim old As Double
            Dim changed As Boolean
            SyncLock dv
                old = dv.mValue
                changed = (old <> value)
                dv.mValue = value
                If changed OrElse Not dv.MISC_Check(Me, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE) Then dv.mLastChange = Date.Now
            End SyncLock
            If changed AndAlso trigger Then
                RaiseHSEvent(Enums.HSEvent.VALUE_CHANGE, New Object() {CInt(Enums.HSEvent.VALUE_CHANGE), dv.mAddress, value, old, ref})
            End If
        End Sub

        Public Function DeviceString(ref As Integer) As String Implements IHSApplication.DeviceString
            Dim dv As DeviceClass = Device(ref)
            Return If(dv Is Nothing, "", dv.mString)
        End Function

        ''' <summary>Sets the string; when it changed STRING_CHANGE goes to the registered plug-ins
        ''' with parms {64, address, new string, ref}. The third argument is not used.</summary>
        Public Sub SetDeviceString(ref As Integer, value As String, reset As Boolean) Implements IHSApplication.SetDeviceString
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing Then Return
            If value Is Nothing Then value = ""
            Dim changed As Boolean
            SyncLock dv
                changed = (dv.mString <> value)
                dv.mString = value
                If changed OrElse Not dv.MISC_Check(Me, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE) Then dv.mLastChange = Date.Now
            End SyncLock
            If changed Then
                RaiseHSEvent(Enums.HSEvent.STRING_CHANGE, New Object() {CInt(Enums.HSEvent.STRING_CHANGE), dv.mAddress, value, ref})
            End If
        End Sub

        Public Function DeviceLastChangeRef(ref As Integer) As Date Implements IHSApplication.DeviceLastChangeRef
            Dim dv As DeviceClass = Device(ref)
            Return If(dv Is Nothing, Date.MinValue, dv.mLastChange)
        End Function

        Public Sub SetDeviceLastChange(ref As Integer, changed As Date) Implements IHSApplication.SetDeviceLastChange
            Dim dv As DeviceClass = Device(ref)
            If dv IsNot Nothing Then dv.mLastChange = changed
        End Sub

        Public Function DeviceVSP_AddPair(ref As Integer, pair As VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing OrElse pair Is Nothing Then Return False
            SyncLock dv.mVSPairs
                dv.mVSPairs.Add(pair)
            End SyncLock
            Return True
        End Function

        Public Function DeviceVGP_AddPair(ref As Integer, pair As VSVGPairs.VGPair) As Boolean Implements IHSApplication.DeviceVGP_AddPair
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing OrElse pair Is Nothing Then Return False
            SyncLock dv.mVGPairs
                dv.mVGPairs.Add(pair)
            End SyncLock
            Return True
        End Function

        ''' <summary>Removes all value/status pairs of the device when confirm is True.</summary>
        Public Sub DeviceVSP_ClearAll(ref As Integer, confirm As Boolean) Implements IHSApplication.DeviceVSP_ClearAll
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing OrElse Not confirm Then Return
            SyncLock dv.mVSPairs
                dv.mVSPairs.Clear()
            End SyncLock
        End Sub

        ''' <summary>Removes all value/graphic pairs of the device when confirm is True.</summary>
        Public Sub DeviceVGP_ClearAll(ref As Integer, confirm As Boolean) Implements IHSApplication.DeviceVGP_ClearAll
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing OrElse Not confirm Then Return
            SyncLock dv.mVGPairs
                dv.mVGPairs.Clear()
            End SyncLock
        End Sub

        Private Shared Function PairsOf(dv As DeviceClass) As List(Of VSVGPairs.VSPair)
            SyncLock dv.mVSPairs
                Return New List(Of VSVGPairs.VSPair)(dv.mVSPairs)
            End SyncLock
        End Function

        ''' <summary>The text of the first pair of the asked kind (Status, Control, or Both for any)
        ''' that matches the value; "" when none does.</summary>
        Public Function DeviceVSP_GetStatus(ref As Integer, value As Double, statusControl As ePairStatusControl) As String Implements IHSApplication.DeviceVSP_GetStatus
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing Then Return ""
            For Each p As VSVGPairs.VSPair In PairsOf(dv)
                Dim kind As Boolean = (statusControl = ePairStatusControl.Both) OrElse
                    (statusControl = ePairStatusControl.Status AndAlso p.IsStatus) OrElse
                    (statusControl = ePairStatusControl.Control AndAlso p.IsControl)
                If kind AndAlso p.Matches(value) Then Return p.StatusText(value)
            Next
            Return ""
        End Function

        ''' <summary>One control for each control pair of the device, in the order they were added.
        ''' A range control has Range set, and as ControlValue the device's value when it is in the
        ''' range (else RangeStart); the label is the pair's text for ControlValue.</summary>
        Public Function CAPIGetControl(ref As Integer) As CAPI.CAPIControl() Implements IHSApplication.CAPIGetControl
            Dim result As New List(Of CAPI.CAPIControl)
            Dim dv As DeviceClass = Device(ref)
            If dv Is Nothing Then Return result.ToArray()
            For Each p As VSVGPairs.VSPair In PairsOf(dv)
                If Not p.IsControl Then Continue For
                Dim c As New CAPI.CAPIControl With {.Ref = ref, .ControlType = p.Render, .ControlUse = p.ControlUse}
                If p.PairType = VSVGPairs.VSVGPairType.Range Then
                    c.Range = New CAPI.ValueRange With {.RangeStart = p.RangeStart, .RangeEnd = p.RangeEnd}
                    c.ControlValue = If(p.Matches(dv.mValue), dv.mValue, p.RangeStart)
                Else
                    c.ControlValue = p.Value
                End If
                c.Label = p.StatusText(c.ControlValue)
                result.Add(c)
            Next
            Return result.ToArray()
        End Function

        ''' <summary>Logs the control ("Device Control", message "Device: &lt;location2&gt; &lt;location&gt;
        ''' &lt;name&gt; set to "&lt;label or value&gt;""). A device whose Interface names a connected
        ''' plug-in goes to that plug-in's SetIOMulti; any other device gets ControlValue as its value
        ''' and, when ControlString is not empty, ControlString as its string.</summary>
        Public Sub CAPIControlHandler(control As CAPI.CAPIControl) Implements IHSApplication.CAPIControlHandler
            If control Is Nothing Then Return
            Dim dv As DeviceClass = Device(control.Ref)
            If dv Is Nothing Then
                WriteLog("Device Control", "No device with ref " & control.Ref)
                Return
            End If
            Dim shown As String = If(String.IsNullOrEmpty(control.Label), control.ControlValue.ToString(Globalization.CultureInfo.InvariantCulture), control.Label)
            WriteLog("Device Control", "Device: " & dv.mLocation2 & " " & dv.mLocation & " " & dv.mName & " set to """ & shown & """")
            Dim plugin As IPlugInAPI = FindPlugin(dv.mInterface)
            If plugin IsNot Nothing Then
                plugin.SetIOMulti(New List(Of CAPI.CAPIControl) From {control})
            Else
                SetDeviceValueByRef(control.Ref, control.ControlValue, True)
                If Not String.IsNullOrEmpty(control.ControlString) Then SetDeviceString(control.Ref, control.ControlString, True)
            End If
        End Sub

    End Class

End Namespace
