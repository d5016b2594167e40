Imports Newtonsoft.Json

''' <summary>
''' Drives the Events page the way a browser does: Post sends form fields through postBackProc as
''' user admin and returns the events list HTML. Each test then checks both the objects in
''' EventManager and that HTML. The server and EventManager last for the whole run, so every group
''' name used in this class is different.
''' </summary>
Public Class EventsPageTests
    ''' <summary>
    ''' EnsureStarted must run before the lookup so that the Events page is registered. Post and
    ''' GetPage reach the page only through this helper.
    ''' </summary>
    Private Shared Function Page() As clsPageBuilder
        TestServer.EnsureStarted()
        Return clsPageBuilder.findRegisteredPage("Events")
    End Function

    ''' <summary>
    ''' Posts to the page and returns the events list it sends back.
    ''' </summary>
    Private Shared Function Post(data As String) As String
        ' postBackProc answers with a JSON array of strings, and the events list is the entry that
        ' follows the marker "EvPage".
        Dim answer() As String = JsonConvert.DeserializeObject(Of String())(Page.postBackProc("Events", data, "admin", 0))
        ' For a reply {"x", "EvPage", "<html>"} the marker is at index 1, so index 2 is returned.
        ' If the marker is missing, IndexOf gives -1 and the first entry comes back instead.
        Return answer(Array.IndexOf(answer, "EvPage") + 1)
    End Function

    Private Shared Function NewEvent(group As String, name As String) As EventClass
        Post("NewGroup_0=" & group)
        ' The new-event field name carries the group's Ref, so a group with Ref 3 posts
        ' "NewEvent_L3=Sprinkler". The group has to be created first so that GetEvGroup can find
        ' it.
        Post("NewEvent_L" & EventManager.GetEvGroup(group).Ref.ToString & "=" & name)
        ' Single throws unless the group holds exactly one event, so callers must pass a group
        ' name that no other test uses.
        Return EventManager.GetEvents(group, "All Types").Single
    End Function

    <Fact>
    Public Sub GetListsTheGroupAndTheEventWithItsTriggerAndActionSummaries()
        Dim ev As EventClass = NewEvent("Garden", "Sprinkler")
        ' The trigger and action are added straight to the objects, not posted, so this test
        ' checks only that GetPage renders what EventManager holds.
        ev.Triggers.Add(New EvTrig_TIME With {.TriggerSubType = 1, .ev_time = New Date(2000, 1, 1, 6, 15, 0)})
        ev.ConditionalActions(0).Add(New EvACT_WAIT With {.WaitPeriod = TimeSpan.FromMinutes(20)})

        Dim html As String = Page.GetPage(New StateObject With {.UserName = "admin"}, "")
        Assert.Contains("value='Garden'", html)
        Assert.Contains("value='Sprinkler'", html)
        ' Comparing against FormatUI means the page has to embed each trigger's and action's own
        ' summary text, whatever that wording is.
        Assert.Contains(ev.Triggers.GetAll.Single.FormatUI, html)
        Assert.Contains(ev.GetEventActions.Single.FormatUI, html)
    End Sub

    <Fact>
    Public Sub PostedNewEventIsStoredInItsGroup()
        Post("NewGroup_0=Hall")
        Dim grp As EventGroup = EventManager.GetEvGroup("Hall")
        ' Spaces arrive percent-encoded, as from a browser form, and the stored name must come
        ' back decoded.
        Dim html As String = Post("NewEvent_L" & grp.Ref.ToString & "=Night%20light")
        Dim ev As EventClass = EventManager.GetEvents("Hall", "All Types").Single
        Assert.Equal("Night light", ev.Name)
        Assert.Contains("value='Night light'", html)
    End Sub

    <Fact>
    Public Sub NameLeftEmptyByTheNameRulesIsRefused()
        Post("NewGroup_0=Cellar")
        ' The value percent-decodes to a single quote followed by a double quote. The name rules
        ' strip both, leaving nothing, so the page must refuse the event with a message rather
        ' than store it.
        Dim html As String = Post("NewEvent_L" & EventManager.GetEvGroup("Cellar").Ref.ToString & "=%27%22")
        Assert.Empty(EventManager.GetEvents("Cellar", "All Types"))
        Assert.Contains("An event needs a name.", html)
    End Sub

    <Fact>
    Public Sub PostedTimeIsSetOnTheTriggerThroughItsEditor()
        Dim r As String = NewEvent("Porch", "Porch light").evRef.ToString
        Post("Trig_" & r & "=" & CInt(TRIGGER_TYPE.TYPE_TIME).ToString & "&AddTrigger_" & r & "=Submit")
        ' The suffix _G0_T0 addresses trigger 0 of group 0, which GetOne(0, 0) reads back. The
        ' extra id field has the same form a drop list posts when its selection changes.
        Post("SubTrig_" & r & "_G0_T0=1&id=SubTrig_" & r & "_G0_T0" & clsJQuery.ID_IDENT)
        ' The 12-hour time "7:30:00 PM" must be stored as 19:30. Only TimeOfDay is compared, so
        ' the date part does not matter.
        Dim html As String = Post("evTime_" & r & "_G0_T0=7:30:00%20PM")

        Dim trig As EvTrig_TIME = Assert.IsType(Of EvTrig_TIME)(EventManager.GetEvent(CInt(r)).Triggers.GetOne(0, 0))
        Assert.Equal(New TimeSpan(19, 30, 0), trig.ev_time.TimeOfDay)
        Assert.Contains(trig.FormatUI, html)
    End Sub

    <Fact>
    Public Sub CounterIsCreatedAndRenamedFromTheTriggerEditor()
        Dim ev As EventClass = NewEvent("Mailbox", "Mail came")
        Dim u As String = "_" & ev.evRef.ToString & "_G0_T0"
        Post("Trig_" & ev.evRef.ToString & "=" & CInt(TRIGGER_TYPE.TYPE_COUNTER).ToString & "&AddTrigger_" & ev.evRef.ToString & "=Submit")
        ' Choosing sub-type 1 makes the editor offer a field for a new counter name.
        Dim html As String = Post("SubTrig" & u & "=1")
        Assert.Contains("name='NewCounter" & u & "'", html)

        html = Post("NewCounter" & u & "=Letters")
        Dim trig As EvTrig_COUNTER = ev.Triggers.GetOne(0, 0)
        Assert.Equal("Letters", trig.CounterName)
        Assert.Contains("name='CounterRename" & u & "'", html)

        ' Renaming replaces the counter instead of adding one. Afterwards only "Parcels" exists,
        ' and the trigger object the test already holds follows the new name.
        Post("CounterRename" & u & "=Parcels")
        Assert.Equal("Parcels", trig.CounterName)
        Assert.NotNull(EventManager.CounterGet("Parcels"))
        Assert.Null(EventManager.CounterGet("Letters"))
    End Sub

    <Fact>
    Public Sub NewCounterOrTimerWinsOverANameChosenBeforeItInTheSamePost()
        Dim ev As EventClass = NewEvent("Garage", "Door left open")
        Dim r As String = ev.evRef.ToString
        ' An existing counter and timer give each select list something to choose, so each later
        ' post can carry a selection and a new name together.
        EventManager.AddCounter(New clsCOUNTER("Garage openings"))
        EventManager.AddTimer(New clsTIMER("Garage open time"))
        Post("Trig_" & r & "=" & CInt(TRIGGER_TYPE.TYPE_COUNTER).ToString & "&AddTrigger_" & r & "=Submit")
        Post("SubTrig_" & r & "_G0_T0=1")
        ' The selection and the new name arrive in one post, with the selection first, and the new
        ' name is what must end up on the trigger.
        Post("CounterNameSelect_" & r & "_G0_T0=Garage%20openings&NewCounter_" & r & "_G0_T0=Garage%20closings")
        Post("Trig_" & r & "=" & CInt(TRIGGER_TYPE.TYPE_TIMER).ToString & "&AddTrigger_" & r & "=Submit")
        ' The second trigger in group 0 gets the suffix _G0_T1, which is read back as GetOne(1,
        ' 0): the trigger index comes first and the group second.
        Post("SubTrig_" & r & "_G0_T1=1")
        Post("TimerNameSelect_" & r & "_G0_T1=Garage%20open%20time&NewTimer_" & r & "_G0_T1=Garage%20shut%20time")
        ' Action fields use the event ref plus list 0, and each action appends _A and its
        ' position.
        Dim l As String = "_" & r & "_L0"
        Post("Act" & l & "=" & CInt(ACTION_TYPE.ACTION_COUNTER).ToString & "&AddAction" & l & "=Submit")
        Post("CounterNameSelect" & l & "_A0=Garage%20openings&NewCounter" & l & "_A0=Garage%20warnings")
        Post("Act" & l & "=" & CInt(ACTION_TYPE.ACTION_TIMER).ToString & "&AddAction" & l & "=Submit")
        Post("TimerNameSelect" & l & "_A1=Garage%20open%20time&NewTimer" & l & "_A1=Garage%20warning%20time")

        Assert.Equal("Garage closings", CType(ev.Triggers.GetOne(0, 0), EvTrig_COUNTER).CounterName)
        Assert.Equal("Garage shut time", CType(ev.Triggers.GetOne(1, 0), EvTrig_TIMER).TimerName)
        Assert.Equal("Garage warnings", CType(ev.GetEventActions(0), EvACT_COUNTER).CounterName)
        Assert.Equal("Garage warning time", CType(ev.GetEventActions(1), EvACT_TIMER).TimerName)
    End Sub

    <Fact>
    Public Sub ActionsAreAddedMovedAndRemovedWithoutLosingAny()
        Dim ev As EventClass = NewEvent("Bath", "Fan")
        Dim l As String = "_" & ev.evRef.ToString & "_L0"
        Post("Act" & l & "=" & CInt(ACTION_TYPE.ACTION_WAIT).ToString & "&AddAction" & l & "=Submit")
        Post("Act" & l & "=" & CInt(ACTION_TYPE.ACTION_END_EVENT).ToString & "&AddAction" & l & "=Submit")
        ' After the two adds the order is WAIT (A0), END_EVENT (A1). Moving A1 up gives END_EVENT,
        ' WAIT.
        Post("ActUp" & l & "_A1=Submit")
        Assert.Equal({ACTION_TYPE.ACTION_END_EVENT, ACTION_TYPE.ACTION_WAIT}, ev.GetEventActions.Select(Function(a) a.Action_Type).ToArray)

        ' Deleting A0 removes END_EVENT. The WAIT that remains must be renumbered from 1 to 0 so
        ' that Action_Order matches its position.
        Post("DeleteAct" & l & "_A0=Submit")
        Dim act As EvAct_BASE = ev.GetEventActions.Single
        Assert.Equal(ACTION_TYPE.ACTION_WAIT, act.Action_Type)
        Assert.Equal(0, act.Action_Order)
    End Sub

    <Fact>
    Public Sub CameraActionIsSetThroughItsEditorAndRecords()
        Dim ev As EventClass = NewEvent("Drive", "Car arrives")
        Dim l As String = "_" & ev.evRef.ToString & "_L0"
        Post("Act" & l & "=" & CInt(ACTION_TYPE.ACTION_RECORD_VIDEO).ToString & "&AddAction" & l & "=Submit")
        ' %3A is a percent-encoded colon, so the stored camera address contains colons.
        Dim html As String = Post("CameraMac" & l & "_A0=00%3A00%3A00%3A00%3A00%3A01&RecordSeconds" & l & "_A0=25")

        Dim act As EvACT_RECORD_VIDEO = ev.GetEventActions.Single
        Assert.Equal(" Record from camera Stand-in camera for 25 seconds", act.FormatUI)
        Assert.Contains(act.FormatUI, html)
        Assert.True(act.Handle)
        ' When handled, the action passes its request on as the address and the seconds joined by
        ' " | ".
        Assert.Equal("00:00:00:00:00:01 | 25", HST_Server.FoscamAccess.RecordRequests.Last)
    End Sub

    <Fact>
    Public Sub NotificationActionIsSetThroughItsEditorAndFiresOnlyItsCategory()
        Dim warning As EventClass = NewEvent("Warnings", "On a warning")
        Dim warningTrig As New EvTrig_NOTIFICATION With {.TriggerSubType = 2}
        warning.Triggers.Add(warningTrig)
        Dim alarm As EventClass = NewEvent("Alarms", "On an alarm")
        alarm.Triggers.Add(New EvTrig_NOTIFICATION With {.TriggerSubType = 4})
        Dim ev As EventClass = NewEvent("Cellar watch", "Water leak")
        Dim l As String = "_" & ev.evRef.ToString & "_L0"
        Post("Act" & l & "=" & CInt(ACTION_TYPE.ACTION_NOTIFICATION).ToString & "&AddAction" & l & "=Submit")
        ' FormatUI shows category 1 as Warning. Handling the action must therefore fire only the
        ' event whose sub-type 2 trigger is named Warning Notification, and leave the sub-type 4
        ' event unrun.
        Dim html As String = Post("NotificationCategory" & l & "_A0=1&NotificationTitle" & l & "_A0=Leak&NotificationMessage" & l & "_A0=Water%20in%20the%20cellar")

        Dim act As EvACT_NOTIFICATION = ev.GetEventActions.Single
        Assert.Contains("Warning</font> notification titled <font class='event_Txt_Selection'>Leak</font> with the message <font class='event_Txt_Selection'>Water in the cellar", act.FormatUI)
        Assert.Contains(act.FormatUI, html)
        Assert.Equal("Warning Notification", warningTrig.SubTriggerName)
        Assert.True(act.Handle)
        ' An event that never ran keeps Date.MinValue as its Last_Trigger_Time, so these asserts
        ' tell a fired event from one that did not fire.
        Assert.NotEqual(Date.MinValue, warning.Last_Trigger_Time)
        Assert.Equal(Date.MinValue, alarm.Last_Trigger_Time)
    End Sub

    <Fact>
    Public Sub GroupActionAddedOnTheGroupRowRunsThroughTheGroupActionsAction()
        Dim ev As EventClass = NewEvent("Front door", "Door opens")
        ' A group row uses _L plus the group Ref in place of an event's _<ref>_L0, and the same
        ' action editor fields then edit the group's own actions.
        Dim g As String = "_L" & ev.mvarGroupRef.ToString
        Post("Act" & g & "=" & CInt(ACTION_TYPE.ACTION_COUNTER).ToString & "&AddAction" & g & "=Submit")
        Post("NewCounter" & g & "_A0=Door openings")
        Dim html As String = Post("CounterAction" & g & "_A0=" & CInt(EvACT_COUNTER.COUNTER_ACTION_TYPE.Increment).ToString)
        Dim l As String = "_" & ev.evRef.ToString & "_L0"
        Post("Act" & l & "=" & CInt(ACTION_TYPE.ACTION_GLOBAL_ACTIONS).ToString & "&AddAction" & l & "=Submit")

        Assert.Contains(ev.EvGroup.GlobalActions.GetAll.Single.FormatUI, html)
        Assert.True(ev.GetEventActions.Single.Handle)
        ' A single Handle of the GLOBAL_ACTIONS action runs the group's increment once, so the new
        ' counter reads 1.
        Assert.Equal(1.0, EventManager.CounterGet("Door openings").New_Value)
    End Sub

    <Fact>
    Public Sub PostedOptionsHoldARerunBackAndKeepTheRunOutOfTheLog()
        Dim ev As EventClass = NewEvent("Hallway", "Hall motion")
        Dim r As String = ev.evRef.ToString
        Dim c As New clsCOUNTER("Hall motions")
        EventManager.AddCounter(c)
        ev.ConditionalActions(0).Add(New EvACT_COUNTER With {.CounterName = c.CounterName, .CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.Increment, .Action_Order = -1})
        Post("RetriggerDelay_" & r & "=60")
        Post("NoLog_" & r & "=checked")

        Post("RunEvent_" & r & "=Submit")
        ' RunEvent has just queued the event, so a second queue inside the 60-second retrigger
        ' delay must be refused.
        Assert.False(QueueEvent(New EventItem(ev.evRef, Now, "", "", 0)))
        ' The run completes asynchronously, so the loop polls every 100 ms, for at most 5 s, until
        ' the counter reaches 1.
        For i As Integer = 1 To 50
            If c.New_Value = 1 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(1.0, c.New_Value)
        ' The search string is the group name and the event name joined by a space, in double
        ' quotes. With NoLog set, it must not appear in the log.
        Assert.DoesNotContain("""Hallway Hall motion""", IO.File.ReadAllText(IO.Path.Combine(gExePath, "Logs", "Scheduler.log")))
    End Sub

    <Fact>
    Public Sub DeviceSelectorListsOnlyEventsActingOnThatDevice()
        Dim withDevice As EventClass = NewEvent("Study", "Desk lamp")
        Dim act As New EvACT_DEVICE
        act.DVAdd(New EvACT_DEVICE.clsDevAction With {.dvRef = 4711})
        withDevice.ConditionalActions(0).Add(act)
        NewEvent("Attic", "Attic fan")
        Dim sd As New clsSelector.clsSelectorData("carol")
        ' The selector starts from all items, then narrows colSelect4 to the one device ref,
        ' stored as text. Only the Desk lamp event acts on that device.
        sd.SetToAll()
        sd.colSelect4.Clear()
        sd.colSelect4.Add("4711")
        IO.Directory.CreateDirectory(IO.Path.Combine(gExePath, "Config", "Selectors"))
        Call New clsSelector().Save(sd, clsSelector.D_or_E._Event)

        Dim html As String = Page.GetPage(New StateObject With {.UserName = "carol"}, "")
        Assert.Contains("value='Desk lamp'", html)
        Assert.DoesNotContain("value='Attic fan'", html)
    End Sub
End Class
