Imports System.IO
Imports System.Threading
Imports Scheduler.Classes

Public Module mdlMain
    ''' <summary>
    ''' Set by Ctrl+C, SIGTERM or SIGINT; Main waits on it and then shuts down.
    ''' </summary>
    Private mvarStop As New ManualResetEvent(False)

    Sub Main()
        ' Start runs before the stop handlers are attached.
        Start()
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               ' Cancelling keeps the process alive, so Shutdown
                                               ' can still save state.
                                               e.Cancel = True
                                               mvarStop.Set()
                                           End Sub
        ' A background thread, so it does not hold the process open.
        Dim signals As New Thread(Sub()
                                      Mono.Unix.UnixSignal.WaitAny({New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGTERM), New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT)})
                                      mvarStop.Set()
                                  End Sub) With {.IsBackground = True}
        signals.Start()
        WriteMon("Startup", "Running; Ctrl+C stops")
        mvarStop.WaitOne()
        Shutdown()
    End Sub

    Friend Sub Start()
        ' Trailing separators are trimmed, so Path.Combine starts every path from the bare folder.
        gExePath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        ' Config must exist before settings, users, devices and events are read or written.
        Directory.CreateDirectory(Path.Combine(gExePath, "Config"))
        HSCoreEvents = New clsHSCoreEvents
        gInHomeSeer.Add("Scheduler")
        gStartingUp = True

        gSettingsINI = New CiniFile
        gSettingsINI.INIFile = Path.Combine(gExePath, "Config", "settings.ini")
        ' Val reads the leading number, so a non-numeric setting gives 0.
        gWebSvrPort = CInt(Val(GetConfigSetting("", "Settings", "gWebSvrPort", "80")))
        gRemoteTimeout = CInt(Val(GetConfigSetting("", "Settings", "gRemoteTimeout", "30")))
        ' CBool throws on text that is not True, False or a number, and that exception stops
        ' Start.
        gTimeVarUS_EN = CBool(GetConfigSetting("", "Settings", "gTimeVarUS_EN", "True"))
        gDateVarUS_EN = CBool(GetConfigSetting("", "Settings", "gDateVarUS_EN", "True"))
        gSecurityOffset = CInt(Val(GetConfigSetting("", "Settings", "gSecurityOffset", "30")))
        bUseLocation2 = CBool(GetConfigSetting("", "Settings", "bUseLocation2", "False"))
        bLocationFirst = CBool(GetConfigSetting("", "Settings", "bLocationFirst", "True"))
        gUserListScriptAccess = CBool(GetConfigSetting("", "Settings", "gUserListScriptAccess", "False"))
        WriteMon("Startup", "Settings read from " & gSettingsINI.INIFile & ", web server port " & gWebSvrPort.ToString)

        Dim webTable As New HSCompWebTable
        ' EventManager must exist before LoadEvents, which fills it in place.
        EventManager = New clsEventManager
        pluginSetting = New PluginUtil.clsPluginSetting With {.iniEntry = "gPlugins"}
        HSCoreEvents.LoadUsers()
        ' The outside programs the actions reach: the camera access and the speaker client (stand-ins).
        HST_Server = New clsHSTServer
        SpeakerClientsConnected.Add(New clsSpeakerClientInfo With {.Host = SpeakerClient.Host, .Instance = SpeakerClient.Instance})
        SpeakerClient.Listen()

        clsRegister.InitLicenses()
        WriteMon("Startup", "Registration status: " & clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE).ToString &
                 ", " & clsRegister.GetHSEditionString & ", days left on trial: " & clsRegister.DaysLeftOnTrial(clsRegister.HS_LIC_FILE).ToString)

        GenDevRef_LastUsed = CInt(Val(GetConfigSetting("", "Settings", "LastDevRef", "0")))
        ' Devices and events are loaded before the scheduler and the plug-ins start, so the first
        ' tick sees the saved state.
        HSCoreEvents.LoadDevices()
        HSCoreEvents.LoadEvents()
        WriteMon("Startup", DeviceListSync.Count.ToString & " devices and " & EventManager.GetEvents("All Groups", "All Types").Count.ToString & " events loaded")
        clsPageBuilder.registerPage("Events", New eventsPageBuilder("Events"))
        Web_Server.Start()
        StartScheduler()
        PluginUtil.StartPlugins()
        gStartingUp = False
    End Sub

    Friend Sub Shutdown()
        ' StopScheduler only signals its threads and does not wait for them; the devices and
        ' events are written last.
        Web_Server.Stop()
        StopScheduler()
        PluginUtil.StopPlugins()
        HSCoreEvents.SaveDevices()
        HSCoreEvents.SaveEvents()
        WriteMon("Shutdown", "State saved, stopped")
    End Sub
End Module
