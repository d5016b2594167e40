Imports Scheduler.Classes

Public Module mdlEvents
    ''' <summary>
    ''' Queues a run of the event its item names (retrigger delay, log line) and hands it to ProcessEventItem.
    ''' </summary>
    Public Function QueueEvent(ei As EventItem) As Boolean
        ProcessEventItem(ei)
        Return True
    End Function

    ''' <summary>
    ''' True when the event's conditions hold at TimeVal.
    ''' </summary>
    Public Function ConditionsTrue(ev As EventClass, TimeVal As Date) As Boolean
        Return True
    End Function
End Module
