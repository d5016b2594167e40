Imports Scheduler.Classes

Public Class clsFoscamAccess
    Public CamLisForRecording As New List(Of camlistitem)

    Public Function CameraName(mac As String) As String
        For Each cam As camlistitem In CamLisForRecording
            If cam.mac = mac Then Return cam.name
        Next
        Return ""
    End Function
End Class
