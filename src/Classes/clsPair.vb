Option Explicit On
Option Strict On

Namespace Classes
''' <summary>
''' Serializable name/value pair of strings; the properties only wrap private fields without
''' validation, so either value can be Nothing.
''' </summary>
<Serializable()> _
Public Class clsPair
   Private mvarName As String
   Public Property Name() As String
      Get
         Return mvarName
      End Get
      Set(ByVal value As String)
         mvarName = value
      End Set
   End Property


   Private mvarValue As String
   Public Property Value() As String
      Get
         Return mvarValue
      End Get
      Set(ByVal value As String)
         mvarValue = value
      End Set
   End Property

End Class
End Namespace
