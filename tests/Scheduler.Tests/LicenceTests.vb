Imports System.IO
Imports HomeSeerAPI

Public Class LicenceTests
    <Fact>
    Public Sub WithNoLicenceFileTheTrialHasExpired()
        ' Deleting the licence file before InitLicenses makes the status come from having no file
        ' at all.
        TestServer.EnsureStarted()
        File.Delete(Path.Combine(gExePath, "Config", "licenses.bin"))
        clsRegister.InitLicenses()
        Assert.Equal(Enums.REGISTRATION_MODES.NOT_REGISTERED, clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE))
        ' The test expects DaysLeftOnTrial to report -30 in this state.
        Assert.Equal(-30, clsRegister.DaysLeftOnTrial(clsRegister.HS_LIC_FILE))
    End Sub

    <Fact>
    Public Sub RegistrationAgainstTheStandInFailsAndChangesNoLicence()
        TestServer.EnsureStarted()
        Dim standIn As New LicenceServer
        ' A LicenceServer on port 8210, with the regserver setting pointed at it, makes
        ' DoRegisterInternet talk to this local listener.
        standIn.Start(8210)
        SaveConfigSetting("", "Settings", "regserver", "localhost:8210")
        clsRegister.InitLicenses()
        Dim status As Enums.REGISTRATION_MODES = clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE)
        Dim lic As String = Path.Combine(gExePath, "Config", "licenses.bin")
        ' The licence file's bytes and write time are captured here so the test can show that a
        ' failed registration leaves the file untouched.
        Dim before() As Byte = File.ReadAllBytes(lic)
        Dim written As Date = File.GetLastWriteTimeUtc(lic)

        Dim isHomeTroller As Boolean
        Dim responseObject As Object = Nothing
        Dim res As clsRegister.ProcessRegResponse = clsRegister.DoRegisterInternet(mdlComm.eHSJSON_Action.HomeSeer_Registration, clsRegister.HS_LIC_FILE,
            "12345", "secret", "4.0", "", "", "", "", "", 0, isHomeTroller, "", "", responseObject)

        ' A refused registration must come back as fail_generic with this exact error text, and
        ' the file and status must stay as they were.
        Assert.Equal(clsRegister.ProcessRegResponse.fail_generic, res)
        Assert.Equal("Registration was not successful. This license is not valid.", clsRegister.LastErrorString)
        Assert.Equal(before, File.ReadAllBytes(lic))
        Assert.Equal(written, File.GetLastWriteTimeUtc(lic))
        Assert.Equal(status, clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE))
    End Sub

    <Fact>
    Public Sub PluginFirstSeenInTheStartListGetsATrial()
        TestServer.EnsureStarted()
        ' A plug-in name added to the start list for the first time must begin a trial.
        pluginSetting.AddPlugin("Porch Sensor", "")
        Assert.Equal(Enums.REGISTRATION_MODES.TRIAL, clsRegister.GetRegistrationStatus("Porch Sensor"))
        Assert.True(clsRegister.HasTrialStarted("Porch Sensor"))
        ' The plug-in is removed afterwards so that it does not stay in the start list shared by
        ' later tests.
        pluginSetting.RemovePlugin("Porch Sensor", "")
    End Sub
End Class
