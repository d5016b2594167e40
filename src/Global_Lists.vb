Public Module Global_Lists

#Region "Implementation Details"

    ''' <summary>
    ''' Callers go through the synchronized wrapper DeviceListSL, not this list.
    ''' </summary>
    Public DeviceListSync As New SortedList
    ''' <summary>
    ''' Each single call is locked; enumerating the list is not made thread-safe.
    ''' </summary>
    Public DeviceListSL As SortedList = SortedList.Synchronized(DeviceListSync) 'for multi-thread access

    Private UserListSync As New SortedList
    Public UserList As SortedList = SortedList.Synchronized(UserListSync) 'for multi-thread access

    Public gInHomeSeer As New List(Of String) 'for HSTouch so they can see who logged in

#End Region

End Module
