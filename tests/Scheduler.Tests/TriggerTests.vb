''' <summary>
''' Triggers through the engine as the start joins it. An event that ran has its Last_Trigger_Time set
''' by the queue. Times are taken hours away from now, where the running scheduler loop does not reach.
''' </summary>
Public Class TriggerTests
    ''' <summary>
    ''' Base lies at least six hours from the current time. Before noon it is today at 18:00,
    ''' otherwise today at 06:00; for example, at 09:00 Base is 18:00 and at 15:00 it is 06:00. The
    ''' offsets below stay within 55 minutes of it.
    ''' </summary>
    Private Shared ReadOnly Base As Date = If(Now.Hour < 12, Today.AddHours(18), Today.AddHours(6))

    ''' <summary>
    ''' Creates the shared "Trigger tests" group once, then adds the event and its triggers.
    ''' Triggers without a TriggerGroupID share one trigger group.
    ''' </summary>
    Private Function NewEvent(Name As String, ParamArray Trigs As EvTrig_BASE()) As EventClass
        TestServer.EnsureStarted()
        Dim grp As EventGroup = EventManager.GetEvGroup("Trigger tests")
        If grp Is Nothing Then
            grp = New EventGroup With {.Group = "Trigger tests"}
            EventManager.AddGroup(grp)
        End If
        Dim ev As New EventClass With {.Name = Name}
        ev.SetEvGroup = grp.Ref
        EventManager.AddEvent(ev)
        For Each t As EvTrig_BASE In Trigs
            ev.Triggers.Add(t)
        Next
        Return ev
    End Function

    ''' <summary>
    ''' Runs the scheduler over a one-second window ending at TimeVal; for example, Tick(18:10:00)
    ''' covers 18:09:59 to 18:10:00.
    ''' </summary>
    Private Sub Tick(TimeVal As Date)
        SchedulerTick(TimeVal.AddSeconds(-1), TimeVal)
    End Sub

    <Fact>
    Public Sub TimeTriggerFiresInItsMinuteAndNotTheOneBefore()
        Dim tm As Date = Base.AddMinutes(10)
        Dim ev As EventClass = NewEvent("At a time", New EvTrig_TIME With {.TriggerSubType = 1, .ev_time = tm})
        ' A window that ends one second before the trigger time must not fire it.
        SchedulerTick(tm.AddMinutes(-1), tm.AddSeconds(-1))
        Assert.Equal(Date.MinValue, ev.Last_Trigger_Time)
        Tick(tm)
        ' Last_Trigger_Time takes the tick's time, not the wall clock, so it equals tm exactly.
        Assert.Equal(tm, ev.Last_Trigger_Time)
    End Sub

    <Fact>
    Public Sub DeviceValueTriggerFiresOnItsValueAndAnAndConditionBlocksIt()
        TestServer.EnsureStarted()
        Dim dv As New DeviceClass With {.HSName = "Dimmer", .HSRef = GenDevRef()}, other As New DeviceClass With {.HSName = "Switch", .HSRef = GenDevRef()}
        DV_Request(DeviceList_Request.Add_Device, dv)
        DV_Request(DeviceList_Request.Add_Device, other)
        Dim plain As EventClass = NewEvent("Dimmer at 100", New EvTrig_DEVICE_VALUE With {.ev_trig_dvRef = dv.HSRef, .TriggerSubType = 3, .ev_value = 100})
        Dim blocked As EventClass = NewEvent("Dimmer at 100 and switch on", New EvTrig_DEVICE_VALUE With {.ev_trig_dvRef = dv.HSRef, .TriggerSubType = 3, .ev_value = 100},
                                             New EvTrig_DEVICE_VALUE With {.ev_trig_dvRef = other.HSRef, .TriggerSubType = 3, .ev_value = 1})
        ' A change from 0 to 50 does not reach the trigger value of 100, so nothing runs yet.
        DeviceValueChanged(dv.HSRef, 0, 50, False, False)
        Assert.Equal(Date.MinValue, plain.Last_Trigger_Time)
        DeviceValueChanged(dv.HSRef, 50, 100, False, False)
        Assert.NotEqual(Date.MinValue, plain.Last_Trigger_Time)
        ' The second event also needs the switch at 1 in the same trigger group. The switch was
        ' never set, so that event stays blocked.
        Assert.Equal(Date.MinValue, blocked.Last_Trigger_Time)
    End Sub

    <Fact>
    Public Sub CounterTriggerFiresWhenTheCounterReachesItsValue()
        TestServer.EnsureStarted()
        ' Now.Ticks makes the counter name unique within the shared EventManager.
        Dim c As New clsCOUNTER("Visitors " & Now.Ticks.ToString)
        EventManager.AddCounter(c)
        Dim ev As EventClass = NewEvent("Second visitor", New EvTrig_COUNTER With {.mvarCounterName = c.CounterName, .TriggerSubType = 1, .Value_Trigger = 2})
        Dim fiveMore As EventClass = NewEvent("Five more visitors", New EvTrig_COUNTER With {.mvarCounterName = c.CounterName, .TriggerSubType = 8, .Value_Trigger = 5})
        c.Increment()
        ' A zero-length window still evaluates the counter triggers.
        SchedulerTick(Now, Now)
        Assert.Equal(Date.MinValue, ev.Last_Trigger_Time)
        c.Increment()
        SchedulerTick(Now, Now)
        Assert.Equal(2.0, c.Value)
        Assert.NotEqual(Date.MinValue, ev.Last_Trigger_Time)
        ' At a count of 2, the sub-type 1 trigger set to 2 fires, while the sub-type 8 trigger set
        ' to 5 does not.
        Assert.Equal(Date.MinValue, fiveMore.Last_Trigger_Time)
    End Sub

    <Fact>
    Public Sub HeardPhraseRunsThePhraseAndTheWildcardSpeakerTriggers()
        Dim wildcard As New EvTrig_VOICE_REC With {.TriggerSubType = 4}
        wildcard.AddClient(New clsSpeakerClientInfo With {.Host = "*", .Instance = "kitchen"})
        Dim phrase As EventClass = NewEvent("Lights by voice", New EvTrig_VOICE_REC With {.TriggerSubType = 1, .VoiceCommand = "Turn-on the lights"})
        Dim speaker As EventClass = NewEvent("Anything said in the kitchen", wildcard)
        ' The phrase and the instance differ from the triggers only in case and a hyphen, and both
        ' events must still fire.
        SpeakerClient.Hear("den", "Kitchen", "turn on the lights")
        Assert.NotEqual(Date.MinValue, phrase.Last_Trigger_Time)
        Assert.NotEqual(Date.MinValue, speaker.Last_Trigger_Time)
        phrase.Last_Trigger_Time = Date.MinValue
        speaker.Last_Trigger_Time = Date.MinValue
        ' The times are reset first, so this checks that another instance and another phrase fire
        ' neither event.
        SpeakerClient.Hear("den", "Garage", "turn off the lights")
        Assert.Equal(Date.MinValue, phrase.Last_Trigger_Time)
        Assert.Equal(Date.MinValue, speaker.Last_Trigger_Time)
    End Sub

    <Fact>
    Public Sub RetriggerDelaySuppressesASecondRun()
        Dim ev As EventClass = NewEvent("Doorbell", New EvTrig_MANUAL)
        ev.Retrigger_Delay = 60
        Assert.True(QueueEvent(New EventItem(ev.evRef, Base, "", "", 0)))
        ' Thirty seconds into a 60-second retrigger delay the queue refuses the event, and
        ' Last_Trigger_Time keeps the first run.
        Assert.False(QueueEvent(New EventItem(ev.evRef, Base.AddSeconds(30), "", "", 0)))
        Assert.Equal(Base, ev.Last_Trigger_Time)
        ' Exactly 60 seconds later the event is accepted again, so the end of the delay counts as
        ' elapsed.
        Assert.True(QueueEvent(New EventItem(ev.evRef, Base.AddSeconds(60), "", "", 0)))
    End Sub

    <Fact>
    Public Sub SunriseOffsetOrGroupsAndCatchingUp()
        ' Sunrise with an offset after it: at sunrise + 15 minutes, not at sunrise.
        TestServer.EnsureStarted()
        gSunriseDt = Base.AddMinutes(20)
        Dim sun As EventClass = NewEvent("After sunrise", New EvTrig_TIME With {.TriggerSubType = 6, .ev_offset = TimeSpan.FromMinutes(15)})
        Tick(Base.AddMinutes(20))
        Assert.Equal(Date.MinValue, sun.Last_Trigger_Time)
        Tick(Base.AddMinutes(35))
        Assert.Equal(Base.AddMinutes(35), sun.Last_Trigger_Time)

        ' Trigger groups are OR'd: a failing condition (another day of the week) blocks only its own group.
        Dim otherDay As New EvTrig_DATE_DAY With {.TriggerSubType = 3, .ev_dow = (Base.DayOfWeek + 1) Mod 7}
        ' The day condition is for the following weekday, never Base's own day; for example,
        ' Saturday (6) gives (6 + 1) Mod 7 = 0. Group 0 therefore cannot pass at +40, while group
        ' 1, with only a time, fires at +41.
        Dim orGroups As EventClass = NewEvent("Either group", New EvTrig_TIME With {.TriggerSubType = 1, .ev_time = Base.AddMinutes(40)}, otherDay,
                                              New EvTrig_TIME With {.TriggerSubType = 1, .ev_time = Base.AddMinutes(41), .TriggerGroupID = 1})
        Tick(Base.AddMinutes(40))
        Assert.Equal(Date.MinValue, orGroups.Last_Trigger_Time)
        Tick(Base.AddMinutes(41))
        Assert.Equal(Base.AddMinutes(41), orGroups.Last_Trigger_Time)

        ' Seconds the loop catches up on run only the events that include them (INCLUDE_PF).
        Dim pf As EventClass = NewEvent("Caught up", New EvTrig_TIME With {.TriggerSubType = 1, .ev_time = Base.AddMinutes(50)})
        pf.Misc_Set(evMISC.INCLUDE_PF)
        Dim notPf As EventClass = NewEvent("Missed", New EvTrig_TIME With {.TriggerSubType = 1, .ev_time = Base.AddMinutes(50)})
        ' One six-minute window, from +49 to +55, contains the trigger time of +50. Only the event
        ' with INCLUDE_PF runs, and it is stamped with +50, not with the end of the window.
        SchedulerTick(Base.AddMinutes(49), Base.AddMinutes(55))
        Assert.Equal(Base.AddMinutes(50), pf.Last_Trigger_Time)
        Assert.Equal(Date.MinValue, notPf.Last_Trigger_Time)
    End Sub
End Class
