Option Strict On

Imports HomeSeerAPI
Imports Scheduler.Classes.Model.Devices
Imports EProperty = HomeSeerAPI.Enums.eDeviceProperty

Namespace Classes
''' <summary>
''' Each setting has two forms. The HS member reads and writes the private field directly. The
''' member taking IHSApplication uses the field when Local() is true, and otherwise asks or tells
''' the server. A remote write does not update the local field, so a later read with hs = Nothing
''' still returns the old value. A remote read calls the same member on the server's copy with
''' Nothing for hs. That copy then returns its own field instead of calling out again. The private
''' fields are serialized with the instance, and that includes the queue of pending change names.
''' </summary>
<Serializable()> <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class DeviceClass

    ''' <summary>
    ''' True only when gInHomeSeer exists and holds exactly one entry. Nothing, an empty collection
    ''' or several entries all count as running outside the host, and then writes go to the server.
    ''' </summary>
    Private Function Local() As Boolean
        If gInHomeSeer Is Nothing Then Return False
        If gInHomeSeer.Count = 1 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Gets an actual device object from HomeSeer
    ''' </summary>
    ''' <param name="dvRef">The device reference</param>
    ''' <param name="hs">[NOT REQUIRED] The IHSApplication object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDev(ByVal dvRef As Integer, ByRef hs As IHSApplication) As DeviceClass
        If dvRef < 1 Then Return Nothing
        If hs Is Nothing Then Return Nothing
        Dim mydev As DeviceClass = Nothing
        Dim mydevObj As Object = Nothing
        Try
            mydevObj = hs.GetDeviceByRef(dvRef)
            If mydevObj IsNot Nothing Then mydev = CType(mydevObj, DeviceClass)
        Catch tEx As Exception
            mydev = Nothing
        End Try
        Return mydev
    End Function
#Region "Properties"

    Public Property HSButtons As String
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Default Public Property Buttons(ByVal hs As IHSApplication) As String
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property Version As Double
        Get
            Return mvarVersion
        End Get
        Set(value As Double)
            mvarVersion = value
        End Set
    End Property

    Public Property HSLinkedDevice As Integer
        Get
            Return mvarLinkedDevice
        End Get
        Set(value As Integer)
            mvarLinkedDevice = value
        End Set
    End Property
    ''' <summary>
    ''' A property to hold the device reference associated with this feature
    ''' </summary>
    Public Property LinkedDevice(ByVal hs As IHSApplication) As Integer
        Get
            If Local() Then Return mvarLinkedDevice
            If hs Is Nothing Then Return mvarLinkedDevice
            Try
                Return GetDev(mvarref, hs).LinkedDevice(Nothing)
            Catch ex As Exception
                Return mvarLinkedDevice
            End Try
        End Get
        Set(value As Integer)
            ' No change entry is queued for the linked device, here or through HSLinkedDevice.
            If Local() Then
                mvarLinkedDevice = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_Int(mvarref, EProperty.LinkedDevice, value)
        End Set
    End Property

    Public Property HSRef As Integer
        Get
            Return mvarref
        End Get
        Set(value As Integer)
            mvarref = value
            ' HSRef queues "Ref" on every assignment, while Ref(hs) queues nothing.
            ChangedSetting("Ref")
        End Set
    End Property
    ''' <summary>
    ''' The numeric "ref" of the device (this is a UNIQUE key for all devices).
    ''' This property does not trigger a property change event.
    ''' </summary>
    Public Property Ref(ByVal hs As IHSApplication) As Integer
        Get
            ' Always the local field; the server is never asked.
            Return mvarref
        End Get
        Set(value As Integer)
            If Local() Then
                mvarref = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            ' The server is addressed by the current ref, and the local field is not updated.
            ' Ref(hs) therefore still returns the old number afterwards.
            hs.DeviceProperty_Int(mvarref, EProperty.Ref, value)
        End Set
    End Property

    Public Property HSVoiceCommand As String
        Get
            If mvarVoiceCommand Is Nothing Then mvarVoiceCommand = ""
            Return mvarVoiceCommand
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarVoiceCommand = ""
                Exit Property
            End If
            mvarVoiceCommand = value
        End Set
    End Property
    ''' <summary>
    '''The voice command for the device
    '''  
    ''' </summary>
    Public Property VoiceCommand(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return HSVoiceCommand
            If hs Is Nothing Then
                If mvarVoiceCommand Is Nothing Then mvarVoiceCommand = ""
                Return mvarVoiceCommand
            End If
            Try
                Return GetDev(mvarref, hs).VoiceCommand(Nothing)
            Catch ex As Exception
                If mvarVoiceCommand Is Nothing Then mvarVoiceCommand = ""
                Return mvarVoiceCommand
            End Try
        End Get
        Set(value As String)
            ' Nothing becomes "" before the compare, so replacing "" with Nothing queues no
            ' change.
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarVoiceCommand = value Then Exit Property
                mvarVoiceCommand = value
                ChangedSetting("VoiceCommand")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.VoiceCommand, value)
        End Set
    End Property


    Public Property HSAttention As String
        Get
            If mvarAttention Is Nothing Then mvarAttention = ""
            Return mvarAttention
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarAttention = ""
                Exit Property
            End If
            mvarAttention = value
        End Set
    End Property
    ''' <summary>
    ''' This property contains any "attention" message for this device.
    ''' </summary>
    Public Property Attention(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return HSAttention
            If hs Is Nothing Then
                If mvarAttention Is Nothing Then mvarAttention = ""
                Return mvarAttention
            End If
            Try
                Return GetDev(mvarref, hs).Attention(Nothing)
            Catch ex As Exception
                If mvarAttention Is Nothing Then mvarAttention = ""
                Return mvarAttention
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarAttention = value Then Exit Property
                mvarAttention = value
                ChangedSetting("Attention")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Attention, value)
        End Set
    End Property

    Public Property HSAdditionalDisplayData As String()
        Get
            Return mvarAddDisplayData
        End Get
        Set(value As String())
            ' Queues "AdditionalDisplayData" on every assignment. The array is stored as given,
            ' not copied.
            mvarAddDisplayData = value
            ChangedSetting("AdditionalDisplayData")
        End Set
    End Property
    ''' <summary>
    ''' Any additional status data for device
    ''' </summary>
    Public Property AdditionalDisplayData(ByVal hs As IHSApplication) As String()
        Get
            If Local() Then Return mvarAddDisplayData
            If hs Is Nothing Then Return mvarAddDisplayData
            Try
                Return GetDev(mvarref, hs).AdditionalDisplayData(Nothing)
            Catch ex As Exception
                Return mvarAddDisplayData
            End Try
        End Get
        Set(value As String())
            If Local() Then
                mvarAddDisplayData = value
                ChangedSetting("AdditionalDisplayData")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_StrArray(mvarref, EProperty.AdditionalDisplayData, value)
        End Set
    End Property

    Public ReadOnly Property HSmvarAddress As String
        Get
            If mvarAddress Is Nothing Then mvarAddress = ""
            Return mvarAddress
        End Get
    End Property

    Public Property HSAddress As String
        Get
            ' The value read back joins address and code with "-". Address "A1" and code "7" give
            ' "A1-7". A blank code gives just the address, and a blank address just the code.
            ' Spaces count only for the blank test and are kept in the result.
            If mvarAddress Is Nothing Then mvarAddress = ""
            If mvarCode Is Nothing Then mvarCode = ""
            If String.IsNullOrEmpty(mvarCode.Trim) Then Return mvarAddress
            If String.IsNullOrEmpty(mvarAddress.Trim) Then Return mvarCode
            Return mvarAddress & "-" & mvarCode
        End Get
        Set(value As String)
            ' The setter stores the address alone, so assigning a read value back folds the code
            ' into the address. "A1-7" stored with code "7" reads back as "A1-7-7". HSmvarAddress
            ' returns the address without the code.
            If value Is Nothing Then value = ""
            If mvarAddress <> value Then
                mvarAddress = value
                ChangedSetting("Address")
            End If
        End Set
    End Property

    Public Property HSCode As String
        Get
            If mvarCode Is Nothing Then mvarCode = ""
            Return mvarCode
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarCode <> value Then
                mvarCode = value
                ChangedSetting("Code")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any further code defined by the plug-in for internal use.
    ''' </summary>
    Public Property Address(ByVal hs As IHSApplication) As String 'Must be string...harcoded plug-in creators can use this as an array, but must remember to delimit the bytes with a character - suggestion is "#"
        Get
            If Local() Then Return HSAddress
            If hs Is Nothing Then
                If mvarCode Is Nothing Then mvarCode = ""
                If mvarAddress Is Nothing Then mvarAddress = ""
                If String.IsNullOrEmpty(mvarCode.Trim) Then Return mvarAddress
                If String.IsNullOrEmpty(mvarAddress.Trim) Then Return mvarCode
                Return mvarAddress & "-" & mvarCode
            End If
            Try

                Return GetDev(mvarref, hs).Address(Nothing)
            Catch ex As Exception
                If mvarCode Is Nothing Then mvarCode = ""
                If mvarAddress Is Nothing Then mvarAddress = ""
                If String.IsNullOrEmpty(mvarCode.Trim) Then Return mvarAddress
                If String.IsNullOrEmpty(mvarAddress.Trim) Then Return mvarCode
                Return mvarAddress & "-" & mvarCode
            End Try
        End Get
        Set(value As String)
            ' Only the address part is written. The code is written through Code(hs).
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarAddress = value Then Exit Property
                mvarAddress = value
                ChangedSetting("Address")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Address, value)
        End Set
    End Property

    Public Property Code(ByVal hs As IHSApplication) As String 'Must be string...harcoded plug-in creators can use this as an array, but must remember to delimit the bytes with a character - suggestion is "#"
        Get
            If Local() Then Return HSCode
            If hs Is Nothing Then
                If mvarCode Is Nothing Then mvarCode = ""
                Return mvarCode
            End If
            Try
                Return GetDev(mvarref, hs).Code(Nothing)
            Catch ex As Exception
                If mvarCode Is Nothing Then mvarCode = ""
                Return mvarCode
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarCode = value Then Exit Property
                mvarCode = value
                ChangedSetting("Code")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Code, value)
        End Set
    End Property

    Public Property Relationship(ByVal hs As IHSApplication) As Enums.eRelationship
        Get
            ' Inside the host this read goes through HSRelationship and can run the repair. With
            ' hs = Nothing it returns the raw field without one.
            If Local() Then Return HSRelationship
            If hs Is Nothing Then Return mvarRelationship
            Try
                Return GetDev(mvarref, hs).Relationship(Nothing)
            Catch ex As Exception
                Return mvarRelationship
            End Try
        End Get
        Set(value As Enums.eRelationship)
            If Local() Then
                If mvarRelationship = value Then Exit Property
                mvarRelationship = value
                ChangedSetting("Relationship")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_Int(mvarref, EProperty.Relationship, value)
        End Set
    End Property

    ''' <summary>
    ''' Reading this runs FixRootRelationship first whenever gParentChildFixEnable is set. A read
    ''' can therefore change this record, other device records and the log. Code that must not start
    ''' a repair reads HSRelationshipRaw, and the repair itself does so.
    ''' </summary>
    Public Property HSRelationship As Enums.eRelationship
        Get
            If gParentChildFixEnable Then FixRootRelationship()
            Return mvarRelationship
        End Get
        Set(value As Enums.eRelationship)
            ' Writes here and through HSRelationshipRaw are not queued. Only the local path of
            ' Relationship(hs) queues "Relationship".
            mvarRelationship = value
        End Set
    End Property

    Public Property HSRelationshipRaw As Enums.eRelationship
        Get
            Return mvarRelationship
        End Get
        Set(value As Enums.eRelationship)
            mvarRelationship = value
        End Set
    End Property

    Public ReadOnly Property HSAssociatedDevices As Integer()
        Get
            If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
            ' Returns a new array on each call. Changing it does not change the stored list, which
            ' is edited only through the _Add, _Remove and _ClearAll members.
            Return mvarAssDevs.ToArray
        End Get
    End Property
    ''' <summary>
    ''' The "ref" number of devices associated with this one.  This is part of HomeSeer's master/slave feature.
    ''' </summary>
    Public ReadOnly Property AssociatedDevices(ByVal hs As IHSApplication) As Integer()
        Get
            If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
            If Local() Then Return mvarAssDevs.ToArray
            If hs Is Nothing Then Return mvarAssDevs.ToArray
            Try
                Return GetDev(mvarref, hs).AssociatedDevices(Nothing)
            Catch ex As Exception
                Return mvarAssDevs.ToArray
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Refs below 1 and refs already listed are ignored, so the list holds distinct positive refs
    ''' in insertion order. Index 0 is what HSGetParent and the repair treat as the parent.
    ''' </summary>
    Public Sub HSAssociatedDevice_Add(ByVal dvRef As Integer)
        If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
        If dvRef < 1 Then Exit Sub
        If mvarAssDevs.Count < 1 Then
            mvarAssDevs.Add(dvRef)
        Else
            Dim tFound As Boolean = False
            For Each ti As Integer In mvarAssDevs
                If ti = dvRef Then
                    tFound = True
                    Exit For
                End If
            Next
            If tFound Then Exit Sub
            mvarAssDevs.Add(dvRef)
        End If
    End Sub

    Public Sub AssociatedDevice_Add(ByVal hs As IHSApplication, ByVal dvRef As Integer)
        If Local() Then
            HSAssociatedDevice_Add(dvRef)
            Exit Sub
        End If
        If hs Is Nothing Then Exit Sub
        hs.DeviceProperty_Int(mvarref, EProperty.AssociatedDevice_Add, dvRef)
    End Sub

    Public ReadOnly Property HSAssociatedDevices_Count As Integer
        Get
            If mvarAssDevs Is Nothing Then Return 0
            Return mvarAssDevs.Count
        End Get
    End Property
    ''' <summary>
    ''' Function to get count of associated devices
    ''' </summary>
    ''' <param name="hs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AssociatedDevices_Count(ByVal hs As IHSApplication) As Integer
        Get
            If Local() Then Return HSAssociatedDevices_Count
            If hs Is Nothing Then
                If mvarAssDevs Is Nothing Then Return 0
                Return mvarAssDevs.Count
            End If
            Try
                Return GetDev(mvarref, hs).AssociatedDevices_Count(Nothing)
            Catch ex As Exception
                ' A failed remote read returns -1 rather than the local count, unlike the other
                ' remote getters, so callers must allow for it.
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Queues no change entry, and neither do HSAssociatedDevice_Add and _Remove.
    ''' </summary>
    Public Sub HSAssociatedDevice_ClearAll()
        mvarAssDevs = New List(Of Integer)
    End Sub

    Public Sub AssociatedDevice_ClearAll(ByVal hs As IHSApplication)
        Dim tIdx As Integer = 0
        If Local() Then
            HSAssociatedDevice_ClearAll()
            Exit Sub
        End If
        If hs Is Nothing Then Exit Sub
        Try
            hs.DeviceProperty_Int(mvarref, EProperty.AssociatedDevice_ClearAll, tIdx)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Refs are joined by commas with no spaces, so [12, 15, 40] gives "12,15,40". Nothing or an
    ''' empty list gives "".
    ''' </summary>
    Public ReadOnly Property HSAssociatedDevices_List As String
        Get
            If mvarAssDevs Is Nothing Then Return ""
            If mvarAssDevs.Count < 1 Then Return ""
            Dim tp As String = ""
            For Each t As Integer In mvarAssDevs
                If String.IsNullOrEmpty(tp.Trim) Then
                    tp = t.ToString
                Else
                    tp &= "," & t.ToString
                End If
            Next
            Return tp
        End Get
    End Property

    Public ReadOnly Property AssociatedDevices_List(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return HSAssociatedDevices_List
            If hs Is Nothing Then Return HSAssociatedDevices_List
            Try
                Return GetDev(mvarref, hs).AssociatedDevices_List(Nothing)
            Catch ex As Exception
                Return HSAssociatedDevices_List
            End Try
        End Get
    End Property

    ''' <summary>
    ''' List.Remove drops only the first match, which suffices because _Add keeps refs distinct. A
    ''' ref that is not present is ignored.
    ''' </summary>
    Public Sub HSAssociatedDevice_Remove(ByVal dvRef As Integer)
        If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
        If dvRef < 1 Then Exit Sub
        If mvarAssDevs.Count < 1 Then Exit Sub
        Try
            mvarAssDevs.Remove(dvRef)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub AssociatedDevice_Remove(ByVal hs As IHSApplication, ByVal dvRef As Integer)
        If Local() Then
            HSAssociatedDevice_Remove(dvRef)
            Exit Sub
        End If
        If hs Is Nothing Then Exit Sub
        Try
            hs.DeviceProperty_Int(mvarref, EProperty.AssociatedDevice_Remove, dvRef)
        Catch ex As Exception
        End Try
    End Sub

    'Can_Dim is a property that allows a device to be dimmed or brightened.
    Public Property HSCan_Dim As Boolean
        Get
            Return mvarcan_dim
        End Get
        Set(value As Boolean)
            If mvarcan_dim = value Then Exit Property
            mvarcan_dim = value
            ChangedSetting("Can_Dim")
        End Set
    End Property
    ''' <summary>
    ''' If true, a device can be dimmed or brightened (or incremented or decremented).
    ''' </summary>
    Public Property Can_Dim(ByVal hs As IHSApplication) As Boolean
        Get
            If Local() Then Return mvarcan_dim
            If hs Is Nothing Then Return mvarcan_dim
            Try
                Return GetDev(mvarref, hs).Can_Dim(Nothing)
            Catch ex As Exception
                Return mvarcan_dim
            End Try
        End Get
        Set(value As Boolean)
            If Local() Then
                If mvarcan_dim = value Then Exit Property
                mvarcan_dim = value
                ChangedSetting("Can_Dim")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_Boolean(mvarref, EProperty.Can_Dim, value)
        End Set
    End Property

    Public Property HSDevice_Type_String As String 'Set when using Plugin DeviceCreator Page and through Plugin SDK otherwise blank
        Get
            If String.IsNullOrEmpty(mvardev_type_string) Then Return ""
            Return mvardev_type_string
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ' Queues "Dev_Type_String" on every assignment, even when the value is the same.
            mvardev_type_string = value
            ChangedSetting("Dev_Type_String")
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a string that can be used to describe the type of device.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This property can also be set by assigning to the DeviceType class.</remarks>
    Public Property Device_Type_String(ByVal hs As IHSApplication) As String 'Set when using Plugin DeviceCreator Page and through Plugin SDK otherwise blank
        Get
            If Local() Then Return mvardev_type_string
            If hs Is Nothing Then Return mvardev_type_string
            Try
                Return GetDev(mvarref, hs).Device_Type_String(Nothing)
            Catch ex As Exception
                Return mvardev_type_string
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                If mvardev_type_string = value Then Exit Property
                mvardev_type_string = value
                ChangedSetting("Dev_Type_String")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Device_Type_String, value)
        End Set
    End Property

    Public Property HSDeviceType As DeviceTypeInfo_m.DeviceTypeInfo
        Get
            ' Never returns Nothing. A missing type is created with Device_API set to No_API, and
            ' the setter treats Nothing the same way but still queues "DeviceType".
            If mvarDeviceType Is Nothing Then
                mvarDeviceType = New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
                mvarDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
            End If
            Return mvarDeviceType
        End Get
        Set(value As DeviceTypeInfo_m.DeviceTypeInfo)
            If value Is Nothing Then
                mvarDeviceType = New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
                mvarDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
                ChangedSetting("DeviceType")
                Exit Property
            End If
            mvarDeviceType = value
            ChangedSetting("DeviceType")
        End Set
    End Property
    ''' <summary>
    ''' Gets the device type of this device
    ''' </summary>
    Public ReadOnly Property DeviceType_Get(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
        Get
            If mvarDeviceType Is Nothing Then mvarDeviceType = New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
            If Local() Then Return mvarDeviceType
            If hs Is Nothing Then Return mvarDeviceType
            Try
                Return GetDev(mvarref, hs).DeviceType_Get(Nothing)
            Catch ex As Exception
                Return mvarDeviceType
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Sets the device type of this device
    ''' </summary>
    Public WriteOnly Property DeviceType_Set(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
        Set(value As DeviceTypeInfo_m.DeviceTypeInfo)
            ' Nothing is replaced by a new DeviceTypeInfo before either path runs.
            If value Is Nothing Then value = New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
            If Local() Then
                mvarDeviceType = value
                ChangedSetting("DeviceType")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_DevType(mvarref, EProperty.DeviceType, value)
        End Set
    End Property

    Public Property HSdevString As String
        Get
            ' Device value and string are not queued with ChangedSetting, so changing them never
            ' shows up in the changed-settings list.
            Return mvarDevString
        End Get
        Set(value As String)
            If Global_Utils.StringIsNullOrEmpty(value) Then value = ""
            mvarDevString = value
        End Set
    End Property
    ''' <summary>
    ''' The value of the device, as a string, taking into account enumerated devices.
    ''' For example: if "Cool/Heat/Auto/Off" has numeric values of 0-3, setting devValue = 0
    ''' results in setting devString = "Cool".
    ''' In this example, "Cool" would appear in the web UI.
    ''' </summary>
    Public ReadOnly Property devString(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarDevString
            If hs Is Nothing Then Return mvarDevString
            Try
                Return GetDev(mvarref, hs).devString(Nothing)
            Catch ex As Exception
                Return mvarDevString
            End Try
        End Get
    End Property

    Public Property NewDevString As String
        Get
            Return mvarNewDevString
        End Get
        Set(value As String)
            If Global_Utils.StringIsNullOrEmpty(value) Then value = ""
            mvarNewDevString = value
        End Set
    End Property

    Public Property HSdevValue As Double
        Get
            Return mvarDevValue
        End Get
        Set(value As Double)
            mvarDevValue = value
        End Set
    End Property
    ''' <summary>
    ''' The value of the device.
    ''' For example: if "Cool/Heat/Auto/Off" has numeric values of 0-3, setting devValue = 0
    ''' results in setting devString = "Cool".
    ''' </summary>
    Public ReadOnly Property devValue(ByVal hs As IHSApplication) As Double
        Get
            If Local() Then Return mvarDevValue
            If hs Is Nothing Then Return mvarDevValue
            Try
                Return GetDev(mvarref, hs).devValue(Nothing)
            Catch ex As Exception
                Return mvarDevValue
            End Try
        End Get
    End Property

    Public Property NewDevValue As Double
        Get
            Return mvarNewDevValue
        End Get
        Set(value As Double)
            mvarNewDevValue = value
        End Set
    End Property

    Public Property ChangedValueORString As Boolean
        Get
            Return mvarNewStringOrValue
        End Get
        Set(value As Boolean)
            mvarNewStringOrValue = value
        End Set
    End Property

    Public Property HSImage As String
        Get
            If String.IsNullOrEmpty(mvarImage) Then Return ""
            Return mvarImage
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarImage IsNot Nothing Then
                If mvarImage = value Then Exit Property
            End If
            mvarImage = value
            ChangedSetting("Image")
        End Set
    End Property
    ''' <summary>
    ''' The URL for a user-defined device image.
    ''' </summary>
    Public Property Image(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarImage
            If hs Is Nothing Then Return mvarImage
            Try
                Return GetDev(mvarref, hs).Image(Nothing)
            Catch ex As Exception
                Return mvarImage
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarImage = value Then Exit Property
                mvarImage = value
                ChangedSetting("Image")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Image, value)
        End Set
    End Property

    Public Property HSImageLarge As String
        Get
            If String.IsNullOrEmpty(mvarImageLarge) Then Return ""
            Return mvarImageLarge
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarImageLarge IsNot Nothing Then
                If mvarImageLarge = value Then Exit Property
            End If
            mvarImageLarge = value
            ' Only this setter runs CheckSmallDeviceImage, and not while gStartingUp is set.
            ' ImageLarge(hs) stores the value without it.
            If Not gStartingUp Then CheckSmallDeviceImage(Me)
            ChangedSetting("ImageLarge")
        End Set
    End Property
    ''' <summary>
    ''' The URL of a user-defined large device image.
    ''' </summary>
    Public Property ImageLarge(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarImageLarge
            If hs Is Nothing Then Return mvarImageLarge
            Try
                Return GetDev(mvarref, hs).ImageLarge(Nothing)
            Catch ex As Exception
                Return mvarImageLarge
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarImageLarge = value Then Exit Property
                mvarImageLarge = value
                ChangedSetting("ImageLarge")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.ImageLarge, value)
        End Set
    End Property
    'The name of the interface - to be filled in automatically by the server using the unique instance of the interface assigned when the interface connects.
    Public Property HSInterface As String
        Get
            If mvarinterface Is Nothing Then mvarinterface = ""
            Return mvarinterface
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarinterface IsNot Nothing Then
                If mvarinterface = value Then Exit Property
            End If
            mvarinterface = value
            ChangedSetting("Interface")
        End Set
    End Property
    ''' <summary>
    ''' This is the name of the plug-in (for plug-ins) otherwise should be "HomeSeer"
    ''' </summary>
    Public Property [Interface](ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarinterface
            If hs Is Nothing Then Return mvarinterface
            Try
                Return GetDev(mvarref, hs).Interface(Nothing)
            Catch ex As Exception
                Return mvarinterface
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                ' Delegates to HSInterface so the compare and the "Interface" entry match the
                ' direct path.
                HSInterface = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Interface, value)
        End Set
    End Property

    Public Property HSInterfaceInstance As String
        Get
            Return mvarInterfaceInstance
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarInterfaceInstance = value Then Exit Property
            mvarInterfaceInstance = value
            ChangedSetting("InterfaceInstance")
        End Set
    End Property
    ''' <summary>
    ''' The interface instance is a unique identifier used by HomeSeer for each interface (if more than one instance of the interface is running).
    ''' For device creation and control see the page [Communication with plug-in->devices] section in the SDK.
    ''' </summary>
    Public Property InterfaceInstance(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarInterfaceInstance
            If hs Is Nothing Then Return mvarInterfaceInstance
            Try
                Return GetDev(mvarref, hs).InterfaceInstance(Nothing)
            Catch ex As Exception
                Return mvarInterfaceInstance
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                mvarInterfaceInstance = value
                ChangedSetting("InterfaceInstance")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.InterfaceInstance, value)
        End Set
    End Property

    Public Property HSTimeSinceChange As TimeSpan
        Get
            Return mvarTimeSinceChange
        End Get
        Set(value As TimeSpan)
            mvarTimeSinceChange = value
        End Set
    End Property

    'Last_Change is set automatically by HomeSeer when a device value changes.
    Public Property HSLast_Change As Date
        Get
            Return mvarLastChange
        End Get
        Set(value As Date)
            mvarLastChange = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the time at which the device last changed
    ''' </summary>
    Public Property Last_Change(ByVal hs As IHSApplication) As Date
        Get
            If Local() Then Return mvarLastChange
            If hs Is Nothing Then Return mvarLastChange
            Try
                Return GetDev(mvarref, hs).Last_Change(Nothing)
            Catch ex As Exception
                Return mvarLastChange
            End Try
        End Get
        Set(value As Date)
            If Local() Then
                mvarLastChange = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_Date(mvarref, EProperty.Last_Change, value)
        End Set
    End Property

    'Name is the name of this device as it appears in HomeSeer Web UI 
    '(if HomeSeer hard Interface Instances, such as X10, it's generally a good idea 
    'to stick "X10" at the start of the name).
    Public Property HSName As String
        Get
            If mvarname Is Nothing Then mvarname = ""
            Return mvarname
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            Dim tVal As String = value
            If mvarname <> tVal Then
                mvarname = tVal
                ChangedSetting("Name")
            End If
        End Set
    End Property
    ''' <summary>
    '''The name of this device as it appears in HomeSeer Web UI 
    ''' </summary>
    ''' 
    Public Property Name(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarname
            If hs Is Nothing Then Return mvarname
            Try
                Return GetDev(mvarref, hs).Name(Nothing)
            Catch ex As Exception
                Return mvarname
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                HSName = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Name, value)
        End Set
    End Property

    'The location for this device: an arbitrary field that is defined by the user.
    Public Property HSLocation As String
        Get
            If mvarlocation Is Nothing Then mvarlocation = ""
            Return mvarlocation
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ' Stored trimmed and compared after trimming, so assigning "  Kitchen " over "Kitchen"
            ' queues nothing.
            Dim tVal As String = value.Trim
            If mvarlocation <> tVal Then
                mvarlocation = tVal
                ChangedSetting("Location")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The location for this device: an arbitrary field that is defined by the user. 
    ''' </summary>
    Public Property Location(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarlocation
            If hs Is Nothing Then Return mvarlocation
            Try
                Return GetDev(mvarref, hs).Location(Nothing)
            Catch ex As Exception
                Return mvarlocation
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ' Trimmed before the remote write as well, so both paths store the same text.
            value = value.Trim
            If Local() Then
                HSLocation = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Location, value)
        End Set
    End Property
    ''' <summary>
    ''' This is the "location" of the device, as it appears in HomeSeer
    ''' </summary>
    Public Property HSLocation2 As String
        Get
            If mvarlocation2 Is Nothing Then mvarlocation2 = ""
            Return mvarlocation2
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            Dim tVal As String = value.Trim
            If mvarlocation2 <> tVal Then
                mvarlocation2 = tVal
                ChangedSetting("Location2")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The secondary location for this device: an arbitrary field that is defined by the user. 
    ''' </summary>

    Public Property Location2(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarlocation2
            If hs Is Nothing Then Return mvarlocation2
            Try
                Return GetDev(mvarref, hs).Location2(Nothing)
            Catch ex As Exception
                Return mvarlocation2
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            value = value.Trim
            If Local() Then
                HSLocation2 = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.Location2, value)
        End Set
    End Property


    Public Property HSPlugExtraData As PlugExtraData.clsPlugExtraData
        Get
            If mvarPlugExtraData Is Nothing Then mvarPlugExtraData = New PlugExtraData.clsPlugExtraData
            Return mvarPlugExtraData
        End Get
        Set(value As PlugExtraData.clsPlugExtraData)
            mvarPlugExtraData = value
        End Set
    End Property

    Public ReadOnly Property PlugExtraData_Get(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
        Get
            ' Returns the field as it stands. After PlugExtraData_Set with Nothing this gives
            ' Nothing, where HSPlugExtraData would create a new object.
            If Local() Then Return mvarPlugExtraData
            If hs Is Nothing Then Return mvarPlugExtraData
            Try
                Return GetDev(mvarref, hs).PlugExtraData_Get(Nothing)
            Catch ex As Exception
                Return mvarPlugExtraData
            End Try
        End Get
    End Property

    Public WriteOnly Property PlugExtraData_Set(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
        Set(value As PlugExtraData.clsPlugExtraData)
            If Local() Then
                mvarPlugExtraData = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_PlugData(mvarref, EProperty.PlugExtraData, value)
        End Set
    End Property

    'ScaleText is a property that holds the scale for the device. Scale is optional, but sometimes it's nice to add a 
    'scale to a device, particularly if the state has a value. Potential scale settings could be: "F", "C", "lumens", "%", 
    'etc.  When HomeSeer displays device values, it adds any scaling that is associated with that device in the scaleText
    'property (we're ignoring the GlobalScale property at this time). This property cannot be set in the client using HSCF.
    'For example, say you have a device that sets the heat level on a pellet stove. You may have values 0-100 which represent
    'the percentage of heat requested. In that case, you might use "%" as the ScaleText. In plug-ins, you need to set this 
    'string after creating the device (as shown in the SDK).
    Public Property HSScaleText As String
        Get
            If mvarScaleText Is Nothing Then
                mvarScaleText = ""
                Return mvarScaleText
            Else
                Return mvarScaleText
            End If
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarScaleText <> value Then
                mvarScaleText = value
                ChangedSetting("ScaleText")
            End If
        End Set
    End Property
    ''' <summary>
    ''' See SDK under "c. DeviceClass properties Scaling device values in HomeSeer"
    ''' </summary>
    Public Property ScaleText(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarScaleText
            If hs Is Nothing Then Return mvarScaleText
            Try
                Return GetDev(mvarref, hs).ScaleText(Nothing)
            Catch ex As Exception
                Return mvarScaleText
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                mvarScaleText = value 'no need to fire a changed value event
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.ScaleText, value)
        End Set
    End Property

    'ScriptName is a property can be set to the name of a HomeSeer script and it is automatically executed when the script is modified or created.
    Public Property HSScriptName As String
        Get
            If mvarScriptName Is Nothing Then mvarScriptName = ""
            Return mvarScriptName
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ' Queues "ScriptName" on every assignment, even when the value is the same.
            ' ScriptName(hs) queues only on a real change.
            mvarScriptName = value
            ChangedSetting("ScriptName")
        End Set
    End Property
    ''' <summary>
    ''' This is a string (text) that contains an optional HomeSeer script (from the Event Editor).
    ''' </summary>
    Public Property ScriptName(ByVal hs As IHSApplication) As String 'This is a string property that represents a script name.  When HomeSeer receives a status change for a device it checks to see if it has a script name, and if so, tries to execute it. The script name can also be empty to represent no script.
        Get
            If Local() Then Return HSScriptName
            If hs Is Nothing Then
                If mvarScriptName Is Nothing Then mvarScriptName = ""
                Return mvarScriptName
            End If
            Try
                Return GetDev(mvarref, hs).ScriptName(Nothing)
            Catch ex As Exception
                If mvarScriptName Is Nothing Then mvarScriptName = ""
                Return mvarScriptName
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarScriptName = value Then Exit Property
                mvarScriptName = value
                ChangedSetting("ScriptName")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.ScriptName, value)
        End Set
    End Property
    'ScriptFunc is a property that can be set to the name and parameters of a HomeSeer script function 
    'and is automatically executed when a device value (devValue) has been changed.
    Public Property HSScriptFunc As String
        Get
            If mvarScriptFunc Is Nothing Then mvarScriptFunc = ""
            Return mvarScriptFunc
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarScriptFunc = value
            ChangedSetting("ScriptFunc")
        End Set
    End Property
    ''' <summary>
    ''' Holds the name of the script function
    ''' </summary>
    Public Property ScriptFunc(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return HSScriptFunc
            If hs Is Nothing Then
                If mvarScriptFunc Is Nothing Then mvarScriptFunc = ""
                Return mvarScriptFunc
            End If
            Try
                Return GetDev(mvarref, hs).ScriptFunc(Nothing)
            Catch ex As Exception
                If mvarScriptFunc Is Nothing Then mvarScriptFunc = ""
                Return mvarScriptFunc
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If Local() Then
                If mvarScriptFunc = value Then Exit Property
                mvarScriptFunc = value
                ChangedSetting("ScriptFunc")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.ScriptFunc, value)
        End Set
    End Property
    ''' <summary>
    ''' Full sort code
    ''' </summary>
    Public Property SortCode As String
        Get
            Return mvarSortCode
        End Get
        Set(value As String)
            mvarSortCode = value
        End Set
    End Property
    ''' <summary>
    ''' Full sort string
    ''' </summary>
    Public Property SortString As String
        Get
            Return mvarSortString
        End Get
        Set(value As String)
            mvarSortString = value
        End Set
    End Property
    ''' <summary>
    ''' Full sort time
    ''' </summary>
    Public Property SortTime As String
        Get
            Return mvarSortTime
        End Get
        Set(value As String)
            mvarSortTime = value
        End Set
    End Property

    'This boolean indicates if a device supports getting its status (online or offline) from the interface.  If the interface does support it, it should set this value.  It is not known to the HomeSeer core whether a device supports reporting status or not, therefore the plug-in must set this value for this functionality to be enabled.
    Public Property HSStatus_Support As Boolean
        Get
            Return mvarstatus_support
        End Get
        Set(value As Boolean)
            ' Queues "Status_Support" on every assignment, even when the value is the same. The
            ' local path of Status_Support(hs) does the same.
            mvarstatus_support = value
            ChangedSetting("Status_Support")
        End Set
    End Property
    ''' <summary>
    ''' Does the device report status?
    ''' </summary>
    Public Property Status_Support(ByVal hs As IHSApplication) As Boolean
        Get
            If Local() Then Return mvarstatus_support
            If hs Is Nothing Then Return mvarstatus_support
            Try
                Return GetDev(mvarref, hs).Status_Support(Nothing)
            Catch ex As Exception
                Return mvarstatus_support
            End Try
        End Get
        Set(value As Boolean)
            If Local() Then
                mvarstatus_support = value
                ChangedSetting("Status_Support")
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_Boolean(mvarref, EProperty.Status_Support, value)
        End Set
    End Property

    'This holds which string is selected in an enumerated list (remote sets this value)
    Public Property HSStringSelected As Object
        Get
            Return mvarStringSelected
        End Get
        Set(value As Object)
            mvarStringSelected = value
        End Set
    End Property
    ''' <summary>
    '''  This holds which string is selected in an enumerated list
    ''' </summary>
    ''' 
    Public Property StringSelected(ByVal hs As IHSApplication) As Object ' Must be Object to allow additional types (such as array)if necessary in the future.
        Get
            ' Always the local value; the server is never asked.
            Return mvarStringSelected
        End Get
        Set(value As Object)
            If Local() Then
                mvarStringSelected = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            ' Remotely only a String or a String() is sent, and any other type is dropped without
            ' error. Locally any object is stored.
            If TypeOf value Is String Then
                hs.DeviceProperty_String(mvarref, EProperty.StringSelected, Convert.ToString(value))
            ElseIf TypeOf value Is String() Then
                hs.DeviceProperty_StrArray(mvarref, EProperty.StringSelected, CType(value, String()))
            End If
        End Set
    End Property




    'This property can be used to store notes for this particular device
    Public Property HSUserNote As String
        Get
            Return mvarUserNote
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarUserNote <> value Then
                mvarUserNote = value
                ChangedSetting("UserNote")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds the contents of the note
    ''' </summary>
    ''' 
    Public Property UserNote(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarUserNote
            If hs Is Nothing Then Return mvarUserNote
            Try
                Return GetDev(mvarref, hs).UserNote(Nothing)
            Catch ex As Exception
                Return mvarUserNote
            End Try
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ' The local write stores the value without queuing a change. Only HSUserNote queues
            ' "UserNote".
            If Local() Then
                mvarUserNote = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.UserNote, value)
        End Set
    End Property


    Public Property HSUserAccess As String
        Get
            Return mvarUserAccess
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If mvarUserAccess <> value Then
                mvarUserAccess = value
                ChangedSetting("UserAccess")
            End If
        End Set
    End Property
    ''' <summary>
    ''' allows the define what level of access the user will require to view/control this device
    ''' </summary>
    ''' 
    Public Property UserAccess(ByVal hs As IHSApplication) As String
        Get
            If Local() Then Return mvarUserAccess
            If hs Is Nothing Then Return mvarUserAccess
            Try
                Return GetDev(mvarref, hs).UserAccess(Nothing)
            Catch ex As Exception
                Return mvarUserAccess
            End Try
        End Get
        Set(value As String)
            ' Nothing becomes "Any" here, matching the field's initial value, while HSUserAccess
            ' turns Nothing into "". The local write here queues no change, unlike HSUserAccess.
            If value Is Nothing Then value = "Any"
            If Local() Then
                mvarUserAccess = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.UserAccess, value)
        End Set
    End Property

    'VGPairs is an collection of pairs (clsVGPair) that hold value:graphic 
    'pairs to add a graphical representation of the device value.  
    Public Property VGPairs As clsVGPairs
        Get
            ' Never Nothing: a read creates an empty collection, and assigning Nothing stores a
            ' new empty one.
            If mvarVGPairs Is Nothing Then mvarVGPairs = New clsVGPairs
            Return mvarVGPairs
        End Get
        Set(value As clsVGPairs)
            If value Is Nothing Then
                mvarVGPairs = New clsVGPairs
                Exit Property
            End If
            mvarVGPairs = value
        End Set
    End Property

    'VSPairs is an collection of pairs (clsVSPair) that hold value:string 
    'pairs to add a string to the device value (much like enumerated, but possibly with a range of settings
    Public Property VSPairs As clsVSPairs
        Get
            If mvarVSPairs Is Nothing Then mvarVSPairs = New clsVSPairs
            Return mvarVSPairs
        End Get
        Set(value As clsVSPairs)
            If value Is Nothing Then
                mvarVSPairs = New clsVSPairs
                Exit Property
            End If
            mvarVSPairs = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Parses packed pairs into VSPairs. Records are separated by Chr(1), and tsts and tval are
    ''' parts 1 and 2 of a record as MidString takes them around Chr(2). A leading "~" gives a
    ''' Status-only pair, "*" a Control-only pair, and no mark a pair for both. A tval containing
    ''' "..." gives a Range pair. Each pair is passed to VSPairs.SetValue.
    ''' </summary>
    Public WriteOnly Property HSOLD_values As String
        Set(value As String)
            Try
                ' Nothing or empty input leaves VSPairs as it is, and this setter removes no pair
                ' before adding.
                If Global_Utils.StringIsNullOrEmpty(value) Then Exit Property
                ' For example, "~On" & Chr(2) & "100" gives a Status-only single pair "On" = 100.
                ' "Dim" & Chr(2) & "1...99" gives a pair for both with range start 1 and end 99.
                Dim tArr() As String = Split(value, Chr(1), , CompareMethod.Binary)
                Dim tsts As String 'Status or range start
                Dim tval As String 'Value or range end
                Dim tStatus As VSVGPairs.VSPair
                Dim tStart As Double
                Dim tEnd As Double
                For tIdx As Integer = 0 To UBound(tArr)
                    If Global_Utils.StringIsNullOrEmpty(tArr(tIdx)) Then Continue For
                    ' A record that fails to parse is skipped, and the remaining records are still
                    ' read.
                    Try
                        tsts = Global_Utils.MidString(tArr(tIdx), 1, Chr(2))
                        tval = Global_Utils.MidString(tArr(tIdx), 2, Chr(2))
                        Dim tpx As HomeSeerAPI.VSVGPairs.VSPair = Nothing
                        ' The marker is removed only after leading spaces are trimmed, so " ~On"
                        ' still yields the status "On".
                        If tsts.Trim.StartsWith("~") Then
                            tpx = VSPairs.GetPairByValue(Val(tval.Trim), ePairStatusControl.Status)
                            tStatus = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            tsts = tsts.TrimStart(" "c)
                            tsts = tsts.Substring(1)
                        ElseIf tsts.Trim.StartsWith("*") Then
                            tpx = VSPairs.GetPairByValue(Val(tval.Trim), ePairStatusControl.Control)
                            tStatus = New VSVGPairs.VSPair(ePairStatusControl.Control)
                            tsts = tsts.TrimStart(" "c)
                            tsts = tsts.Substring(1)
                        Else
                            tpx = VSPairs.GetPairByValue(Val(tval.Trim), ePairStatusControl.Both)
                            tStatus = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        End If
                        If tval.Contains("...") Then
                            ' Val reads the leading number and ignores the rest, giving 0 when
                            ' there is none. So "x...y" becomes a range from 0 to 0 rather than an
                            ' error. Range decimals are fixed at 0.
                            tStart = Val(MidString(tval, 1, "...").Trim)
                            tEnd = Val(MidString(tval, 2, "...").Trim)
                            tStatus.PairType = VSVGPairs.VSVGPairType.Range
                            tStatus.Status = tsts.Trim
                            tStatus.RangeStart = tStart
                            tStatus.RangeEnd = tEnd
                            tStatus.RangeStatusDecimals = 0
                        Else
                            tStatus.PairType = VSVGPairs.VSVGPairType.SingleValue
                            tStatus.Status = tsts.Trim
                            tStatus.Value = Val(tval.Trim)
                        End If
                        If Not VSPairs.SetValue(tStatus) Then
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex2 As Exception
            End Try
        End Set
    End Property

    Public WriteOnly Property OLD_Values(ByVal hs As IHSApplication) As String
        Set(value As String)
            If value Is Nothing Then value = ""
            ' Inside the host the string is parsed here. Otherwise the raw string is sent to the
            ' server unparsed.
            If Local() Then
                HSOLD_values = value
                Exit Property
            End If
            If hs Is Nothing Then Exit Property
            hs.DeviceProperty_String(mvarref, EProperty.OLD_values, value)
        End Set
    End Property
    'Misc is a property that is a Collection of boolean (true/false) values that are stored as bit fields
    Public Property Misc As UInt32
        Get
            Return mvarmisc
        End Get
        Set(value As UInt32)
            ' Queues "Misc" on every assignment, even when the bits do not change.
            mvarmisc = value
            ChangedSetting("Misc")
        End Set
    End Property

    ''' <summary>
    ''' True when any bit of the mask is set, so a mask combining several flags passes if just one
    ''' of them is set.
    ''' </summary>
    Public Function dvMISC_Check(ByVal Misc As Enums.dvMISC) As Boolean
        If (mvarmisc And CUInt(Misc)) <> 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' The number of boolean miscellaneous flags associated with the device.  Since not all devices will be able to
    ''' determine their state, this property is optional.
    ''' </summary>
    Public Function MISC_Check(ByVal hs As IHSApplication, ByVal Misc As Enums.dvMISC) As Boolean
        If Local() Then Return dvMISC_Check(Misc)
        If hs Is Nothing Then Return dvMISC_Check(Misc)
        Try
            Return GetDev(mvarref, hs).MISC_Check(Nothing, Misc)
        Catch ex As Exception
            Return dvMISC_Check(Misc)
        End Try
    End Function

    Public Sub dvMISC_Clear(ByVal MISC As Enums.dvMISC)
        ' Clears the mask bits and queues "Misc" only if a bit actually changes. For example,
        ' 0b1011 with mask 0b0010 becomes 0b1001, while clearing 0b0100 from it changes nothing
        ' and queues nothing.
        Dim tNew As UInt32 = mvarmisc And Not CUInt(MISC)
        If tNew = mvarmisc Then Exit Sub
        mvarmisc = mvarmisc And Not CUInt(MISC)
        ChangedSetting("Misc")
    End Sub

    Public Sub MISC_Clear(ByVal hs As IHSApplication, ByVal MISC As Enums.dvMISC)
        If Local() Then
            dvMISC_Clear(MISC)
            Exit Sub
        End If
        If hs Is Nothing Then Exit Sub
        hs.DeviceProperty_dvMISC(mvarref, EProperty.MISC_Clear, MISC)
    End Sub

    Public Sub dvMISC_Set(ByVal MISC As Enums.dvMISC)
        ' Sets the mask bits and queues "Misc" only if a bit changes. For example, 0b1001 Or
        ' 0b0010 gives 0b1011 and queues, while setting 0b0001 again does not.
        Dim tNew As UInt32 = mvarmisc Or CUInt(MISC)
        If tNew = mvarmisc Then Exit Sub
        mvarmisc = mvarmisc Or CUInt(MISC)
        ChangedSetting("Misc")
    End Sub

    Public Sub MISC_Set(ByVal hs As IHSApplication, ByVal MISC As Enums.dvMISC)
        If Local() Then
            dvMISC_Set(MISC)
            Exit Sub
        End If
        If hs Is Nothing Then Exit Sub
        hs.DeviceProperty_dvMISC(mvarref, EProperty.MISC_Set, MISC)
    End Sub
#Region "Methods"
    ''' <summary>
    ''' Returns a parent only for a record with exactly one association. The parent is looked up in
    ''' DeviceListSync under "K" plus the ref, for example "K57". With no association, or with
    ''' several as a Parent_Root has, it returns Nothing. A failed lookup or a value that is not a
    ''' DeviceClass also gives Nothing.
    ''' </summary>
    Public Function HSGetParent() As DeviceClass
        Dim oDev As DeviceClass = Nothing
        If mvarAssDevs Is Nothing Then Return Nothing
        If mvarAssDevs.Count < 1 Then Return Nothing
        If mvarAssDevs.Count > 1 Then Return Nothing
        Try
            oDev = CType(DeviceListSync.Item("K" & mvarAssDevs.Item(0).ToString), DeviceClass)
        Catch ex As Exception
            oDev = Nothing
        End Try
        Return oDev
    End Function
#End Region
#Region "Private Properties & Methods"
    'Private Variables
    Private mvarAddDisplayData() As String
    Private mvarAddress As String = ""
    Private mvarAttention As String = ""
    Private mvarCode As String = ""
    ''' <summary>
    ''' Not_Set is the value that makes FixRootRelationship infer a relationship from the
    ''' associations.
    ''' </summary>
    Private mvarRelationship As Enums.eRelationship = Enums.eRelationship.Not_Set
    ''' <summary>
    ''' Left Nothing until first use. The members that read it either create an empty list or treat
    ''' Nothing as empty.
    ''' </summary>
    Private mvarAssDevs As List(Of Integer)
    Private mvarbuttons As String = ""
    Private mvarButtonScripts As Hashtable '(of dvID(string), Eventnode(object))
    Private mvarcan_dim As Boolean = False
    Private mvardev_type_string As String = ""
    Private mvarDeviceType As DeviceTypeInfo_m.DeviceTypeInfo = Nothing
    Private mvarDevString As String = ""
    Private mvarDevValue As Double
    Private mvarImage As String = ""
    Private mvarImageLarge As String = ""
    Private mvarinterface As String = ""
    Private mvarInterfaceInstance As String = ""
    Private mvarLastChange As Date = Nothing
    ''' <summary>
    ''' A new record reports one day since its last change until HSTimeSinceChange is assigned.
    ''' </summary>
    Private mvarTimeSinceChange As TimeSpan = New TimeSpan(1, 0, 0, 0, 0)
    Private mvarlocation As String = ""
    Private mvarlocation2 As String = ""
    Private mvarmisc As UInt32 = 0
    Private mvarname As String = ""
    Private mvarNewDevString As String = ""
    Private mvarNewDevValue As Double
    Private mvarNewStringOrValue As Boolean
    Private mvarPlugExtraData As PlugExtraData.clsPlugExtraData = Nothing
    ''' <summary>
    ''' -1 marks a record not yet given a ref. GetDev returns Nothing for it, so its remote reads
    ''' use the local fields.
    ''' </summary>
    Private mvarref As Integer = -1
    Private mvarScaleText As String = ""
    Private mvarSortCode As String = ""
    Private mvarSortString As String = ""
    Private mvarSortTime As String = ""
    Private mvarstatus_support As Boolean
    Private mvarUserNote As String = ""
    Private mvarVGPairs As clsVGPairs = Nothing
    Private mvarVSPairs As clsVSPairs = Nothing
    Private mvarScriptName As String = ""
    Private mvarScriptFunc As String = ""
    Private mvarStringSelected As Object = Nothing
    Private mvarInvalidValue As Boolean = False
    Private mvarUserAccess As String = "Any"
    Private mvarLinkedDevice As Integer
    Private mvarVoiceCommand As String = ""
    'Sets the last time (as determined by VB) that the ChangedSettings where called to initiate a backup.
    Public SettingChanged_Time As Date
    Private SettingChanged_What As Queue
    Private SettingChanged_InProcess As Boolean
    Private mvarVersion As Double

    ''' <summary>
    ''' VSPairs, VGPairs, ButtonScripts and PlugExtraData start as empty objects rather than
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        Me.mvarVersion = 3.2
        Me.mvarDisplayType = PriorityDisplayType.DISPLAY_NORMAL
        InvalidValue = False
        NEW_InvalidValue = False
        mvarVSPairs = New clsVSPairs
        mvarVGPairs = New clsVGPairs
        mvarButtonScripts = New Hashtable
        ' This goes through ChangedSetting, so a new record starts with one queued "Misc" entry
        ' and ChangedSetting_Count returns 1.
        dvMISC_Set(Enums.dvMISC.PLUGIN)
        mvarPlugExtraData = New PlugExtraData.clsPlugExtraData
    End Sub
    'This can fix potentiall misconfigured root device types.
    Private Sub FixRootRelationship()
        ' Infers or corrects this record's Parent_Root, Child or StandAlone relationship. It works
        ' from this record's associated refs and from the records those refs name, and logs each
        ' change through WriteMon. It writes mvarRelationship and the association lists directly,
        ' so none of its changes, on this record or on others, are queued through ChangedSetting.
        ' Any exception ends the pass, and the changes made so far are kept.
        Try
            ' This first stage turns Not_Set into a concrete relationship. The If/ElseIf chain
            ' below then checks whatever relationship results, within the same call.
            If mvarRelationship = Enums.eRelationship.Not_Set Then
                'Relationships are messed up here, need to fix
                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " has an unknown relationship, attempting to determine type", "", 0, "HomeSeer", 0, True)
                ' Two or more associations can only describe a parent listing its features,
                ' because a Child keeps exactly one ref, its parent.
                If mvarAssDevs IsNot Nothing AndAlso mvarAssDevs.Count > 1 Then
                    'Has more than one assoc dev, therefore MUST be a device parent
                    mvarRelationship = Enums.eRelationship.Parent_Root
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as Device", "", 0, "HomeSeer", 0, True)
                ElseIf mvarAssDevs IsNot Nothing AndAlso mvarAssDevs.Count = 1 Then

                    ' A single ref below 1 names no device, so the record becomes StandAlone
                    ' without a lookup.
                    If mvarAssDevs(0) > 0 Then
                        Dim tmpDev As DeviceClass = Global_Utils.GetDeviceByRef(mvarAssDevs(0))
                        If tmpDev IsNot Nothing Then
                            ' The other record is read through HSRelationshipRaw because
                            ' HSRelationship would start a repair on it as well, nested inside
                            ' this one.
                            Select Case tmpDev.HSRelationshipRaw
                                Case Enums.eRelationship.Parent_Root
                                    'We know the device we are associated with is a device parent, so I can safely assume this device is a feature
                                    mvarRelationship = Enums.eRelationship.Child
                                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as feature", "", 0, "HomeSeer", 0, True)
                                Case Enums.eRelationship.Child
                                    mvarRelationship = Enums.eRelationship.Parent_Root
                                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as Device", "", 0, "HomeSeer", 0, True)
                                ' If the other record is Not_Set or StandAlone, this record stays
                                ' Not_Set. The chain below then logs an unknown relationship, and
                                ' the repair runs again on the next read of HSRelationship.
                                Case Enums.eRelationship.Not_Set
                                    'Should never really get here as we wouldnt be here if this was NotSet
                                Case Enums.eRelationship.StandAlone
                                    'assume legacy device, ignore
                            End Select
                        Else
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone legacy device", "", 0, "HomeSeer", 0, True)
                            'assume legacy device, ignore
                            mvarRelationship = Enums.eRelationship.StandAlone
                        End If
                    Else
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone legacy device", "", 0, "HomeSeer", 0, True)
                        'no associated device, assume its a standalone device
                        mvarRelationship = Enums.eRelationship.StandAlone
                    End If

                Else
                    'At this point this devices type will be a HARD one to confirm. it has no associated devices but has not been flagged
                    'to be a device parent, so we need to check if it contains a device parent and just in case there are more than one...
                    Dim devEnum As clsDeviceEnumeration = Nothing
                    ' With no associations of its own, the only evidence is a Parent_Root
                    ' elsewhere that lists this ref. Every record is scanned, so this costs one
                    ' pass over the whole device list per call.
                    devEnum = (Global_Utils.DV_Request(DeviceList_Request.Get_Enumerator, ""))
                    Dim devCount As Integer = 0
                    Try
                        If devEnum IsNot Nothing Then
                            Do While Not devEnum.Finished
                                Dim myDev As DeviceClass = devEnum.GetNext
                                If myDev Is Nothing Then Continue Do

                                If myDev.HSAssociatedDevices IsNot Nothing Then
                                    If myDev.HSAssociatedDevices.Contains(Me.HSRef) Then
                                        'This device is associated with us...but its relationship type must be set as a parent_root device. If not, this device is a legacy stanalone, which it cant be as of now, but the other device MUST be a deviceparent and makes no more sense to be anything other than that.
                                        If myDev.HSRelationshipRaw = Enums.eRelationship.Parent_Root Then
                                            'This device is a parent device referencing us as a disc (it should, so this is confirmed)
                                            'Set my relationship type as a feature
                                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone but we found a device (" & myDev.HSRef.ToString & "), so marking as feature", "", 0, "HomeSeer", 0, True)
                                            mvarRelationship = Enums.eRelationship.Child

                                            ' The parent's ref is added only if it is missing, and
                                            ' HSAssociatedDevice_Add also rejects duplicates.
                                            If mvarAssDevs IsNot Nothing AndAlso mvarAssDevs.Contains(myDev.HSRef) Then
                                            Else
                                                HSAssociatedDevice_Add(myDev.HSRef)
                                                WriteMon("DEV-FEA FIX", "Device " & myDev.HSRef.ToString & " has been added to us as a device reference in associated features", "", 0, "HomeSeer", 0, True)
                                            End If

                                            ' Each further parent found is also added and logged.
                                            ' A record claimed by two parents therefore ends with
                                            ' both refs as a Child. On a later read the Child
                                            ' check sees Count = 2 and promotes it to Parent_Root.
                                            If devCount > 0 Then
                                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone but we found multiple devices, which is incorrect, marking as feature anyway", "", 0, "HomeSeer", 0, True)
                                            End If
                                            devCount += 1
                                        Else
                                            'This is the impossible to find error, but still computer says no so we might as well let people know something is broken if we ever see it
                                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone and we found another device that references us, but its not a device parent! ERROR!", "", 0, "HomeSeer", 0, True)
                                        End If

                                    End If
                                End If
                            Loop
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Error checking all devices for a device parent: " & ex.Message)
                    End Try
                    ' devCount counts only Parent_Root records that list this ref. Other records
                    ' listing it leave the count at 0, so the record still ends as StandAlone. If
                    ' the scan threw partway, the count reached so far decides.
                    If devCount = 0 Then
                        'Assume device is standalone
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was set as UNSET, now set as standalone device since no device parent was found and it does not contain any associated features", "", 0, "HomeSeer", 0, True)
                        mvarRelationship = Enums.eRelationship.StandAlone
                    End If
                End If
            End If

            ' Only a Nothing list demotes a Parent_Root to StandAlone. An empty list keeps
            ' Parent_Root, and the loop below then has nothing to check.
            If mvarRelationship = Enums.eRelationship.Parent_Root Then
                If mvarAssDevs Is Nothing Then
                    'Device parent has no features, we'll set as a standalone
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone device", "", 0, "HomeSeer", 0, True)
                    mvarRelationship = Enums.eRelationship.StandAlone
                Else
                    ' Each listed feature must be a Child whose only association is this ref.
                    ' Anything else is rewritten: forced to Child, its list cleared and this ref
                    ' added. A feature that listed several devices therefore loses all but this
                    ' one.
                    For Each ai As Integer In mvarAssDevs
                        If ai > 0 Then
                            Dim dx As DeviceClass = Global_Utils.GetDeviceByRef(ai)
                            If dx IsNot Nothing Then
                                'Check if any associated devices are not features, if so, fix
                                Dim isError As Boolean = False
                                If dx.HSRelationshipRaw = Enums.eRelationship.Child Then
                                    If dx.HSAssociatedDevices Is Nothing Then
                                        isError = True
                                    Else
                                        If dx.HSAssociatedDevices.Count = 1 Then
                                            If dx.HSAssociatedDevices.ElementAt(0) = mvarref Then
                                                'All good do nothing
                                            Else
                                                isError = True
                                            End If
                                        Else
                                            isError = True
                                        End If
                                    End If
                                ElseIf dx.HSRelationshipRaw <> Enums.eRelationship.Child Then
                                    isError = True
                                End If

                                If isError = True Then
                                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as feature and the device parent has been added as a single associated device", "", 0, "HomeSeer", 0, True)
                                    ' These writes use the HS members that queue nothing, so the
                                    ' feature record gets no pending change entry for them.
                                    dx.HSRelationshipRaw = Enums.eRelationship.Child
                                    dx.HSAssociatedDevice_ClearAll()
                                    dx.HSAssociatedDevice_Add(mvarref)
                                End If

                            End If
                        End If
                    Next
                End If
            ElseIf mvarRelationship = Enums.eRelationship.StandAlone And (mvarAssDevs IsNot Nothing AndAlso mvarAssDevs.Count > 0) Then
                ' A StandAlone record with exactly one association is judged from the other
                ' record. If that record lists this ref back, its relationship decides ours. If it
                ' does not list this ref, or lists nothing, this record's association is dropped.
                If mvarAssDevs.Count = 1 Then
                    'Has a single associated device, should reference a device reference, if so we only need to check this device type
                    Dim ax As Integer = mvarAssDevs.Item(0)
                    ' A ref below 1 names no device, so the association is dropped.
                    If ax > 0 Then
                        Dim asdv As DeviceClass = Global_Utils.GetDeviceByRef(ax)
                        If asdv IsNot Nothing AndAlso asdv.HSAssociatedDevices IsNot Nothing AndAlso asdv.HSAssociatedDevices.Count > 0 Then
                            Dim tFound As Boolean = False
                            'This device is associated with us...but its relationship type must be set as a parent_root device. If not, this device is a legacy stanalone, which it cant be as of now, but the other device MUST be a deviceparent and makes no more sense to be anything other than that.
                            For Each t As Integer In asdv.HSAssociatedDevices
                                If t = HSRef Then
                                    tFound = True
                                    Exit For
                                End If
                            Next
                            If tFound Then
                                ' The same ref is looked up again. A Parent_Root there makes this
                                ' record its Child. A Child there makes this record a Parent_Root.
                                ' Any other relationship clears this record's associations.
                                Dim asdvR As DeviceClass = Global_Utils.GetDeviceByRef(ax)
                                If asdvR IsNot Nothing Then
                                    If asdvR.HSRelationshipRaw = Enums.eRelationship.Parent_Root Then
                                        'This device is legacy and should be a feature and referenced to a device
                                        mvarRelationship = Enums.eRelationship.Child
                                    ElseIf asdvR.HSRelationshipRaw = Enums.eRelationship.Child Then
                                        'Parent relationship types should not reference devices, so we will create a new device here
                                        mvarRelationship = Enums.eRelationship.Parent_Root
                                    Else
                                        'Didn't declare what is wrong here yet, this is catch all so we'll assume something went very wrong and we will clean up by removing reference to avoid working on garbage in the future
                                        'some weird sort of error
                                        mvarAssDevs = New List(Of Integer)
                                    End If
                                End If
                            Else
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device but has features, removing features", "", 0, "HomeSeer", 0, True)
                                mvarAssDevs = New List(Of Integer)
                            End If
                        Else
                            'This isnt right, a device marked as standlone legacy device should not have an associated dev UNLESS it is refering to a child
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device and associated device does not reference us, removing feature", "", 0, "HomeSeer", 0, True)
                            mvarAssDevs = New List(Of Integer)
                        End If
                    Else
                        'This isnt right, a device marked as standlone legacy device should not have an associated dev UNLESS it is refering to a child
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device and associated device ref is 0, removing feature", "", 0, "HomeSeer", 0, True)
                        mvarAssDevs = New List(Of Integer)
                    End If
                Else
                    'Device marked as StandAlone but has more than one associated features. Might need to fix here
                    Dim shouldBecomeDeviceParent As Boolean = True
                    For Each t As Integer In mvarAssDevs
                        Dim asdv As DeviceClass = Global_Utils.GetDeviceByRef(t)
                        If asdv IsNot Nothing AndAlso asdv.HSAssociatedDevices IsNot Nothing AndAlso asdv.HSAssociatedDevices.Count = 1 Then
                            If asdv.HSAssociatedDevices(0) = HSRef Then
                                'The associated device references this device and this device is in the list of features, HS Desktop may have set this device type as device parent but its actually a feature 
                                shouldBecomeDeviceParent = True
                                Exit For
                            End If
                        Else
                            shouldBecomeDeviceParent = False
                        End If
                    Next
                    If shouldBecomeDeviceParent Then
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device but has multiple associated features that reference this device, so setting as device parent", "", 0, "HomeSeer", 0, True)
                        mvarRelationship = Enums.eRelationship.Parent_Root
                    End If
                End If

            ElseIf mvarRelationship = Enums.eRelationship.StandAlone Then
                'Do nothing, no linked devices and not a device parent and not a feature, so by process of elimination this is a StandAlone device
            ElseIf mvarRelationship = Enums.eRelationship.Child Then
                If mvarAssDevs IsNot Nothing Then
                    ' This is one branch of an If/ElseIf chain. A record promoted here therefore
                    ' gets the Parent_Root check of its features only on a later read of
                    ' HSRelationship.
                    If mvarAssDevs.Count > 1 Then
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but references more than one device, might acually be a device parent, setting as device parent and will check during second pass", "", 0, "HomeSeer", 0, True)
                        'Devicec parents should never be a feature but a feature could be a device parent (if not referenced by any other device) if it has other features that need it, however, more than one features is conclusive
                        mvarRelationship = Enums.eRelationship.Parent_Root
                    ElseIf mvarAssDevs.Count = 1 Then
                        Dim mydevParent As DeviceClass = Global_Utils.GetDeviceByRef(mvarAssDevs.Item(0))
                        If mydevParent IsNot Nothing Then
                            Dim tFound As Boolean = False
                            ' The parent must list this ref back, and a one-way link from a Child
                            ' is demoted to StandAlone. HSAssociatedDevices always returns an
                            ' array, so this loop never sees Nothing.
                            For Each t As Integer In mydevParent.HSAssociatedDevices
                                If t = HSRef Then tFound = True : Exit For
                            Next
                            If tFound = False Then
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but the associated device parent does not reference this feature, so setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                                mvarRelationship = Enums.eRelationship.StandAlone
                            Else
                                'Cool
                            End If
                        Else
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not reference a valid device parent, so setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                            mvarRelationship = Enums.eRelationship.StandAlone
                        End If
                    Else
                        ' A Child needs exactly one association, its parent, so an empty list
                        ' means StandAlone.
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not referenc any device parent, setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                        mvarRelationship = Enums.eRelationship.StandAlone
                    End If
                Else
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not referenc any device parent, setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                    mvarRelationship = Enums.eRelationship.StandAlone
                End If
            Else
                ' Reached when the first stage left Not_Set, or for a value outside the four
                ' handled relationships. Nothing is changed.
                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " has an unknown relationship type! Type: " & mvarRelationship.ToString, "", 0, "HomeSeer", 0, True)
            End If

        Catch ex As Exception
            Console.WriteLine("Error in FixRootRelationship: " & ex.Message)
            WriteMon("DEV-FEA FIX", "Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the name of a changed setting for the next backup. Entries are not merged, so two
    ''' changes to Name queue "Name" twice. Empty or blank names are ignored.
    ''' </summary>
    Public Sub ChangedSetting(ByVal What As String)
        If String.IsNullOrEmpty(What) Then Exit Sub
        If String.IsNullOrEmpty(What.Trim) Then Exit Sub
        If SettingChanged_What Is Nothing Then SettingChanged_What = New Queue
        SettingChanged_What.Enqueue(What)
    End Sub
    ''' <summary>
    ''' Function parses any changed settings to a string that shows what changed and also insures the backup will only happen once.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangedSetting_Process() As String
        ' A call made while another is draining returns "" and leaves the queue for a later call.
        If SettingChanged_InProcess Then Return ""
        SettingChanged_InProcess = True
        If SettingChanged_What Is Nothing Then SettingChanged_What = New Queue
        ' An empty queue still stamps SettingChanged_Time, so that time marks the last processing,
        ' not only the last change.
        If SettingChanged_What.Count = 0 Then
            SettingChanged_Time = Now
            SettingChanged_InProcess = False
            Return ""
        End If
        Dim tmpWhat As String = "", tpWhat As String = ""
        Try
            ' The queue is drained completely and joined with commas. For example "Name",
            ' "Location", "Name" give "Name,Location,Name". Exceptions are swallowed so the
            ' InProcess flag below is always cleared. A flag left set would make every later call
            ' return "".
            Do While SettingChanged_What.Count > 0
                Try
                    tmpWhat = CStr(SettingChanged_What.Dequeue)
                    If tmpWhat Is Nothing Then Continue Do
                    If String.IsNullOrEmpty(tmpWhat) Then Continue Do
                    If String.IsNullOrEmpty(tmpWhat.Trim) Then Continue Do
                    If tpWhat.Length < 1 Then
                        tpWhat = tmpWhat
                    Else
                        tpWhat &= "," & tmpWhat
                    End If
                Catch ex As Exception
                End Try
            Loop
        Catch ex As Exception
        End Try
        If tpWhat IsNot Nothing AndAlso tpWhat.Length > 0 Then
            SettingChanged_Time = Now()
            SettingChanged_InProcess = False
            Return tpWhat
        Else
            SettingChanged_InProcess = False
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Counts queued entries, duplicates included, so the count can exceed the number of distinct
    ''' settings changed.
    ''' </summary>
    Public Function ChangedSetting_Count() As Integer
        If SettingChanged_What Is Nothing Then SettingChanged_What = New Queue
        Return SettingChanged_What.Count
    End Function


    Public Property ButtonScripts As Hashtable
        Get
            ' Never Nothing: a read creates an empty Hashtable, and assigning Nothing stores a new
            ' one.
            If mvarButtonScripts Is Nothing Then mvarButtonScripts = New Hashtable
            Return mvarButtonScripts
        End Get
        Set(value As Hashtable)
            If value Is Nothing Then value = New Hashtable
            mvarButtonScripts = value
        End Set
    End Property

    Public ReadOnly Property ButtonScriptsCount As Integer
        Get
            If mvarButtonScripts Is Nothing Then mvarButtonScripts = New Hashtable
            Return mvarButtonScripts.Count
        End Get
    End Property
#End Region

    Dim mvarDisplayType As Model.Devices.PriorityDisplayType
    Dim mvarDisplayIndex As Integer

    Public Property DisplayType As PriorityDisplayType
        Get
            Return mvarDisplayType
        End Get
        Set(ByVal value As PriorityDisplayType)
            mvarDisplayType = value
        End Set
    End Property


    Public Property DisplayIndex As Integer
        Get
            Return mvarDisplayIndex
        End Get
        Set(ByVal value As Integer)
            mvarDisplayIndex = value
        End Set
    End Property

    Public InvalidValue As Boolean 'flag to indicate if value is invalid for device triggers
    Public NEW_InvalidValue As Boolean 'flag to indicate if value is invalid for device triggers
End Class
End Namespace
