Namespace Classes.Model.Devices
    ''' <summary>
    ''' Display priority kinds for devices; DISPLAY_NORMAL, zero, is the only one defined.
    ''' </summary>
    Public Enum PriorityDisplayType
        DISPLAY_NORMAL = 0
    End Enum
End Namespace
