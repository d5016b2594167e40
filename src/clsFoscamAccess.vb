' Stands in for the server's access to its network cameras: one stand-in camera, whose recording requests are written down and logged.
Imports Scheduler.Classes

Public Class clsFoscamAccess
    Public CamLisForRecording As New List(Of camlistitem) From {New camlistitem With {.mac = "00:00:00:00:00:01", .name = "Stand-in camera"}}
    Public RecordRequests As New List(Of String)

    Public Function CameraName(mac As String) As String
        For Each cam As camlistitem In CamLisForRecording
            If cam.mac = mac Then Return cam.name
        Next
        Return ""
    End Function

    Public Function RecordVideo(mac As String, seconds As Integer) As Boolean
        If CameraName(mac) = "" Then
            WriteMon("Warning", "No camera " & mac & " to record from.")
            Return False
        End If
        SyncLock RecordRequests
            RecordRequests.Add(mac & " | " & seconds.ToString)
        End SyncLock
        WriteMon("Camera", "Recording " & seconds.ToString & " seconds from camera " & CameraName(mac) & " (" & mac & ")")
        Return True
    End Function
End Class
