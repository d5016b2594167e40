Option Explicit On
Option Strict On

Namespace Classes
Public Class clsNoLog
   ''' <summary>
   ''' Flag paired with a timestamp; they start as False and DateTime.MinValue.
   ''' </summary>
   Public bNoLog As Boolean
   Public dteDate As DateTime
End Class
End Namespace
