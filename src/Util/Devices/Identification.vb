Namespace Util.Devices
''' <summary>
''' Class members and methods which read various aspects of devices and returns values which identify them as being of a certain type.
''' </summary>
Public Module Identification

    ''' <summary>
    ''' Any relationship other than Device returns False. The overload below does the same for
    ''' modern devices.
    ''' </summary>
    Public Function IsDevice(dv As Classes.DeviceClass) As Boolean
        Select Case dv.HSRelationship
            Case Enums.eRelationship.Device
                Return True
        End Select
        Return False
    End Function

    Friend Function IsDevice(dv As HomeSeer.PluginSdk.Devices.AbstractHsDevice) As Boolean
        Select Case dv.Relationship
            Case Enums.eRelationship.Device
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Any relationship other than Feature returns False, including Device.
    ''' </summary>
    Public Function IsFeature(dv As Classes.DeviceClass) As Boolean
        Select Case dv.HSRelationship
            Case Enums.eRelationship.Feature
                Return True
        End Select
        Return False
    End Function

    Friend Function IsFeature(dv As HomeSeer.PluginSdk.Devices.AbstractHsDevice) As Boolean
        Select Case dv.Relationship
            Case Enums.eRelationship.Feature
                Return True
        End Select
        Return False
    End Function

End Module
End Namespace
