' Stand-in for the HomeSeer server (not the real HomeSeer): the object behind hs and callback.
' It runs in the plug-in's own process, one per process, started by the first HSCF client Connect.
' It keeps INI files, the log, devices and event parts under the application folder, raises
' HSEvent to plug-ins that registered for it, and serves the plug-in's pages over HTTP (see
' HomeSeerHost.Web.vb). Ctrl+C or SIGTERM shuts the plug-in down (ShutdownIO) and ends the
' clients' connection.

Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Scheduler
Imports HSCF.Serialization

Namespace HSCF.Communication.ScsServices.Service

    Partial Public Class HomeSeerHost
        Implements IHSApplication, IAppCallbackAPI

        Private Shared ReadOnly sLock As New Object
        Private Shared sHost As HomeSeerHost

        Private ReadOnly mAppPath As String
        Private ReadOnly mIni As IniFiles
        Private ReadOnly mEvents As New CallbackQueue("HomeSeer events")
        Private ReadOnly mLogLock As New Object
        Private ReadOnly mPlugLock As New Object
        ' Plug-ins handed over by HSCF clients, and those that called Connect, by name.
        Private ReadOnly mAttached As New List(Of IPlugInAPI)
        Private ReadOnly mNamed As New Dictionary(Of String, IPlugInAPI)(StringComparer.OrdinalIgnoreCase)
        ' "<event type>|<plug-in name>" for each RegisterEventCB.
        Private ReadOnly mEventCallbacks As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private mStopping As Boolean
        Private mStopped As Boolean

        ''' <summary>The stand-in of this process, started for the first client; the client object
        ''' (the plug-in) is handed to it.</summary>
        Friend Shared Function Attach(endPoint As ScsTcpEndPoint, clientObject As Object) As HomeSeerHost
            Dim host As HomeSeerHost
            SyncLock sLock
                If sHost Is Nothing Then
                    sHost = New HomeSeerHost()
                    sHost.Start(endPoint.IpAddress)
                End If
                host = sHost
            End SyncLock
            Dim plugin As IPlugInAPI = TryCast(clientObject, IPlugInAPI)
            If plugin IsNot Nothing Then
                SyncLock host.mPlugLock
                    If Not host.mAttached.Contains(plugin) Then host.mAttached.Add(plugin)
                End SyncLock
            End If
            Return host
        End Function

        Friend Sub Detach(clientObject As Object)
            SyncLock mPlugLock
                mAttached.Remove(TryCast(clientObject, IPlugInAPI))
                For Each name As String In New List(Of String)(mNamed.Keys)
                    If mNamed(name) Is clientObject Then mNamed.Remove(name)
                Next
            End SyncLock
        End Sub

        ''' <summary>True once a shutdown has finished.</summary>
        Friend ReadOnly Property Stopped As Boolean
            Get
                Return mStopped
            End Get
        End Property

        Private Sub New()
            mAppPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
            mIni = New IniFiles(Path.Combine(mAppPath, "Config"))
        End Sub

        Private Sub Start(address As String)
            LoadData()
            ' Under Mono, Console.CancelKeyPress works only on a terminal (and resets it), so there
            ' both Ctrl+C (SIGINT) and SIGTERM are caught as Unix signals.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                Try
                    WatchSignals()
                Catch ex As Exception
                    WriteLog("HomeSeer", "Signals are not handled: " & ex.Message)
                End Try
            Else
                AddHandler Console.CancelKeyPress, AddressOf OnCancelKeyPress
            End If
            StartWeb(address)
            WriteLog("HomeSeer", "HomeSeer stand-in started in " & mAppPath)
        End Sub

        Private Sub WatchSignals()
            Dim signals As Mono.Unix.UnixSignal() = {New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT),
                                                     New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGTERM)}
            Dim t As New Thread(Sub()
                                    Do
                                        Dim i As Integer = Mono.Unix.UnixSignal.WaitAny(signals)
                                        signals(i).Reset()
                                        ' A second signal during the shutdown ends the process at once.
                                        If mStopping Then Environment.Exit(1)
                                        Dim reason As String = If(i = 0, "Ctrl+C", "SIGTERM")
                                        Call New Thread(Sub() Shutdown(reason)) With {.IsBackground = True}.Start()
                                    Loop
                                End Sub) With {.IsBackground = True, .Name = "HomeSeer signals"}
            t.Start()
        End Sub

        Private Sub OnCancelKeyPress(sender As Object, e As ConsoleCancelEventArgs)
            ' A second Ctrl+C during the shutdown ends the process at once.
            If mStopping Then Return
            e.Cancel = True
            Shutdown("Ctrl+C")
        End Sub

        ''' <summary>Stops the plug-ins (ShutdownIO) and the web server; the clients then report
        ''' Disconnected.</summary>
        Private Sub Shutdown(reason As String)
            SyncLock sLock
                If mStopping Then Return
                WriteLog("HomeSeer", "Shutting down (" & reason & ")")
                mStopping = True
            End SyncLock
            Dim plugins As List(Of IPlugInAPI)
            SyncLock mPlugLock
                plugins = New List(Of IPlugInAPI)(mNamed.Values)
            End SyncLock
            For Each p As IPlugInAPI In plugins
                Try
                    p.ShutdownIO()
                Catch ex As Exception
                    WriteLog("HomeSeer", "ShutdownIO failed: " & ex.Message)
                End Try
            Next
            StopWeb()
            WriteLog("HomeSeer", "HomeSeer stand-in stopped")
            mStopped = True
        End Sub

        ''' <summary>Starts the named plug-in (one an HSCF client handed over): InitIO on a
        ''' background thread. Returns "" or why it cannot.</summary>
        Public Function Connect(pluginName As String, instance As String) As String Implements IHSApplication.Connect
            Dim plugin As IPlugInAPI = Nothing
            SyncLock mPlugLock
                For Each p As IPlugInAPI In mAttached
                    If String.Equals(p.Name, pluginName, StringComparison.OrdinalIgnoreCase) Then plugin = p
                Next
                If plugin Is Nothing Then Return "No plug-in named '" & pluginName & "' is connected"
                mNamed(pluginName) = plugin
            End SyncLock
            Dim t As New Thread(Sub()
                                    Try
                                        Dim result As String = plugin.InitIO("")
                                        If String.IsNullOrEmpty(result) Then
                                            WriteLog("Plug-In", "Plug-in '" & pluginName & "'" & If(String.IsNullOrEmpty(instance), "", " instance '" & instance & "'") & " registered with HomeSeer")
                                        Else
                                            WriteLog("Plug-In", "Plug-in '" & pluginName & "' failed to start: " & result)
                                        End If
                                    Catch ex As Exception
                                        WriteLog("Plug-In", "Plug-in '" & pluginName & "' failed to start: " & ex.Message)
                                    End Try
                                End Sub) With {.IsBackground = True, .Name = "HomeSeer InitIO " & pluginName}
            t.Start()
            Return ""
        End Function

        Private Function FindPlugin(name As String) As IPlugInAPI
            If String.IsNullOrEmpty(name) Then Return Nothing
            SyncLock mPlugLock
                Dim p As IPlugInAPI = Nothing
                mNamed.TryGetValue(name, p)
                Return p
            End SyncLock
        End Function

        Public Function GetAppPath() As String Implements IHSApplication.GetAppPath
            Return mAppPath
        End Function

        ''' <summary>One line with the time to the console and to Logs/HomeSeerLog.txt; then LOG to
        ''' registered plug-ins with parms {2, time, type, message}.</summary>
        Public Sub WriteLog(logType As String, message As String) Implements IHSApplication.WriteLog
            Dim time As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
            Dim line As String = time & " | " & logType & " | " & message
            SyncLock mLogLock
                Console.WriteLine(line)
                Try
                    Directory.CreateDirectory(Path.Combine(mAppPath, "Logs"))
                    File.AppendAllText(Path.Combine(mAppPath, "Logs", "HomeSeerLog.txt"), line & Environment.NewLine)
                Catch ex As Exception
                    Console.Error.WriteLine("HomeSeer log file: " & ex.Message)
                End Try
            End SyncLock
            RaiseHSEvent(Enums.HSEvent.LOG, New Object() {CInt(Enums.HSEvent.LOG), time, If(logType, ""), If(message, "")})
        End Sub

        Public Sub RegisterEventCB(eventType As Enums.HSEvent, plugInName As String, instance As String) Implements IAppCallbackAPI.RegisterEventCB
            SyncLock mPlugLock
                mEventCallbacks.Add(CInt(eventType).ToString & "|" & plugInName)
            End SyncLock
        End Sub

        ''' <summary>Queues HSEvent for each plug-in registered for the event type.</summary>
        Private Sub RaiseHSEvent(eventType As Enums.HSEvent, parms As Object())
            If mStopping Then Return
            Dim targets As New List(Of IPlugInAPI)
            SyncLock mPlugLock
                For Each kv As KeyValuePair(Of String, IPlugInAPI) In mNamed
                    If mEventCallbacks.Contains(CInt(eventType).ToString & "|" & kv.Key) Then targets.Add(kv.Value)
                Next
            End SyncLock
            For Each p As IPlugInAPI In targets
                mEvents.Enqueue(Sub() p.HSEvent(eventType, parms))
            Next
        End Sub

        Public Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String Implements IHSApplication.GetINISetting
            Return mIni.GetSetting(section, key, defaultValue, fileName)
        End Function

        Public Sub SaveINISetting(section As String, key As String, value As String, fileName As String) Implements IHSApplication.SaveINISetting
            mIni.SaveSetting(section, key, value, fileName)
        End Sub

        Public Function GetINISection(section As String, fileName As String) As String Implements IHSApplication.GetINISection
            Return mIni.GetSection(section, fileName)
        End Function

        ''' <summary>Runs no script: logs the call with its arguments and returns Nothing.</summary>
        Public Function RunScriptFunc(scriptName As String, functionName As String, param As Object, wait As Boolean, singleInstance As Boolean) As Object Implements IHSApplication.RunScriptFunc
            Dim args As String
            If TypeOf param Is Array Then
                Dim items As New List(Of String)
                For Each o As Object In DirectCast(param, Array)
                    items.Add(If(o Is Nothing, "Nothing", o.ToString))
                Next
                args = "{" & String.Join(", ", items) & "}"
            Else
                args = If(param Is Nothing, "Nothing", param.ToString)
            End If
            WriteLog("Script", "RunScriptFunc script '" & scriptName & "' function '" & functionName & "' parameters " & args &
                     " wait " & wait.ToString & " single " & singleInstance.ToString & " (the stand-in runs no scripts)")
            Return Nothing
        End Function

        ''' <summary>Every file under the folder, each as its full path on this host (with this host's
        ''' separator), comma separated; "" for no folder.</summary>
        Public Function RecurseFiles(folder As String) As String Implements IHSApplication.RecurseFiles
            If String.IsNullOrEmpty(folder) Then Return ""
            Dim real As String = folder.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar)
            If Not Directory.Exists(real) Then Return ""
            Dim files As New List(Of String)(Directory.GetFiles(real, "*", SearchOption.AllDirectories))
            files.Sort(StringComparer.Ordinal)
            Return String.Join(",", files)
        End Function

        Public Function GetTriggers(plugInName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetTriggers
            Return InfosOf(mData.Triggers, plugInName)
        End Function

        Public Function GetActions(plugInName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetActions
            Return InfosOf(mData.Actions, plugInName)
        End Function

        Private Function InfosOf(parts As List(Of PlugInTrigAct), plugInName As String) As IPlugInAPI.strTrigActInfo()
            Dim result As New List(Of IPlugInAPI.strTrigActInfo)
            SyncLock mDevLock
                For Each p As PlugInTrigAct In parts
                    If String.Equals(p.PlugInName, plugInName, StringComparison.OrdinalIgnoreCase) Then result.Add(p.Info)
                Next
            End SyncLock
            Return result.ToArray()
        End Function

    End Class

End Namespace
