' Stands in for the maker's HomeSeerAPI library, which cannot be had here.
Imports System.Collections.Specialized

Namespace Global.HomeSeerAPI

    Public Enum ePairStatusControl
        Status = 1
        Control = 2
        Both = 3
    End Enum

    Public Enum ePairControlUse
        Not_Specified = 0
        _On = 1
        _Off = 2
        _Dim = 3
        ''' <summary>
        ''' HomeSeer's own ePairControlUse goes on past _On_Alternate with many more uses, such as
        ''' media and thermostat controls; this stub defines only these five.
        ''' </summary>
        _On_Alternate = 4
    End Enum

    Public Class Enums

        ''' <summary>
        ''' A device (Parent_Root) lists its features; a feature (Child) lists its device first.
        ''' ControlPoint is the name callers use for a feature when they look up its device.
        ''' </summary>
        Public Enum eRelationship
            Not_Set = 0
            StandAlone = 1
            Parent_Root = 2
            Child = 3
            ControlPoint = Child
        End Enum

        <Flags()>
        Public Enum dvMISC
            PLUGIN = 1
            SHOW_VALUES = 2
            STATUS_ONLY = 4
            NO_GRAPHICS_DISPLAY = 262144
            NO_STATUS_DISPLAY = 524288
        End Enum

        ''' <summary>
        ''' Event kinds handed to a plug-in. HomeSeer.PluginSdk.Constants.HSEvent holds the same
        ''' names with the same values.
        ''' </summary>
        Public Enum HSEvent
            VALUE_CHANGE = 1
            STRING_CHANGE = 2
            CONFIG_CHANGE = 3
            SETUP_CHANGE = 4
        End Enum

        Public Enum ConfigDevicePostReturn
            ''' <summary>
            ''' HomeSeer's enum also has other returns, such as DoneAndSave; this stub defines only
            ''' DoneAndCancel.
            ''' </summary>
            DoneAndCancel = 0
        End Enum

        Public Enum REGISTRATION_MODES
            NOT_REGISTERED = 0
            REGISTERED = 1
            TRIAL = 2
            ALWAYS_REGISTERED = 3
        End Enum

        Public Enum enumVCMDType
            Text = 0
        End Enum

        Public Enum CAPIControlType
            Values = 0
            Single_Text_from_List = 1
            List_Text_from_List = 2
            Button_Script = 3
            Color_Picker = 4
        End Enum

        Public Enum eDeviceProperty
            AdditionalDisplayData
            Address
            AssociatedDevice_Add
            AssociatedDevice_ClearAll
            AssociatedDevice_Remove
            Attention
            Can_Dim
            Code
            DeviceType
            Device_Type_String
            Image
            ImageLarge
            [Interface]
            InterfaceInstance
            Last_Change
            LinkedDevice
            Location
            Location2
            MISC_Clear
            MISC_Set
            Name
            OLD_values
            PlugExtraData
            Ref
            Relationship
            ScaleText
            ScriptFunc
            ScriptName
            Status_Support
            StringSelected
            UserAccess
            UserNote
            VoiceCommand
        End Enum

    End Class

    Public Class DeviceTypeInfo_m

        <Serializable()>
        Public Class DeviceTypeInfo

            Public Enum eDeviceAPI
                No_API = 0
                Plug_In = 1
                Thermostat = 2
                Media = 3
                Security = 4
            End Enum

            Public Device_API As eDeviceAPI
            ''' <summary>
            ''' HomeSeer's DeviceTypeInfo also carries a device subtype and its description; this
            ''' stub keeps only the API kind and the type number.
            ''' </summary>
            Public Device_Type As Integer
        End Class

    End Class

    Public Class PlugExtraData

        ''' <summary>
        ''' Data a plug-in keeps with a device: named entries and a list of unnamed ones.
        ''' </summary>
        <Serializable()>
        Public Class clsPlugExtraData
            ''' <summary>
            ''' HomeSeer's clsPlugExtraData keeps its entries private behind methods such as
            ''' AddNamed and GetNamed; this stub exposes them as public collections.
            ''' </summary>
            Public NamedData As New Dictionary(Of String, Object)
            Public UnNamedData As New List(Of Object)
        End Class

    End Class

    ''' <summary>
    ''' The server seen from a client: reads a device and sets its properties.
    ''' </summary>
    Public Interface IHSApplication
        ''' <summary>
        ''' HomeSeer's IHSApplication declares many more members, such as logging and device value
        ''' calls; this stub declares only the device lookup and these property setters.
        ''' </summary>
        Function GetDeviceByRef(dvRef As Integer) As Object
        Sub DeviceProperty_String(dvRef As Integer, prop As Enums.eDeviceProperty, value As String)
        Sub DeviceProperty_Int(dvRef As Integer, prop As Enums.eDeviceProperty, value As Integer)
        Sub DeviceProperty_Boolean(dvRef As Integer, prop As Enums.eDeviceProperty, value As Boolean)
        Sub DeviceProperty_Date(dvRef As Integer, prop As Enums.eDeviceProperty, value As Date)
        Sub DeviceProperty_StrArray(dvRef As Integer, prop As Enums.eDeviceProperty, value As String())
        Sub DeviceProperty_DevType(dvRef As Integer, prop As Enums.eDeviceProperty, value As DeviceTypeInfo_m.DeviceTypeInfo)
        Sub DeviceProperty_PlugData(dvRef As Integer, prop As Enums.eDeviceProperty, value As PlugExtraData.clsPlugExtraData)
        Sub DeviceProperty_dvMISC(dvRef As Integer, prop As Enums.eDeviceProperty, value As Enums.dvMISC)
    End Interface

    ''' <summary>
    ''' Types a legacy plug-in exchanges with the server.
    ''' </summary>
    Public Interface IPlugInAPI

        <Serializable()>
        Structure strTrigActInfo
            Public UID As Integer
            Public evRef As Integer
            Public TANumber As Integer
            Public SubTANumber As Integer
            Public DataIn As Byte()
            Public Instance As String
        End Structure

        Structure strMultiReturn
            Public sResult As String
            Public DataOut As Byte()
            Public TrigActInfo As strTrigActInfo
        End Structure

        Structure strInterfaceStatus
            Public intStatus As Integer
            Public sStatus As String
        End Structure

        Class PollResultInfo
            Public Result As Integer
            Public Value As Double
        End Class

    End Interface

    ''' <summary>
    ''' A legacy plug-in as the server calls it.
    ''' </summary>
    Public Interface IAllRemoteAPI
        Function AccessLevel() As Integer
        Function ActionBuildUI(sUnique As String, ActInfo As IPlugInAPI.strTrigActInfo) As String
        Function ActionConfigured(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Function ActionCount() As Integer
        Function ActionFormatUI(ActInfo As IPlugInAPI.strTrigActInfo) As String
        Function ActionProcessPostUI(PostData As NameValueCollection, TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Function ActionReferencesDevice(ActInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean
        Function Capabilities() As Integer
        Function ConfigDevice(dvRef As Integer, user As String, userRights As Integer, newDevice As Boolean) As String
        Function ConfigDevicePost(dvRef As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn
        Function HandleAction(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Function InitIO(port As String) As String
        Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
        Function PluginFunction(procName As String, parms() As Object) As Object
        Function PluginPropertyGet(procName As String, parms() As Object) As Object
        Function PollDevice(dvRef As Integer) As IPlugInAPI.PollResultInfo
        Function RaisesGenericCallbacks() As Boolean
        Function SupportsAddDevice() As Boolean
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function SupportsMultipleInstances() As Boolean
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        Function TriggerBuildUI(sUnique As String, TrigInfo As IPlugInAPI.strTrigActInfo) As String
        Function TriggerFormatUI(TrigInfo As IPlugInAPI.strTrigActInfo) As String
        Function TriggerProcessPostUI(PostData As NameValueCollection, TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Function TriggerReferencesDevice(TrigInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean
        Function TriggerTrue(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Sub HSEvent(EventType As Enums.HSEvent, parms() As Object)
        Sub PluginPropertySet(procName As String, value As Object)
        Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))
        Sub ShutdownIO()
        Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        Property ActionAdvancedMode As Boolean
        ReadOnly Property ActionName(ActionNumber As Integer) As String
        Property Condition(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers As Boolean
        ReadOnly Property Name As String
        ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String
        ReadOnly Property TriggerConfigured(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        ReadOnly Property TriggerCount As Integer
        ReadOnly Property TriggerName(TriggerNumber As Integer) As String
    End Interface

End Namespace
