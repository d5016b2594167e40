Namespace Classes
    ''' <summary>
    ''' Pairs a camera's MAC address with its display name; both start empty rather than Nothing.
    ''' </summary>
    Public Class camlistitem
        Public mac As String = ""
        Public name As String = ""
    End Class
End Namespace
