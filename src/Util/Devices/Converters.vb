' Builds modern SDK HsDevice and HsFeature objects from a legacy DeviceClass by copying its fields
' across one to one. Features also get status controls and graphics rebuilt from the legacy pairs
' through the Controls and Graphics modules, plus display settings, an image and a displayed
' status worked out from the finished feature. Both methods call RevertChanges last, so the
' property sets made here are not kept as pending changes.
Imports HomeSeerUtil.Devices.Util

Namespace Util.Devices
''' <summary>
''' Class members and methods which convert older inheritance model to our interpretation of the new device (prior to server ability to store ourselves)
''' </summary>
Public Module Converters

    ''' <summary>
    ''' Converts a Device to a Modern Device
    ''' </summary>
    ''' <param name="ind"></param>
    ''' <returns>An HsDevice (Modern Classes)</returns>
    Public Function ToModernDevice(ind As Classes.DeviceClass) As HomeSeer.PluginSdk.Devices.HsDevice
        ' AssociatedDevices is copied into a new HashSet, so a repeated ref in the legacy array
        ' ends up only once. DisplayedStatus is left as Nothing for devices, while features
        ' compute it from their controls and graphics.
        Dim dev As New HomeSeer.PluginSdk.Devices.HsDevice(ind.HSRef) With {
            .LastChange = ind.HSLast_Change,
            .Name = ind.HSName,
            .Value = ind.HSdevValue,
            .Status = ind.HSdevString,
            .StatusString = ind.HSdevString,
            .Address = ind.HSAddress,
            .Location = ind.HSLocation,
            .Location2 = ind.HSLocation2,
            .Interface = ind.HSInterface,
            .Relationship = ind.HSRelationship,
            .UserNote = ind.HSUserNote,
            .UserAccess = ind.HSUserAccess,
            .Misc = ind.Misc,
            .AssociatedDevices = New HashSet(Of Integer)(ind.HSAssociatedDevices),
            .VoiceCommand = ind.HSVoiceCommand,
            .IsValueInvalid = ind.InvalidValue,
            .TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(ind.HSDeviceType),
            .PlugExtraData = ind.HSPlugExtraData.ToModernType(),
            .Version = ind.Version,
            .DisplayedStatus = Nothing
        }
        ' The legacy type string is written onto the TypeInfo that ToModernType returned, which is
        ' why this happens after the initializer.
        dev.TypeInfo.Summary = ind.HSDevice_Type_String
        ' This must stay the last change, since any property set after it would be tracked as a
        ' pending change again.
        dev.RevertChanges()
        Return dev
    End Function


    ''' <summary>
    ''' Converts a Feature to a Modern Feature
    ''' </summary>
    ''' <param name="ind"></param>
    ''' <returns>An HsFeature (Modern Classes)</returns>
    Public Function ToModernFeature(ind As Classes.DeviceClass) As HomeSeer.PluginSdk.Devices.HsFeature
        ' The fields are copied the same way as in ToModernDevice, but DisplayedStatus is left out
        ' here because it can only be computed once the controls, graphics and image below are in
        ' place.
        Dim feature As New HomeSeer.PluginSdk.Devices.HsFeature(ind.HSRef) With {
            .LastChange = ind.HSLast_Change,
            .Name = ind.HSName,
            .Value = ind.HSdevValue,
            .Status = ind.HSdevString,
            .StatusString = ind.HSdevString,
            .Address = ind.HSAddress,
            .Location = ind.HSLocation,
            .Location2 = ind.HSLocation2,
            .Interface = ind.HSInterface,
            .Relationship = ind.HSRelationship,
            .UserNote = ind.HSUserNote,
            .UserAccess = ind.HSUserAccess,
            .Misc = ind.Misc,
            .AssociatedDevices = New HashSet(Of Integer)(ind.HSAssociatedDevices),
            .VoiceCommand = ind.HSVoiceCommand,
            .IsValueInvalid = ind.InvalidValue,
            .TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(ind.HSDeviceType),
            .PlugExtraData = ind.HSPlugExtraData.ToModernType(),
            .Version = ind.Version
        }
        feature.TypeInfo.Summary = ind.HSDevice_Type_String

        ' A missing or empty legacy array gives an empty list rather than Nothing, and any
        ' exception while copying falls back to the same empty list.
        Try
            If ind.HSAdditionalDisplayData Is Nothing OrElse ind.HSAdditionalDisplayData.Length = 0 Then
                feature.AdditionalStatusData = New List(Of String)
            Else
                feature.AdditionalStatusData = ind.HSAdditionalDisplayData?.ToList()
            End If
        Catch
            feature.AdditionalStatusData = New List(Of String)
        End Try

        'Handle control pairs
        feature.AddStatusControls(Util.Devices.Controls.GetStatusControlCollection(ind))
        ' The controls come only from control-type pairs. The graphics merge status-type pairs
        ' with the VGPairs, so a pair of the "both" kind feeds both collections.
        feature.AddStatusGraphics(Util.Devices.Graphics.GetStatusGraphicCollection(ind))
        feature.SetDisplayPriority(ind.DisplayIndex)
        feature.DisplayType = CType(ind.DisplayType, HomeSeer.PluginSdk.Devices.EFeatureDisplayType)
        ' The image is looked up in the legacy graphic pairs by the current value, not taken from
        ' the StatusGraphics just added.
        feature.Image = ind.VGPairs.GetGraphic(ind.HSdevValue)
        ' The displayed status is derived from the feature itself, so it has to follow the value,
        ' controls, graphics and image being set.
        feature.DisplayedStatus = Util.Devices.Status.GetStatusForFeature(feature)
        feature.RevertChanges()
        Return feature
    End Function

End Module
End Namespace
