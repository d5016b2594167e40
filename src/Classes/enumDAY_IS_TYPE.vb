Namespace Classes
    ''' <summary>
    ''' Ordinal positions one through five plus LAST, numbered from 1 so that no value is zero.
    ''' </summary>
    Public Enum enumDAY_IS_TYPE
        FIRST = 1
        SECOND = 2
        THIRD = 3
        FOURTH = 4
        FIFTH = 5
        LAST = 6
    End Enum
End Namespace
