Namespace Classes
    <Serializable()> Public Class EvTrig_DEVICE_VALUE
        Public Property Condition As Boolean
        Public AnyDevice As Boolean
        Public ev_trig_dvRef As Integer

        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
            Get
                Return True
            End Get
        End Property

        Public Function TriggerTrue(dvRef As Integer, Value As Double, NewValue As Double, Invalid As Boolean, NewInvalid As Boolean, TimeVal As Date) As Boolean
            Return False
        End Function
    End Class
End Namespace
