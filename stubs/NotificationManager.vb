' Stands in for the maker's notification manager: it keeps the notifications made and tells its listeners of each.
Imports HomeSeerUtil.NotificationManager

Public Class NotificationManager

    Public Shared Event NotificationAdded(category As NotificationCategory, title As String, message As String)

    Public Shared ReadOnly Notifications As New List(Of String)

    Public Shared Sub AddNotification(category As NotificationCategory, title As String, message As String)
        SyncLock Notifications
            Notifications.Add(category.ToString & " | " & title & " | " & message)
        End SyncLock
        RaiseEvent NotificationAdded(category, title, message)
    End Sub

End Class
