Namespace Util.Devices
''' <summary>
''' Class members and methods which read various aspects of devices and returns values which identify them as being of a certain type.
''' </summary>
Public Module Identification

    ''' <summary>
    ''' Any relationship other than Parent_Root (a device) returns False. The overload below does
    ''' the same for modern devices.
    ''' </summary>
    Public Function IsDevice(dv As Classes.DeviceClass) As Boolean
        Select Case dv.HSRelationship
            Case Enums.eRelationship.Parent_Root
                Return True
        End Select
        Return False
    End Function

    Friend Function IsDevice(dv As HomeSeer.PluginSdk.Devices.AbstractHsDevice) As Boolean
        Select Case dv.Relationship
            Case Enums.eRelationship.Parent_Root
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Any relationship other than Child (a feature) returns False, including Parent_Root.
    ''' </summary>
    Public Function IsFeature(dv As Classes.DeviceClass) As Boolean
        Select Case dv.HSRelationship
            Case Enums.eRelationship.Child
                Return True
        End Select
        Return False
    End Function

    Friend Function IsFeature(dv As HomeSeer.PluginSdk.Devices.AbstractHsDevice) As Boolean
        Select Case dv.Relationship
            Case Enums.eRelationship.Child
                Return True
        End Select
        Return False
    End Function

End Module
End Namespace
