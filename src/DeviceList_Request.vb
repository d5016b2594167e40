''' <summary>
''' Request codes for device list operations, numbered from 1 so that zero matches no request.
''' </summary>
Public Enum DeviceList_Request
    Add_Device = 1
    Delete_Device = 2
    Get_Enumerator = 3
    Get_Enumerator_User = 4
    z_Clear_Device_List = 5
End Enum
