Imports Scheduler.Classes

''' <summary>
''' Holds process-wide settings and shared state as module fields that any code can reach without
''' passing objects around. These include timeouts, paths, server handles, startup and security
''' flags, sun times, event-thread bookkeeping and the connected speaker clients.
''' </summary>
Public Module Global_Vars
    Public gRemoteTimeout As Integer = 30
    Public gExePath As String = ""
    Public gSettingsINI As CiniFile
    Public gWebSvrPort As Integer = 80
    Public HSCoreEvents As clsHSCoreEvents
    Public HST_Server As clsHSTServer

    Public gStartingUp As Boolean
    Public gPauseSystem As Boolean
    Public gCatchingUp As Boolean
    Public gSecurityMode As Boolean
    Public gSecurityOffset As Integer
    Public gSunriseDt As Date
    Public gSunsetDt As Date
    Public gDateVarUS_EN As Boolean
    Public gTimeVarUS_EN As Boolean
    Public bLocationFirst As Boolean
    Public bUseLocation2 As Boolean
    Public gParentChildFixEnable As Boolean
    Public gIsHomeTroller As Boolean
    Public regserver As String = ""
    Friend Const s1 As String = ""
    Friend Const s2 As String = ""
    Friend Const s3 As String = ""
    Friend Const s4 As String = ""
    Friend Const s5 As String = ""
    Friend Const s6 As String = ""
    Friend Const s7 As String = ""
    Friend Const s8 As String = ""
    Friend Const s9 As String = ""

    ''' <summary>
    ''' A non-generic SortedList is not synchronized on its own, so concurrent access needs a shared
    ''' lock such as gEventThreadsLock.
    ''' </summary>
    Public gEventThreads As New SortedList
    Public gEventThreadsLock As New Object
    Public gLastEmailReceived As String = ""
    ''' <summary>
    ''' Keys use the default case-sensitive string comparer, so names that differ only in case are
    ''' separate variables.
    ''' </summary>
    Public GlobalSysVariables As New Dictionary(Of String, Object)
    Public gTimeLastDeviceAdded As Date
    Public gTimeLastDeviceRemoved As Date
    Public TechAddress As New Hashtable
    Public gUserListScriptAccess As Boolean
    Public gCurrentUserObj As Users
    Public gHSTouchPlug As AbstractPluginHolder
    ''' <summary>
    ''' A plain List with no synchronization; threads that add and read clients need their own
    ''' locking.
    ''' </summary>
    Public SpeakerClientsConnected As New List(Of clsSpeakerClientInfo)

    Public Function _UI_Sync_Array(key As Integer) As String()
        Return New String() {}
    End Function
End Module
