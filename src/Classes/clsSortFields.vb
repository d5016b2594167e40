Namespace Classes
''' <summary>
''' Plain holder for a field's name, label and number; it has no behavior.
''' </summary>
Public Class clsSortFields
   Public FieldName As String
   Public FieldLabel As String
   Public FieldNumber As Short
End Class
End Namespace
