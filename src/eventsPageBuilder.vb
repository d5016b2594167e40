' Builds the Events page and carries out its posts, with GetPage and postBackProc running under
' one lock. A post goes through PostCommand, which decodes each posted control name with
' Util_Get_Control_Info and carries out the first command it recognises, or otherwise hands the
' post to the item an editor field names. After that the events are saved and BuildList renders
' the whole list again. Control names are built from the same pieces the decoder reads back
' (TrigUnique, CondUnique, ActsUnique, ActUnique), so a rendered button names the item it acts on.
' mvarEditing and mvarMessage carry state from one request to the next.
Imports System.Text
Imports System.Web
Imports Scheduler.Classes

''' <summary>
''' The page "Events": event groups and their events with triggers, conditions and actions, each edited through its
''' own BuildUI and ProcessPostUI.
''' </summary>
Friend Class eventsPageBuilder
    Inherits clsPageBuilder

    ''' <summary>
    ''' GetPage and postBackProc both take this lock, so a page build and a post never run at once
    ''' and never see mvarEditing or mvarMessage half changed.
    ''' </summary>
    Private mvarLock As New Object
    ''' <summary>
    ''' BuildList uses this to decide which events the current user sees.
    ''' </summary>
    Private mvarSelector As New clsSelector
    ''' <summary>
    ''' The sUnique of the trigger, condition or action whose editor is open, "" for none.
    ''' </summary>
    Private mvarEditing As String = ""
    ''' <summary>
    ''' postBackProc sets this from PostCommand's answer. BuildList shows it once in the error style
    ''' and then clears it, so a message appears in exactly one rebuilt list.
    ''' </summary>
    Private mvarMessage As String = ""

    Public Sub New(page_name As String)
        MyBase.New(page_name)
    End Sub

    ''' <summary>
    ''' The pieces of one control name as Util_Get_Control_Info decodes them; each number is -1 and
    ''' each string empty when the name does not carry that piece.
    ''' </summary>
    Public Structure EventWebControlInfo

        ''' <summary>
        ''' Collects the parts that are neither bare numbers nor start with a code letter, joined
        ''' back with underscores.
        ''' </summary>
        Public Additional As String

        ''' <summary>
        ''' True once a name containing an underscore has been parsed, even if no part matched a
        ''' code; a name with no underscore leaves every field at its default.
        ''' </summary>
        Public Decoded As Boolean

        ''' <summary>
        ''' Read from a G part. In a condition key (see CondUnique) it holds the index of the
        ''' event's action group, not a trigger group.
        ''' </summary>
        Public EventTriggerGroupID As Integer

        ''' <summary>
        ''' Read from a bare numeric part. -1 marks a control of an event group's actions, which
        ''' FindItem and PostCommand resolve through GroupID instead.
        ''' </summary>
        Public EvRef As Integer

        ''' <summary>
        ''' Read from an L part. In group controls it is an event group's Ref; in an event's action
        ''' controls it is the action group's index within that event.
        ''' </summary>
        Public GroupID As Integer

        ''' <summary>
        ''' The first part, the command or field name. It stays empty when the name starts with an
        ''' underscore, as the keys built by TrigUnique and the others do.
        ''' </summary>
        Public Name_or_ID As String

        ''' <summary>
        ''' The last code letter seen decides this, so in _5_G0_C2 the C part turns the Trigger set
        ''' by G into ActionCondition.
        ''' </summary>
        Public TrigActGroup As enumTAG

        ''' <summary>
        ''' Read from a T, C or A part: a trigger's index within its group, a condition's index, or
        ''' an action's Action_Order.
        ''' </summary>
        Public TriggerORActionID As Integer

    End Structure

    ''' <summary>
    ''' The kind of item a control name points at. A later code letter in the same name overrides an
    ''' earlier one.
    ''' </summary>
    Public Enum enumTAG

        Unknown = 0

        Trigger = 1

        Action = 2

        Group = 3

        ActionCondition = 4

    End Enum

    ''' <summary>
    ''' Splits the name on underscores and walks the parts in order: the first part becomes
    ''' Name_or_ID, coded parts fill their numeric fields, a bare number becomes EvRef, and other
    ''' text collects into Additional. For example EditTrig_12_G1_T0 gives EditTrig, EvRef 12,
    ''' EventTriggerGroupID 1, TriggerORActionID 0 and Trigger; ActUp_7_L0_A2 gives EvRef 7, GroupID
    ''' 0, TriggerORActionID 2 and Action.
    ''' </summary>
    Friend Shared Function Util_Get_Control_Info(ByVal sIN As String) As EventWebControlInfo
        'Control codes

        'GROUP CHILD      : G
        'GROUP            : L

        'TRIGGER          : T
        'CONDITION        : C
        'ACTION           : A


        'ACTION EXECUTION : Z

        'PASSIVE          : P
        Dim stInfo = New EventWebControlInfo

        ' -1 marks each number as absent; FindItem and PostCommand test for values below 0.
        stInfo.EventTriggerGroupID = -1
        stInfo.GroupID = -1
        stInfo.EvRef = -1
        stInfo.Name_or_ID = ""
        stInfo.TriggerORActionID = -1

        stInfo.Decoded = False

        stInfo.Additional = ""

        stInfo.TrigActGroup = enumTAG.Unknown

        ' Without an underscore no part can be told apart, so the result stays undecoded with all
        ' its defaults. The key x, built from an empty mvarEditing, ends here.
        If StringIsNullOrEmpty(sIN) Then Return stInfo
        If sIN.Contains("_") = False Then Return stInfo

        Dim parts() As String = sIN.Split("_"c)

        If parts Is Nothing Then Return stInfo
        If parts.Length < 1 Then Return stInfo

        If parts.Length = 1 Then
            stInfo.Name_or_ID = parts(0).Trim()
            stInfo.Decoded = True
            Return stInfo
        End If

        Dim sValue As String

        For i As Integer = 0 To parts.Length - 1
            ' Empty parts, from a leading or doubled underscore, are skipped, so a name starting
            ' with an underscore keeps Name_or_ID empty.
            If StringIsNullOrEmpty(parts(i)) Then Continue For

            If i = 0 Then
                stInfo.Name_or_ID = parts(0).Trim()

            Else
                If parts(i).Trim = "ID" Then Continue For

                ' A part starting with a code letter is taken by its branch even when the rest is
                ' not numeric: Gx sets nothing and is not kept in Additional either.
                If parts(i).Trim.StartsWith("G") Then
                    'Must Be Group Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        ' Val reads the number and Convert.ToInt32 rounds it, so G1.6 would give
                        ' 2.
                        stInfo.EventTriggerGroupID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Trigger
                    End If

                ElseIf parts(i).Trim.StartsWith("L") Then
                    'Must Be Group With Child
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.GroupID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Group
                    End If

                ElseIf parts(i).Trim.StartsWith("T") Then
                    'Must Be Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.TriggerORActionID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Trigger
                    End If

                ElseIf parts(i).Trim.StartsWith("C") Then
                    'Must Be Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.TriggerORActionID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.ActionCondition
                    End If

                ElseIf parts(i).Trim.StartsWith("A") Then
                    'Must Be A Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.TriggerORActionID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Action
                    End If

                Else
                    If parts(i).Trim.StartsWith("Z") Then
                        Continue For

                    ElseIf parts(i).Trim.StartsWith("P") Then
                        Continue For

                    Else
                        'May Be An Event Reference
                        If IsNumeric(parts(i).Trim()) Then
                            ' With several bare numbers, the last one wins.
                            stInfo.EvRef = Convert.ToInt32(Val(parts(i).Trim()))
                        Else
                            If String.IsNullOrEmpty(stInfo.Additional) Then
                                ' Free text is kept in the order met, so the parts foo and bar
                                ' give foo_bar.
                                stInfo.Additional = parts(i).Trim
                            Else
                                stInfo.Additional &= "_" & parts(i).Trim
                            End If

                        End If

                    End If

                End If

            End If
        Next
        stInfo.Decoded = True
        Return stInfo

    End Function

    ''' <summary>
    ''' The button's name is id, sGroupID, an underscore and the caller's bAdvanced. bFromActions
    ''' inverts the flag only after that name is built, so the image and tooltip follow the inverted
    ''' value. For example, bAdvanced False with bFromActions True shows the advanced image with the
    ''' click-to-enable tooltip, while the name still ends in _False.
    ''' </summary>
    Public Shared Function AddAdvancedButton(ByVal id As String,
                                    ByVal bAdvanced As Boolean,
                                    ByVal sGroupID As String,
                                    ByVal bFromActions As Boolean) As String

        Dim button As clsJQuery.jqButton = Nothing
        button = New clsJQuery.jqButton(id & sGroupID & "_" & bAdvanced.ToString, "", "Events", False)
        If bFromActions Then
            bAdvanced = Not bAdvanced
        End If

        If bAdvanced Then
            button.imagePathNormal = "\images\HomeSeer\ui\advanced.png"
            If bFromActions Then
                button.toolTip = "Advanced Options are Available, Click to Enable"
            Else
                button.toolTip = "Advanced Editing Mode is Enabled"
            End If

        Else
            button.imagePathNormal = "\images\HomeSeer\ui\basic.png"
            button.toolTip = "Standard Editing Mode is Enabled"
        End If

        Return button.Build

    End Function

    ''' <summary>
    ''' Renders the title bar and the list inside the EvPage div, the div postBackProc refreshes. An
    ''' exception is passed to WriteMon, and its text is returned as the page.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String
        SyncLock mvarLock
            Try
                ' Clears whatever the previous request left in the builder before anything is
                ' added.
                reset()
                PageUserName = state.UserName
                AddBody(AddTitleBar("Events", state.UserName, False))
                AddBody(DivStart("EvPage", "") & BuildList(state.UserName) & DivEnd())
                Return BuildPage()
            Catch ex As Exception
                WriteMon("Error", "Building the events page: " & ex.Message)
                Return "Error building the events page: " & ex.Message
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Carries out the posted command, saves the events and answers with the list built anew.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        SyncLock mvarLock
            Try
                mvarMessage = PostCommand(data)
            Catch ex As Exception
                WriteMon("Error", "Events page post: " & ex.Message)
                mvarMessage = "Error: " & ex.Message
            End Try
            ' The events are saved after each post, even one that failed or changed nothing.
            HSCoreEvents.SaveEvents()
            ' The list is rebuilt after PostCommand, so it shows the new state and the message
            ' just set.
            divToUpdate.Add("EvPage", BuildList(user))
            Return MyBase.postBackProc(page, data, user, userRights)
        End SyncLock
    End Function

    ''' <summary>
    ''' Makes two passes over the posted fields. The first pass looks for a page command and returns
    ''' after the first one it carries out, so one post acts once. When no command matches, the
    ''' second pass hands the whole post to the first field that names an existing trigger,
    ''' condition or action. The answer is an error message, or empty on success.
    ''' </summary>
    Private Function PostCommand(data As String) As String
        Dim nvc As Specialized.NameValueCollection = HttpUtility.ParseQueryString(data)
        Dim info As EventWebControlInfo
        Dim value As String
        Dim ev As EventClass
        Dim grp As EventGroup
        Dim acts As clsActionsInEvent
        Dim closeEditor As Boolean = False
        For Each key As String In nvc.AllKeys
            If StringIsNullOrEmpty(key) OrElse key = "id" Then Continue For
            info = Util_Get_Control_Info(key)
            value = nvc(key).Trim
            ev = EventManager.GetEvent(info.EvRef)
            ' GroupID comes from the L part. That is a group's Ref in group controls but an action
            ' group's index in event controls, so grp can be an unrelated group; the EvRef test
            ' below keeps grp's actions out of event controls.
            grp = EventManager.GetEvGroup(info.GroupID)
            acts = Nothing
            ' An event's action group is picked only when the index is in range; L2 on an event
            ' with two groups leaves acts Nothing.
            If ev IsNot Nothing AndAlso info.GroupID >= 0 AndAlso info.GroupID < ev.ConditionalActions.Count Then acts = ev.ConditionalActions(info.GroupID)
            ' A control of a group's actions names the group and no event.
            If info.EvRef < 0 AndAlso grp IsNot Nothing Then acts = grp.GlobalActions
            Select Case info.Name_or_ID
                ' The key is NewGroup_0. The _0 gives it the underscore Util_Get_Control_Info
                ' needs; without it, Name_or_ID would stay empty and no case would match.
                Case "NewGroup"
                    grp = New EventGroup
                    grp.Group = value
                    ' The name is checked before AddGroup, so an unnamed group is never stored.
                    If grp.Group = "" Then Return "A group needs a name."
                    EventManager.AddGroup(grp)
                    Return ""
                Case "RenameGroup"
                    If grp Is Nothing Then Return "The group was not found."
                    Dim old As String = grp.Group
                    grp.Group = value
                    ' An empty name puts the old one back before the message is returned.
                    If grp.Group = "" Then grp.Group = old : Return "A group needs a name."
                    Return ""
                Case "DeleteGroup"
                    If grp IsNot Nothing Then EventManager.DeleteGroup(grp.Ref)
                    Return ""
                Case "NewEvent"
                    If grp Is Nothing Then Return "The group was not found."
                    ev = New EventClass
                    ev.Name = value
                    If ev.Name = "" Then Return "An event needs a name."
                    EventManager.AddEvent(ev)
                    ev.SetEvGroup = grp.Ref
                    Return ""
                Case "AdvancedModeA"
                    ' The button of the action whose editor is open.
                    Dim act As EvAct_BASE = TryCast(FindItem(Util_Get_Control_Info("x" & mvarEditing)), EvAct_BASE)
                    ' TryCast gives Nothing when the open editor belongs to a trigger or
                    ' condition, or when none is open, and the button then does nothing.
                    If act IsNot Nothing Then act.ActionAdvancedMode = True
                    Return ""
                Case "EditTrig", "EditCond", "EditAct"
                    ' Opening an editor replaces any other one: only the item named in mvarEditing
                    ' renders its editor.
                    mvarEditing = UniqueOf(info)
                    Return ""
                Case "SaveTrig", "SaveCond", "SaveAct"
                    ' There is no Return here. The save key also names the item, so no command
                    ' matches, and the second pass hands the post to that item, closing the editor
                    ' when it answers with no error.
                    closeEditor = True
            End Select
            If ev Is Nothing AndAlso acts Is Nothing Then Continue For
            ' A group's actions have no event: only the action commands further down are theirs.
            Select Case If(ev Is Nothing, "", info.Name_or_ID)
                Case "RenameEvent"
                    Dim old As String = ev.Name
                    ev.Name = value
                    If ev.Name = "" Then ev.Name = old : Return "An event needs a name."
                    Return ""
                Case "DeleteEvent"
                    EventManager.DeleteEvent(ev.evRef)
                    mvarEditing = ""
                    Return ""
                Case "RunEvent"
                    QueueEvent(New EventItem(ev.evRef, Now, "", "", 0))
                    Return ""
                Case "EnabledEvent"
                    ' Only the text checked, in any letter case, turns the flag on.
                    ev.Enabled = (value.ToLower = "checked")
                    Return ""
                Case "NoLog", "IncludePF", "Security"
                    Dim flag As evMISC = If(info.Name_or_ID = "NoLog", evMISC.EVNO_LOG, If(info.Name_or_ID = "IncludePF", evMISC.INCLUDE_PF, evMISC.SECURITY))
                    If value.ToLower = "checked" Then ev.Misc_Set(flag) Else ev.Misc_Clear(flag)
                    Return ""
                Case "RetriggerDelay"
                    ' Val ignores trailing non-numeric text, and negatives become 0: -5 gives 0
                    ' and 12.7 gives 13.
                    ev.Retrigger_Delay = Math.Max(0, CInt(Val(value)))
                    Return ""
                Case "AddTrigger"
                    ' The type comes from the Trig_<evRef> list of BuildEvent's add form; a type
                    ' NewTrigger does not know gives Nothing.
                    Dim trig As EvTrig_BASE = NewTrigger(CInt(Val(nvc("Trig_" & ev.evRef.ToString))))
                    If trig Is Nothing Then Return "Choose a trigger type."
                    ' The new trigger joins the highest trigger group (AND), or with OR chosen a
                    ' new group above it. With groups 0, 0, 1, AND gives 1 and OR gives 2; the
                    ' first trigger of an event goes to 0 either way.
                    Dim g As Short = 0
                    For Each t As EvTrig_BASE In ev.Triggers.GetAll
                        g = Math.Max(g, t.TriggerGroupID)
                    Next
                    If nvc("TrigIFANDIFORIF_" & ev.evRef.ToString) = "OR" AndAlso ev.Triggers.Count > 0 Then g += 1S
                    trig.TriggerGroupID = g
                    ev.Triggers.Add(trig)
                    ' Opens the new trigger's editor. Its index is the last one in its group, the
                    ' per-group index BuildEvent also counts.
                    mvarEditing = TrigUnique(ev.evRef, g, ev.Triggers.CountInGroup(g) - 1)
                    Return ""
                Case "AddActGroup"
                    ' The next index equals the count, so the new group is appended at the end.
                    ev.AddConditionalActionGroup(ev.ConditionalActions.Count)
                    Return ""
                Case "DeleteActGroup"
                    ev.RemoveConditionalActionGroup(info.GroupID)
                    ' Editor keys hold positions, so after a group is removed or moved the open
                    ' key could name another item; the editor is closed instead.
                    mvarEditing = ""
                    Return ""
                Case "ActGroupUp", "ActGroupDown"
                    ev.MoveConditionalActionGroup(info.GroupID, info.Name_or_ID = "ActGroupUp")
                    mvarEditing = ""
                    Return ""
                Case "Delete"
                    ' The key Delete_<evRef>_G<g>_T<i> supplies the index within the trigger group
                    ' and the group itself.
                    ev.Triggers.RemoveAt(info.TriggerORActionID, CShort(info.EventTriggerGroupID))
                    mvarEditing = ""
                    Return ""
            End Select
            If acts Is Nothing Then Continue For
            Select Case info.Name_or_ID
                Case "AddCondition"
                    ' BuildEvent names this list Trig_<evRef>_L<index>. The condition's group id
                    ' is set to the action group's index.
                    Dim cond As EvTrig_BASE = NewTrigger(CInt(Val(nvc("Trig_" & ev.evRef.ToString & "_L" & info.GroupID.ToString))))
                    If cond Is Nothing Then Return "Choose a condition type."
                    cond.TriggerGroupID = CShort(info.GroupID)
                    acts.AddCondition(cond)
                    ' CondUnique writes the action group after G, which the decoder reads into
                    ' EventTriggerGroupID; FindItem looks for it there.
                    mvarEditing = CondUnique(ev.evRef, info.GroupID, acts.GetAllConditions.Count - 1)
                    Return ""
                Case "AddAction"
                    ' ActsUnique gives _<evRef>_L<index> for an event, or _L<Ref> for a group's
                    ' actions, which matches the Act list BuildActions renders for either.
                    Dim act As EvAct_BASE = NewAction(CInt(Val(nvc("Act" & ActsUnique(info.EvRef, info.GroupID)))))
                    If act Is Nothing Then Return "Choose an action type."
                    ' The order is set to -1 before Add, and the editor key is built from whatever
                    ' order the action holds after Add.
                    act.Action_Order = -1
                    acts.Add(act)
                    mvarEditing = ActUnique(info.EvRef, info.GroupID, act.Action_Order)
                    Return ""
                Case "DeleteCond"
                    acts.RemoveConditionAt(info.TriggerORActionID)
                    mvarEditing = ""
                    Return ""
                Case "DeleteAct"
                    ' TriggerORActionID is the action's Action_Order from its A part, not its
                    ' place in a list; RenumberActions runs after each removal.
                    acts.Remove(info.TriggerORActionID)
                    acts.RenumberActions()
                    mvarEditing = ""
                    Return ""
                Case "ActUp", "ActDown"
                    ' Add puts the action back at its new order and renumbers the others around it.
                    Dim act As EvAct_BASE = acts.GetOne(info.TriggerORActionID)
                    ' Up lowers the order by one and Down raises it. A move past either end, such
                    ' as Up on order 0 or Down on the last action, is ignored without a message.
                    Dim target As Integer = info.TriggerORActionID + If(info.Name_or_ID = "ActUp", -1, 1)
                    If act Is Nothing OrElse target < 0 OrElse target >= acts.Count Then Return ""
                    acts.Remove(act.Action_Order)
                    act.Action_Order = target
                    acts.Add(act)
                    mvarEditing = ""
                    Return ""
            End Select
        Next

        ' A post from an editor: the first field that names a trigger, condition or action hands the whole post to it.
        ' A plug-in's view change (action update_jui_trig or update_jui_act) names none: it is for the open editor's item.
        For Each key As String In If(If(nvc("action"), "").StartsWith("update_jui_"), {"x" & mvarEditing}, nvc.AllKeys)
            If StringIsNullOrEmpty(key) OrElse key = "id" Then Continue For
            info = Util_Get_Control_Info(key)
            Dim item As Object = FindItem(info)
            If item Is Nothing Then Continue For
            Dim msg As String
            If TypeOf item Is EvTrig_BASE Then
                Dim trig As EvTrig_BASE = item
                ' Editor's (Choose) entry posts 0, which leaves the current subtype alone. A
                ' positive choice is set before ProcessPostUI runs.
                Dim subType As Integer = CInt(Val(nvc("SubTrig" & UniqueOf(info))))
                If subType > 0 Then trig.TriggerSubType = subType
                msg = trig.ProcessPostUI(data, info.TriggerORActionID)
            Else
                msg = CType(item, EvAct_BASE).ProcessPostUI(data, info.TriggerORActionID)
            End If
            ' The editor closes only on a Save post that the item accepts with an empty message;
            ' after an error it stays open.
            If closeEditor AndAlso msg = "" Then mvarEditing = ""
            ' Only the first field that resolves to an item is processed.
            Return msg
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The trigger, action condition or action a decoded control name points at, or Nothing.
    ''' </summary>
    Private Function FindItem(info As EventWebControlInfo) As Object
        ' Group actions carry no event (EvRef -1) and find their group through GroupID; a missing
        ' group gives Nothing through the ?. operator.
        If info.TrigActGroup = enumTAG.Action AndAlso info.EvRef < 0 AndAlso info.TriggerORActionID >= 0 Then Return EventManager.GetEvGroup(info.GroupID)?.GlobalActions.GetOne(info.TriggerORActionID)
        Dim ev As EventClass = EventManager.GetEvent(info.EvRef)
        If ev Is Nothing OrElse info.TriggerORActionID < 0 Then Return Nothing
        Select Case info.TrigActGroup
            Case enumTAG.Trigger
                Return ev.Triggers.GetOne(info.TriggerORActionID, CShort(info.EventTriggerGroupID))
            Case enumTAG.ActionCondition
                ' A condition's action group index comes from its G part and is range-checked
                ' before indexing.
                If info.EventTriggerGroupID >= 0 AndAlso info.EventTriggerGroupID < ev.ConditionalActions.Count Then Return ev.ConditionalActions(info.EventTriggerGroupID).GetOneCondition(info.TriggerORActionID)
            Case enumTAG.Action
                ' An action's group index comes from its L part.
                If info.GroupID >= 0 AndAlso info.GroupID < ev.ConditionalActions.Count Then Return ev.ConditionalActions(info.GroupID).GetOne(info.TriggerORActionID)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Keys start with an underscore so a command name can go in front: EditTrig plus _12_G0_T1
    ''' decodes back to the same three numbers.
    ''' </summary>
    Private Shared Function TrigUnique(evRef As Integer, grp As Integer, index As Integer) As String
        Return "_" & evRef.ToString & "_G" & grp.ToString & "_T" & index.ToString
    End Function

    Private Shared Function CondUnique(evRef As Integer, actGroup As Integer, index As Integer) As String
        Return "_" & evRef.ToString & "_G" & actGroup.ToString & "_C" & index.ToString
    End Function

    ''' <summary>
    ''' An event's action group, or with no event (evRef below 0) the actions of the event group actGroup.
    ''' </summary>
    Private Shared Function ActsUnique(evRef As Integer, actGroup As Integer) As String
        ' For example, (12, 0) gives _12_L0 and (-1, 3) gives _L3.
        Return If(evRef < 0, "", "_" & evRef.ToString) & "_L" & actGroup.ToString
    End Function

    Private Shared Function ActUnique(evRef As Integer, actGroup As Integer, order As Integer) As String
        ' For example, (12, 0, 2) gives _12_L0_A2.
        Return ActsUnique(evRef, actGroup) & "_A" & order.ToString
    End Function

    ''' <summary>
    ''' Turns decoded info back into the key form the builders use, so an Edit post can store it in
    ''' mvarEditing and the builders can compare against it. Group and Unknown give an empty key,
    ''' which opens no editor.
    ''' </summary>
    Private Shared Function UniqueOf(info As EventWebControlInfo) As String
        Select Case info.TrigActGroup
            Case enumTAG.Trigger
                Return TrigUnique(info.EvRef, info.EventTriggerGroupID, info.TriggerORActionID)
            Case enumTAG.ActionCondition
                Return CondUnique(info.EvRef, info.EventTriggerGroupID, info.TriggerORActionID)
            Case enumTAG.Action
                Return ActUnique(info.EvRef, info.GroupID, info.TriggerORActionID)
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' A new trigger of the chosen type, or Nothing for a type no class stands for.
    ''' </summary>
    Friend Shared Function NewTrigger(tt As TRIGGER_TYPE) As EvTrig_BASE
        ' TypeList calls this for each TRIGGER_TYPE value, so a type missing here is also missing
        ' from the add lists.
        Select Case tt
            Case TRIGGER_TYPE.TYPE_TIME : Return New EvTrig_TIME
            Case TRIGGER_TYPE.TYPE_RECURRING : Return New EvTrig_RECURRING
            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE : Return New EvTrig_DEVICE_VALUE
            Case TRIGGER_TYPE.TYPE_MANUAL : Return New EvTrig_MANUAL
            Case TRIGGER_TYPE.TYPE_COUNTER : Return New EvTrig_COUNTER
            Case TRIGGER_TYPE.TYPE_TIMER : Return New EvTrig_TIMER
            Case TRIGGER_TYPE.TYPE_DATE_DAY : Return New EvTrig_DATE_DAY
            Case TRIGGER_TYPE.TYPE_MOON_PHASE : Return New EvTrig_MOON_PHASE
            Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS : Return New EvTrig_GLOBAL_CONDITIONS
            Case TRIGGER_TYPE.TYPE_PLUGIN : Return New EvTrig_PLUGIN
            Case TRIGGER_TYPE.TYPE_NOTIFICATION : Return New EvTrig_NOTIFICATION
            Case TRIGGER_TYPE.TYPE_VOICE_REC : Return New EvTrig_VOICE_REC
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' A new action of the chosen type, or Nothing for a type no class stands for.
    ''' </summary>
    Friend Shared Function NewAction(at As ACTION_TYPE) As EvAct_BASE
        ' TypeList calls this for each ACTION_TYPE value, so a type missing here is also missing
        ' from the Add Action lists.
        Select Case at
            Case ACTION_TYPE.ACTION_DEVICE : Return New EvACT_DEVICE
            Case ACTION_TYPE.ACTION_RUN_EVENT : Return New EvACT_RUN_EVENT
            Case ACTION_TYPE.ACTION_CANCEL_EVENT : Return New EvACT_CANCEL_EVENT
            Case ACTION_TYPE.ACTION_END_EVENT : Return New EvACT_END_EVENT
            Case ACTION_TYPE.ACTION_WAIT : Return New EvACT_WAIT
            Case ACTION_TYPE.ACTION_COUNTER : Return New EvACT_COUNTER
            Case ACTION_TYPE.ACTION_TIMER : Return New EvACT_TIMER
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV : Return New EvACT_REM_DEL_DEVICE
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_EV : Return New EvACT_REM_DEL_EVENT
            Case ACTION_TYPE.ACTION_SCRIPT : Return New EvACT_SCRIPT
            Case ACTION_TYPE.ACTION_SPEAK : Return New EvACT_SPEAK
            Case ACTION_TYPE.ACTION_CHANGE_AUDIO : Return New EvACT_CHANGE_AUDIO
            Case ACTION_TYPE.ACTION_RECORD_VIDEO : Return New EvACT_RECORD_VIDEO
            Case ACTION_TYPE.ACTION_NOTIFICATION : Return New EvACT_NOTIFICATION
            Case ACTION_TYPE.ACTION_PLUGIN : Return New EvACT_PLUGIN
            Case ACTION_TYPE.ACTION_GLOBAL_ACTIONS : Return New EvACT_GLOBAL_ACTIONS
            Case ACTION_TYPE.ACTION_EMAIL_COMMAND : Return New EvACT_eMail_COMMAND
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The groups with the events the user's selector lets through; a group with no events at all is shown too.
    ''' </summary>
    Private Function BuildList(user As String) As String
        Dim sb As New StringBuilder
        If mvarMessage <> "" Then sb.Append(HTML_Font("", "", "event_Txt_Error") & mvarMessage & "</font><br>" & vbCrLf)
        mvarMessage = ""
        sb.Append("New group: " & NameBox("NewGroup_0", "", "New Group") & "<br>" & vbCrLf)
        ' The unfiltered list is kept so the group loop can tell a group whose events are all
        ' hidden from a group that has none.
        Dim all As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
        Dim shown As List(Of EventClass) = all.Where(Function(e) mvarSelector.MatchesSelectors(e, user)).ToList
        For Each grp As EventGroup In EventManager.GetEvGroups.OrderBy(Function(g) g.Group)
            Dim evs As List(Of EventClass) = shown.Where(Function(e) e.mvarGroupRef = grp.Ref).OrderBy(Function(e) e.Name).ToList
            ' A group with three events, none of which passes the selector, is skipped entirely.
            If evs.Count = 0 AndAlso all.Any(Function(e) e.mvarGroupRef = grp.Ref) Then Continue For
            sb.Append("<div class='event_group' style='margin-top:10px'><b>Group:</b> " & NameBox("RenameGroup_L" & grp.Ref.ToString, grp.Group, "Rename Group"))
            sb.Append(" New event: " & NameBox("NewEvent_L" & grp.Ref.ToString, "", "New Event") & Button("DeleteGroup_L" & grp.Ref.ToString, "Delete Group") & vbCrLf)
            ' Group actions are built with evRef -1 and the group's Ref as the action group,
            ' giving their keys the _L<Ref> form that FindItem and PostCommand resolve through the
            ' group. The </div> closes the div Row opened.
            sb.Append(Row("<b>Group actions</b></div>") & BuildActions(grp.GlobalActions, -1, grp.Ref))
            For Each ev As EventClass In evs
                sb.Append(BuildEvent(ev))
            Next
            sb.Append("</div>" & vbCrLf)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Renders one event: its name with run and delete buttons, flags and retrigger delay, its
    ''' triggers with an add-trigger form, then each conditional action group with its conditions
    ''' and actions. Each control name carries the event's Ref so PostCommand can find the event
    ''' again.
    ''' </summary>
    Private Function BuildEvent(ev As EventClass) As String
        Dim sb As New StringBuilder
        Dim r As String = ev.evRef.ToString
        Dim sUnique As String
        sb.Append("<div class='event' style='margin:5px 0 0 20px'><b>Event:</b> " & NameBox("RenameEvent_" & r, ev.Name, "Rename Event"))
        sb.Append(Button("RunEvent_" & r, "Run") & Button("DeleteEvent_" & r, "Delete Event") & vbCrLf)
        Dim delay As New clsJQuery.jqTextBox("RetriggerDelay_" & r, "number", ev.Retrigger_Delay.ToString, "Events", 5, False)
        delay.dialogCaption = "Retrigger Delay"
        sb.Append(Row(CheckBox("EnabledEvent_" & r, "Enabled", ev.Enabled) & CheckBox("NoLog_" & r, "Do not log", ev.MiscCheck(evMISC.EVNO_LOG)) &
                      CheckBox("IncludePF_" & r, "Run while catching up", ev.MiscCheck(evMISC.INCLUDE_PF)) & CheckBox("Security_" & r, "Security offset", ev.MiscCheck(evMISC.SECURITY)) &
                      " Retrigger delay " & delay.Build & " seconds</div>" & vbCrLf))

        ' g holds the trigger group of the previous row and i the index within the current run.
        ' Groups 0, 0, 1 print IF (G0 T0), AND IF (G0 T1) and OR IF (G1 T0).
        Dim g As Integer = -1
        Dim i As Integer
        Dim prefix As String
        For Each trig As EvTrig_BASE In ev.Triggers.GetAll
            If trig.TriggerGroupID = g Then
                i += 1
                prefix = "AND IF"
            Else
                prefix = If(g = -1, "IF", "OR IF")
                g = trig.TriggerGroupID
                i = 0
            End If
            ' This key must match what AddTrigger and UniqueOf build for the same trigger, or its
            ' editor would not open.
            sUnique = TrigUnique(ev.evRef, g, i)
            sb.Append(ItemRow(prefix, trig.TriggerName, trig.FormatUI, sUnique, "Trig", "Delete"))
            If mvarEditing = sUnique Then sb.Append(Editor(trig, sUnique, "Trig"))
        Next
        sb.Append(Row(clsPageBuilder.FormStart("fAddTrig" & r, "fAddTrig" & r, "POST") & TypeList("Trig_" & r, False)))
        ' The AND/OR choice appears only once a trigger exists, and AddTrigger also ignores OR
        ' when there are no triggers.
        If ev.Triggers.Count > 0 Then
            Dim mode As New clsJQuery.jqDropList("TrigIFANDIFORIF_" & r, "Events", True)
            mode.autoPostBack = False
            mode.AddItem("AND IF", "AND", True)
            mode.AddItem("OR IF", "OR", False)
            sb.Append(mode.Build)
        End If
        sb.Append(New clsJQuery.jqButton("AddTrigger_" & r, "Add Trigger", "Events", True).Build & clsPageBuilder.FormEnd & "</div>" & vbCrLf)

        For ci As Integer = 0 To ev.ConditionalActions.Count - 1
            Dim acts As clsActionsInEvent = ev.ConditionalActions(ci)
            Dim l As String = "_" & r & "_L" & ci.ToString
            ' Moving or deleting an action group is offered only when there are at least two
            ' groups.
            If ev.ConditionalActions.Count > 1 Then
                sb.Append(Row("<b>Actions " & (ci + 1).ToString & "</b> " & Button("ActGroupUp" & l, "Up") & Button("ActGroupDown" & l, "Down") & Button("DeleteActGroup" & l, "Delete Actions " & (ci + 1).ToString) & "</div>"))
            End If
            Dim conds As List(Of EvTrig_BASE) = acts.GetAllConditions
            For c As Integer = 0 To conds.Count - 1
                sUnique = CondUnique(ev.evRef, ci, c)
                ' The first condition reads IF and the rest AND IF.
                sb.Append(ItemRow(If(c = 0, "IF", "AND IF"), conds(c).TriggerName, conds(c).FormatUI, sUnique, "Cond", "DeleteCond"))
                If mvarEditing = sUnique Then sb.Append(Editor(conds(c), sUnique, "Cond"))
            Next
            sb.Append(Row(clsPageBuilder.FormStart("fAddCond" & l, "fAddCond" & l, "POST") & TypeList("Trig" & l, False) &
                          New clsJQuery.jqButton("AddCondition" & l, "Add Condition", "Events", True).Build & clsPageBuilder.FormEnd & "</div>" & vbCrLf))
            sb.Append(BuildActions(acts, ev.evRef, ci))
        Next
        sb.Append(Row(Button("AddActGroup_" & r, "Add Conditional Actions") & "</div>" & vbCrLf))
        sb.Append("</div>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The rows of an event's action group or of an event group's actions: each action with its editor, then Add Action.
    ''' </summary>
    Private Function BuildActions(acts As clsActionsInEvent, evRef As Integer, actGroup As Integer) As String
        Dim sb As New StringBuilder
        Dim l As String = ActsUnique(evRef, actGroup)
        For Each act As EvAct_BASE In acts.GetAll
            ' Keys use Action_Order, so Up, Down and Delete pass the order that PostCommand hands
            ' to GetOne and Remove.
            Dim sUnique As String = ActUnique(evRef, actGroup, act.Action_Order)
            sb.Append(ItemRow("THEN", act.ActionName, act.FormatUI, sUnique, "Act", "DeleteAct", Button("ActUp" & sUnique, "Up") & Button("ActDown" & sUnique, "Down")))
            If mvarEditing = sUnique Then sb.Append(Editor(act, sUnique, "Act"))
        Next
        sb.Append(Row(clsPageBuilder.FormStart("fAddAct" & l, "fAddAct" & l, "POST") & TypeList("Act" & l, True) &
                      New clsJQuery.jqButton("AddAction" & l, "Add Action", "Events", True).Build & clsPageBuilder.FormEnd & "</div>" & vbCrLf))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Opens an indented div and leaves it open; every caller appends the closing &lt;/div&gt;.
    ''' </summary>
    Private Shared Function Row(html As String) As String
        Return "<div style='margin-left:20px'>" & html
    End Function

    Private Shared Function ItemRow(prefix As String, title As String, summary As String, sUnique As String, kind As String, deleteName As String, Optional extra As String = "") As String
        ' Only the title is HTML-encoded; the summary from FormatUI goes in as HTML. The Edit
        ' button is named Edit plus kind plus key, matching the EditTrig, EditCond and EditAct
        ' commands.
        Return Row(prefix & " <b>" & HttpUtility.HtmlEncode(title) & "</b> " & summary & " " & Button("Edit" & kind & sUnique, "Edit") &
                   Button(deleteName & sUnique, "Delete") & extra & "</div>" & vbCrLf)
    End Function

    ''' <summary>
    ''' The item's own editor in a form of its own, with the subtype choice of a trigger and a button that closes it.
    ''' </summary>
    Private Function Editor(item As Object, sUnique As String, kind As String) As String
        Dim sb As New StringBuilder
        sb.Append(Row(clsPageBuilder.FormStart("f" & sUnique, "f" & sUnique, "POST")))
        If TypeOf item Is EvTrig_BASE Then
            Dim trig As EvTrig_BASE = item
            ' Subtypes are numbered from 1; subtypes with no name are left out, and the current
            ' one is preselected.
            If trig.SubTriggerCount > 0 Then
                Dim dl As New clsJQuery.jqDropList("SubTrig" & sUnique, "Events", True)
                dl.AddItem("(Choose)", "0", True)
                For s As Integer = 1 To trig.SubTriggerCount
                    If trig.SubTriggerName(s) <> "" Then dl.AddItem(trig.SubTriggerName(s), s.ToString, s = trig.TriggerSubType)
                Next
                sb.Append(dl.Build & "<br>" & vbCrLf)
            End If
            sb.Append(trig.BuildUI(sUnique))
        Else
            sb.Append(CType(item, EvAct_BASE).BuildUI(sUnique))
        End If
        ' An editor that ends a form of its own (the script action's) leaves the button outside any form: it then posts alone.
        sb.Append("<br>" & New clsJQuery.jqButton("Save" & kind & sUnique, "Done", "Events", Not sb.ToString.Contains("</form>")).Build & clsPageBuilder.FormEnd & "</div>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The trigger or action types that have a class, by the names the classes give them.
    ''' </summary>
    Private Shared Function TypeList(name As String, actions As Boolean) As String
        Dim dl As New clsJQuery.jqDropList(name, "Events", True)
        ' Choosing a type posts nothing; the type is read when the form's Add button posts.
        dl.autoPostBack = False
        If actions Then
            For Each at As ACTION_TYPE In [Enum].GetValues(GetType(ACTION_TYPE))
                ' A type whose constructor throws is left out of the list, and the rest still
                ' appear.
                Try
                    Dim act As EvAct_BASE = NewAction(at)
                    ' The value is the enum's number, which PostCommand reads back with Val and
                    ' passes to NewAction or NewTrigger.
                    If act IsNot Nothing Then dl.AddItem(act.ActionName, CInt(at).ToString, False)
                Catch ex As Exception
                End Try
            Next
        Else
            For Each tt As TRIGGER_TYPE In [Enum].GetValues(GetType(TRIGGER_TYPE))
                Try
                    Dim trig As EvTrig_BASE = NewTrigger(tt)
                    If trig IsNot Nothing Then dl.AddItem(trig.TriggerName, CInt(tt).ToString, False)
                Catch ex As Exception
                End Try
            Next
        End If
        Return dl.Build
    End Function

    ''' <summary>
    ''' A name field: a click opens a box for the new name, which is posted alone.
    ''' </summary>
    Private Shared Function NameBox(name As String, text As String, caption As String) As String
        Dim tb As New clsJQuery.jqTextBox(name, "text", text, "Events", 20, False)
        tb.dialogCaption = caption
        tb.toolTip = caption
        Return tb.Build
    End Function

    Private Shared Function CheckBox(name As String, label As String, checked As Boolean) As String
        ' The trailing space separates consecutive check boxes on one row.
        Return New clsJQuery.jqCheckBox(name, label, "Events", True, False) With {.checked = checked}.Build & " "
    End Function

    Private Shared Function Button(name As String, label As String) As String
        Return New clsJQuery.jqButton(name, label, "Events", False).Build
    End Function


End Class
