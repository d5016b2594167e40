Imports Scheduler.Classes

Public Module mdlActions
    ''' <summary>
    ''' Runs the actions of the event the item names, in Action_Order.
    ''' </summary>
    Public Sub ProcessEventItem(ei As EventItem)
    End Sub
End Module
