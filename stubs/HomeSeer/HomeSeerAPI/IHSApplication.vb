' Stand-in for HomeSeer's HomeSeerAPI library (not the real library): the interfaces a plug-in calls
' HomeSeer through (the global objects hs and callback). HSCF's stand-in host implements both.

Namespace HomeSeerAPI

    ''' <summary>HomeSeer's application interface as the plug-in uses it.</summary>
    Public Interface IHSApplication

        ''' <summary>Hands the named plug-in (already attached by its HSCF clients) to HomeSeer, which
        ''' then starts it (InitIO). Returns "" on success, otherwise the reason.</summary>
        Function Connect(pluginName As String, instance As String) As String

        Function GetAppPath() As String
        Sub WriteLog(logType As String, message As String)

        ' INI files in <app path>/Config/
        Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String
        Sub SaveINISetting(section As String, key As String, value As String, fileName As String)
        ''' <summary>The section's "key=value" entries, separated by vbNullChar ("" when none).</summary>
        Function GetINISection(section As String, fileName As String) As String

        ' Devices
        Function NewDeviceRef(name As String) As Integer
        Function GetDeviceByRef(ref As Integer) As Global.Scheduler.Classes.DeviceClass
        Function GetDeviceEnumerator() As Global.Scheduler.Classes.clsDeviceEnumeration
        Function DeviceExistsRef(ref As Integer) As Boolean
        ''' <summary>The ref of the device with this code, or -1.</summary>
        Function DeviceExistsCode(code As String) As Integer
        ''' <summary>The ref of the device with this address, or -1.</summary>
        Function DeviceExistsAddress(address As String, caseSensitive As Boolean) As Integer
        Function DeleteDevice(ref As Integer) As Boolean
        Sub SaveEventsDevices()

        Function DeviceValue(ref As Integer) As Double
        Sub SetDeviceValueByRef(ref As Integer, value As Double, trigger As Boolean)
        Function DeviceString(ref As Integer) As String
        Sub SetDeviceString(ref As Integer, value As String, reset As Boolean)
        Function DeviceLastChangeRef(ref As Integer) As Date
        Sub SetDeviceLastChange(ref As Integer, changed As Date)

        Function DeviceVSP_AddPair(ref As Integer, pair As VSVGPairs.VSPair) As Boolean
        Function DeviceVGP_AddPair(ref As Integer, pair As VSVGPairs.VGPair) As Boolean
        Sub DeviceVSP_ClearAll(ref As Integer, confirm As Boolean)
        Sub DeviceVGP_ClearAll(ref As Integer, confirm As Boolean)
        ''' <summary>The status text the device's pairs give for a value ("" when no pair matches).</summary>
        Function DeviceVSP_GetStatus(ref As Integer, value As Double, statusControl As ePairStatusControl) As String

        Function CAPIGetControl(ref As Integer) As CAPI.CAPIControl()
        Sub CAPIControlHandler(control As CAPI.CAPIControl)

        Function RunScriptFunc(scriptName As String, functionName As String, param As Object, wait As Boolean, singleInstance As Boolean) As Object
        ''' <summary>The paths of all files under a folder, comma separated.</summary>
        Function RecurseFiles(path As String) As String

        ' Web pages
        Function RegisterPage(pageName As String, plugInName As String, instance As String) As String
        Function GetPageHeader(pageName As String, title As String, headExtra As String, bodyExtra As String, hideMenu As Boolean, noHeader As Boolean, noFooter As Boolean, hideTitle As Boolean, noBodyTag As Boolean) As String
        Function GetPageFooter(noEndTags As Boolean) As String

    End Interface

    ''' <summary>HomeSeer's callback interface as the plug-in uses it.</summary>
    Public Interface IAppCallbackAPI

        Sub RegisterEventCB(eventType As Enums.HSEvent, plugInName As String, instance As String)
        Sub RegisterLink(page As WebPageDesc)
        Sub RegisterConfigLink(page As WebPageDesc)
        Function GetTriggers(plugInName As String) As IPlugInAPI.strTrigActInfo()
        Function GetActions(plugInName As String) As IPlugInAPI.strTrigActInfo()
        Sub TriggerFire(plugInName As String, info As IPlugInAPI.strTrigActInfo)

    End Interface

End Namespace
