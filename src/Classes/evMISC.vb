Namespace Classes
    ''' <summary>
    ''' Combinable event option bits, each a distinct power of two, so several can be ORed together.
    ''' </summary>
    <Flags()> Public Enum evMISC As UInteger
        EVNO_LOG = 1
        INCLUDE_PF = 2
        SECURITY = 4
    End Enum
End Namespace
