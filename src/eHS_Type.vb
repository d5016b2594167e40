''' <summary>
''' An enumeration with one member, Normal, whose value is zero.
''' </summary>
Public Enum eHS_Type
    Normal = 0
End Enum
