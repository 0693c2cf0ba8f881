Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

''' <summary>
''' The start: connects to HomeSeer, hands it the plug-in and waits until the plug-in is shut down.
''' colTrigs and colActs hold the triggers and actions by key; HSPI.New fills them.
''' </summary>
Module Main
    Public colTrigs_Sync As SortedList
    Public colTrigs As SortedList
    Public colActs_Sync As SortedList
    Public colActs As SortedList

    ''' <summary>
    ''' Arguments: server=address (default 127.0.0.1), instance=name.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim sServer As String = "127.0.0.1"
        For Each sArg As String In args
            Dim parts() As String = sArg.Split(New Char() {"="c}, 2)
            If parts.Length = 2 Then
                Select Case parts(0).ToLower
                    Case "server" : sServer = parts(1)
                    Case "instance" : Instance = parts(1)
                End Select
            End If
        Next

        Dim client As IScsServiceClient(Of IHSApplication) = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint(sServer, 10400), plugin)
        Dim clientCallback As IScsServiceClient(Of IAppCallbackAPI) = ScsServiceClientBuilder.CreateClient(Of IAppCallbackAPI)(New ScsTcpEndPoint(sServer, 10400), plugin)
        Try
            client.Connect()
            clientCallback.Connect()
            hs = client.ServiceProxy
            callback = clientCallback.ServiceProxy
            Dim sResult As String = hs.Connect(PLUGIN_NAME, Instance)
            If sResult <> "" Then
                Console.WriteLine("Unable to register with HomeSeer: " & sResult)
            Else
                Console.WriteLine(PLUGIN_NAME & " connected to HomeSeer at " & sServer)
                Do While client.CommunicationState = CommunicationStates.Connected AndAlso Not gShutdown
                    Threading.Thread.Sleep(200)
                Loop
            End If
            client.Disconnect()
            clientCallback.Disconnect()
        Catch ex As Exception
            Console.WriteLine("Cannot connect to HomeSeer at " & sServer & ": " & ex.Message)
        End Try
        ' Worker threads wait on events that are never set again, so the process is ended here.
        End
    End Sub
End Module
