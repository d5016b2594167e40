Imports System.Threading
Imports Scheduler.Classes

Public Module mdlActions
    ''' <summary>
    ''' Runs the actions of the event the item names, in Action_Order. An event that waits (EventContainsWaitAction)
    ''' runs in a thread of its own, kept in gEventThreads so that a cancel action can stop it.
    ''' </summary>
    Public Sub ProcessEventItem(ei As EventItem)
        If ei Is Nothing Then Exit Sub
        Dim ev As EventClass = EventManager.GetEvent(ei.evref)
        If ev Is Nothing Then
            WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted")
            Exit Sub
        End If
        If EventContainsWaitAction(ei) Then
            StartEventThread("Event", EventName(ev), Sub() RunEvent(ev, ei))
        Else
            RunEvent(ev, ei)
        End If
    End Sub

    ''' <summary>
    ''' Each conditional action group runs when its conditions are true; an end-event action stops the event.
    ''' </summary>
    Private Sub RunEvent(ev As EventClass, ei As EventItem)
        For Each grp As clsActionsInEvent In ev.ConditionalActions
            If grp Is Nothing OrElse grp.Disabled Then Continue For
            If Not ActionConditionsTrue(grp, Now) Then Continue For
            If Not RunActions(grp.GetAll, ei.voice_command, ei.Phone_Line) Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Hands each action to its Handle in turn; False when an end-event action ended the run.
    ''' </summary>
    Friend Function RunActions(acts As EvAct_BASE(), Voice_Command As String, Phone_Line As Integer) As Boolean
        For Each act As EvAct_BASE In acts
            If act Is Nothing Then Continue For
            Try
                If Not act.Handle(Voice_Command, Phone_Line) Then WriteMon("Warning", "Event " & EventName(act.evRef) & ", action " & act.ActionName & " did not succeed")
            Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                WriteMon("Error", "Event " & EventName(act.evRef) & ", action " & act.ActionName & " failed: " & ex.Message)
            End Try
            If act.Action_Type = ACTION_TYPE.ACTION_END_EVENT Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The conditions of one action group, all of which must hold; device value conditions are asked with the
    ''' device's values, as CheckGlobalConditions asks them.
    ''' </summary>
    Private Function ActionConditionsTrue(grp As clsActionsInEvent, TimeVal As Date) As Boolean
        For Each cond As EvTrig_BASE In grp.GetAllConditions
            If cond Is Nothing Then Continue For
            If TypeOf cond Is EvTrig_DEVICE_VALUE Then
                Dim evtrig As EvTrig_DEVICE_VALUE = CObj(cond)
                Dim dv As DeviceClass = GetDeviceByRef(evtrig.ev_trig_dvRef)
                If dv Is Nothing OrElse Not evtrig.TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, TimeVal) Then Return False
            ElseIf Not cond.TriggerTrue(TimeVal) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Starts work in a thread named sType_date_sName (as GetThreadName reads it) and keeps it in gEventThreads.
    ''' </summary>
    Friend Sub StartEventThread(sType As String, sName As String, work As ThreadStart)
        Dim t As New Thread(Sub()
                                Try
                                    work()
                                Catch ex As ThreadAbortException
                                    WriteMon("Event", sType & " " & sName & " was cancelled")
                                End Try
                            End Sub) With {.IsBackground = True, .Name = sType & "_" & Now.ToString & "_" & sName}
        SyncLock gEventThreadsLock
            For i As Integer = gEventThreads.Count - 1 To 0 Step -1
                If Not CType(gEventThreads.GetByIndex(i), Thread).IsAlive Then gEventThreads.RemoveAt(i)
            Next
            gEventThreads(t.Name & "_" & t.ManagedThreadId.ToString) = t
            t.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the live threads of type sType whose name is one of sNames; True when any was stopped.
    ''' </summary>
    Friend Function CancelEventThreads(sType As String, sNames As IEnumerable(Of String)) As Boolean
        Dim tType As String = "", tName As String = "", tDate As Date
        Dim found As Boolean = False
        SyncLock gEventThreadsLock
            For Each t As Thread In gEventThreads.Values
                If Not t.IsAlive Then Continue For
                GetThreadName(t.Name, tType, tDate, tName)
                If tType <> sType OrElse Not sNames.Contains(tName) Then Continue For
                t.Abort()
                t.Join()
                found = True
            Next
        End SyncLock
        Return found
    End Function

    ''' <summary>
    ''' The connected speaker clients that one of the given entries names (host and instance, "*" for any);
    ''' all of them when no entry is given.
    ''' </summary>
    Friend Function SpeakerClientsFor(targets As List(Of clsSpeakerClientInfo)) As List(Of clsSpeakerClientInfo)
        If targets Is Nothing OrElse targets.Count = 0 Then Return GetSpeakerClientList.ToList
        Return GetSpeakerClientList.Where(Function(sc) targets.Any(Function(tg) tg IsNot Nothing AndAlso
            (tg.Host = "*" OrElse String.Equals(tg.Host, sc.Host, StringComparison.OrdinalIgnoreCase)) AndAlso
            (tg.Instance = "*" OrElse String.Equals(tg.Instance, sc.Instance, StringComparison.OrdinalIgnoreCase)))).ToList
    End Function
End Module
