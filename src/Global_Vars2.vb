''' <summary>
''' Holds the shared event manager, which the web UI helpers read counter and timer names from.
''' </summary>
Public Module Global_Vars2
    Public EventManager As clsEventManager
End Module
