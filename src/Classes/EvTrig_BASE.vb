Namespace Classes
    ''' <summary>
    ''' The contract for event triggers and conditions; EvTrig_DATE_DAY and EvTrig_DEVICE_VALUE
    ''' implement it, and Condition marks an instance that is used as a condition.
    ''' </summary>
    Public Interface EvTrig_BASE
        Property UIMessage As String
        ReadOnly Property TriggerName As String
        ReadOnly Property TriggerType As TRIGGER_TYPE
        ''' <summary>
        ''' Chooses one of SubTriggerCount variants, which both shown implementations number from 1.
        ''' </summary>
        Property TriggerSubType As Integer
        ReadOnly Property SubTriggerCount As Integer
        ReadOnly Property SubTriggerName As String
        ''' <summary>
        ''' In both shown implementations, a negative iSubTrig returns the name of the current
        ''' TriggerSubType.
        ''' </summary>
        ReadOnly Property SubTriggerName(iSubTrig As Integer) As String
        ReadOnly Property TriggerConfigured As Boolean
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers As Boolean
        Property Condition As Boolean
        Property TriggerGroupID As Short
        Property evRef As Integer
        Property iTrigMisc As UInteger
        Function Misc(CheckMisc As evTrigMISC) As Boolean
        Sub Misc_Set(Misc As evTrigMISC)
        Sub Misc_Clear(Misc As evTrigMISC)
        Function BuildUI(sUnique As String) As String
        Function ProcessPostUI(Data As String, TriggerID As Integer) As String
        Function FormatUI() As String
        ''' <summary>
        ''' Evaluates the instance at TimeVal; EvTrig_DEVICE_VALUE also has an overload that takes a
        ''' device's old and new values.
        ''' </summary>
        Function TriggerTrue(TimeVal As Date) As Boolean
        ReadOnly Property CounterName As String
        ReadOnly Property Value_Trigger_Set As Boolean
        ReadOnly Property Version As Double
    End Interface
End Namespace
