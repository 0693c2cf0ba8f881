' Replaces the M2Mqtt client library (namespace uPLibrary.Networking.M2Mqtt), written anew
' from the MQTT 3.1.1 specification: the arguments of the event raised for a received PUBLISH.

Namespace uPLibrary.Networking.M2Mqtt.Messages

    ''' <summary>A PUBLISH message received from the broker.</summary>
    Public Class MqttMsgPublishEventArgs
        Inherits EventArgs

        Private ReadOnly mTopic As String
        Private ReadOnly mMessage As Byte()
        Private ReadOnly mDupFlag As Boolean
        Private ReadOnly mQosLevel As Byte
        Private ReadOnly mRetain As Boolean

        Public Sub New(topic As String, message As Byte(), dupFlag As Boolean, qosLevel As Byte, retain As Boolean)
            mTopic = topic
            mMessage = message
            mDupFlag = dupFlag
            mQosLevel = qosLevel
            mRetain = retain
        End Sub

        Public ReadOnly Property Topic As String
            Get
                Return mTopic
            End Get
        End Property

        Public ReadOnly Property Message As Byte()
            Get
                Return mMessage
            End Get
        End Property

        Public ReadOnly Property DupFlag As Boolean
            Get
                Return mDupFlag
            End Get
        End Property

        Public ReadOnly Property QosLevel As Byte
            Get
                Return mQosLevel
            End Get
        End Property

        Public ReadOnly Property Retain As Boolean
            Get
                Return mRetain
            End Get
        End Property
    End Class

End Namespace
