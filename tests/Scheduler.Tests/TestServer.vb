Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once for the whole test run, the way Sub Main does, in the test's own folder.
''' </summary>
Public Module TestServer
    Private mvarStarted As Boolean
    Private mvarLock As New Object
    Public WebPort As Integer

    Public Sub EnsureStarted()
        SyncLock mvarLock
            If mvarStarted Then Exit Sub
            Dim cfg As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config")
            If Directory.Exists(cfg) Then Directory.Delete(cfg, True)
            Directory.CreateDirectory(cfg)
            Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            free.Start()
            WebPort = CType(free.LocalEndpoint, Net.IPEndPoint).Port
            free.Stop()
            Dim ini As New CiniFile With {.INIFile = Path.Combine(cfg, "settings.ini")}
            ini.WriteFile("Settings", "gWebSvrPort", WebPort.ToString)
            mdlMain.Start()
            mvarStarted = True
        End SyncLock
    End Sub
End Module
