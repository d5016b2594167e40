' Keeps an event's triggers in numbered groups, each a list stored in the sorted table TrigGroups
' under the key "K" plus the group number. Add and RemoveAt change the lists and then reset the
' Condition flags. The first trigger of a group becomes its main trigger (Condition False) and the
' rest become conditions (Condition True), unless IsGlobalConditions makes every entry a
' condition. Plug-in triggers are registered with EventManager by UID when added and released when
' removed, and both methods then raise a configuration change for the owning event. Most per-group
' readers go through GetTrigGroup, which creates a missing group, so even a query can add an empty
' group to the table.
Option Strict On

Imports System.Runtime.Serialization
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Systems
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Marked serializable so that binary serialization can store the whole trigger table with its
''' event; fields tagged OptionalField let data written without them still load.
''' </summary>
<Serializable()> _
Public Class clsTriggersInEvent
    ''' <summary>
    ''' Group key ("K0", "K1", ...) mapped to a List(Of EvTrig_BASE), ordered by TrigComparer; it is
    ''' Nothing after the parameterless constructor, which is why every reader checks it first.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public TrigGroups As SortedList

    ''' <summary>
    ''' Leaves TrigGroups and the event reference unset, so until one is assigned every method
    ''' returns empty results or exits early.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Stores the owning event reference that Add and RemoveAt stamp onto each trigger, and starts
    ''' an empty sorted table.
    ''' </summary>
    Sub New(ByVal evRef As Integer)
        mvarevRef = evRef
        TrigGroups = New SortedList(New TrigComparer())
    End Sub

    ''' <summary>
    ''' Chains to the event-reference constructor first so that the table exists before the
    ''' condition mode is set.
    ''' </summary>
    Sub New(ByVal evRef As Integer, ByVal isGlobalConditions As Boolean)
        Me.New(evRef)
        Me.IsGlobalConditions = isGlobalConditions
    End Sub

    ''' <summary>
    ''' Event reference copied onto triggers; it defaults to 0 when data without this field is
    ''' loaded.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Private mvarevRef As Integer

    ''' <summary>
    ''' Setting this also pushes the new reference into every stored trigger, skipping null entries,
    ''' so triggers always point at their current event.
    ''' </summary>
    Friend WriteOnly Property evRef As Integer
        Set(ByVal value As Integer)
            mvarevRef = value
            Dim all() As EvTrig_BASE = GetAll()
            For Each trig In all
                If trig Is Nothing Then
                Else
                    trig.evRef = mvarevRef
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Excluded from JSON, so an instance rebuilt from JSON has this False and treats the first
    ''' trigger of each group as a main trigger.
    ''' </summary>
    <JsonIgnore>
    Friend Property IsGlobalConditions() As Boolean

    ''' <summary>
    ''' Returns the live list for a group, creating and storing an empty one if the key is absent;
    ''' returns Nothing only for a negative group or a missing table.
    ''' </summary>
    Private Function GetTrigGroup(ByVal TriggerGroup As Short) As List(Of EvTrig_BASE)
        Dim gr As List(Of EvTrig_BASE)
        Dim grp As String
        If TriggerGroup < 0 Then Return Nothing
        If TrigGroups Is Nothing Then Return Nothing
        grp = "K" & TriggerGroup.ToString

        gr = Nothing
        Try
            SyncLock TrigGroups.SyncRoot
                ' The non-generic SortedList gives Nothing for an unknown key, and a value of the
                ' wrong type throws and is caught here, so both cases lead to creating a new
                ' group.
                gr = CType(TrigGroups.Item(grp), List(Of EvTrig_BASE))
            End SyncLock
        Catch ex As Exception
            gr = Nothing
        End Try
        If gr Is Nothing Then
            gr = New List(Of EvTrig_BASE)
            Try
                SyncLock TrigGroups.SyncRoot
                    ' Removing first clears any key that holds Nothing or a wrong-typed value,
                    ' because Add would otherwise throw on the duplicate key.
                    TrigGroups.Remove(grp)
                End SyncLock
            Catch ex As Exception
            End Try
            Try
                SyncLock TrigGroups.SyncRoot
                    TrigGroups.Add(grp, gr)
                End SyncLock
            Catch ex As Exception
            End Try
        End If
        Return gr
    End Function

    ''' <summary>
    ''' Puts a trigger into its group, appended when InsertAt is negative or inserted at that
    ''' position otherwise, then fixes up references, flags and notifications.
    ''' </summary>
    Public Sub Add(ByRef Trig As EvTrig_BASE, Optional ByVal InsertAt As Integer = -1)
        If Trig Is Nothing Then Exit Sub
        ' A negative group ID would make GetTrigGroup return Nothing, so it is moved to group 0
        ' instead.
        If Trig.TriggerGroupID < 0 Then Trig.TriggerGroupID = 0
        If Trig.TriggerType = Global.Scheduler.TRIGGER_TYPE.TYPE_TIME Then
            Dim ttrig As EvTrig_TIME = Nothing
            Try
                ttrig = CType(Trig, EvTrig_TIME)
            Catch ex As Exception
                ttrig = Nothing
            End Try
            If ttrig IsNot Nothing Then
                ' Only time triggers get a security offset, and a new one is generated on each
                ' add.
                ttrig.security_offset = CShort(GenerateSecurityOffset())
            End If
        End If
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        trigs = GetTrigGroup(Trig.TriggerGroupID)
        ' Reached only when TrigGroups is Nothing, in which case nothing is registered or stored.
        If trigs Is Nothing Then Exit Sub

        Trig.evRef = mvarevRef
        If Trig.TriggerType = Global.Scheduler.TRIGGER_TYPE.TYPE_PLUGIN Then 'plug-in trigger
            Dim pt As EvTrig_PLUGIN = Nothing
            Try
                pt = CType(Trig, EvTrig_PLUGIN)
            Catch ex As Exception
                pt = Nothing
            End Try
            If pt IsNot Nothing Then
                ' A UID below 1 means the plug-in trigger has no reference yet, so one is
                ' generated before it is registered with EventManager.
                If pt.mvarTI.UID < 1 Then pt.mvarTI.UID = EventManager.GenTrigRef()
                Dim sts As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
                sts = EventManager.AddTrigRef(Trig)
                ' Any status below OK counts as a failure. It is logged, and the trigger is still
                ' added.
                If sts < clsEventManager.eTrigActRefStatus.OK Then WriteMon("Error", "Failed to add trigger reference to event " & EventName(Trig.evRef) & ", Plug-In trigger.  Status is " & sts.ToString, "", 0, "HomeSeer", 0, True)
            End If
        End If
        SyncLock trigs
            If InsertAt < 0 Then
                trigs.Add(Trig)
            Else
                trigs.Insert(InsertAt, Trig)
            End If
        End SyncLock
        ' Inserting can shift which trigger is first, so every flag in the group is recomputed:
        ' with entries A,B added in that order, A gets Condition False and B True, or both True
        ' when IsGlobalConditions is set.
        If trigs.Count > 0 Then
            Dim t As EvTrig_BASE
            For n As Integer = 0 To trigs.Count - 1
                t = trigs.Item(n)
                If t Is Nothing Then
                Else
                    If n = 0 AndAlso Not Me.IsGlobalConditions Then
                        t.Condition = False
                    Else
                        t.Condition = True
                    End If
                End If
            Next
        End If
        ' Raised after the list is updated so that listeners see the new trigger.
        HSCoreEvents.SetConfigChangeEvent(EConfigChangeTarget.Event, 0, mvarevRef, EConfigChangeAction.Change, "Event Trigger Added")
        If Trig.TriggerType = Global.Scheduler.TRIGGER_TYPE.TYPE_VOICE_REC Then 'update voice commands if needed
            CreateVoiceCommands()
        End If
    End Sub

    ''' <summary>
    ''' Removes one trigger from a group, then rebuilds the whole table so the group numbers have no
    ''' gaps.
    ''' </summary>
    Public Sub RemoveAt(ByVal Index As Integer, ByVal TriggerGroup As Short)
        If TriggerGroup < 0 Then Exit Sub
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        Dim trg As EvTrig_BASE = Nothing
        Dim ct As EvTrig_COUNTER = Nothing
        Dim tmr As EvTrig_TIMER = Nothing
        Dim GetDeviceValues As Boolean = False
        Dim isVR As Boolean = False
        trigs = GetTrigGroup(TriggerGroup)
        If trigs Is Nothing Then Exit Sub
        ' Out-of-range input exits before any change or notification, so no renumbering happens
        ' either.
        If Index < 0 Or Index > trigs.Count - 1 Then Exit Sub
        Try
            trg = trigs.Item(Index)
        Catch ex As Exception
            trg = Nothing
        End Try
        If trg IsNot Nothing Then
            If trg.TriggerType = TRIGGER_TYPE.TYPE_COUNTER Then
                GetDeviceValues = True
            ElseIf trg.TriggerType = TRIGGER_TYPE.TYPE_TIMER Then
                GetDeviceValues = True
            ElseIf trg.TriggerType = Global.Scheduler.TRIGGER_TYPE.TYPE_VOICE_REC Then 'update voice commands if needed
                isVR = True
            End If
            If trg.TriggerType = Global.Scheduler.TRIGGER_TYPE.TYPE_PLUGIN Then 'Remove plug-in trigger reference
                Dim pt As EvTrig_PLUGIN = Nothing
                Try
                    pt = CType(trg, EvTrig_PLUGIN)
                Catch ex As Exception
                    pt = Nothing
                End Try
                If pt IsNot Nothing Then
                    ' Only plug-in triggers that received a UID (greater than 0) in Add have an
                    ' EventManager reference to release.
                    If pt.mvarTI.UID > 0 Then
                        Dim sts As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
                        sts = EventManager.RemoveTrigRef(pt.mvarTI.UID)
                        If sts < clsEventManager.eTrigActRefStatus.OK Then WriteMon("Error", "Failed to remove trigger reference from event " & EventName(trg.evRef) & ", Plug-In trigger.  Status is " & sts.ToString, "", 0, "HomeSeer", 0, True)
                    End If
                End If
            End If
            trg = Nothing
            ct = Nothing
            tmr = Nothing
            SyncLock trigs
                trigs.RemoveAt(Index)
            End SyncLock
        End If
        'now update trigger groups and get rid of any gaps if triggers deleted
        Try
            ' Copies the non-null groups into a new sorted table so that the live table can be
            ' replaced and refilled in key order.
            Dim oldGroups As New SortedList(New TrigComparer())
            Dim oldTrigList As List(Of EvTrig_BASE) = Nothing
            For g As Integer = 0 To TrigGroups.Count - 1
                oldTrigList = CType(TrigGroups.GetByIndex(g), List(Of EvTrig_BASE))
                If oldTrigList IsNot Nothing Then
                    oldGroups.Add(TrigGroups.GetKey(g), oldTrigList)
                End If
            Next
            TrigGroups = New SortedList(New TrigComparer())
            Dim n As Integer = -1
            SyncLock TrigGroups.SyncRoot
                For g As Integer = 0 To oldGroups.Count - 1
                    trigs = CType(oldGroups.GetByIndex(g), List(Of EvTrig_BASE))
                    ' Empty groups are dropped and the rest are numbered from 0: groups K0 (2
                    ' triggers), K1 (now empty) and K2 (1 trigger) become K0 and K1, and the
                    ' trigger from old K2 gets TriggerGroupID 1.
                    If trigs Is Nothing Then Continue For
                    If trigs.Count < 1 Then Continue For
                    n += 1
                    oldTrigList = New List(Of EvTrig_BASE)
                    For t As Integer = 0 To trigs.Count - 1
                        trg = trigs(t)
                        If trg Is Nothing Then Continue For
                        trg.TriggerGroupID = CShort(n)
                        trg.evRef = mvarevRef
                        ' Same main/condition rule as in Add, applied to each rebuilt group, with
                        ' the event reference reapplied as well.
                        If t = 0 AndAlso Not Me.IsGlobalConditions Then
                            trg.Condition = False
                        Else
                            trg.Condition = True
                        End If
                        oldTrigList.Add(trg)
                    Next
                    TrigGroups.Add("K" & n.ToString, oldTrigList)
                Next
            End SyncLock
        Catch ex As Exception
            ' A failure during the rebuild is logged, and the change notification below is still
            ' raised.
            WriteMon("Error", "Triggers.RemoveAt Exception: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        HSCoreEvents.SetConfigChangeEvent(EConfigChangeTarget.Event, 0, mvarevRef, EConfigChangeAction.Change, "Event Trigger Removed")
        Try
            If isVR = True Then 'update voice commands if needed
                CreateVoiceCommands()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Counts groups whose value is non-null, including groups that are empty lists.
    ''' </summary>
    Public Function GroupCount() As Integer
        If TrigGroups Is Nothing Then Return 0
        If TrigGroups.Count < 1 Then Return 0
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        For n = 0 To TrigGroups.Count - 1
            trigs = CType(TrigGroups.GetByIndex(n), List(Of EvTrig_BASE))
            If trigs Is Nothing Then Continue For
            GroupCount += 1
        Next
    End Function

    ''' <summary>
    ''' Returns the number of the first empty group above 0. Otherwise it returns the group count,
    ''' which is the next free number when the keys are K0..K(n-1): with K0 and K1 both holding
    ''' triggers it returns 2.
    ''' </summary>
    Public Function GetNextEmptyGroup() As Integer
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        Dim G As Integer
        If TrigGroups Is Nothing Then Return 0
        SyncLock TrigGroups.SyncRoot
            If TrigGroups.Count < 1 Then Return 0
            For n = 0 To TrigGroups.Count - 1
                trigs = CType(TrigGroups.GetByIndex(n), List(Of EvTrig_BASE))
                If trigs Is Nothing Then Continue For
                Try
                    ' Parses the digits after the leading "K"; a key that cannot be read gives -1,
                    ' and that group is never chosen.
                    G = CInt(Val(TrigGroups.GetKey(n).ToString.Substring(1).Trim))
                Catch ex As Exception
                    G = -1
                End Try
                ' Group 0 is never returned from this loop, even when it is empty.
                If trigs.Count < 1 And G > 0 Then Return G
            Next
            Return TrigGroups.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Total triggers across all groups, counted under the table lock.
    ''' </summary>
    Public Function Count() As Integer
        Dim total As Integer
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        If TrigGroups Is Nothing Then Return 0
        SyncLock TrigGroups.SyncRoot
            If TrigGroups.Count < 1 Then Return 0
            For n = 0 To TrigGroups.Count - 1
                trigs = CType(TrigGroups.GetByIndex(n), List(Of EvTrig_BASE))
                If trigs Is Nothing Then Continue For
                total += trigs.Count
            Next
        End SyncLock
        Return total
    End Function

    ''' <summary>
    ''' Goes through GetTrigGroup, so asking about a group that does not exist adds it as an empty
    ''' group.
    ''' </summary>
    Public Function CountInGroup(ByVal TrigGroup As Short) As Integer
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        trigs = GetTrigGroup(TrigGroup)
        If trigs Is Nothing Then Return 0
        If trigs.Count < 0 Then Return 0
        Return trigs.Count
    End Function

    ''' <summary>
    ''' Flattens all groups in table order into a new array, leaving out null entries; the trigger
    ''' objects themselves are shared, not copied.
    ''' </summary>
    Public Function GetAll() As EvTrig_BASE()
        Dim trig As EvTrig_BASE
        Dim output As New List(Of EvTrig_BASE)
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        If TrigGroups Is Nothing Then Return output.ToArray
        SyncLock TrigGroups.SyncRoot
            If TrigGroups.Count < 1 Then Return output.ToArray
            For n = 0 To TrigGroups.Count - 1
                trigs = CType(TrigGroups.GetByIndex(n), List(Of EvTrig_BASE))
                If trigs Is Nothing Then Continue For
                For Each trig In trigs
                    If trig Is Nothing Then
                    Else
                        output.Add(trig)
                    End If
                Next

            Next
        End SyncLock
        Return output.ToArray
    End Function

    ''' <summary>
    ''' Filters the result of GetAll, so it keeps the same group order and skips nulls.
    ''' </summary>
    Public Function GetAllOf(ByVal TrigType As TRIGGER_TYPE) As List(Of EvTrig_BASE)
        Dim output As New List(Of EvTrig_BASE)
        Dim trigs() As EvTrig_BASE = GetAll()
        For Each trig As EvTrig_BASE In trigs
            If trig Is Nothing Then
            Else
                If trig.TriggerType = TrigType Then
                    output.Add(trig)
                End If
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Returns the condition triggers of a group, which are every entry after index 0. An empty or
    ''' single-entry group gives an empty array, and a group that does not exist is created by
    ''' GetTrigGroup.
    ''' </summary>
    Public Function GetAllButMain(ByVal TriggerGroup As Short) As EvTrig_BASE()
        Dim i As Integer
        Dim output As New List(Of EvTrig_BASE)
        Dim trigs As List(Of EvTrig_BASE) = Nothing
        trigs = GetTrigGroup(TriggerGroup)
        If trigs Is Nothing Then Return output.ToArray
        If trigs.Count = 1 Then Return output.ToArray
        SyncLock trigs
            For i = 1 To trigs.Count - 1
                output.Add(trigs(i))
            Next
        End SyncLock
        Return output.ToArray
    End Function

    ''' <summary>
    ''' An index outside the group is caught and gives Nothing instead of an exception; a missing
    ''' group is created as a side effect.
    ''' </summary>
    Public Function GetOne(ByVal Index As Integer, ByVal TriggerGroup As Short) As EvTrig_BASE
        Try
            Dim trigs As List(Of EvTrig_BASE) = Nothing
            trigs = GetTrigGroup(TriggerGroup)
            If trigs Is Nothing Then Return Nothing
            Return trigs(Index)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects entry 0 of each non-empty group, the trigger that Add and RemoveAt flag as the main
    ''' trigger unless IsGlobalConditions is set.
    ''' </summary>
    Public Function GetAllMains() As EvTrig_BASE()
        Try
            Dim output As New List(Of EvTrig_BASE)
            Dim trigs As List(Of EvTrig_BASE) = Nothing
            If TrigGroups Is Nothing Then Return output.ToArray
            SyncLock TrigGroups.SyncRoot
                If TrigGroups.Count < 1 Then Return output.ToArray
                For n = 0 To TrigGroups.Count - 1
                    trigs = CType(TrigGroups.GetByIndex(n), List(Of EvTrig_BASE))
                    If trigs Is Nothing Then Continue For
                    If trigs.Count < 1 Then Continue For
                    output.Add(trigs(0))
                Next
            End SyncLock
            Return output.ToArray
        Catch ex As Exception
            ' An exception gives Nothing here, while an empty or missing table gives an empty
            ' array, so callers must handle both.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Empties the table only; no plug-in references are released, no change event is raised, and
    ''' the event reference and condition mode are kept.
    ''' </summary>
    Public Sub ClearAll()
        If TrigGroups Is Nothing Then Exit Sub
        SyncLock TrigGroups.SyncRoot
            TrigGroups.Clear()
        End SyncLock
    End Sub

End Class
End Namespace
