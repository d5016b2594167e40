Option Explicit On
Option Strict On

Namespace Classes
<Serializable()> _
Public Class clsSpeakerClientInfo
   ''' <summary>
   ''' The strings default to empty and HSTouch defaults to False, so no field starts as Nothing.
   ''' </summary>
   Public Host As String = ""
   Public Instance As String = ""
   Public IPAddress As String = ""
   Public HSTouch As Boolean = False
End Class
End Namespace
