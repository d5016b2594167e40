''' <summary>
''' Holds one camera access object, created with each instance and exposed as a field.
''' </summary>
Public Class clsHSTServer
    Public FoscamAccess As New clsFoscamAccess
End Class
