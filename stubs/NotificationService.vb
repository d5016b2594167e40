' Stands in for the outside notification service that notifications are sent to.
Namespace Global.HomeSeerUtil.NotificationManager

    ''' <summary>
    ''' A notification sent here is passed on to the server, which handles NotificationAdded.
    ''' </summary>
    Public Class NotificationService
        Public Shared Event NotificationAdded(Category As NotificationCategory, Title As String, Message As String)

        Public Shared Sub AddNotification(Category As NotificationCategory, Title As String, Message As String)
            RaiseEvent NotificationAdded(Category, Title, Message)
        End Sub
    End Class

End Namespace
