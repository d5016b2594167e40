Option Strict On

Namespace Classes
''' <summary>
''' Plain data holder for one thread's details; all fields are public and nothing validates them.
''' </summary>
Public Class HSThreadInfo
   Public ThreadType As String = ""
   Public ThreadName As String = ""
   Public ThreadDate As DateTime
   Public ThreadState As String = ""
   Public OriginalName As String = ""
   Public ManagedThreadID As Integer = -1
End Class
End Namespace
