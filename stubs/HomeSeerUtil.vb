' Stands in for the maker's HomeSeerUtil library, which cannot be had here.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Events
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Global.HomeSeerUtil

    ''' <summary>
    ''' Turns the legacy plug-in types into the newer ones and back, field for field.
    ''' </summary>
    Public Module PluginLegacyTypeUtil

        Public Function ToModernType(info As IPlugInAPI.strTrigActInfo) As TrigActInfo
            Return New TrigActInfo With {
                .UID = info.UID,
                .evRef = info.evRef,
                .TANumber = info.TANumber,
                .SubTANumber = info.SubTANumber,
                .DataIn = info.DataIn,
                .Instance = info.Instance
            }
        End Function

        Public Function ToModernType(info As DeviceTypeInfo_m.DeviceTypeInfo) As HomeSeer.PluginSdk.Devices.TypeInfo
            Dim t As New HomeSeer.PluginSdk.Devices.TypeInfo
            If info IsNot Nothing Then
                t.ApiType = info.Device_API
                t.DeviceType = info.Device_Type
            End If
            Return t
        End Function

        <Extension()>
        Public Function ToLegacyType(info As TrigActInfo) As IPlugInAPI.strTrigActInfo
            Dim l As New IPlugInAPI.strTrigActInfo
            If info Is Nothing Then Return l
            l.UID = info.UID
            l.evRef = info.evRef
            l.TANumber = info.TANumber
            l.SubTANumber = info.SubTANumber
            l.DataIn = info.DataIn
            l.Instance = info.Instance
            Return l
        End Function

        ''' <summary>
        ''' DataOut is the data of the returned trigger or action.
        ''' </summary>
        <Extension()>
        Public Function ToLegacyType(data As EventUpdateReturnData) As IPlugInAPI.strMultiReturn
            Dim l As New IPlugInAPI.strMultiReturn
            If data Is Nothing Then Return l
            l.sResult = data.Result
            l.TrigActInfo = data.TrigActInfo.ToLegacyType()
            l.DataOut = data.TrigActInfo?.DataIn
            Return l
        End Function

        <Extension()>
        Public Function ToLegacyType(status As PluginStatus) As IPlugInAPI.strInterfaceStatus
            Dim l As New IPlugInAPI.strInterfaceStatus
            If status Is Nothing Then Return l
            l.intStatus = status.Status
            l.sStatus = status.StatusText
            Return l
        End Function

    End Module

End Namespace

Namespace Global.HomeSeerUtil.NotificationManager

    ''' <summary>
    ''' The kinds of notification; the values are counted from 0.
    ''' </summary>
    Public Enum NotificationCategory
        Info = 0
        Warning = 1
        [Error] = 2
        Alarm = 3
    End Enum

End Namespace

Namespace Global.HomeSeerUtil.Util

    Public NotInheritable Class DataEncoding

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads an object back from base64 of its JSON text (UTF-8). A Serializable type (the pair
        ''' lists) is read by its fields, with the type names the JSON carries for its items.
        ''' </summary>
        Public Shared Function FromBase64String(Of T)(data As String) As T
            Dim json As String = Encoding.UTF8.GetString(Convert.FromBase64String(data))
            Return JsonConvert.DeserializeObject(Of T)(json, New JsonSerializerSettings With {
                .TypeNameHandling = TypeNameHandling.Auto,
                .ContractResolver = New Serialization.DefaultContractResolver With {.IgnoreSerializableAttribute = False}})
        End Function

    End Class

End Namespace
