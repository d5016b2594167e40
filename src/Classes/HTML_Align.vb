Namespace Classes
    ''' <summary>
    ''' Horizontal alignments for the HTML builders, which omit LEFT and write the others as
    ''' lowercase align values.
    ''' </summary>
    Public Enum HTML_Align
        LEFT = 0
        CENTER = 1
        RIGHT = 2
    End Enum
End Namespace
