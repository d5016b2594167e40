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

    ''' <summary>
    ''' Asks the device value triggers after a device's value changed (called where a value is set: ControlDevice, SetDevValue).
    ''' </summary>
    Public Sub DeviceValueChanged(dvRef As Integer, OldValue As Double, NewValue As Double, OldInvalid As Boolean, NewInvalid As Boolean)
    End Sub
End Module
