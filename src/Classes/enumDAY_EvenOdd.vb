Namespace Classes
    ''' <summary>
    ''' Chooses even or odd days; Even is zero and Odd is one.
    ''' </summary>
    Public Enum enumDAY_EvenOdd
        Even = 0
        Odd = 1
    End Enum
End Namespace
