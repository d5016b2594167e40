Namespace Classes
    ''' <summary>
    ''' Contract for a trigger evaluation: a fixed trigger type plus a settable time, host, voice
    ''' command and phone line.
    ''' </summary>
    Public Interface clsEventTriggerEval_BASE
        ReadOnly Property EventTriggerEvalType As TRIGGER_TYPE
        Property TimeVal As Date
        Property Host As String
        Property Voice_CMD As String
        Property Phone_Line As Integer
    End Interface
End Namespace
