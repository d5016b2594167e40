' Extends ArrayList so that Add, Insert, Remove and RemoveAt each hold a lock on SyncRoot while
' they run; every other member is inherited as is. Synchronized returns the framework's
' synchronized wrapper around this same list.
Imports System.Collections

Class ArrayListSync
    Inherits ArrayList

    Public Function Synchronized() As ArrayList
        Return ArrayList.Synchronized(Me)
    End Function

    Public Overrides Function Add(ByVal obj As Object) As Integer
        SyncLock Me.SyncRoot
            Return MyBase.Add(obj)
        End SyncLock
    End Function

    Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
        SyncLock Me.SyncRoot
            MyBase.Insert(index, value)
        End SyncLock
    End Sub

    Public Overrides Sub Remove(ByVal obj As Object)
        SyncLock Me.SyncRoot
            MyBase.Remove(obj)
        End SyncLock
    End Sub

    Public Overrides Sub RemoveAt(ByVal index As Integer)
        SyncLock Me.SyncRoot
            MyBase.RemoveAt(index)
        End SyncLock
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

End Class
