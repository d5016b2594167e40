Imports HomeSeerAPI
Imports System.IO
Imports System.Threading

''' <summary>
''' Builds events in shared server state and runs them with ProcessEventItem, then checks the effect
''' on a counter, a device, a file or the speaker log. Every test first calls
''' TestServer.EnsureStarted. No test removes the groups, events, counters or devices it adds, so
''' each test uses its own names.
''' </summary>
Public Class ActionTests
    ''' <summary>
    ''' An event in a group, with the actions in the order given, and the item the queue would hand on for it.
    ''' </summary>
    Private Function NewEvent(name As String, ParamArray acts As EvAct_BASE()) As EventItem
        ' Reuses the "Action tests" group when an earlier test has already made it, so every event
        ' built here ends up in that one group.
        Dim grp As EventGroup = EventManager.GetEvGroup("Action tests")
        If grp Is Nothing Then
            grp = New EventGroup With {.Group = "Action tests"}
            EventManager.AddGroup(grp)
        End If
        Dim ev As New EventClass With {.Name = name, .SetEvGroup = grp.Ref}
        EventManager.AddEvent(ev)
        For Each act As EvAct_BASE In acts
            act.Action_Order = -1
            ' Actions go into the first conditional list in the order passed, and several tests
            ' depend on that order: the wait before the device, the end event before the counter,
            ' and the middle of three.
            ev.ConditionalActions(0).Add(act)
        Next
        ' The item carries the new event's evRef and the current time. ProcessEventItem takes this
        ' item to run the event's actions.
        Return New EventItem(ev.evRef, Now, "", "", 0) With {.event_name = name}
    End Function

    Private Function NewCounter(name As String) As clsCOUNTER
        Dim c As New clsCOUNTER(name)
        EventManager.AddCounter(c)
        Return c
    End Function

    Private Function NewDevice() As DeviceClass
        Dim dv As New DeviceClass With {.HSName = "Action test lamp", .HSRef = GenDevRef()}
        ' The device's only pair is value 100 with status "On", and DeviceSetOn looks for exactly
        ' that pair.
        dv.VSPairs.SetValue(New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 100, .Status = "On"})
        DV_Request(DeviceList_Request.Add_Device, dv)
        Return dv
    End Function

    Private Function DeviceSetOn(dv As DeviceClass) As Boolean
        ' Both the stored value and the status reported through the API must match. The tests
        ' expect this to be False until the device action has run.
        Return dv.HSdevValue = 100 AndAlso CAPIGetStatus(dv.HSRef).Status = "On"
    End Function

    Private Function DeviceAction(dv As DeviceClass, delay As TimeSpan) As EvACT_DEVICE
        ' The delay here belongs to the device action itself, unlike EvACT_WAIT, which is a
        ' separate action placed ahead of it in the list.
        Dim act As New EvACT_DEVICE With {.delay = delay}
        act.DVAdd(New EvACT_DEVICE.clsDevAction With {.dvRef = dv.HSRef, .ControlLabel = "On", .ControlValue = 100})
        Return act
    End Function

    <Fact>
    Public Sub DeviceActionAfterAWaitSetsTheDeviceAfterTheWait()
        TestServer.EnsureStarted()
        Dim dv As DeviceClass = NewDevice()
        Dim act As EvACT_DEVICE = DeviceAction(dv, TimeSpan.Zero)
        Dim ei As EventItem = NewEvent("Lamp after a wait", New EvACT_WAIT With {.WaitPeriod = TimeSpan.FromSeconds(2)}, act)

        ' ProcessEventItem runs on a task because the test expects it to block through the
        ' 2-second wait. At 700 ms the lamp must still be off, and once the call has returned it
        ' must be on.
        Dim run As Task = Task.Run(Sub() ProcessEventItem(ei))
        Thread.Sleep(700)
        Assert.False(DeviceSetOn(dv))
        run.Wait()
        Assert.True(DeviceSetOn(dv))
    End Sub

    <Fact>
    Public Sub RunEventActionRunsTheOtherEvent()
        TestServer.EnsureStarted()
        Dim c As clsCOUNTER = NewCounter("Run event counter")
        Dim other As EventItem = NewEvent("Counted event", New EvACT_COUNTER With {.CounterName = c.CounterName, .CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.Increment})
        Dim ei As EventItem = NewEvent("Runs the counted event", New EvACT_RUN_EVENT With {.run_event_ref = other.evref})

        ProcessEventItem(ei)
        ' Polls for up to 5 seconds in 50 ms steps, because the test allows the other event to
        ' raise its counter after ProcessEventItem has returned.
        Dim until As Date = Now.AddSeconds(5)
        Do While c.New_Value <> 1 AndAlso Now < until
            Thread.Sleep(50)
        Loop
        Assert.Equal(1.0, c.New_Value)
    End Sub

    <Fact>
    Public Sub RunEventListOffersAnEventOfTheSameNameInAnotherGroupButNotItself()
        TestServer.EnsureStarted()
        Dim act As New EvACT_RUN_EVENT
        Dim own As EventItem = NewEvent("Porch", act)
        Dim grp As New EventGroup With {.Group = "Other porch group"}
        EventManager.AddGroup(grp)
        Dim other As New EventClass With {.Name = "porch", .SetEvGroup = grp.Ref}
        EventManager.AddEvent(other)
        ' Each entry's Value is an event ref as text. The event "porch" in another group must be
        ' offered even though its name differs from "Porch" only in case, and the event that owns
        ' this action must not be offered.
        Dim refs As String() = act.EventList.Select(Function(p) p.Value).ToArray
        Assert.Contains(other.evRef.ToString, refs)
        Assert.DoesNotContain(own.evref.ToString, refs)
    End Sub

    <Fact>
    Public Sub CounterActionRaisesTheCounter()
        TestServer.EnsureStarted()
        Dim c As clsCOUNTER = NewCounter("Raised counter")
        ' The value is set straight to 4, so IncrementByValue 3 must give 7. That is checked with
        ' no wait, so the test expects the counter action to finish inside ProcessEventItem.
        c.mvarValue = 4
        Dim ei As EventItem = NewEvent("Raises the counter", New EvACT_COUNTER With {.CounterName = c.CounterName, .CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.IncrementByValue, .CounterActionValue = 3})

        ProcessEventItem(ei)
        Assert.Equal(7.0, c.New_Value)
    End Sub

    <Fact>
    Public Sub EndEventActionStopsTheActionsAfterIt()
        TestServer.EnsureStarted()
        Dim c As clsCOUNTER = NewCounter("Ended counter")
        ' The end event comes first and the counter action second, so the counter must stay at 0.
        Dim ei As EventItem = NewEvent("Ends early", New EvACT_END_EVENT, New EvACT_COUNTER With {.CounterName = c.CounterName, .CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.Increment})

        ProcessEventItem(ei)
        Assert.Equal(0.0, c.New_Value)
    End Sub

    <Fact>
    Public Sub ActionRemovedFromTheMiddleLeavesTheActionsAfterIt()
        TestServer.EnsureStarted()
        Dim last As New EvACT_END_EVENT
        Dim ei As EventItem = NewEvent("Loses its middle action", New EvACT_WAIT, New EvACT_WAIT, last)
        Dim acts As clsActionsInEvent = EventManager.GetEvent(ei.evref).ConditionalActions(0)
        ' Remove(1) takes the second of the three waits. The test expects two actions to remain,
        ' with the same end-event instance still last.
        acts.Remove(1)
        Assert.Equal(2, acts.GetAll.Length)
        Assert.Same(last, acts.GetAll.Last)
    End Sub

    <Fact>
    Public Sub CancelActionStopsADelayedRun()
        TestServer.EnsureStarted()
        Dim c As clsCOUNTER = NewCounter("Cancelled counter")
        Dim other As EventItem = NewEvent("Delayed event", New EvACT_COUNTER With {.CounterName = c.CounterName, .CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.Increment})
        ' The run is delayed by 2 seconds, and the cancel action runs at once against the other
        ' event. Three seconds later the counter must still be 0, so cancelling must stop a run
        ' that is still pending.
        Dim delayed As EventItem = NewEvent("Runs it later", New EvACT_RUN_EVENT With {.run_event_ref = other.evref, .Delay_Time = TimeSpan.FromSeconds(2)})
        Dim cancel As EventItem = NewEvent("Cancels it", New EvACT_CANCEL_EVENT With {.Cancel_evRef = other.evref})

        ProcessEventItem(delayed)
        ProcessEventItem(cancel)
        Thread.Sleep(3000)
        Assert.Equal(0.0, c.New_Value)
    End Sub

    <Fact>
    Public Sub RemoveDelayedDeviceActionStopsTheDelayedSetting()
        TestServer.EnsureStarted()
        Dim dv As DeviceClass = NewDevice()
        Dim act As EvACT_DEVICE = DeviceAction(dv, TimeSpan.FromSeconds(2))
        Dim ei As EventItem = NewEvent("Lamp later", act)
        ' Lists the lamp's ref so that its pending 2-second device action is dropped. The
        ' 2.5-second sleep then goes past the point where the setting would have happened.
        Dim remove As New EvACT_REM_DEL_DEVICE With {.selected_devices = New List(Of Integer) From {dv.HSRef}}

        ProcessEventItem(ei)
        Assert.False(DeviceSetOn(dv))
        ProcessEventItem(NewEvent("Lamp not later", remove))
        Thread.Sleep(2500)
        Assert.False(DeviceSetOn(dv))
    End Sub

    <Fact>
    Public Sub ScriptActionRunsItsSubMain()
        TestServer.EnsureStarted()
        Dim outFile As String = Path.Combine(gExePath, "script-ran.txt")
        File.Delete(outFile)
        Directory.CreateDirectory(Path.Combine(gExePath, "scripts"))
        ' Sub Main receives ScriptParms as parm and writes "ran " plus the path's length into that
        ' path. The file's content therefore shows that the whole parameter arrived, and
        ' script_wait makes the file exist by the time ProcessEventItem returns.
        File.WriteAllText(Path.Combine(gExePath, "scripts", "ActionTest.vb"), "Sub Main(parm As Object)" & vbLf & "File.WriteAllText(CStr(parm), ""ran "" & CStr(parm).Length)" & vbLf & "End Sub" & vbLf)
        Dim act As New EvACT_SCRIPT With {.ScriptFileOnly = "ActionTest.vb", .ScriptParms = outFile, .script_wait = True}

        ProcessEventItem(NewEvent("Runs a script", act))
        Assert.Equal("ran " & outFile.Length, File.ReadAllText(outFile))

        ' A script outside scripts/, chosen by its full path, still runs after the page has shown it.
        Dim elsewhere As String = Path.Combine(gExePath, "ScriptElsewhere.vb")
        ' The copy sits outside scripts/ and is named by its full path. FormatUI must show that
        ' path, and the script must still run afterwards.
        File.Copy(Path.Combine(gExePath, "scripts", "ActionTest.vb"), elsewhere, True)
        File.Delete(outFile)
        Dim shown As New EvACT_SCRIPT With {.ScriptFileOnly = elsewhere, .ScriptParms = outFile, .script_wait = True}
        Assert.Contains(elsewhere, shown.FormatUI)
        ProcessEventItem(NewEvent("Runs a script from elsewhere", shown))
        Assert.True(File.Exists(outFile))
    End Sub

    <Fact>
    Public Sub SpeakActionReachesTheSpeakerWithTheReplacedText()
        TestServer.EnsureStarted()
        Dim c As clsCOUNTER = NewCounter("Spoken counter")
        c.mvarValue = 12
        ' $$COUNTER:Spoken counter: should be replaced by 12. audio_wait is False, yet the log is
        ' read at once, which works because SpeakerClient.Speak writes its log line before it
        ' starts espeak-ng.
        Dim act As New EvACT_SPEAK With {.SpeakText = "The count is $$COUNTER:Spoken counter:", .audio_wait = False}
        ' Deleting the log first means only this run's line can satisfy the Contains check.
        File.Delete(Path.Combine(SpeakerClient.Folder, "speaker.log"))

        ProcessEventItem(NewEvent("Speaks the count", act))
        Assert.Contains("| speak | The count is 12 ->", File.ReadAllText(Path.Combine(SpeakerClient.Folder, "speaker.log")))
    End Sub
End Class
