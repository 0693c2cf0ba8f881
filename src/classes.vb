Imports System.Threading
Imports HomeSeerAPI

Namespace classes

    ''' <summary>
    ''' The "send MQTT message" action; MqttMessage holds "topic=payload".
    ''' </summary>
    <Serializable>
    Public Class MyMqttAction
        Public ActionUID As Integer
        Public ActionInfo As IPlugInAPI.strTrigActInfo
        Public MqttMessage As String = ""
    End Class

    ''' <summary>
    ''' Trigger 1: a message received on SourceAddress whose payload matches Payload.
    ''' </summary>
    <Serializable>
    Public Class MyTrigger1MqttReceive
        Public TriggerUID As Integer
        Public EvRef As Integer
        Public SourceAddress As String = ""
        Public Payload As String = ""
        Public Condition As Boolean
    End Class

    ''' <summary>
    ''' Trigger 2: no message on SourceAddress for Timeout minutes.
    ''' </summary>
    <Serializable>
    Public Class MyTrigger2MqttTimeout
        Public TriggerUID As Integer
        Public TrigInfo As IPlugInAPI.strTrigActInfo
        Public LastReceievedDate As Date
        Public SourceAddress As String = ""
        Public Timeout As Integer
        Public Condition As Boolean
        Public SubTrigger2 As Boolean
    End Class

    ''' <summary>
    ''' Trigger 3: the broker connection is made (Connected True) or lost (False).
    ''' </summary>
    <Serializable>
    Public Class MyTrigger3MqttConnect
        Public TriggerUID As Integer
        Public EvRef As Integer
        Public TrigInfo As IPlugInAPI.strTrigActInfo
        Public Connected As Boolean
        Public Condition As Boolean
    End Class

    ''' <summary>
    ''' One per timeout trigger. Each Start restarts the countdown; when it runs out, the timeout
    ''' trigger with this UID is fired once.
    ''' </summary>
    Public Class MqttTimeoutTimer
        Public UID As Integer
        Private oTimer As Timer

        Public Sub Start(iMinutes As Integer)
            If oTimer Is Nothing Then oTimer = New Timer(AddressOf Expired)
            oTimer.Change(If(iMinutes > 0, CLng(iMinutes) * 60000, Timeout.Infinite), Timeout.Infinite)
        End Sub

        Private Sub Expired(state As Object)
            Try
                Dim MyTrigInfo As IPlugInAPI.strTrigActInfo = Nothing
                Dim bFound As Boolean = False
                SyncLock colTrigs.SyncRoot
                    For Each oTrigger As Object In colTrigs.Values
                        If TypeOf oTrigger Is MyTrigger2MqttTimeout AndAlso CType(oTrigger, MyTrigger2MqttTimeout).TriggerUID = UID Then
                            MyTrigInfo = CType(oTrigger, MyTrigger2MqttTimeout).TrigInfo
                            bFound = True
                            Exit For
                        End If
                    Next
                End SyncLock
                If Not bFound Then Exit Sub
                MyTrigInfo.SubTANumber = -1
                MyTrigInfo.TANumber = 2
                MyTrigInfo.UID = UID
                callback.TriggerFire(PLUGIN_NAME, MyTrigInfo)
            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_NAME, "MqttTimeoutTimer " & UID.ToString, ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Orders strings from last to first.
    ''' </summary>
    Public Class ReverseSortComparer
        Implements IComparer(Of String)

        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Return Comparer(Of String).Default.Compare(y, x)
        End Function
    End Class

End Namespace
