Namespace Classes
    <Serializable()> Public Class EvACT_SPEAK
        Public audio_wait As Boolean
    End Class
End Namespace
