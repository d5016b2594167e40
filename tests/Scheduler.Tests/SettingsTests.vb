Imports System.IO

Public Class SettingsTests
    <Fact>
    Public Sub CiniFileWritesReadsBackAndDeletes()
        ' A fresh file in the temp folder keeps this test away from the program's own settings
        ' file.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "cini" & Guid.NewGuid.ToString("N") & ".ini")
        Dim ini As New CiniFile
        ini.INIFile = path
        ini.WriteFile("Settings", "Colour", "blue")
        ' AddSetting on an existing key keeps its value "blue", while a new key is written with an
        ' empty value.
        ini.AddSetting("Settings", "Colour")
        ini.AddSetting("Settings", "Size")
        ' A new CiniFile instance re-reads the file, so these asserts show the writes reached
        ' disk.
        Dim fresh As New CiniFile
        fresh.INIFile = path
        Assert.Equal("blue", fresh.GetFile("Settings", "Colour"))
        Assert.Contains("Size=", fresh.GetSection("Settings"))
        fresh.DeleteSetting("Settings", "Colour")
        Dim again As New CiniFile
        again.INIFile = path
        ' A key that has been deleted reads back as an empty string.
        Assert.Equal("", again.GetFile("Settings", "Colour"))
    End Sub

    <Fact>
    Public Sub SectionWrittenTwiceKeepsTheEntriesAfterItAndAWriteLosesNone()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "cini" & Guid.NewGuid.ToString("N") & ".ini")
        ' The file has a section named twice with different case, followed by a third section.
        File.WriteAllText(path, "[Settings]" & vbCrLf & "a=1" & vbCrLf & "[settings]" & vbCrLf & "b=2" & vbCrLf & "[Last]" & vbCrLf & "c=3" & vbCrLf)
        Dim ini As New CiniFile
        ini.INIFile = path
        Assert.Equal("3", ini.GetFile("Last", "c"))
        ini.WriteFile("Last", "d", "4")
        Dim fresh As New CiniFile
        fresh.INIFile = path
        ' Both entries are found under "Settings", so sections are matched without regard to case
        ' and duplicate sections are read together. Writing to [Last] must not drop any entry.
        Assert.Equal("1", fresh.GetFile("Settings", "a"))
        Assert.Equal("2", fresh.GetFile("Settings", "b"))
        Assert.Equal("3", fresh.GetFile("Last", "c"))
    End Sub

    <Fact>
    Public Sub SavedConfigSettingIsReadBackFromAFreshReadOfTheFile()
        TestServer.EnsureStarted()
        ' SaveConfigSetting with an empty first argument writes to Config\settings.ini under
        ' gExePath, which is the file read back below.
        SaveConfigSetting("", "Settings", "TestKey", "42")
        Dim fresh As New CiniFile
        fresh.INIFile = Path.Combine(gExePath, "Config", "settings.ini")
        Assert.Equal("42", fresh.GetFile("Settings", "TestKey"))
        Assert.Equal("42", GetConfigSetting("", "Settings", "TestKey", ""))
        DeleteSettingWithFile("Settings", "TestKey", "")
        ' After the delete, GetConfigSetting falls back to the default it is given.
        Assert.Equal("none", GetConfigSetting("", "Settings", "TestKey", "none"))
    End Sub

    <Fact>
    Public Sub WriteMonLineReachesTheLogFile()
        TestServer.EnsureStarted()
        Dim marker As String = "marker " & Guid.NewGuid.ToString("N")
        WriteMon("Info", marker, sFrom:="Tests")
        ' The file is read straight after WriteMon, so the line must already be written. The
        ' assert expects the message at its end, after the type and the source.
        Dim line As String = File.ReadAllLines(Path.Combine(gExePath, "Logs", "Scheduler.log")).Last
        Assert.Contains("Info", line)
        Assert.Contains("Tests", line)
        Assert.EndsWith(marker, line)
    End Sub
End Class
