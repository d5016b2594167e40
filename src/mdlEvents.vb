Imports System.Collections.Concurrent
Imports System.Threading
Imports Scheduler.Classes
Imports HomeSeerUtil.NotificationManager

Public Module mdlEvents
    Private mvarQueue As New BlockingCollection(Of EventItem)
    Private mvarStop As New ManualResetEvent(False)
    Private mvarTickLock As New Object
    Private mvarSunDate As Date
    Private mvarLatitude As Double
    Private mvarLongitude As Double

    ''' <summary>
    ''' Starts the event engine: sunrise and sunset for the location in settings.ini, the stand-ins'
    ''' callbacks, the thread that runs queued events and the scheduler loop.
    ''' </summary>
    Friend Sub StartScheduler()
        mvarLatitude = Val(GetConfigSetting("", "Settings", "gLatitude", "0"))
        mvarLongitude = Val(GetConfigSetting("", "Settings", "gLongitude", "0"))
        SetSunriseSunset(Now)
        AddHandler SpeakerClient.PhraseHeard, AddressOf PhraseHeard
        AddHandler NotificationService.NotificationAdded, AddressOf NotificationAdded
        mvarStop.Reset()
        Dim t As New Thread(AddressOf RunQueue) With {.IsBackground = True, .Name = "EventQueue"}
        t.Start()
        t = New Thread(AddressOf RunScheduler) With {.IsBackground = True, .Name = "Scheduler"}
        t.Start()
        WriteMon("Startup", "Scheduler started; sunrise " & gSunriseDt.ToShortTimeString & ", sunset " & gSunsetDt.ToShortTimeString &
                 " (gLatitude " & mvarLatitude.ToString & ", gLongitude " & mvarLongitude.ToString & ")")
    End Sub

    Friend Sub StopScheduler()
        mvarStop.Set()
    End Sub

    ''' <summary>
    ''' Sunrise and sunset of the day at the location (latitude north, longitude east, in degrees),
    ''' by the standard sunrise equation: solar noon from the sun's mean anomaly and the equation of
    ''' center, then the hour angle at which the sun's center is 0.833 degrees below the horizon.
    ''' </summary>
    Friend Sub SetSunriseSunset(Day As Date)
        Dim J2000 As New Date(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc)
        Dim rad As Double = Math.PI / 180
        Dim J As Double = Math.Round(Day.Date.AddHours(12).ToUniversalTime.Subtract(J2000).TotalDays) - mvarLongitude / 360
        Dim M As Double = (357.5291 + 0.98560028 * J) Mod 360
        Dim L As Double = (M + 1.9148 * Math.Sin(M * rad) + 0.02 * Math.Sin(2 * M * rad) + 0.0003 * Math.Sin(3 * M * rad) + 282.9372) Mod 360
        Dim Noon As Double = J + 0.0053 * Math.Sin(M * rad) - 0.0069 * Math.Sin(2 * L * rad)
        Dim Decl As Double = Math.Asin(Math.Sin(L * rad) * Math.Sin(23.4397 * rad))
        Dim CosW As Double = (Math.Sin(-0.833 * rad) - Math.Sin(mvarLatitude * rad) * Math.Sin(Decl)) / (Math.Cos(mvarLatitude * rad) * Math.Cos(Decl))
        Dim W As Double = Math.Acos(Math.Max(-1, Math.Min(1, CosW))) / rad
        gSunriseDt = J2000.AddDays(Noon - W / 360).ToLocalTime
        gSunsetDt = J2000.AddDays(Noon + W / 360).ToLocalTime
        mvarSunDate = Day.Date
    End Sub

    Private Sub RunScheduler()
        Dim last As Date = DateTimeRound(Now, DateInterval.Second)
        Do Until mvarStop.WaitOne(1000 - Now.Millisecond)
            Dim t As Date = DateTimeRound(Now, DateInterval.Second)
            If t > last Then SchedulerTick(last, t)
            last = t
        Loop
    End Sub

    ''' <summary>
    ''' One pass of the scheduler loop: the time-based triggers are asked for each whole second after
    ''' FromTime up to ToTime, then the counters changed since the last pass commit their value after
    ''' their triggers are asked. Seconds more than a minute old are caught up with gCatchingUp set,
    ''' so that only INCLUDE_PF events run for them (at most a day is caught up).
    ''' </summary>
    Friend Sub SchedulerTick(FromTime As Date, ToTime As Date)
        SyncLock mvarTickLock
            Try
                Dim t As Date = DateTimeRound(FromTime, DateInterval.Second).AddSeconds(1)
                If ToTime.Subtract(t).TotalDays > 1 Then t = ToTime.AddDays(-1)
                Do While t <= ToTime
                    If t.Date <> mvarSunDate Then SetSunriseSunset(t)
                    gCatchingUp = ToTime.Subtract(t).TotalSeconds > 60
                    TriggerEvents(New clsEventTriggerEval_TIME With {.TimeVal = t})
                    t = t.AddSeconds(1)
                Loop
                gCatchingUp = False
                For Each c As clsCOUNTER In EventManager.GetCounters
                    If Not c.New_Value_Set Then Continue For
                    TriggerEvents(New clsEventTriggerEval_COUNTER With {.CounterName = c.CounterName, .TimeVal = ToTime})
                    c.Clear_New_Value_Set()
                Next
            Catch ex As Exception
                WriteMon("Error", "Exception in the scheduler loop: " & ex.Message)
            End Try
            gCatchingUp = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues each enabled event one of whose trigger groups is true for what happened (te): the
    ''' group's first trigger is its main trigger and the others its AND-conditions; the groups are
    ''' OR'd, and the event group's conditions must hold too.
    ''' </summary>
    Friend Sub TriggerEvents(te As clsEventTriggerEval_BASE)
        Dim due As New List(Of HandleTimeEventQ)
        For Each ev As EventClass In EventManager.GetEvents("All Groups", "All Types")
            If Not ev.Enabled Then Continue For
            Try
                For Each trig As EvTrig_BASE In ev.Triggers.GetAllMains
                    If trig.TriggerConfigured AndAlso MainTriggerTrue(trig, te) AndAlso GroupConditionsTrue(ev, trig.TriggerGroupID, te.TimeVal) Then
                        due.Add(New HandleTimeEventQ With {.ev = ev, .Reason = trig.TriggerName, .ref_time = te.TimeVal, .host = te.Host, .voice_command = te.Voice_CMD})
                        Exit For
                    End If
                Next
            Catch ex As Exception
                WriteMon("Error", "Exception checking the triggers of event " & ev.Name & ": " & ex.Message)
            End Try
        Next
        For Each q As HandleTimeEventQ In due
            QueueEvent(New EventItem(q.ev.evRef, q.ref_time, q.host, q.voice_command, te.Phone_Line) With {.msg = q.Reason})
        Next
    End Sub

    ''' <summary>
    ''' Asks a main trigger about what happened, in the form its class offers. The loop asks the
    ''' time-based ones; a manual trigger only runs by hand (QueueEvent); date/day and moon phase are
    ''' conditions.
    ''' </summary>
    Private Function MainTriggerTrue(trig As EvTrig_BASE, te As clsEventTriggerEval_BASE) As Boolean
        Select Case te.EventTriggerEvalType
            Case TRIGGER_TYPE.TYPE_TIME
                Select Case trig.TriggerType
                    Case TRIGGER_TYPE.TYPE_TIME, TRIGGER_TYPE.TYPE_RECURRING, TRIGGER_TYPE.TYPE_TIMER
                        Return trig.TriggerTrue(te.TimeVal)
                End Select
            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                Dim d As clsEventTriggerEval_DEVICE = te
                If TypeOf trig Is EvTrig_DEVICE_VALUE Then Return CType(trig, EvTrig_DEVICE_VALUE).TriggerTrue(d.dvRef, d.Old_Value, d.New_Value, d.Old_InvalidValue, d.New_InvalidValue, d.TimeVal)
            Case TRIGGER_TYPE.TYPE_COUNTER
                If TypeOf trig Is EvTrig_COUNTER AndAlso String.Equals(trig.CounterName.Trim, CType(te, clsEventTriggerEval_COUNTER).CounterName.Trim, StringComparison.OrdinalIgnoreCase) Then Return CType(trig, EvTrig_COUNTER).TriggerTrue()
            Case TRIGGER_TYPE.TYPE_NOTIFICATION
                If TypeOf trig Is EvTrig_NOTIFICATION Then Return CType(trig, EvTrig_NOTIFICATION).TriggerTrue(CType(te, clsEventTriggerEval_NOTIFICATION).NotificationType)
            Case TRIGGER_TYPE.TYPE_VOICE_REC
                Dim v As clsEventTriggerEval_VOICEREC = te
                If TypeOf trig Is EvTrig_VOICE_REC Then Return CType(trig, EvTrig_VOICE_REC).TriggerTrue(v.Phrase, v.Voice_CMD, v.RecID, v.Host, v.VRFrom, v.Phone_Line)
            Case TRIGGER_TYPE.TYPE_PLUGIN
                ' The plug-in decided that its trigger fired; it names it by UID, or else by trigger number, and is asked whether it holds for this trigger.
                Dim p As clsEventTriggerEval_PLUGIN = te
                Dim pt As EvTrig_PLUGIN = TryCast(trig, EvTrig_PLUGIN)
                If pt Is Nothing OrElse Not String.Equals(pt.pi_Name.Trim, p.PlugName.Trim, StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(pt.pi_Instance, If(p.PlugTrigger.Instance, ""), StringComparison.OrdinalIgnoreCase) Then Return False
                If If(p.PlugTrigger.UID > 0, pt.mvarTI.UID <> p.PlugTrigger.UID, pt.PlugTriggerType <> p.PlugTrigger.TANumber) Then Return False
                Return pt.TriggerTrue(pt.mvarTI)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The AND-conditions of one trigger group (each asked TriggerTrue(TimeVal), which for a counter
    ''' reads its value and for a device value its device), then the event group's conditions.
    ''' </summary>
    Private Function GroupConditionsTrue(ev As EventClass, TriggerGroup As Short, TimeVal As Date) As Boolean
        For Each cond As EvTrig_BASE In ev.Triggers.GetAllButMain(TriggerGroup)
            If cond IsNot Nothing AndAlso Not cond.TriggerTrue(TimeVal) Then Return False
        Next
        Return CheckGlobalConditions(ev, TimeVal)
    End Function

    ''' <summary>
    ''' Queues a run of the event its item names, unless its retrigger delay has not passed since its
    ''' last run (force_retrigger skips that check). The queue thread logs the run and hands it to
    ''' ProcessEventItem.
    ''' </summary>
    Public Function QueueEvent(ei As EventItem) As Boolean
        Dim ev As EventClass = EventManager.GetEvent(ei.evref)
        If ev Is Nothing Then Return False
        SyncLock ev
            If Not ei.force_retrigger AndAlso Not ev.RetriggerChkOK(ei.t_time) Then Return False
            ev.Last_Trigger_Time = ei.t_time
            ev.Triggered = True
        End SyncLock
        If ei.event_name = "" Then ei.event_name = EventName(ev)
        mvarQueue.Add(ei)
        Return True
    End Function

    ''' <summary>
    ''' Runs the queued events in turn; ProcessEventItem gives an event that waits a thread of its own.
    ''' </summary>
    Private Sub RunQueue()
        For Each ei As EventItem In mvarQueue.GetConsumingEnumerable
            Try
                If EvLog(EventManager.GetEvent(ei.evref)) Then WriteMon("Event", "Event Trigger """ & ei.event_name & """" & IIf(ei.msg = "", "", " (" & ei.msg & ")"))
                ProcessEventItem(ei)
            Catch ex As Exception
                WriteMon("Error", "Exception running event " & ei.event_name & ": " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' True when the event's conditions hold at TimeVal: the AND-conditions of one of its trigger
    ''' groups, and its event group's conditions.
    ''' </summary>
    Public Function ConditionsTrue(ev As EventClass, TimeVal As Date) As Boolean
        If ev Is Nothing Then Return False
        Dim mains() As EvTrig_BASE = ev.Triggers.GetAllMains
        If mains.Length = 0 Then Return CheckGlobalConditions(ev, TimeVal)
        For Each trig As EvTrig_BASE In mains
            If GroupConditionsTrue(ev, trig.TriggerGroupID, TimeVal) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Asks the device value triggers after a device's value was set (called where a value is set: ControlDevice, SetDevValue).
    ''' </summary>
    Public Sub DeviceValueChanged(dvRef As Integer, OldValue As Double, NewValue As Double, OldInvalid As Boolean, NewInvalid As Boolean)
        TriggerEvents(New clsEventTriggerEval_DEVICE With {.dvRef = dvRef, .Old_Value = OldValue, .New_Value = NewValue, .Old_InvalidValue = OldInvalid, .New_InvalidValue = NewInvalid, .TimeVal = Now})
    End Sub

    ''' <summary>
    ''' A plug-in fired one of its triggers: TrigInfo names it by UID, or by trigger number for all of its triggers of that number.
    ''' </summary>
    Public Sub TriggerFire(PlugName As String, TrigInfo As IPlugInAPI.strTrigActInfo)
        TriggerEvents(New clsEventTriggerEval_PLUGIN With {.PlugName = PlugName, .PlugTrigger = TrigInfo, .TimeVal = Now})
    End Sub

    Private Sub PhraseHeard(Host As String, Instance As String, Phrase As String)
        TriggerEvents(New clsEventTriggerEval_VOICEREC With {.Phrase = Phrase, .Voice_CMD = Phrase, .Host = Host & ":" & Instance, .VRFrom = clsEventTriggerEval_VOICEREC.enumFrom.Microphone, .TimeVal = Now})
    End Sub

    Private Sub NotificationAdded(Category As NotificationCategory, Title As String, Message As String)
        TriggerEvents(New clsEventTriggerEval_NOTIFICATION With {.NotificationType = Category, .TimeVal = Now})
    End Sub
End Module
