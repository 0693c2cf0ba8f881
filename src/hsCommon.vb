' Provides shared helpers for a HomeSeer plug-in: logging to the HomeSeer log or to a private
' trace file, plug-in startup, thin wrappers over hs device calls, small conversions, HTML cell
' building and a reversible XOR text cipher. Startup begins in InitHW, which calls InitialInit to
' read ini flags and creates the MQTT and parent dictionaries. It then loads part of the database
' on the caller's thread and starts BackgroundInitialization on a new thread to finish loading and
' start MQTT. Module globals such as hs, gIOEnabled and the dictionaries are used by both threads.
' The logging helpers catch their own exceptions, so a logging failure never reaches the caller.
Option Strict Off
Option Explicit On
Imports HSCF.Scheduler
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports System.Threading
Imports System.Web
Imports HomeSeerAPI
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient


Module hsCommon

    ''' <summary>
    ''' Returns the DNS host name, or a fixed fallback name if the lookup throws, so InitHW always
    ''' gets a value for the topic prefix.
    ''' </summary>
    Public Function GetThisComputerName() As String
        Try
            GetThisComputerName = System.Net.Dns.GetHostName
        Catch ex As Exception
            GetThisComputerName = "Debian"
        End Try
    End Function



    ''' <summary>
    ''' Writes one trace line joining both names. When the legacy Err object holds an error, it also
    ''' adds the Erl value and the description, but the line number is skipped on Linux. Unlike
    ''' hsWritelog, this leaves Err set.
    ''' </summary>
    Public Sub hsWritelogFile(sName As String, Optional sName2 As String = "")
        Try
            ' Nothing is written once shutdown has begun.
            If gShutdown Then Exit Sub
            Dim sLine As String = ""
            If Err.Number <> 0 Then
                If Not gLinux Then sLine = Erl() & " " & Err.Description
            End If
            ' The trace is started lazily on the first write, and InitHW resets gTraceFileOpened,
            ' so each initialization starts it again.
            If Not gTraceFileOpened Then
                gTraceFileOpened = True
                WritelogFile.EnableTrace = True
                WritelogFile.StartTrace()
            End If
            WritelogFile.WriteTrace(sName & " " & sName2 & " " & sLine)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Logs an explicit error text. A non-empty sError is prefixed with " Line " and the Erl value,
    ''' while an empty one leaves the message followed by a single space.
    ''' </summary>
    Public Sub hsWritelogEx(sLogType As String, sMessage As String, sError As String)
        Try
            Dim sLine As String
            If sError <> "" Then
                sLine = " Line " & Erl() & " " & sError
            Else
                sLine = ""
            End If
            ' The "zalreVex Debug" source goes to the plug-in's own trace file instead of the
            ' HomeSeer log.
            If sLogType = "zalreVex Debug" Then
                hsWritelogFile(sMessage, sError)
            Else
                hs.WriteLog(sLogType, sMessage & " " & sLine)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Takes the error from the legacy Err object, where hsWritelogEx takes it from a parameter.
    ''' </summary>
    Public Sub hsWritelog(sLogType As String, sMessage As String)
        Try
            Dim sLine As String
            If Err.Number <> 0 Then
                sLine = " Line " & Erl() & " " & Err.Description
                ' Clearing Err keeps the same error from being appended again by later log calls.
                Err.Clear()
            Else
                sLine = ""
            End If
            If sLogType = "zalreVex Debug" Then
                hsWritelogFile(sMessage)
            Else
                hs.WriteLog(sLogType, sMessage & " " & sLine)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Expects a file path and creates its parent folder chain, so "/a/b/c.txt" creates "/a/b". A
    ''' path without the slash character makes LastIndexOf return -1, Substring throws, and the
    ''' error is logged, not raised.
    ''' </summary>
    Public Sub CreateFolders(s As String)
        Try
            IO.Directory.CreateDirectory(s.Substring(0, s.LastIndexOf(slash)))
        Catch ex As Exception
            hsWritelogEx("zalreVex", " CreateFolders " & s, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the ini flags into globals and records the running version. It returns "" on success
    ''' or an error text, and InitHW checks this before building anything.
    ''' </summary>
    Private Function InitialInit() As String
        Try
            Dim sHSPath As String
            Dim sVersion As String = My.Application.Info.Version.ToString
            If hs Is Nothing Then
                MsgBox("Unable to access HS interface")
            Else
                hsWritelog("zalreVex", "Version " & sVersion & " Registered with Homeseer")
            End If
            sHSPath = gHomeseerPath & slash & "Config" & slash
            hsWritelogFile("zalreVex", "Version " & sVersion & " running at " & My.Application.Info.DirectoryPath & ", HS is at " & hs.GetAppPath)
            ' Writing a default DebugLog key creates zalreVex.ini on the first run.
            If Not File.Exists(sHSPath & "zalreVex.ini") Then hs.SaveINISetting("General", "DebugLog", "0", "zalreVex.ini")
            ' Each flag has its double quotes stripped and is true only when the value is exactly
            ' "1". BackupDatabase defaults to "1" and the others default to "0".
            gDebugLog = Replace(hs.GetINISetting("General", "DebugLog", "0", "zalreVex.ini"), Chr(34), "") = "1"
            gDisableNewDevices = Replace(hs.GetINISetting("General", "DisableNewDevices", "0", "zalreVex.ini"), Chr(34), "") = "1"
            gBackupDatabase = Replace(hs.GetINISetting("General", "BackupDatabase", "1", "zalreVex.ini"), Chr(34), "") = "1"

            ' The stored version is read before the current version overwrites it.
            Dim sLastVersion As String = Replace(hs.GetINISetting("General", "Version", "", "zalreVex.ini"), Chr(34), "")
            hs.SaveINISetting("General", "Version", sVersion, "zalreVex.ini")
            Return ""
        Catch ex As Exception
            hsWritelogEx("zalreVex", "InitialInit", ex.Message)
            Return "Initial Init " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs InitialInit first and builds nothing if that returns an error text. On success the
    ''' lookup dictionaries are recreated empty, dropping earlier contents. Database setup and the
    ''' first receive pass run only while gIOEnabled is False.
    ''' </summary>
    Public Function InitHW(ByRef port As String) As String
        Try
            Dim sInitialInit As String
            Dim index As Integer
            gTraceFileOpened = False
            sInitialInit = InitialInit()
            gThisComputer = GetThisComputerName()
            hsWritelogFile("zalreVex", "InitHW ComputerName= " & gThisComputer & ", IOEnabled=" & gIOEnabled.ToString)
            If sInitialInit = "" Then
                ' Topic keys compare without case, so "Home/Temp" and "home/temp" are the same
                ' entry.
                MQTTReceiveDictionary = New Dictionary(Of String, MqttReport)(StringComparer.CurrentCultureIgnoreCase)
                MQTTReceiveRefDictionary = New Dictionary(Of Integer, String)
                MQTTSendTopicList = New List(Of String)
                MQTTSendDictionary = New Dictionary(Of Integer, MqttReport)
                ParentDictionary = New Dictionary(Of String, Integer)
                gWildcardTopicList = New Dictionary(Of String, Integer)
                AccumResetList = New List(Of String)
                gLastTimeReceived = Now
                ' Published topics are prefixed with the host name, giving for example
                ' "myhost/zalreVex/".
                PUBLISH_NAME = gThisComputer & "/zalreVex/"
                If Not gIOEnabled Then
                    Database.CreateDatabaseEnvironment()
                    hsWritelogFile("zalreVex Debug", "InitHW Database Ready")
                    MQTTReceiveDictionary.Clear()
                    MQTTSendDictionary.Clear()

                    gBeaconTopic = Replace(hs.GetINISetting("General", "BeaconTopic", "", "zalreVex.ini"), Chr(34), "")
                    ' Called here with True and again from BackgroundInitialization with False, so
                    ' receive records are loaded in two passes.
                    Database.PopulateMqttReceiveDictionary(True)
                    hsWritelogFile("zalreVex Debug", "Receive Ready")
                    BuildTriggerList()
                    hsWritelogFile("zalreVex Debug", "Trigger Ready")
                    ' Each arrBLEScannerLWT slot from 0 through MAX_SCANNERS inclusive is reset to
                    ' empty.
                    For index = 0 To MAX_SCANNERS
                        arrBLEScannerLWT(index) = ""
                    Next
                End If
                InitSettings()
                ' The completion flags are set before the background thread starts, so InitHW
                ' returns "" without waiting for MQTT.
                gInitializationComplete = True
                gIOEnabled = True
                hsWritelog("zalreVex Debug", "HW Init Complete")
                oBackgroundInitThread = New Thread(AddressOf BackgroundInitialization)
                oBackgroundInitThread.Start()
                Return ""
            Else
                Return "Initial Init " & sInitialInit
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex", "InitHW", ex.Message)
            Return "InitHW " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Finishes startup on its own thread in a fixed order: remaining receive records, send
    ''' dictionary, parent records, segment and device dictionaries, optional history, and MQTT last
    ''' so that incoming messages find the lookups already built. An exception stops the remaining
    ''' steps and is logged.
    ''' </summary>
    Public Sub BackgroundInitialization()
        Try
            Dim index As Integer
            hsWritelog("zalreVex Debug", "Background Init Started")
            Database.PopulateMqttReceiveDictionary(False)
            hsWritelog("zalreVex Debug", "Background Init Received")
            ' Set once the receive records are loaded, before the send dictionary and the parents
            ' are built.
            gBackgroundInitComplete = True
            PopulateMqttSendDictionary(gNoEnumeration)
            Dim Parentlist As New List(Of String)
            Dim sSource As String
            For Each sTopic As String In MQTTReceiveDictionary.Keys
                ' In a topic of the form "source:rest", the text before the first colon names the
                ' parent. For "Kitchen:temp", InStr gives 8 and Substring(0, 7) yields "Kitchen".
                ' Topics with no colon get no parent.
                index = InStr(sTopic, ":")
                If index > 0 Then
                    sSource = sTopic.Substring(0, index - 1)
                    If Not MQTTReceiveDictionary.ContainsKey(sSource) Then
                        ' New parents go into a separate list because adding to
                        ' MQTTReceiveDictionary while enumerating its Keys would throw. The list
                        ' compares without case, as the dictionary does.
                        If Not Parentlist.Exists(Function(s) String.Equals(s, sSource, StringComparison.CurrentCultureIgnoreCase)) Then Parentlist.Add(sSource)
                    Else
                        ' An existing parent is marked as a parent record, and the child takes
                        ' over its Express value.
                        With MQTTReceiveDictionary(sSource)
                            .PluginDevice = RecordType.Parent
                            MQTTReceiveDictionary(sTopic).Express = .Express
                        End With
                    End If
                End If
            Next

            ' Parent creation has its own handler, so a failure there is logged and the later
            ' steps still run.
            Try
                For Each sTopic As String In Parentlist
                    Dim oMQTTReport As New MqttReport
                    With oMQTTReport
                        .Source = sTopic
                        .PluginDevice = RecordType.Parent
                    End With
                    ' Each new parent holds only Source and the parent type and is stored both in
                    ' memory and in the database.
                    MQTTReceiveDictionary.Add(sTopic, oMQTTReport)
                    Database.SaveReceive(oMQTTReport)
                Next
            Catch ex As Exception
                hsWritelogEx("zalreVex", "Background Error addiing parent records ", ex.Message)
            End Try
            hsWritelog("zalreVex Debug", "Background Send")
            BuildSegmentDictionaries()
            BuildDeviceDictionary(hs)
            ' History dictionaries and the chart list are built only when gDaysOfHistory is
            ' positive.
            If gDaysOfHistory > 0 Then
                BuildHistoryDictionaries()
                BuildChartList()
            End If
            hsWritelog("zalreVex Debug", "Background Init Filters - Background Complete")

            InitMqttPlugin()
            hsWritelogFile("zalreVex Debug", "MQTT Ready")


        Catch ex As Exception
            hsWritelogEx("zalreVex", "Background Error ", ex.Message)
        End Try
    End Sub

    Public Sub DeleteDevice(iRef As Integer)
        hs.DeleteDevice(iRef)
    End Sub
    ''' <summary>
    ''' Returns "Location Name" for an existing device, or "" when the ref is unknown. The device
    ''' object is late-bound, which Option Strict Off permits.
    ''' </summary>
    Public Function GetDeviceName(ByRef iRef As Integer) As String
        If hs.DeviceExistsRef(iRef) Then
            Dim oDevice As Object = hsGetDevice(iRef)
            Return oDevice.Location(hs) & " " & oDevice.Name(hs)
        Else
            Return ""
        End If
    End Function

    ' convert from boolean to integer
    Public Function BoolToInt(ByRef bFlag As Boolean) As Short
        If bFlag Then Return 1 Else Return 0
    End Function

    ' convert from integer to boolean
    Public Function IntToBool(ByRef iInt As Short) As Boolean
        Return iInt <> 0
    End Function

    ''' <summary>
    ''' Returns 0 for any text that IsNumeric rejects. Otherwise CInt rounds to the nearest integer
    ''' with halves going to even, so "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    Public Function ValidNumber(ByRef sText As String) As Integer
        If IsNumeric(sText) Then Return CInt(sText) Else Return 0
    End Function


    ''' <summary>
    ''' Logs and returns Nothing if the lookup throws, so callers must test the result for Nothing.
    ''' </summary>
    Public Function hsGetDevice(ByRef index As Integer) As Object
        Try
            Return hs.GetDeviceByRef(index)
        Catch ex As Exception
            hsWritelogEx("zalreVex", "hsGetDevice", ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' -1 signals that creation threw.
    ''' </summary>
    Public Function hsNewDevice(ByRef sName As String) As Integer
        Try
            Return hs.NewDeviceRef(sName)
        Catch ex As Exception
            hsWritelogEx("zalreVex", "hsNewDevice", ex.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Looks a device up by its code string, and -1 here means the call threw.
    ''' </summary>
    Public Function hsDeviceExists(ByRef sDC As String) As Integer
        Try
            Return CInt(hs.DeviceExistsRef(sDC))
        Catch ex As Exception
            hsWritelogEx("zalreVex", "hsDeviceExists", ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads a query-string value from a late-bound request object. Any failure, including a
    ''' missing QueryString member, returns "".
    ''' </summary>
    Public Function hsQueryString(ByRef oRequest As Object, ByRef sKey As String) As String
        Try
            Return oRequest.QueryString.item(sKey)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds one HTML table cell, adding colspan and align only when they are non-empty. For
    ''' example, ("x", "cell", "2") gives &lt;td class="cell" colspan="2" &gt;x&lt;/td&gt;. The text
    ''' is inserted as given.
    ''' </summary>
    Public Function FormatCell(strTextString As String, ByRef strFormatType As String, Optional ByRef strColSpan As String = "", Optional ByRef strAlign As String = "") As String
        Dim strBuild As New StringBuilder
        Dim strHTML As New StringBuilder
        Try
            strHTML.Append("class=""")
            strHTML.Append(strFormatType)
            strHTML.Append(""" ")
            If strColSpan <> "" Then
                strHTML.Append("colspan=""")
                strHTML.Append(strColSpan)
                strHTML.Append(""" ")
            End If
            If strAlign <> "" Then
                strHTML.Append("align=""")
                strHTML.Append(strAlign)
                strHTML.Append(""" ")
            End If

            strBuild = New StringBuilder
            strBuild.Append("<td ")
            strBuild.Append(strHTML.ToString)
            strBuild.Append(">")
            strBuild.Append(strTextString)
            strBuild.Append("</td>")
            strHTML = Nothing
            Return strBuild.ToString
        Catch ex As Exception
            hsWritelogEx("zalreVex", "FormatCell", ex.Message)
            Return ""
        End Try
    End Function
    Public Function StdTime(theDate As Date) As String
        ' Produces a zero-padded 24-hour timestamp that sorts correctly as text.
        Return theDate.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Parses a number that may use the local separator held in gDecimal. Text the current culture
    ''' accepts is converted directly. Otherwise the code swaps gDecimal for a period and applies
    ''' Val, which reads only a leading number and always uses a period. With gDecimal ",",
    ''' "12,5abc" becomes "12.5abc" and yields 12.5.
    ''' </summary>
    Public Function InternationalDecimal(sNumber As String) As Double
        If IsNumeric(sNumber) Then Return CDbl(sNumber)
        If gDecimal = "." Then Return Val(sNumber) ' this is North America
        Try
            ' The Val result is converted through ToString and CDbl under the current culture, and
            ' 0.0 is returned if that conversion throws.
            Return CDbl(Val(Replace(sNumber, gDecimal, ".")).ToString)
        Catch
            Return 0.0
        End Try
    End Function
    ''' <summary>
    ''' Encrypts by XOR-ing each character code with a cycling key character and joining the results
    ''' as decimal codes separated by periods. KeyPos is incremented before use, so with a
    ''' 3-character key the key characters are applied in the order 2, 3, 1, 2 and so on. Nothing
    ''' returns "" as well, since VB compares Nothing equal to "".
    ''' </summary>
    Public Function CryptVBS(text As String, Key As String) As String
        Dim cstring As String = ""
        If text = "" Then Return ""
        If text Is Nothing Then Return ""
        Dim KeyPos As Integer = 0
        Dim KeyLngth As Integer = Len(Key)

        For KeyI As Integer = 1 To Len(text)
            KeyPos = (KeyPos + 1) Mod KeyLngth
            Dim CiSourceChar As String = Mid(text, KeyI, 1)
            Dim CiSourceAsc As Integer = Asc(CiSourceChar)
            Dim CiTargetChar As String = Chr(CiSourceAsc Xor Asc(Mid(Key, KeyPos + 1, 1)))
            ' Each code gets a leading period, and the final Mid strips the first one.
            cstring += "." & Asc(CiTargetChar)
        Next KeyI

        Return Mid(cstring, 2)
    End Function

    ''' <summary>
    ''' Reverses CryptVBS by turning the period-separated codes back into characters and then
    ''' XOR-ing them with the same key sequence. This works because x Xor k Xor k equals x.
    ''' </summary>
    Public Function DeCryptVBS(sText As String, Key As String) As String
        Try
            Dim cstring As String = ""
            Dim cTarget As String
            Dim KeyPos As Integer
            Dim KeyLngth As Integer
            Dim KeyI As Integer
            Dim CiSource As String
            Dim CiSourceAsc As Integer
            Dim CiKey As Integer
            Dim CiTargetChar As String
            Dim acTarget() As String
            If sText = "" Then Return ""
            ' Input without a period is treated as a single code.
            If InStr(sText, ".") > 0 Then
                acTarget = Split(sText, ".")
            Else
                acTarget = {sText}
            End If
            For KeyI = 0 To acTarget.Length - 1
                ' Pieces that are not numeric are dropped instead of failing.
                If IsNumeric(acTarget(KeyI)) Then cstring += Chr(CInt(acTarget(KeyI)))
            Next

            KeyLngth = Len(Key)
            cTarget = ""

            ' For each character in string to be Decrypted...
            For KeyI = 1 To Len(cstring)
                ' CiKey starts at 0 like KeyPos in CryptVBS, so both functions walk the key at the
                ' same offsets.
                CiKey = (CiKey + 1) Mod KeyLngth
                CiSource = Mid(cstring, KeyI, 1)
                CiSourceAsc = Asc(CiSource)
                CiTargetChar = Chr(CiSourceAsc Xor Asc(Mid(Key, CiKey + 1, 1)))
                cTarget = cTarget + CiTargetChar
            Next KeyI

            DeCryptVBS = cTarget
        Catch ex As Exception
            hsWritelogEx("zalreVex", "DeCryptVBS Text=" & sText, ex.Message)
            Return ""
        End Try
    End Function


End Module
