Imports Newtonsoft.Json
Imports Scheduler.Classes

''' <summary>
''' Keeps the scheduler's event groups, events, named counters and timers, and its plugin trigger
''' and action references, in collections guarded by one private lock. The collections and the two
''' last-reference numbers carry JsonProperty so they serialize with the object. The two reference
''' lookups are not marked and are filled only through AddTrigRef and AddActRef. Counter and timer
''' names are trimmed and compared without case, and groups and events get numbers one past the
''' current maximum. The device checks ask triggers, actions and group-wide lists whether they refer
''' to a given device.
''' </summary>
Public Class clsEventManager
    ''' <summary>
    ''' Result of the reference calls; Error_Unknown means the object was not of the plugin type.
    ''' </summary>
    Public Enum eTrigActRefStatus
        Error_Unknown = 0
        Error_Not_Found = 1
        OK = 2
    End Enum

    ''' <summary>
    ''' JsonProperty lets the serializer read and write these private fields.
    ''' </summary>
    <JsonProperty> Private mvarGroups As New SortedList(Of Integer, EventGroup)
    <JsonProperty> Private mvarEvents As New SortedList(Of Integer, EventClass)
    ''' <summary>
    ''' Names compare without case, so "Lights" and "lights" are one counter; keys are stored
    ''' trimmed.
    ''' </summary>
    <JsonProperty> Private mvarCounters As New SortedList(Of String, clsCOUNTER)(StringComparer.OrdinalIgnoreCase)
    <JsonProperty> Private mvarTimers As New SortedList(Of String, clsTIMER)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The last numbers handed out are saved with the object, so numbering continues from the saved
    ''' value instead of restarting.
    ''' </summary>
    <JsonProperty> Private mvarLastTrigRef As Integer
    <JsonProperty> Private mvarLastActRef As Integer
    ''' <summary>
    ''' Lookups from UID to trigger or action object; they are not serialized.
    ''' </summary>
    Private mvarTrigRefs As New Dictionary(Of Integer, EvTrig_BASE)
    Private mvarActRefs As New Dictionary(Of Integer, EvAct_BASE)
    ''' <summary>
    ''' One lock covers every collection and counter in the class.
    ''' </summary>
    Private mvarLock As New Object

#Region "Trigger and action references"
    ''' <summary>
    ''' Increments under the lock so that concurrent callers get distinct numbers; starting from
    ''' zero, the first call returns 1.
    ''' </summary>
    Public Function GenTrigRef() As Integer
        SyncLock mvarLock
            mvarLastTrigRef += 1
            Return mvarLastTrigRef
        End SyncLock
    End Function

    Public Function GenActRef() As Integer
        SyncLock mvarLock
            mvarLastActRef += 1
            Return mvarLastActRef
        End SyncLock
    End Function

    ''' <summary>
    ''' Only plugin triggers can be registered; they are keyed by UID, and a later trigger with the
    ''' same UID replaces the earlier one instead of failing.
    ''' </summary>
    Public Function AddTrigRef(trig As EvTrig_BASE) As eTrigActRefStatus
        Dim pt As EvTrig_PLUGIN = TryCast(trig, EvTrig_PLUGIN)
        If pt Is Nothing Then Return eTrigActRefStatus.Error_Unknown
        SyncLock mvarLock
            mvarTrigRefs(pt.mvarTI.UID) = trig
        End SyncLock
        Return eTrigActRefStatus.OK
    End Function

    ''' <summary>
    ''' Returns Error_Not_Found when the UID was never registered or has already been removed.
    ''' </summary>
    Public Function RemoveTrigRef(UID As Integer) As eTrigActRefStatus
        SyncLock mvarLock
            If Not mvarTrigRefs.Remove(UID) Then Return eTrigActRefStatus.Error_Not_Found
        End SyncLock
        Return eTrigActRefStatus.OK
    End Function

    ''' <summary>
    ''' Mirrors AddTrigRef for plugin actions: keyed by UID, with a later addition replacing an
    ''' earlier one.
    ''' </summary>
    Public Function AddActRef(act As EvAct_BASE) As eTrigActRefStatus
        Dim pa As EvACT_PLUGIN = TryCast(act, EvACT_PLUGIN)
        If pa Is Nothing Then Return eTrigActRefStatus.Error_Unknown
        SyncLock mvarLock
            mvarActRefs(pa.mvarAI.UID) = act
        End SyncLock
        Return eTrigActRefStatus.OK
    End Function

    Public Function RemoveActRef(UID As Integer) As eTrigActRefStatus
        SyncLock mvarLock
            If Not mvarActRefs.Remove(UID) Then Return eTrigActRefStatus.Error_Not_Found
        End SyncLock
        Return eTrigActRefStatus.OK
    End Function
#End Region

