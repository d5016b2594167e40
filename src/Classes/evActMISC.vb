Namespace Classes
    ''' <summary>
    ''' Bit flags for actions; ACTION_CONFIGURED, value 1, is the only one defined.
    ''' </summary>
    <Flags()> Public Enum evActMISC As UInteger
        ACTION_CONFIGURED = 1
    End Enum
End Namespace
