' Stands in for the maker's HomeSeer.PluginSdk library, which cannot be had here.
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Events

Namespace Global.HomeSeer.PluginSdk

    ''' <summary>
    ''' A plug-in written against the newer interface.
    ''' </summary>
    Public Interface IPlugin
        ''' <summary>
        ''' Only part of the SDK's IPlugin is declared here. The SDK interface also has members such
        ''' as Id, HasSettings and GetJuiDeviceConfigPage.
        ''' </summary>
        ReadOnly Property AccessLevel As Integer
        ReadOnly Property ActionCount As Integer
        ReadOnly Property TriggerCount As Integer
        ReadOnly Property Name As String
        ReadOnly Property SupportsConfigDevice As Boolean
        ReadOnly Property SupportsConfigDeviceAll As Boolean

        Function GetActionNameByNumber(actionNumber As Integer) As String
        Function GetTriggerNameByNumber(triggerNumber As Integer) As String
        Function TriggerCanBeCondition(triggerNumber As Integer) As Boolean
        Function GetSubTriggerCount(triggerNumber As Integer) As Integer
        Function GetSubTriggerNameByNumber(triggerNumber As Integer, subTriggerNumber As Integer) As String

        Function ActionBuildUI(actInfo As TrigActInfo) As String
        Function ActionConfigured(actInfo As TrigActInfo) As Boolean
        Function ActionFormatUI(actInfo As TrigActInfo) As String
        Function ActionProcessPostUI(changes As Dictionary(Of String, String), actInfo As TrigActInfo) As EventUpdateReturnData
        Function ActionReferencesDevice(actInfo As TrigActInfo, devOrFeatRef As Integer) As Boolean
        Function HandleAction(actInfo As TrigActInfo) As Boolean

        Function IsTriggerConfigValid(trigInfo As TrigActInfo) As Boolean
        Function TriggerBuildUI(trigInfo As TrigActInfo) As String
        Function TriggerProcessPostUI(changes As Dictionary(Of String, String), trigInfo As TrigActInfo) As EventUpdateReturnData
        Function TriggerFormatUI(trigInfo As TrigActInfo) As String
        Function TriggerReferencesDeviceOrFeature(trigInfo As TrigActInfo, devOrFeatRef As Integer) As Boolean
        Function TriggerTrue(trigInfo As TrigActInfo, isCondition As Boolean) As Boolean

        Function InitIO() As Boolean
        Sub ShutdownIO()
        Function OnStatusCheck() As PluginStatus
        Function UpdateStatusNow(devOrFeatRef As Integer) As Integer
        Sub SetIOMulti(colSend As List(Of ControlEvent))

        Function PluginFunction(procName As String, params() As Object) As Object
        Function PluginPropertyGet(propName As String) As Object
        Sub PluginPropertySet(propName As String, value As Object)
        Sub HsEvent(eventType As Constants.HSEvent, params() As Object)
        Sub SpeakIn(speakDevice As Integer, spokenText As String, wait As Boolean, host As String)
        Function HasJuiDeviceConfigPage(devOrFeatRef As Integer) As Boolean
    End Interface

    ''' <summary>
    ''' What a plug-in reports about its own state.
    ''' </summary>
    Public Class PluginStatus
        ''' <summary>
        ''' Status is a plain Integer here. The SDK's PluginStatus holds an EPluginStatus value and
        ''' is usually built through static methods such as PluginStatus.Ok().
        ''' </summary>
        Public Property Status As Integer
        Public Property StatusText As String = ""
    End Class

End Namespace

Namespace Global.HomeSeer.PluginSdk.Constants

    ''' <summary>
    ''' Same names and values as HomeSeerAPI.Enums.HSEvent.
    ''' </summary>
    Public Enum HSEvent
        ''' <summary>
        ''' Only four event types are declared here; the SDK's HSEvent has many more.
        ''' </summary>
        VALUE_CHANGE = 1
        STRING_CHANGE = 2
        CONFIG_CHANGE = 3
        SETUP_CHANGE = 4
    End Enum

End Namespace

Namespace Global.HomeSeer.PluginSdk.Logging

    Public Enum ELogType
        [Error] = 0
        Warning = 1
    End Enum

End Namespace

Namespace Global.HomeSeer.PluginSdk.Events

    ''' <summary>
    ''' The trigger or action a plug-in call is about.
    ''' </summary>
    Public Class TrigActInfo
        Public Property UID As Integer
        Public Property evRef As Integer
        Public Property TANumber As Integer
        Public Property SubTANumber As Integer
        Public Property DataIn As Byte()
        Public Property Instance As String = ""
    End Class

    ''' <summary>
    ''' A plug-in's answer to posted trigger or action settings: a message for the user and the
    ''' updated trigger or action, whose DataIn holds the new data.
    ''' </summary>
    Public Class EventUpdateReturnData
        Public Property Result As String = ""
        Public Property TrigActInfo As TrigActInfo
    End Class

End Namespace

Namespace Global.HomeSeer.PluginSdk.Systems

    Public Enum EConfigChangeTarget
        Device = 0
        [Event] = 1
    End Enum

    Public Enum EConfigChangeAction
        Removed = 2
        Change = 3
    End Enum

End Namespace
