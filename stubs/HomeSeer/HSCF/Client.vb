' Stand-in for HomeSeer's HSCF communication library (not the real library). The real one talks to
' HomeSeer over TCP; this client attaches to the HomeSeer stand-in running in the same process
' (HSCF.Communication.ScsServices.Service.HomeSeerHost), which it starts on the first Connect.

Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

Namespace HSCF.Communication.Scs.Communication

    Public Enum CommunicationStates
        Connected
        Disconnected
    End Enum

End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp

    ''' <summary>Where HomeSeer is. The stand-in's web server listens on this address.</summary>
    Public Class ScsTcpEndPoint
        Public ReadOnly Property IpAddress As String
        Public ReadOnly Property TcpPort As Integer

        Public Sub New(ipAddress As String, port As Integer)
            Me.IpAddress = ipAddress
            TcpPort = port
        End Sub
    End Class

End Namespace

Namespace HSCF.Communication.ScsServices.Client

    Public Interface IScsServiceClient(Of T)
        ''' <summary>Attaches to the HomeSeer stand-in (starting it if needed) and hands it the plug-in.</summary>
        Sub Connect()
        ''' <summary>Takes the plug-in back from the stand-in.</summary>
        Sub Disconnect()
        ''' <summary>The HomeSeer object (IHSApplication or IAppCallbackAPI); Nothing before Connect.</summary>
        ReadOnly Property ServiceProxy As T
        ''' <summary>Connected from Connect until Disconnect or until the stand-in shuts down.</summary>
        ReadOnly Property CommunicationState As CommunicationStates
    End Interface

    Public NotInheritable Class ScsServiceClientBuilder
        Private Sub New()
        End Sub

        ''' <summary>A client for HomeSeer's interface T; clientObject is the plug-in (IPlugInAPI).</summary>
        Public Shared Function CreateClient(Of T)(endPoint As ScsTcpEndPoint, clientObject As Object) As IScsServiceClient(Of T)
            If endPoint Is Nothing Then Throw New ArgumentNullException(NameOf(endPoint))
            Return New ScsServiceClient(Of T)(endPoint, clientObject)
        End Function
    End Class

    Friend Class ScsServiceClient(Of T)
        Implements IScsServiceClient(Of T)

        Private ReadOnly mEndPoint As ScsTcpEndPoint
        Private ReadOnly mClientObject As Object
        Private mHost As HomeSeerHost

        Friend Sub New(endPoint As ScsTcpEndPoint, clientObject As Object)
            mEndPoint = endPoint
            mClientObject = clientObject
        End Sub

        Public Sub Connect() Implements IScsServiceClient(Of T).Connect
            Dim host As HomeSeerHost = HomeSeerHost.Attach(mEndPoint, mClientObject)
            If Not TypeOf CObj(host) Is T Then
                Throw New InvalidOperationException("HomeSeer does not serve " & GetType(T).FullName)
            End If
            mHost = host
        End Sub

        Public Sub Disconnect() Implements IScsServiceClient(Of T).Disconnect
            If mHost IsNot Nothing Then mHost.Detach(mClientObject)
            mHost = Nothing
        End Sub

        Public ReadOnly Property ServiceProxy As T Implements IScsServiceClient(Of T).ServiceProxy
            Get
                If mHost Is Nothing Then Return Nothing
                Return DirectCast(CObj(mHost), T)
            End Get
        End Property

        Public ReadOnly Property CommunicationState As CommunicationStates Implements IScsServiceClient(Of T).CommunicationState
            Get
                If mHost Is Nothing OrElse mHost.Stopped Then Return CommunicationStates.Disconnected
                Return CommunicationStates.Connected
            End Get
        End Property
    End Class

End Namespace
