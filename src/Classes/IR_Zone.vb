Namespace Classes
<Serializable()> _
Public Class IR_Zone
   Public IR_Interface As String = ""
   ''' <summary>
   ''' Zone number starts at -1, while the interface and name start empty.
   ''' </summary>
   Public Zone As Integer = -1
   Public Zone_Name As String = ""
End Class
End Namespace
