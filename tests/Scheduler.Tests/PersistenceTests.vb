Imports HomeSeerAPI

Public Class PersistenceTests
    <Fact>
    Public Sub EventWithTriggerAndActionAndADeviceComeBackAfterSaveAndLoad()
        TestServer.EnsureStarted()
        Dim dv As New DeviceClass
        dv.HSName = "Porch Light"
        dv.HSLocation = "Outside"
        dv.VSPairs.SetValue(New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 100, .Status = "On"})
        ' The device has a status pair mapping value 100 to "On", which GetString(100, ...) must
        ' return after reloading.
        Assert.True(DV_Request(DeviceList_Request.Add_Device, dv))

        Dim ev As New EventClass
        ev.Name = "Porch at dusk"
        Dim trig As New EvTrig_TIME
        trig.TriggerSubType = 1
        trig.ev_time = New Date(2000, 1, 1, 19, 30, 0)
        Dim act As New EvACT_WAIT
        act.WaitPeriod = TimeSpan.FromSeconds(5)
        EventManager.AddEvent(ev)
        ev.Triggers.Add(trig)
        ev.ConditionalActions(0).Add(act)
        HSCoreEvents.SaveDevices()
        HSCoreEvents.SaveEvents()

        ' The refs are read after adding, so the reloaded objects can be found again by the same
        ' numbers.
        Dim savedRef As Integer = ev.evRef
        Dim devRef As Integer = dv.HSRef
        ' A new empty event manager and a cleared device list guarantee that everything asserted
        ' below was rebuilt from the saved files. The new manager then stays in place for the rest
        ' of the run.
        EventManager = New clsEventManager
        DV_Request(DeviceList_Request.z_Clear_Device_List, 0)
        HSCoreEvents.LoadDevices()
        HSCoreEvents.LoadEvents()

        Dim dv2 As DeviceClass = GetDeviceByRef(devRef)
        Assert.Equal("Porch Light", dv2.HSName)
        Assert.Equal("Outside", dv2.HSLocation)
        Assert.Equal("On", dv2.VSPairs.GetString(100, "", Nothing))
        Dim ev2 As EventClass = EventManager.GetEvent(savedRef)
        Assert.Equal("Porch at dusk", ev2.Name)
        Dim trig2 As EvTrig_TIME = Assert.IsType(Of EvTrig_TIME)(ev2.Triggers.GetAll.Single)
        Assert.Equal(trig.ev_time, trig2.ev_time)
        ' Equal FormatUI text shows that the trigger's settings, not only its time, survived the
        ' save and load.
        Assert.Equal(trig.FormatUI, trig2.FormatUI)
        Dim act2 As EvACT_WAIT = Assert.IsType(Of EvACT_WAIT)(ev2.GetEventActions.Single)
        Assert.Equal(TimeSpan.FromSeconds(5), act2.WaitPeriod)
    End Sub
End Class
