Option Explicit On
Option Strict On

Namespace Classes
<Serializable()> _
Public Class clsDHMS
   ''' <summary>
   ''' Days, hours, minutes and seconds are kept as separate 16-bit parts, and no range is enforced.
   ''' </summary>
   Public iDays As Int16
   Public iHours As Int16
   Public iMinutes As Int16
   Public iSeconds As Int16
End Class
End Namespace
