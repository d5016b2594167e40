Namespace Classes
    ''' <summary>
    ''' SaveDevice is the only member declared, with the explicit value 1.
    ''' </summary>
    Public Enum DBDoWhat
        SaveDevice = 1
    End Enum
End Namespace
