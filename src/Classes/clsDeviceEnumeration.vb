Namespace Classes
    ''' <summary>
    ''' Takes a snapshot of the shared device list and hands the devices out one at a time. Set user
    ''' and filterByUser before LoadIt, which copies the matching devices while holding the list's
    ''' lock. Then call GetNext until Finished, because the snapshot is not refreshed afterward.
    ''' </summary>
    Public Class clsDeviceEnumeration
        Public user As String = ""
        Public filterByUser As Boolean
        ''' <summary>
        ''' Each LoadIt call appends here without clearing, so a second call lists every device
        ''' twice.
        ''' </summary>
        Private mvarDevices As New List(Of DeviceClass)
        ''' <summary>
        ''' Position of the next device GetNext returns; starts at zero.
        ''' </summary>
        Private mvarIndex As Integer

        Public Sub LoadIt()
            SyncLock DeviceListSync.SyncRoot
                For Each dv As DeviceClass In DeviceListSync.Values
                    ' Filtering happens only when filterByUser is set; otherwise every device is
                    ' copied whatever user holds.
                    If filterByUser AndAlso Not CheckUserHasAccess(user, dv.HSUserAccess) Then Continue For
                    mvarDevices.Add(dv)
                Next
            End SyncLock
        End Sub

        Public ReadOnly Property Finished As Boolean
            Get
                Return mvarIndex >= mvarDevices.Count
            End Get
        End Property

        Public Function GetNext() As DeviceClass
            If Finished Then Return Nothing
            ' Advances before returning, so with three devices the calls return items 0, 1 and 2;
            ' after that Finished is true and GetNext returns Nothing.
            mvarIndex += 1
            Return mvarDevices(mvarIndex - 1)
        End Function
    End Class
End Namespace
