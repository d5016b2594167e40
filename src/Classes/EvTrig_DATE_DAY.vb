Namespace Classes
    <Serializable()> Public Class EvTrig_DATE_DAY
        Public Property Condition As Boolean

        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
            Get
                Return True
            End Get
        End Property

        Public Function TriggerTrue(TimeVal As Date) As Boolean
            Return False
        End Function
    End Class
End Namespace
