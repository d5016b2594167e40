Namespace Classes
    ''' <summary>
    ''' Combinable trigger option bits, 1 and 2, so both can be set at once as 3.
    ''' </summary>
    <Flags()> Public Enum evTrigMISC As UInteger
        TRIGGER_CONFIGURED = 1
        VOICE_CONFIRM = 2
    End Enum
End Namespace
