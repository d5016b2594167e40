' Holds the ordered actions and the condition list of one event, so that callers can add, remove,
' reorder and read them. Actions sit in an OrderedDictionary under keys "K" plus their
' Action_Order and are guarded by actionLock, while conditions sit in a List guarded by
' conditionLock. Add, Remove, RenumberActions and GetAll keep the keys, the Action_Order values
' and the dictionary positions in step, and GetAll rebuilds the dictionary sorted by order.
' Plug-in actions and conditions are also registered with, or removed from, the global event
' manager by UID, and changes raise a config change event for the event number held in mvarevRef.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Classes

''' <summary>
''' Older serialized data that lacks the fields marked OptionalField still deserializes, and those
''' fields start at their defaults until something sets them.
''' </summary>
<Serializable()>
Public Class clsActionsInEvent

    ''' <summary>
    ''' Keyed "K" &amp; Action_Order, so order 3 is stored as "K3". After GetAll or RenumberActions
    ''' rebuilds it, the position in the dictionary matches the run order.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public mvarActions As System.Collections.Specialized.OrderedDictionary

    ''' <summary>
    ''' Conditions are kept in insertion order unless AddCondition places one with InsertAt.
    ''' AddCondition flags each one with Condition = True.
    ''' </summary>
    <OptionalField(VersionAdded:=3)>
    Public mvarConditions As New List(Of EvTrig_BASE)

    ''' <summary>
    ''' Guards changes to mvarConditions in AddCondition, RemoveConditionAt, ClearAll and the evRef
    ''' setter.
    ''' </summary>
    <OptionalField(VersionAdded:=3)>
    Private conditionLock As New Object()

    ''' <summary>
    ''' The event number copied onto every action and condition added here, and sent with each
    ''' change notification.
    ''' </summary>
    Private mvarevRef As Integer

    ''' <summary>
    ''' Guards mvarActions. It is separate from conditionLock, so action changes and condition
    ''' changes do not wait on each other.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Private actionLock As New Object()

    ''' <summary>
    ''' GetAll sets this to False at the start of its rebuild and to True once the dictionary has
    ''' been refilled.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Private loaded As Boolean
    ''' <summary>
    ''' With IgnoreAndPopulate, Json.NET leaves the field out of the output when it is False and
    ''' sets it to False when it is missing on read.
    ''' </summary>
    <DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Disabled As Boolean = False

    ''' <summary>
    ''' Deserialization does not run field initializers, so actionLock, conditionLock and
    ''' mvarConditions would be Nothing and every use of them would throw; this recreates them first.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserializing()>
    Private Sub SetActionLockDefault(ByVal sc As System.Runtime.Serialization.StreamingContext)
        actionLock = New Object()
        conditionLock = New Object()
        mvarConditions = New List(Of EvTrig_BASE)
    End Sub

    ''' <summary>
    ''' Leaves mvarActions Nothing. GenerateActionOrder, RenumberActions and GetAll check for that
    ''' and create the dictionary or return early.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Records the event number and starts with an empty action dictionary.
    ''' </summary>
    Sub New(ByVal evRef As Integer)
        mvarevRef = evRef
        mvarActions = New Collections.Specialized.OrderedDictionary
    End Sub

    ''' <summary>
    ''' Setting the ref copies the new number onto every action and condition, so they all point at
    ''' the same event. The property has no getter.
    ''' </summary>
    Friend WriteOnly Property evRef() As Integer
        Set(ByVal Value As Integer)
            mvarevRef = Value

            ' now we need to change all triggers and actions in the event to the new ref also
            Dim Action As EvAct_BASE() = Me.GetAll
            If actionLock Is Nothing Then actionLock = New Object()
            SyncLock actionLock
                For Each EAct As EvAct_BASE In Action
                    If EAct Is Nothing Then Continue For
                    EAct.evRef = mvarevRef
                    ' triggers are children of actions so we should be good
                Next
            End SyncLock

            ' now we change all conditions too
            If conditionLock Is Nothing Then conditionLock = New Object()
            SyncLock conditionLock
                ' A missing condition list is created empty instead of being updated.
                If mvarConditions Is Nothing Then
                    mvarConditions = New List(Of EvTrig_BASE)
                Else
                    For Each EC As EvTrig_BASE In mvarConditions
                        If EC Is Nothing Then Continue For
                        EC.evRef = mvarevRef
                    Next
                End If
            End SyncLock
        End Set

    End Property

    ''' <summary>
    ''' Orders are assigned by current dictionary position, not by the old Action_Order values.
    ''' Numbering starts at 0, null entries are dropped and SkipNumber is left unused so a caller
    ''' can place an action there. For example, three actions renumbered with SkipNumber 1 get
    ''' orders 0, 2 and 3 and keys K0, K2 and K3.
    ''' </summary>
    Public Sub RenumberActions(Optional ByVal SkipNumber As Integer = -1)

        Dim EAct As EvAct_BASE

        SyncLock actionLock

            If mvarActions Is Nothing Then
                mvarActions = New Specialized.OrderedDictionary
            Else
                If mvarActions.Count < 1 Then Exit Sub

                ' renumber actions to be in order
                Dim K As Integer = 0
                Dim AL As New List(Of EvAct_BASE)
                For i As Integer = 0 To mvarActions.Count - 1
                    EAct = mvarActions.Item(i)
                    If Not EAct Is Nothing Then
                        ' K only grows, so at most one number is skipped, and only when that
                        ' number is reached.
                        If SkipNumber = K Then K += 1
                        EAct.Action_Order = K
                        K += 1
                        ' add to AL so when we reorder mvarActions (ordered dictionary), the action orders match!
                        AL.Add(EAct)
                    End If
                Next

                mvarActions.Clear()
                For Each e As EvAct_BASE In AL
                    ' An exception while re-adding an action is swallowed, and that action is then
                    ' missing from the dictionary.
                    Try
                        e.evRef = mvarevRef
                        mvarActions.Add("K" & e.Action_Order.ToString, e)
                    Catch ex As Exception

                    End Try

                Next

            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns one more than the highest Action_Order present, or 0 when the dictionary is missing
    ''' or empty; for example, orders 0, 3 and 1 give 4. Null entries are ignored, and because
    ''' highest starts at 0, a dictionary holding only negative orders still returns 1.
    ''' </summary>
    Public Function GenerateActionOrder() As Integer

        Dim ics As Integer
        Dim EAct As EvAct_BASE

        SyncLock actionLock

            If mvarActions Is Nothing Then
                mvarActions = New Specialized.OrderedDictionary
                Return 0
            End If

            ics = mvarActions.Count
            ' fist time through get the next order number to use
            If ics < 1 Then
                Return 0
            End If

            Dim highest As Integer = 0

            For i As Integer = 0 To mvarActions.Count - 1
                EAct = mvarActions.Item(i)
                If EAct Is Nothing Then Continue For
                If EAct.Action_Order > highest Then highest = EAct.Action_Order
            Next

            ' use next highest order number
            highest += 1
            Return highest

        End SyncLock

    End Function

    ''' <summary>
    ''' First registers a plug-in action, then places the action itself. A negative Action_Order
    ''' appends it with the next free order; a given order inserts it at that dictionary position
    ''' after moving any action that already uses the number. Act is changed in place: its evRef,
    ''' its order and possibly its UID.
    ''' </summary>
    Public Sub Add(ByRef Act As EvAct_BASE)

        Try
            If Act Is Nothing Then Exit Sub
            Act.evRef = mvarevRef

            If Act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                ' save the plug-in to the event manger
                'generate a reference id for the plug-in if not previously stored
                Dim p As EvACT_PLUGIN = Nothing
                Try
                    ' The conversion throws for an object that is not an EvACT_PLUGIN. The Catch
                    ' turns that into Nothing, and registration is then skipped.
                    p = Act
                Catch ex As Exception
                    p = Nothing
                End Try
                If Not p Is Nothing Then
                    ' A UID below 1 means the action has never been registered, so a new reference
                    ' is generated before AddActRef.
                    If p.mvarAI.UID < 1 Then p.mvarAI.UID = Global_Vars2.EventManager.GenActRef()

                    Dim eStatus As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
                    ' A failed registration is only logged; the action is still added below.
                    eStatus = Global_Vars2.EventManager.AddActRef(Act)
                    ' Any status below OK counts as failure.
                    If eStatus < clsEventManager.eTrigActRefStatus.OK Then WriteMon("Error", "Failed to add action reference to event " & EventName(Act.evRef) & ", Plug-In action.  Status is " & eStatus.ToString, "", 0, "HomeSeer", 0, True)
                End If

            End If

            SyncLock actionLock
                If Act.Action_Order < 0 Then
                    ' use next highest order number
                    Dim NewIndex As Integer = GenerateActionOrder()
                    Act.Action_Order = NewIndex
                    mvarActions.Add("K" & NewIndex.ToString, Act)
                Else
                    ' Example: with orders 0, 1 and 2, adding an action with order 1 finds K1
                    ' taken. RenumberActions(1) moves the others to 0, 2 and 3, which frees K1.
                    ' The Insert then puts the new action at position 1, giving K0, K1, K2 and K3.
                    If mvarActions.Contains("K" & Act.Action_Order.ToString) Then
                        ' renumber the actions into proper order to accomodate a repeated number
                        RenumberActions(Act.Action_Order)
                    End If

                    ' The order is also used as the position, so an order greater than the current
                    ' count makes OrderedDictionary.Insert throw. The outer Catch logs that, and
                    ' no change event is raised.
                    mvarActions.Insert(Act.Action_Order, "K" & Act.Action_Order.ToString, Act)

                End If
            End SyncLock
            'raise change to update display
            HSCoreEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Event, 0, mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Change, "Event Action Added")
        Catch ex As Exception
            WriteMon("Error", "Adding action:" & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub


    ''' <summary>
    ''' Removes the action stored under the order's key and raises the change notification whether
    ''' or not the key existed. A plug-in action with a UID is unregistered first; a failure there
    ''' is logged, and the action is removed anyway. The remaining actions keep their numbers, so a
    ''' gap can be left.
    ''' </summary>
    Public Sub Remove(ByVal Action_Order As Integer)

        SyncLock actionLock
            If mvarActions.Contains("K" & Action_Order.ToString) Then
                Dim EAct As EvAct_BASE = mvarActions.Item("K" & Action_Order.ToString)
                If Not EAct Is Nothing Then
                    If EAct.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                        ' remove the plug-in from the event manger
                        Dim p As EvACT_PLUGIN = Nothing
                        Try
                            p = EAct
                        Catch ex As Exception
                            p = Nothing
                        End Try
                        If Not p Is Nothing Then
                            If p.mvarAI.UID > 0 Then
                                Dim eStatus As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
                                eStatus = Global_Vars2.EventManager.RemoveActRef(p.mvarAI.UID)
                                If eStatus < clsEventManager.eTrigActRefStatus.OK Then WriteMon("Error", "Failed to remove action reference from event " & EventName(EAct.evRef) & ", Plug-In action.  Status is " & eStatus.ToString, "", 0, "HomeSeer", 0, True)
                            End If
                        End If
                    End If
                End If
                mvarActions.Remove("K" & Action_Order.ToString)
            End If
        End SyncLock

        'raise change to update display
        HSCoreEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Event, 0, mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Change, "Event Action Removed")

    End Sub

    ''' <summary>
    ''' The count includes any entries whose value is Nothing.
    ''' </summary>
    Public Function Count() As Integer

        SyncLock actionLock
            Return mvarActions.Count
        End SyncLock

    End Function

    ''' <summary>
    ''' Rebuilds the dictionary sorted by Action_Order. Orders are expected to be 0 or more with no
    ''' repeats; gaps are allowed. Only the first action found for each order is kept.
    ''' </summary>
    Public Function GetAll() As EvAct_BASE()

        ' Holding actionLock for the whole rebuild keeps other methods from seeing the dictionary
        ' half cleared.
        SyncLock actionLock

            Dim AList As New List(Of EvAct_BASE)
            Dim EAct As EvAct_BASE = Nothing
            Dim i As Integer

            If mvarActions Is Nothing Then Return AList.ToArray

            ' reorder the actions based on item order

            loaded = False

            ' K runs from 0 up to the highest order. For example, orders 2, 0 and 5 give K from 0
            ' to 5 and the list 0, 2, 5. An action with a negative order never matches and is not
            ' kept. The scan takes time proportional to the number of actions times the highest
            ' order.
            If Not loaded Then

                ' always start with order zero
                For K As Integer = 0 To GenerateActionOrder() - 1

                    ' look for a match to this order
                    For j As Integer = 0 To mvarActions.Count - 1
                        EAct = mvarActions.Item(j)
                        If Not EAct Is Nothing Then
                            If EAct.Action_Order = K Then
                                ' found a match so load it
                                If EAct.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                                    Dim ES As EvACT_SPEAK = EAct
                                End If
                                AList.Add(EAct)

                                Exit For
                            End If
                        End If

                    Next

                Next

                ' The dictionary is refilled from AList, so its positions now follow Action_Order
                ' and any action not matched above is gone from it.
                mvarActions.Clear()
                For i = 0 To AList.Count - 1
                    mvarActions.Add("K" & AList.Item(i).Action_Order.ToString, AList.Item(i))
                Next

                loaded = True

            Else

                ' just get the existing actions
                ' this is far faster and the normal action
                For i = 0 To mvarActions.Count - 1
                    EAct = mvarActions.Item(i)
                    If EAct Is Nothing Then Continue For

                    AList.Add(EAct)

                Next

            End If

            ' Callers get a new array, which they can loop over while the dictionary changes.
            Return AList.ToArray

        End SyncLock

    End Function

    ''' <summary>
    ''' Returns the action stored under "K" &amp; order, or Nothing when there is none.
    ''' OrderedDictionary returns Nothing for a missing key, and the Catch turns any exception, such
    ''' as a Nothing dictionary, into Nothing as well.
    ''' </summary>
    Public Function GetOne(ByVal Action_Order As Integer) As EvAct_BASE
        Dim EAct As EvAct_BASE = Nothing
        Try
            SyncLock actionLock
                EAct = mvarActions.Item("K" & Action_Order.ToString)
            End SyncLock
        Catch ex As Exception
            EAct = Nothing
        End Try
        Return EAct
    End Function

    ''' <summary>
    ''' Empties the actions and then the conditions, each under its own lock, and raises a single
    ''' change notification.
    ''' </summary>
    Public Sub ClearAll()
        SyncLock actionLock
            If mvarActions IsNot Nothing Then mvarActions.Clear()
        End SyncLock

        SyncLock conditionLock
            mvarConditions.Clear()
        End SyncLock

        'raise change to update display
        HSCoreEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Event, 0, mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Change, "All Event Actions Removed")
    End Sub

#Region "Conditional Event Management Functions"

    ''' <summary>
    ''' Normalises the condition (group 0 by default, Condition = True, this event's number) and
    ''' registers a plug-in condition, generating a UID if it has none. It then appends the
    ''' condition, or inserts it at InsertAt. A failed registration is only logged. An InsertAt
    ''' greater than the count makes List.Insert throw, and nothing here catches it.
    ''' </summary>
    Public Sub AddCondition(ByRef cond As EvTrig_BASE, Optional InsertAt As Integer = -1)

        If cond Is Nothing Then Exit Sub
        If cond.TriggerGroupID < 0 Then cond.TriggerGroupID = 0 ' default to an AND condition

        cond.evRef = mvarevRef
        cond.Condition = True ' insure this is a condition

        If cond.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
            ' save the plug-in to the event manger
            'generate a reference id for the plug-in if not previously stored
            Dim p As EvTrig_PLUGIN = Nothing
            Try
                ' Same conversion pattern as in Add: anything that is not an EvTrig_PLUGIN becomes
                ' Nothing and is not registered.
                p = cond
            Catch ex As Exception
                p = Nothing
            End Try
            If Not p Is Nothing Then
                If p.mvarTI.UID < 1 Then p.mvarTI.UID = Global_Vars2.EventManager.GenTrigRef()

                Dim eStatus As clsEventManager.eTrigActRefStatus
                eStatus = Global_Vars2.EventManager.AddTrigRef(cond)
                If eStatus < clsEventManager.eTrigActRefStatus.OK Then WriteMon("Error", "Failed to add action condition reference to event " & EventName(cond.evRef) & ", Plug-In condition.  Status is " & eStatus.ToString, "", 0, "HomeSeer", 0, True)
            End If
        End If

        SyncLock conditionLock
            If InsertAt < 0 Then
                mvarConditions.Add(cond)
            Else
                mvarConditions.Insert(InsertAt, cond)
            End If

        End SyncLock

        'raise change to update display
        HSCoreEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Event, 0, mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Change, "Event Action Condition Added")

    End Sub

    ''' <summary>
    ''' An out-of-range index returns before any notification is raised. A plug-in condition with a
    ''' UID is unregistered before it is removed, and a failure there is only logged.
    ''' </summary>
    Public Sub RemoveConditionAt(Index As Integer)
        SyncLock conditionLock
            Dim cond As EvTrig_BASE = Nothing
            If Index < 0 Or Index > mvarConditions.Count - 1 Then Exit Sub

            Try
                cond = mvarConditions(Index)
            Catch ex As Exception
                cond = Nothing
            End Try

            If Not cond Is Nothing Then
                If cond.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                    ' remove the plug-in from the event manger
                    Dim p As EvTrig_PLUGIN = Nothing
                    Try
                        p = cond
                    Catch ex As Exception
                        p = Nothing
                    End Try
                    If Not p Is Nothing Then
                        If p.mvarTI.UID > 0 Then
                            Dim eStatus As clsEventManager.eTrigActRefStatus
                            eStatus = Global_Vars2.EventManager.RemoveTrigRef(p.mvarTI.UID)
                            If eStatus < clsEventManager.eTrigActRefStatus.OK Then WriteMon("Error", "Failed to remove action condition reference from event " & EventName(cond.evRef) & ", Plug-In condition.  Status is " & eStatus.ToString, "", 0, "HomeSeer", 0, True)
                        End If
                    End If
                End If
                mvarConditions.RemoveAt(Index)
            End If
        End SyncLock

        'raise change to update display
        HSCoreEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Event, 0, mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Change, "Event Action Condition Removed")

        ' Once the last condition is gone, every END_EVENT action is removed. This runs outside
        ' conditionLock, and each Remove takes actionLock itself. Any exception from this cleanup
        ' is swallowed.
        Try
            If mvarConditions.Count = 0 Then

                Dim KeepTryingToRemoveEndEvent As Boolean = True

                While KeepTryingToRemoveEndEvent

                    KeepTryingToRemoveEndEvent = False ' set this to TRUE in the "For" loop below indicates that we found and removed an END event and look for another

                    ' Remove and RenumberActions change the dictionary's keys and positions. The
                    ' scan therefore stops after each removal, and the While loop restarts it from
                    ' index 0 until a pass finds no END_EVENT action.
                    For i As Integer = 0 To mvarActions.Count - 1

                        Dim a As EvAct_BASE = mvarActions(i)

                        If Not a Is Nothing _
                        AndAlso a.Action_Type = ACTION_TYPE.ACTION_END_EVENT Then ' remove the end event action

                            Remove(a.Action_Order)

                            'renumber now
                            RenumberActions()

                            KeepTryingToRemoveEndEvent = True
                            Exit For

                        End If
                    Next
                End While


            End If

        Catch : End Try

    End Sub

    ''' <summary>
    ''' An out-of-range index makes the List indexer throw, and the Catch turns that into Nothing.
    ''' No lock is taken here.
    ''' </summary>
    Public Function GetOneCondition(index As Integer) As EvTrig_BASE
        Try
            Return mvarConditions(index)
        Catch

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the same List instance held in mvarConditions, so any change a caller makes to it
    ''' changes this event's conditions.
    ''' </summary>
    Public Function GetAllConditions() As List(Of EvTrig_BASE)
        Return mvarConditions
    End Function

#End Region

End Class

End Namespace
