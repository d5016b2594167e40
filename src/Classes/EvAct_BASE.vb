Namespace Classes
    ''' <summary>
    ''' The contract every event action fulfils: BuildUI and ProcessPostUI edit the action through
    ''' posted form fields, FormatUI describes it, and Handle runs it.
    ''' </summary>
    Public Interface EvAct_BASE
        Property UIMessage As String
        ReadOnly Property ActionName As String
        Function MiscCheck(CheckMisc As evActMISC) As Boolean
        Sub Misc_Set(Misc As evActMISC)
        Sub Misc_Clear(Misc As evActMISC)
        Property Misc As UInteger
        Property evRef As Integer
        Property Action_Order As Integer
        ReadOnly Property Action_Type As ACTION_TYPE
        ''' <summary>
        ''' In EvACT_SPEAK, reading this property also sets or clears the ACTION_CONFIGURED bit in
        ''' Misc.
        ''' </summary>
        ReadOnly Property ActionConfigured As Boolean
        Property ActionAdvancedMode As Boolean
        Property Enabled As Object
        Function BuildUI(sUnique As String) As String
        Function ProcessPostUI(Data As String, ActionID As Integer) As String
        Function FormatUI() As String
        Function FormatUIBS() As String
        Function ActionReferencesDevice(dvRef As Integer) As Boolean
        Function Handle() As Boolean
        ''' <summary>
        ''' EvACT_SPEAK ignores both arguments and forwards this overload to the parameterless
        ''' Handle.
        ''' </summary>
        Function Handle(Voice_Command As String, Phone_Line As Integer) As Boolean
    End Interface
End Namespace
