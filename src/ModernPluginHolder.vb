' Adapts a plugin written against the newer SDK's IPlugin interface to the older holder contract,
' so the host can drive it through the same calls it uses for other plugins. Each override
' forwards to PluginInterface, converting legacy trigger and action info to TrigActInfo on the way
' in and converting results back with ToLegacyType on the way out. When no interface is held, the
' null-conditional calls yield Nothing and If supplies a default, such as 0, False, or an empty
' legacy structure. Some answers are fixed here rather than asked of the plugin, such as multiple
' instances, adding devices, generic callbacks and the old device config pages.
Imports System.Collections.Specialized
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports HomeSeerUtil
Imports Scheduler.Classes

Public Class ModernPluginHolder
    Inherits AbstractPluginHolder

    ''' <summary>
    ''' The wrapped plugin; Nothing means no plugin is attached, and each forwarding method below
    ''' checks it before calling.
    ''' </summary>
    Public PluginInterface As IPlugin
    ''' <summary>
    ''' Neither cache is read or written in this class; the page cache starts empty for each holder
    ''' and is keyed by an Integer.
    ''' </summary>
    Public SettingsCollectionCache As SettingsCollection
    Public DeviceConfigPageCache As New Dictionary(Of Integer, Page)

    Public Overrides Function GetInterface() As Object
        Return PluginInterface
    End Function

    Public Overrides Function HasNoInterface() As Boolean
        Return PluginInterface Is Nothing
    End Function

    Public Overrides Function AccessLevel() As Integer
        ' With no interface, the null-conditional yields Nothing, and If supplies 0 for the
        ' Integer result.
        Return If(PluginInterface?.AccessLevel, 0)
    End Function

    Public Overrides Function ActionCount() As Integer
        Return If(PluginInterface?.ActionCount, 0)
    End Function

    Public Overrides Function ActionName(actionNumber As Integer) As String
        Return PluginInterface?.GetActionNameByNumber(actionNumber)
    End Function

    Public Overrides Function ActionBuildUI(unique As String, actInfo As IPlugInAPI.strTrigActInfo) As String
        ' Only a non-Nothing argument is converted; otherwise Nothing is passed to the plugin as
        ' its TrigActInfo.
        Dim modernActInfo As TrigActInfo = Nothing
        If Not IsNothing(actInfo) Then
            modernActInfo = PluginLegacyTypeUtil.ToModernType(actInfo)
        End If

        ' The unique string is not forwarded; the plugin builds its UI from the converted info
        ' alone.
        Return PluginInterface?.ActionBuildUI(modernActInfo)
    End Function

    Public Overrides Function ActionConfigured(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim modernActInfo As TrigActInfo = Nothing
        If Not IsNothing(actInfo) Then
            modernActInfo = PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return If(PluginInterface?.ActionConfigured(modernActInfo), False)
    End Function

    Public Overrides Function ActionFormatUI(actInfo As IPlugInAPI.strTrigActInfo) As String
        Dim modernActInfo As TrigActInfo = Nothing
        If Not IsNothing(actInfo) Then
            modernActInfo = PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return PluginInterface?.ActionFormatUI(modernActInfo)
    End Function

    Public Overrides Function ActionProcessPostUI(postData As NameValueCollection, actInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        ' NameValueCollection keeps one entry per key and joins repeated values with commas, so a
        ' field posted twice as "1" and "2" reaches the plugin as one entry "1,2".
        Dim modernDict = New Dictionary(Of String, String)
        For Each key As String In postData.AllKeys
            modernDict.Add(key, postData(key))
        Next
        Dim modernActInfo As TrigActInfo = Nothing
        If Not IsNothing(actInfo) Then
            modernActInfo = PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        ' If there is no interface, the whole call chain yields Nothing and a new, empty
        ' strMultiReturn is returned instead.
        Return If(PluginInterface?.ActionProcessPostUI(modernDict, modernActInfo).ToLegacyType(), New IPlugInAPI.strMultiReturn)
    End Function

    Public Overrides Function ActionReferencesDevice(actInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Dim modernActInfo As TrigActInfo = Nothing
        If Not IsNothing(actInfo) Then
            modernActInfo = PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return If(PluginInterface?.ActionReferencesDevice(modernActInfo, devRef), False)
    End Function

    Public Overrides Function HandleAction(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim modernActInfo As TrigActInfo = Nothing
        If Not IsNothing(actInfo) Then
            modernActInfo = PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return If(PluginInterface?.HandleAction(modernActInfo), False)
    End Function

    Public Overrides Function HasTriggers() As Boolean
        ' An explicit check is used here because comparing a missing count to zero would not give
        ' a plain False.
        If PluginInterface Is Nothing Then Return False
        Return PluginInterface.TriggerCount > 0
    End Function

    Public Overrides Function TriggerCount() As Integer
        Return If(PluginInterface?.TriggerCount, 0)
    End Function

    Public Overrides Function TriggerName(triggerNumber As Integer) As String
        Return PluginInterface?.GetTriggerNameByNumber(triggerNumber)
    End Function

    Public Overrides Function HasConditions(triggerNumber As Integer) As Boolean
        Return If(PluginInterface?.TriggerCanBeCondition(triggerNumber), False)
    End Function

    Public Overrides Function SubTriggerCount(triggerNumber As Integer) As Integer
        Return If(PluginInterface?.GetSubTriggerCount(triggerNumber), 0)
    End Function

    Public Overrides Function SubTriggerName(triggerNumber As Integer,
                                             subTriggerNumber As Integer) As String
        Return PluginInterface?.GetSubTriggerNameByNumber(triggerNumber, subTriggerNumber)
    End Function

    Public Overrides Function TriggerConfigured(trigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim modernTrigInfo As TrigActInfo = Nothing
        If Not IsNothing(trigInfo) Then
            modernTrigInfo = PluginLegacyTypeUtil.ToModernType(trigInfo)
        End If

        ' The legacy "configured" question maps to the SDK's IsTriggerConfigValid.
        Return If(PluginInterface?.IsTriggerConfigValid(modernTrigInfo), False)
    End Function

    Public Overrides Function TriggerBuildUI(unique As String, trigInfo As IPlugInAPI.strTrigActInfo) As String
        Dim modernTrigInfo As TrigActInfo = Nothing
        If Not IsNothing(trigInfo) Then
            modernTrigInfo = PluginLegacyTypeUtil.ToModernType(trigInfo)
        End If
        ' As with actions, the unique string is dropped.
        Return PluginInterface?.TriggerBuildUI(modernTrigInfo)
    End Function

    Public Overrides Function TriggerProcessPostUI(postData As NameValueCollection,
                                                   trigInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Dim modernDict = New Dictionary(Of String, String)
        ' Same key flattening as in ActionProcessPostUI: repeated values arrive as one
        ' comma-joined string.
        For Each key As String In postData.AllKeys
            modernDict.Add(key, postData(key))
        Next
        Dim modernTrigInfo As TrigActInfo = Nothing
        If Not IsNothing(trigInfo) Then
            modernTrigInfo = PluginLegacyTypeUtil.ToModernType(trigInfo)
        End If
        Return If(PluginInterface?.TriggerProcessPostUI(modernDict, modernTrigInfo).ToLegacyType(), New IPlugInAPI.strMultiReturn)
    End Function

    Public Overrides Function TriggerFormatUI(trigInfo As IPlugInAPI.strTrigActInfo) As String
        Dim modernTrigInfo As TrigActInfo = Nothing
        If Not IsNothing(trigInfo) Then
            modernTrigInfo = PluginLegacyTypeUtil.ToModernType(trigInfo)
        End If
        Return PluginInterface?.TriggerFormatUI(modernTrigInfo)
    End Function

    Public Overrides Function TriggerReferencesDevice(trigInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Dim modernTrigInfo As TrigActInfo = Nothing
        If Not IsNothing(trigInfo) Then
            modernTrigInfo = PluginLegacyTypeUtil.ToModernType(trigInfo)
        End If
        ' The reference is passed to TriggerReferencesDeviceOrFeature, so the plugin decides
        ' whether it matches a device or a feature.
        Return If(PluginInterface?.TriggerReferencesDeviceOrFeature(modernTrigInfo, devRef), False)
    End Function

    Public Overrides Function TriggerTrue(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        Dim modernTrigInfo As TrigActInfo = Nothing
        If Not IsNothing(trigInfo) Then
            modernTrigInfo = PluginLegacyTypeUtil.ToModernType(trigInfo)
        End If
        ' isCondition is passed on, so one plugin method answers both as a trigger and as a
        ' condition.
        Return If(PluginInterface?.TriggerTrue(modernTrigInfo, isCondition), False)
    End Function

    Public Overrides Function LoadCapabilities() As Integer
        ' Every call sets the inherited Capabilities field to CA_IO, stores it, and returns it;
        ' nothing about the plugin changes this value.
        Capabilities = HSPI_HSTOUCH.CA_IO
        Return Capabilities
    End Function

    Public Overrides Function RaisesGenericCallbacks() As Boolean
        Return False
    End Function

    Public Overrides Function InitIO(portNumber As String) As String
        Try
            ' portNumber is ignored. A missing interface gives Nothing, which If treats as False,
            ' so both that case and a False result return "Unknown Error". An empty string means
            ' success, and an exception is turned into its message instead of being rethrown.
            If PluginInterface?.InitIO() Then Return ""
            Return "Unknown Error"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Overrides Sub ShutdownIO()
        PluginInterface?.ShutdownIO()
    End Sub

    Public Overrides Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
        ' With no interface, a default strInterfaceStatus is returned.
        Return If(PluginInterface?.OnStatusCheck().ToLegacyType(), New IPlugInAPI.strInterfaceStatus)
    End Function

    Public Overrides Function Name() As String
        Return PluginInterface?.Name
    End Function

    Public Overrides Function SupportsMultipleInstances() As Boolean
        Return False
    End Function

    Public Overrides Function SupportsMultipleInstancesSingleEXE() As Boolean
        Return False
    End Function

    Public Overrides Function PollDevice(deviceRef As Integer) As IPlugInAPI.PollResultInfo
        Dim result As New IPlugInAPI.PollResultInfo
        ' Result comes from the plugin's UpdateStatusNow, or 0 with no interface. The value is
        ' then read from the host's device list, using "K" plus the reference as the key. For
        ' example, reference 42 looks up "K42".
        result.Result = If(PluginInterface?.UpdateStatusNow(deviceRef), 0)
        Try
            Dim dv As DeviceClass = Global_Lists.DeviceListSync("K" & deviceRef.ToString())
            result.Value = dv.HSdevValue
        Catch ex As Exception
            Global_Utils.WriteMon(ELogType.Error.ToString, ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        Return result
    End Function

    Public Overrides Sub SetIOMulti(data As List(Of CAPI.CAPIControl))
        Dim modernData As New List(Of ControlEvent)
        ' Controls are converted in order before the interface is checked, so the conversion runs
        ' even when no plugin is attached.
        For Each datum As CAPI.CAPIControl In data
            modernData.Add(HomeSeerUtil.Devices.Util.Controls.ToControlEvent(datum))
        Next
        PluginInterface?.SetIOMulti(modernData)
    End Sub

    Public Overrides Function SupportsConfigDeviceAll() As Boolean
        ' Both config-device flags come from the plugin, while SupportsAddDevice below is fixed at
        ' False.
        Return If(PluginInterface?.SupportsConfigDeviceAll, False)
    End Function

    Public Overrides Function SupportsConfigDevice() As Boolean
        Return If(PluginInterface?.SupportsConfigDevice, False)
    End Function

    Public Overrides Function SupportsAddDevice() As Boolean
        Return False
    End Function

    Public Overrides Function PluginFunction(func As String, params() As Object) As Object
        Return PluginInterface?.PluginFunction(func, params)
    End Function

    Public Overrides Function PluginPropertyGet(propName As String, params() As Object) As Object
        ' params is accepted but not forwarded; only the property name reaches the plugin.
        Return PluginInterface?.PluginPropertyGet(propName)
    End Function

    Public Overrides Sub PluginPropertySet(propName As String, value As Object)
        PluginInterface?.PluginPropertySet(propName, value)
    End Sub

    Public Overrides Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String
        ' The legacy config page path is not used for these plugins: the page is always empty, and
        ' a post always answers DoneAndCancel.
        Return ""
    End Function

    Public Overrides Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn
        Return HomeSeerAPI.Enums.ConfigDevicePostReturn.DoneAndCancel
    End Function

    Public Overrides Sub HSEvent(eventType As HomeSeerAPI.Enums.HSEvent, params() As Object)
        ' The legacy event type is converted to the SDK's HSEvent enum through Enum.Parse before
        ' the plugin is called; Enum.Parse throws if the value matches no SDK member. The params
        ' array is passed on as is.
        PluginInterface?.HsEvent(CType([Enum].Parse(GetType(HomeSeer.PluginSdk.Constants.HSEvent), eventType), HomeSeer.PluginSdk.Constants.HSEvent),
            params)
    End Sub

    Public Overrides Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        PluginInterface?.SpeakIn(device, txt, w, host)
    End Sub

    Public Overrides Sub ClearInterface()
        ' Once cleared, HasNoInterface returns True, and every forwarding method returns its
        ' default or does nothing.
        PluginInterface = Nothing
    End Sub

    Public Overrides Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
        ' This reports False when no interface is held, so no JUI page is offered for the device.
        Return If(PluginInterface?.HasJuiDeviceConfigPage(deviceRef), False)
    End Function
End Class
