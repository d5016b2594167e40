Imports System.IO

Public Class SettingsTests
    <Fact>
    Public Sub CiniFileWritesReadsBackAndDeletes()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "cini" & Guid.NewGuid.ToString("N") & ".ini")
        Dim ini As New CiniFile
        ini.INIFile = path
        ini.WriteFile("Settings", "Colour", "blue")
        Dim fresh As New CiniFile
        fresh.INIFile = path
        Assert.Equal("blue", fresh.GetFile("Settings", "Colour"))
        fresh.DeleteSetting("Settings", "Colour")
        Dim again As New CiniFile
        again.INIFile = path
        Assert.Equal("", again.GetFile("Settings", "Colour"))
    End Sub
End Class
