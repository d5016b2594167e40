Imports HomeSeerAPI

Namespace Classes
Public Class HandleTimeEventQ
   ''' <summary>
   ''' Friend, so the event object is reachable only from within this assembly.
   ''' </summary>
   Friend ev As EventClass
   Public Reason As String
   Public ref_time As DateTime
   Public host As String
   Public voice_command As String
End Class
End Namespace
