Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once for the whole test run, the way Sub Main does, in the test's own folder.
''' </summary>
Public Module TestServer
    Private mvarStarted As Boolean
    Private mvarLock As New Object

    Public Sub EnsureStarted()
        SyncLock mvarLock
            If mvarStarted Then Exit Sub
            Dim cfg As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config")
            If Directory.Exists(cfg) Then Directory.Delete(cfg, True)
            mdlMain.Start()
            mvarStarted = True
        End SyncLock
    End Sub
End Module