#Region "Counters and timers"
    Public ReadOnly Property CounterCount As Integer
        Get
            Return mvarCounters.Count
        End Get
    End Property

    ''' <summary>
    ''' Trims before the lookup, so " Lights " finds "Lights"; Nothing gives False instead of
    ''' throwing.
    ''' </summary>
    Public Function CounterExists(name As String) As Boolean
        If name Is Nothing Then Return False
        SyncLock mvarLock
            Return mvarCounters.ContainsKey(name.Trim)
        End SyncLock
    End Function

    Public Function CounterGet(name As String) As clsCOUNTER
        If name Is Nothing Then Return Nothing
        Dim c As clsCOUNTER = Nothing
        SyncLock mvarLock
            mvarCounters.TryGetValue(name.Trim, c)
        End SyncLock
        Return c
    End Function

    Public Function AddCounter(c As clsCOUNTER) As Boolean
        ' Refuses Nothing and any name already present after trimming and ignoring case, returning
        ' False. The key is trimmed, but the counter's own name is left as it was.
        If c Is Nothing OrElse CounterExists(c.CounterName) Then Return False
        SyncLock mvarLock
            mvarCounters.Add(c.CounterName.Trim, c)
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Does nothing when the old name is missing or the new one is taken. Because lookups ignore
    ''' case, a rename that only changes case, such as "lights" to "Lights", is also skipped.
    ''' </summary>
    Public Sub CounterRename(oldName As String, newName As String)
        Dim c As clsCOUNTER = CounterGet(oldName)
        If c Is Nothing OrElse CounterExists(newName) Then Exit Sub
        SyncLock mvarLock
            ' The key has to be removed before the name changes and re-added afterward; otherwise
            ' the stored key would no longer match the counter's name.
            mvarCounters.Remove(oldName.Trim)
            c.CounterName = newName.Trim
            mvarCounters.Add(c.CounterName, c)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a copy in key order, so callers can go through it without holding the lock.
    ''' </summary>
    Public Function GetCounters() As clsCOUNTER()
        SyncLock mvarLock
            Return mvarCounters.Values.ToArray
        End SyncLock
    End Function

    Public ReadOnly Property TimerCount As Integer
        Get
            Return mvarTimers.Count
        End Get
    End Property

    ''' <summary>
    ''' The timer methods follow the same trimming, case and rename rules as the counter methods
    ''' above, over the timer list.
    ''' </summary>
    Public Function TimerExists(name As String) As Boolean
        If name Is Nothing Then Return False
        SyncLock mvarLock
            Return mvarTimers.ContainsKey(name.Trim)
        End SyncLock
    End Function

    Public Function TimerGet(name As String) As clsTIMER
        If name Is Nothing Then Return Nothing
        Dim t As clsTIMER = Nothing
        SyncLock mvarLock
            mvarTimers.TryGetValue(name.Trim, t)
        End SyncLock
        Return t
    End Function

    Public Function AddTimer(t As clsTIMER) As Boolean
        If t Is Nothing OrElse TimerExists(t.TimerName) Then Return False
        SyncLock mvarLock
            mvarTimers.Add(t.TimerName.Trim, t)
        End SyncLock
        Return True
    End Function

    Public Sub TimerRename(oldName As String, newName As String)
        Dim t As clsTIMER = TimerGet(oldName)
        If t Is Nothing OrElse TimerExists(newName) Then Exit Sub
        SyncLock mvarLock
            ' The old key is removed before the rename and the new one added after, so the key
            ' stays equal to the timer's trimmed name.
            mvarTimers.Remove(oldName.Trim)
            t.TimerName = newName.Trim
            mvarTimers.Add(t.TimerName, t)
        End SyncLock
    End Sub

    Public Function GetTimers() As clsTIMER()
        SyncLock mvarLock
            Return mvarTimers.Values.ToArray
        End SyncLock
    End Function
#End Region

#Region "Groups and events"
    ''' <summary>
    ''' A group with a Ref below 1 gets a new number first; otherwise it replaces any group already
    ''' stored under its Ref.
    ''' </summary>
    Public Sub AddGroup(grp As EventGroup)
        If grp Is Nothing Then Exit Sub
        SyncLock mvarLock
            ' GetUniqueEvGroupID takes the same lock again, which SyncLock allows on the same
            ' thread.
            If grp.Ref < 1 Then grp.Ref = GetUniqueEvGroupID()
            mvarGroups(grp.Ref) = grp
        End SyncLock
    End Sub

    Public Function GetEvGroup(ref As Integer) As EventGroup
        Dim grp As EventGroup = Nothing
        SyncLock mvarLock
            mvarGroups.TryGetValue(ref, grp)
        End SyncLock
        Return grp
    End Function

    ''' <summary>
    ''' Searches by name ignoring case; when several groups share a name, the one with the lowest
    ''' Ref is returned.
    ''' </summary>
    Public Function GetEvGroup(name As String) As EventGroup
        SyncLock mvarLock
            For Each grp As EventGroup In mvarGroups.Values
                If String.Equals(grp.Group, name, StringComparison.OrdinalIgnoreCase) Then Return grp
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function GetEvGroups() As EventGroup()
        SyncLock mvarLock
            Return mvarGroups.Values.ToArray
        End SyncLock
    End Function

    ''' <summary>
    ''' The group's events stay, without a group.
    ''' </summary>
    Public Function DeleteGroup(ref As Integer) As Boolean
        ' Resetting the group reference to 0 means no event points at a removed group. This runs
        ' even when ref is not a stored group, and the result only says whether a group was
        ' removed.
        SyncLock mvarLock
            For Each ev As EventClass In mvarEvents.Values
                If ev.mvarGroupRef = ref Then ev.mvarGroupRef = 0
            Next
            Return mvarGroups.Remove(ref)
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns one past the highest Ref in use, so gaps are not reused: with groups 1, 2 and 5 the
    ''' next is 6, and an empty list gives 1.
    ''' </summary>
    Public Function GetUniqueEvGroupID() As Integer
        SyncLock mvarLock
            If mvarGroups.Count = 0 Then Return 1
            Return mvarGroups.Keys.Max + 1
        End SyncLock
    End Function

    Public Function AddEvent(ev As EventClass) As Integer
        SyncLock mvarLock
            ' An event with no number, or a number already taken, gets one past the highest. For
            ' example, with events 1 and 4 stored, adding one with evRef 4 renumbers it to 5. The
            ' chosen number is written back into the event and returned.
            If ev.evRef < 1 OrElse mvarEvents.ContainsKey(ev.evRef) Then ev.evRef = If(mvarEvents.Count = 0, 1, mvarEvents.Keys.Max + 1)
            mvarEvents.Add(ev.evRef, ev)
        End SyncLock
        Return ev.evRef
    End Function

    Public Function DeleteEvent(evRef As Integer) As Boolean
        SyncLock mvarLock
            Return mvarEvents.Remove(evRef)
        End SyncLock
    End Function

    Public Function GetEvent(evRef As Integer) As EventClass
        Dim ev As EventClass = Nothing
        SyncLock mvarLock
            mvarEvents.TryGetValue(evRef, ev)
        End SyncLock
        Return ev
    End Function

    ''' <summary>
    ''' "All Groups" and "All Types" match every event; otherwise the group name and the event type must match.
    ''' </summary>
    Public Function GetEvents(group As String, type As String) As List(Of EventClass)
        Dim lst As New List(Of EventClass)
        SyncLock mvarLock
            For Each ev As EventClass In mvarEvents.Values
                ' The "All Groups" and "All Types" checks are exact, case-sensitive comparisons,
                ' while the name matches ignore case; an event with no group is dropped unless all
                ' groups are asked for.
                If group <> "All Groups" AndAlso (ev.EvGroup Is Nothing OrElse Not String.Equals(ev.EvGroup.Group, group, StringComparison.OrdinalIgnoreCase)) Then Continue For
                If type <> "All Types" AndAlso Not String.Equals(ev.sType, type, StringComparison.OrdinalIgnoreCase) Then Continue For
                lst.Add(ev)
            Next
        End SyncLock
        Return lst
    End Function
#End Region

#Region "Device checks"
    ''' <summary>
    ''' Nothing gives False; otherwise the action decides for itself.
    ''' </summary>
    Public Function CheckActionForDevice(act As EvAct_BASE, dvRef As Integer) As Boolean
        If act Is Nothing Then Return False
        Return act.ActionReferencesDevice(dvRef)
    End Function

    ''' <summary>
    ''' Only device-value and plugin triggers can refer to a device; any other trigger type, or
    ''' Nothing, gives False.
    ''' </summary>
    Public Function CheckTriggerForDevice(trig As EvTrig_BASE, dvRef As Integer) As Boolean
        If TypeOf trig Is EvTrig_DEVICE_VALUE Then Return CType(trig, EvTrig_DEVICE_VALUE).ev_trig_dvRef = dvRef
        If TypeOf trig Is EvTrig_PLUGIN Then Return CType(trig, EvTrig_PLUGIN).TriggerReferencesDevice(dvRef)
        Return False
    End Function

    ''' <summary>
    ''' True if any of the group's global actions refers to the device; a group without that list
    ''' gives False.
    ''' </summary>
    Public Function CheckGroupGlobalActionsForDevice(grp As EventGroup, dvRef As Integer) As Boolean
        If grp Is Nothing OrElse grp.GlobalActions Is Nothing Then Return False
        Return grp.GlobalActions.GetAll.Any(Function(a) CheckActionForDevice(a, dvRef))
    End Function

    ''' <summary>
    ''' Global conditions are triggers, so each one goes through CheckTriggerForDevice.
    ''' </summary>
    Public Function CheckGroupGlobalConditionsForDevice(grp As EventGroup, dvRef As Integer) As Boolean
        If grp Is Nothing OrElse grp.GlobalConditions Is Nothing Then Return False
        Return grp.GlobalConditions.GetAll.Any(Function(t) CheckTriggerForDevice(t, dvRef))
    End Function
#End Region
End Class
