' Holds the module's shared enums and plain data structures, plus helpers for MQTT topic matching,
' trigger serialization and cleanup of received sources. RemoveObsolete drives the cleanup: it
' uses MqttMatch to collect the keys of MQTTReceiveDictionary that match a topic filter, deletes
' their database rows, and then decides whether each linked device survives. UpdateRefDictionary
' tries to hand a device's entry in MQTTReceiveRefDictionary to another source with the same ref;
' if no source keeps the device, DeleteDeviceAndParentLink unlinks its associated devices and
' deletes it. The two dictionaries are shared state that these calls keep consistent, with each
' ref mapped to one owning source.
Option Strict Off
Imports System.Collections.Generic
Imports System.IO
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Partial Module MqttAppModule

    Public Enum ParentType
        JSON
        UserCreated
        Math
    End Enum
    Public Enum StatusTypes
        StatusOnly
        Button
        Number
        Text
        List
        ColorPicker
        ColorXY
    End Enum
    Public Enum Statistics
        BrokerStatus

        PublishCount
        PublishCountToday
        ReceiveAcceptedCount
        ReceiveAcceptedCountToday
        ReceiveNotAcceptedCount
        ReceiveNotAcceptedCountToday

        LastPublishTopic
        LastPublishPayload
        LastReceiveAcceptedTopic
        LastReceiveAcceptedPayload
        LastReceiveTopic
        LastReceivePayload
        LastReceiveTime

        ReceiveQueueSize
        MaxQueueSize
        AverageReceiveTime
        AverageReceiveInterval
    End Enum
    Public Enum PayloadDecode
        Child
        Parent
        Both
    End Enum

    ''' <summary>
    ''' Returns False when ObjIn is Nothing or when BinaryFormatter fails (the failure is logged);
    ''' on success bteOut is replaced by the stream's full contents.
    ''' </summary>
    Private Function SerializeReceiveTrigger(ByRef ObjIn As classes.MyTrigger1MqttReceive, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then
            Return False
        End If
        Dim ms As MemoryStream = New MemoryStream()
        Dim bf As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Try
            bf.Serialize(ms, ObjIn)
            ReDim bteOut(ms.Length - 1)
            bteOut = ms.ToArray()
            Return True
        Catch ex As Exception
            hsCommon.hsWritelog(PLUGIN_NAME, "SerializeReceiveTrigger " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Colons are split like slashes, and each level is compared case-insensitively, so trigger
    ''' "home/+/temp" matches "Home:kitchen/TEMP". "#" matches everything from its level on. Source
    ''' levels beyond the trigger's last level are not checked, so trigger "a/b" also matches
    ''' "a/b/c".
    ''' </summary>
    Public Function MqttMatch(sTrigger As String, sSource As String) As Boolean

        If sTrigger IsNot Nothing Then
            Dim sTriggerArr() As String = Split(Replace(sTrigger, ":", "/"), "/")
            Dim sSourceArr() As String = Split(Replace(sSource, ":", "/"), "/")

            For i As Integer = 0 To UBound(sTriggerArr)
                If sTriggerArr(i) = "#" Then Return True
                ' A "+" level skips the length check as well as the comparison, so trigger "a/+"
                ' matches source "a".
                If sTriggerArr(i) <> "+" Then
                    If sSourceArr.Length <= i Then Return False
                    If sSourceArr(i).ToLower() <> sTriggerArr(i).ToLower() Then Return False
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Acts only on an existing device whose interface is this plugin. It first removes the
    ''' back-link to iRefx from each associated device, then deletes the device.
    ''' </summary>
    Public Sub DeleteDeviceAndParentLink(ByVal iRefx As Integer)
        If hs.DeviceExistsRef(iRefx) Then
            Dim dev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRefx)
            If dev.Interface(hs) = PLUGIN_NAME Then

                If dev.AssociatedDevices_Count(hs) > 0 Then
                    Dim arRef() As Integer = dev.AssociatedDevices(hs)
                    For Each iRefChild As Integer In arRef
                        If hs.DeviceExistsRef(iRefChild) Then
                            Dim devChild As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(iRefChild)
                            ' A failed unlink is ignored so the remaining children are still
                            ' processed and the parent is still deleted.
                            Try
                                devChild.AssociatedDevice_Remove(hs, iRefx)
                            Catch
                            End Try
                        End If
                    Next
                End If
                hs.DeleteDevice(iRefx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called when the owning source of iRef goes away. It removes the ref entry and re-adds it for
    ''' the first other non-empty source reporting the same ref, returning True. If no such source
    ''' exists, the entry stays removed and the result is False. A ref with no entry is left alone
    ''' and also gives False.
    ''' </summary>
    Public Function UpdateRefDictionary(ByVal iRef As Integer) As Boolean
        If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
            Dim sSourceOrig As String = MQTTReceiveRefDictionary(iRef)
            MQTTReceiveRefDictionary.Remove(iRef)
            For Each rpt As MqttReport In MQTTReceiveDictionary.Values
                If rpt.Ref = iRef And rpt.Source <> sSourceOrig And rpt.Source <> "" Then
                    MQTTReceiveRefDictionary.Add(iRef, rpt.Source)
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Removes every received source matched by sTopic, along with its database rows and its
    ''' device when no other source uses that device.
    ''' </summary>
    Public Sub RemoveObsolete(ByVal sTopic As String)
        Try
            Dim sMatchingSources As New List(Of String)
            Dim sSourceQuoted As String
            For Each sSource As String In MQTTReceiveDictionary.Keys
                If MqttMatch(sTopic, sSource) Then sMatchingSources.Add(sSource)
            Next
            ' Matches are collected first because removing keys from MQTTReceiveDictionary while
            ' enumerating its Keys would throw.
            For Each sMatchingSource As String In sMatchingSources
                ' Apostrophes become ^1 and double quotes become ^2 before quoting, so a source
                ' such as it's is matched as 'it^1s'. Stored SOURCE values must use the same
                ' encoding for the deletes to hit.
                sSourceQuoted = "'" & Replace(Replace(sMatchingSource, "'", "^1"), Chr(34), "^2") & "'"
                Database.ExecuteCommand("DELETE FROM MQTT_VGP WHERE SOURCE =" & sSourceQuoted)
                Database.ExecuteCommand("DELETE FROM tblTransform WHERE SOURCE =" & sSourceQuoted)
                Database.ExecuteCommand("DELETE FROM MQTT_MESSAGE WHERE SOURCE =" & sSourceQuoted)
                Dim rptRemove As MqttReport = MQTTReceiveDictionary.Item(sMatchingSource)
                If rptRemove.Ref <> -1 Then
                    ' The device stays while another source holds its ref entry, or takes it over
                    ' from the removed source; otherwise it is deleted.
                    Dim bKeep As Boolean = False
                    If MQTTReceiveRefDictionary.ContainsKey(rptRemove.Ref) Then
                        ' Suppose ref 12 is owned by "a/x". Removing "a/y" with ref 12 keeps the
                        ' device because the owner differs. Removing "a/x" keeps it only if
                        ' UpdateRefDictionary finds another source with ref 12. OrElse means the
                        ' handover runs only for the owner. A ref with no entry gives bKeep False,
                        ' so the device is deleted.
                        bKeep = Not String.Equals(MQTTReceiveRefDictionary(rptRemove.Ref), sMatchingSource, StringComparison.CurrentCultureIgnoreCase) OrElse UpdateRefDictionary(rptRemove.Ref)
                    End If
                    If Not bKeep AndAlso hs.DeviceExistsRef(rptRemove.Ref) Then
                        DeleteDeviceAndParentLink(rptRemove.Ref)
                    End If
                End If
                ' Removed only after the device decision; UpdateRefDictionary skips this source by
                ' comparing against the owner's stored source.
                MQTTReceiveDictionary.Remove(sMatchingSource)
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "RemoveObsolete " & sTopic, ex.Message)
        End Try
    End Sub

    Public Class ReceivedScriptsClass
        Public Property Name As String
        Public Property Func As String
        Public Property Topic As String
    End Class

    Public Enum AccumTypes
        NoReset
        ResetTotal
        ResetDelta
    End Enum

    Public Structure BLEdata
        Public Address As String
        Public Name As String
        Public Vendor As String
        Public X As String
        Public Y As String
        Public FOM As String
        Public Reject As String
        Public Power1 As String
        Public Power10 As String
        Public Blacklist As String
        Public Distance As String
        Public Present As String
        Public RawRssi As String
        Public FilteredRssi As String
        Public Zone As String
    End Structure

    Public Structure ChartInfo
        Public Name As String
        Public Axis As Integer
        Public YMin As String
        Public YMax As String
        Public XMin As String
        Public XMax As String
        Public Title As String
    End Structure

    Public Structure DataInfo
        Public Count As Integer
        Public FirstDate As Date
        Public LastDate As Date
        Public MinValue As Double
        Public MaxValue As Double
        ''' <summary>
        ''' As a structure field, VSP is Nothing until a dictionary is assigned.
        ''' </summary>
        Public VSP As Dictionary(Of String, Integer)
        Public Topic As String
    End Structure

    Public Enum EventChangeType
        IgnoreChange
        ValueChange
        StringChange
        AnyChange
        LogChange
        ValueAndStringChange
        ValueAndLogChange
        StringAndLogChange
    End Enum

    Public Enum RateIntervals
        PerSecond
        PerMinute
        PerHour
    End Enum

    Public Enum RecordType
        NonPlugin
        Child
        Parent
    End Enum

    Public Structure RefreshPair
        Public Key As String
        Public LastDate As String
        Public Payload As String
    End Structure

    Public Enum ReturnTypes
        HTML
        Filename
    End Enum

    ''' <summary>
    ''' Being a Structure, a Transform read from a collection or variable is a copy, and changing
    ''' its fields does not update the stored value.
    ''' </summary>
    Public Structure Transform
        Public RateDevice As Integer
        Public RateSensitivity As Double
        Public RateInterval As RateIntervals
        Public AccumDevice As Integer
        Public AccumReset As Integer
        Public AccumMidnight As Double
        Public Expression As String
        Public FilterSensitivity As Double
    End Structure

    Public Structure VGPItem
        Public Topic As String
        Public Value As Integer
    End Structure
End Module
