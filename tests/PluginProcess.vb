Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports uPLibrary.Networking.M2Mqtt

''' <summary>
''' Runs the plug-in as its users run it: a copy of the built exe in a folder of its own, started
''' under Mono with the HomeSeer stand-in, talking to the broker on 127.0.0.1:1883.
''' </summary>
Public Class PluginProcess
    Implements IDisposable

    Public ReadOnly AppPath As String
    Public ReadOnly WebPort As Integer
    Private oProcess As Process
    Private ReadOnly sbOutput As New StringBuilder

    ''' <summary>sIni: more lines for [General] of zalreVex.ini; each run gets a client id of its own, and
    ''' a vendor look-up address on loopback where nothing listens unless sIni names one.</summary>
    Public Sub New(Optional sIni As String = "")
        AppPath = Path.Combine(Path.GetTempPath(), "zalreVex-test-" & Guid.NewGuid.ToString("N"))
        Dim sBuild As String = Path.GetDirectoryName(GetType(GALRIRIA.HSPI).Assembly.Location)
        Directory.CreateDirectory(AppPath)
        For Each sFile As String In Directory.GetFiles(sBuild, "*", SearchOption.AllDirectories)
            Dim sTarget As String = Path.Combine(AppPath, sFile.Substring(sBuild.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget)
        Next
        WebPort = FreePort()
        Directory.CreateDirectory(Path.Combine(AppPath, "Config"))
        File.WriteAllText(Path.Combine(AppPath, "Config", "HomeSeer.ini"), "[Settings]" & vbLf & "WebPort=" & WebPort & vbLf)
        File.WriteAllText(Path.Combine(AppPath, "Config", "zalreVex.ini"), "[General]" & vbLf & "MQTTBroker=127.0.0.1" & vbLf & "MQTTBrokerPort=1883" & vbLf & sIni & If(sIni.Contains("MQTTCLIENTID"), "", vbLf & "MQTTCLIENTID=test-" & Guid.NewGuid.ToString("N")) &
            If(sIni.Contains("BeaconVendorURL"), "", vbLf & "BeaconVendorURL=http://127.0.0.1:" & FreePort() & "/"))
        Start()
    End Sub

    Public Sub Start()
        SyncLock sbOutput
            sbOutput.Clear()
        End SyncLock
        Dim psi As New ProcessStartInfo("mono", "zalreVex.exe") With {
            .WorkingDirectory = AppPath, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        oProcess = Process.Start(psi)
        AddHandler oProcess.OutputDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        AddHandler oProcess.ErrorDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        oProcess.BeginOutputReadLine()
        oProcess.BeginErrorReadLine()
        WaitFor(Function() Output.Contains("registered with HomeSeer"), 60, "the plug-in did not start")
        ' On the test broker, messages are only received once the connection and its subscription are up.
        If File.ReadAllText(Path.Combine(AppPath, "Config", "zalreVex.ini")).Contains("MQTTBrokerPort=1883") Then
            WaitFor(Function() Output.Contains("MQTTClient is Connected"), 30, "the plug-in did not connect to the broker")
            Threading.Thread.Sleep(500)
        End If
    End Sub

    Private Sub SyncLockAppend(s As String)
        SyncLock sbOutput
            sbOutput.AppendLine(s)
        End SyncLock
    End Sub

    ''' <summary>The console output: the stand-in's log.</summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock sbOutput
                Return sbOutput.ToString
            End SyncLock
        End Get
    End Property

    Public Function [Get](sPathAndQuery As String) As String
        Using wc As New WebClient
            Return wc.DownloadString("http://127.0.0.1:" & WebPort & "/" & sPathAndQuery)
        End Using
    End Function

    Public Function Post(sPage As String, sData As String) As String
        Using wc As New WebClient
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return wc.UploadString("http://127.0.0.1:" & WebPort & "/" & Uri.EscapeDataString(sPage), sData)
        End Using
    End Function

    ''' <summary>Opens a page and returns its id, the prefix of its controls' names.</summary>
    Public Function PageId(sPage As String) As String
        Return Text.RegularExpressions.Regex.Match([Get](Uri.EscapeDataString(sPage)), "name=""(I\d{9})").Groups(1).Value
    End Function

    ''' <summary>Ends the plug-in the way HomeSeer stops it and waits for the process to end.</summary>
    Public Function [Stop]() As Boolean
        Process.Start("kill", "-TERM " & oProcess.Id).WaitForExit()
        Return oProcess.WaitForExit(60000)
    End Function

    Public Shared Sub WaitFor(fCondition As Func(Of Boolean), iSeconds As Integer, sWhat As String)
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until fCondition()
            If Now > dEnd Then Throw New TimeoutException(sWhat)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return iPort
    End Function

    ''' <summary>The vendor look-up stand-in (stubs/MacVendors) on 127.0.0.1:iPort, answering.</summary>
    Public Shared Function StartMacVendors(iPort As Integer) As Process
        Dim sExe As String = Path.Combine(Path.GetDirectoryName(GetType(PluginProcess).Assembly.Location), "MacVendors.exe")
        Dim oVendors As Process = Process.Start(New ProcessStartInfo("mono", sExe & " " & iPort) With {.UseShellExecute = False})
        WaitFor(Function()
                    Try
                        Using New TcpClient("127.0.0.1", iPort)
                        End Using
                        Return True
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function, 20, "the vendor stand-in did not start")
        Return oVendors
    End Function

    ''' <summary>A client of the test's own on the same broker.</summary>
    Public Shared Function BrokerClient() As MqttClient
        Dim c As New MqttClient("127.0.0.1", 1883, False, Nothing, Nothing, MqttSslProtocols.None, Nothing)
        c.Connect("test-" & Guid.NewGuid.ToString("N").Substring(0, 8), "", "", False, 0, False, "", "", True, 60)
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If oProcess IsNot Nothing AndAlso Not oProcess.HasExited Then
            oProcess.Kill()
            oProcess.WaitForExit()
        End If
        Directory.Delete(AppPath, True)
    End Sub
End Class
