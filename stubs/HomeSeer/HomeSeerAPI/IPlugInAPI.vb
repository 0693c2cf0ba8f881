' Stand-in for HomeSeer's HomeSeerAPI library (not the real library): the interface HomeSeer calls a
' plug-in through, with the members the plug-in's class HSPI implements, and the types they pass.

Imports System.Collections.Generic

Namespace HomeSeerAPI

    Public Interface IPlugInAPI

        ''' <summary>An event's trigger or action as HomeSeer stores it; DataIn holds the plug-in's own
        ''' serialized data.</summary>
        <Serializable>
        Structure strTrigActInfo
            Dim UID As Integer
            Dim evRef As Integer
            Dim TANumber As Integer
            Dim SubTANumber As Integer
            Dim DataIn As Byte()
        End Structure

        ''' <summary>What TriggerProcessPostUI and ActionProcessPostUI give back: an error text
        ''' (empty for none), the new data and the info.</summary>
        <Serializable>
        Structure strMultiReturn
            Dim sResult As String
            Dim DataOut As Byte()
            Dim TrigActInfo As strTrigActInfo
        End Structure

        ''' <summary>
        ''' Only OK exists here; HomeSeer's enumeration also has INFO, WARNING, CRITICAL and FATAL.
        ''' </summary>
        Enum enumInterfaceStatus
            OK = 0
        End Enum

        ''' <summary>
        ''' Only intStatus is kept; HomeSeer's structure also carries the status text sStatus.
        ''' </summary>
        <Serializable>
        Structure strInterfaceStatus
            Dim intStatus As enumInterfaceStatus
        End Structure

        ''' <summary>
        ''' Only Value is kept; HomeSeer's structure also has a Result field giving the outcome of
        ''' the poll.
        ''' </summary>
        <Serializable>
        Structure PollResultInfo
            Dim Value As Double
        End Structure

        Function PluginFunction(proc As String, parms() As Object) As Object
        Function PluginPropertyGet(proc As String, parms() As Object) As Object
        Sub PluginPropertySet(proc As String, value As Object)
        ReadOnly Property Name As String
        ReadOnly Property HSCOMPort As Boolean
        Function Capabilities() As Integer
        Function AccessLevel() As Integer
        Function InterfaceStatus() As strInterfaceStatus
        Function SupportsMultipleInstances() As Boolean
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        Function InstanceFriendlyName() As String
        Function InitIO(ByVal port As String) As String
        Function RaisesGenericCallbacks() As Boolean
        Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        Sub ShutdownIO()
        Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object)
        Function PollDevice(ByVal dvref As Integer) As PollResultInfo
        Function GenPage(ByVal link As String) As String
        Function PagePut(ByVal data As String) As String
        Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Property Condition(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function SupportsAddDevice() As Boolean
        Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As SearchReturn()
        Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String)
        Property ActionAdvancedMode() As Boolean
        Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As strTrigActInfo) As String
        Function ActionConfigured(ByVal ActInfo As strTrigActInfo) As Boolean
        Function ActionReferencesDevice(ByVal ActInfo As strTrigActInfo, ByVal dvRef As Integer) As Boolean
        Function ActionFormatUI(ByVal ActInfo As strTrigActInfo) As String
        ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal ActInfo As strTrigActInfo) As strMultiReturn
        Function ActionCount() As Integer
        Function HandleAction(ByVal ActInfo As strTrigActInfo) As Boolean
        Function TriggerTrue(ByVal TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasTriggers As Boolean
        ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerConfigured(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function TriggerReferencesDevice(ByVal TrigInfo As strTrigActInfo, ByVal dvRef As Integer) As Boolean
        Function TriggerFormatUI(ByVal TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfo As strTrigActInfo) As strMultiReturn
        ReadOnly Property TriggerCount() As Integer

    End Interface

End Namespace
