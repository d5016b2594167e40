Namespace Classes
    ''' <summary>
    ''' Marked Serializable, so the value held in the Object field ButtonLocation must itself be
    ''' serializable.
    ''' </summary>
    <Serializable()> Public Class DeviceButtonScript
        Public ButtonLocation As Object
        Public Label As String = ""
        Public Value As Double
    End Class
End Namespace
