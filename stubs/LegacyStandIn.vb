' Stands in for an outside plug-in program written against the legacy API (IAllRemoteAPI).
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI

''' <summary>
''' Offers trigger 1, "Every N seconds" (a field Seconds), and action 1, "Record a text" (a field Text). Its own
''' timer ticks once a second and fires trigger 1 through the server's callback, handed over as the property
''' "TriggerFire"; HandleAction records each text in Recorded and in Logs/LegacyStandIn.log.
''' </summary>
Public Class LegacyStandIn
    Implements IAllRemoteAPI

    Public ReadOnly Recorded As New List(Of String)
    Private mvarFire As Action(Of IPlugInAPI.strTrigActInfo)
    Private mvarTimer As Timer
    Private mvarTicks As Integer
    Private mvarAdvanced As Boolean

    Private Shared Function Data(info As IPlugInAPI.strTrigActInfo) As String
        If info.DataIn Is Nothing Then Return ""
        Return Encoding.UTF8.GetString(info.DataIn)
    End Function

    ''' <summary>
    ''' The editor's one field; a change posts it to the events page under its name plus sUnique.
    ''' </summary>
    Private Shared Function Field(name As String, label As String, sUnique As String, value As String) As String
        Return label & ": <input type='text' name='" & name & sUnique & "' value='" & WebUtility.HtmlEncode(value) &
            "' onchange=""commonAjaxPost('" & name & sUnique & "='+encodeURIComponent(this.value),'Events')"">"
    End Function

    ''' <summary>
    ''' Takes the posted field whose name starts with name as the new data, for its one trigger or action.
    ''' </summary>
    Private Shared Function Post(name As String, PostData As NameValueCollection, info As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Dim ret As New IPlugInAPI.strMultiReturn
        ret.sResult = ""
        ret.DataOut = info.DataIn
        For Each key As String In PostData.AllKeys
            If key IsNot Nothing AndAlso key.Split("_"c)(0) = name Then ret.DataOut = Encoding.UTF8.GetBytes(PostData(key).Trim)
        Next
        info.DataIn = ret.DataOut
        info.TANumber = 1
        ret.TrigActInfo = info
        Return ret
    End Function

    Private Sub Tick(state As Object)
        mvarTicks += 1
        mvarFire?.Invoke(New IPlugInAPI.strTrigActInfo With {.TANumber = 1, .Instance = ""})
    End Sub

    Public ReadOnly Property Name As String Implements IAllRemoteAPI.Name
        Get
            Return "LegacyStandIn"
        End Get
    End Property

    Public Function InitIO(port As String) As String Implements IAllRemoteAPI.InitIO
        mvarTimer = New Timer(AddressOf Tick, Nothing, 1000, 1000)
        Return ""
    End Function

    Public Sub ShutdownIO() Implements IAllRemoteAPI.ShutdownIO
        mvarTimer?.Dispose()
        mvarTimer = Nothing
    End Sub

    Public Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus Implements IAllRemoteAPI.InterfaceStatus
        Dim s As New IPlugInAPI.strInterfaceStatus
        s.intStatus = If(mvarTimer Is Nothing, 1, 0)
        s.sStatus = If(mvarTimer Is Nothing, "Stopped", "Running, " & mvarTicks.ToString & " seconds")
        Return s
    End Function

    Public Sub PluginPropertySet(procName As String, value As Object) Implements IAllRemoteAPI.PluginPropertySet
        ' A legacy plug-in written for HomeSeer fires a trigger by calling TriggerFire on the
        ' callback object it gets from its connection to the server; in this stub the server hands
        ' over a delegate through this property instead, and any other name or a value that is not
        ' such a delegate is ignored.
        If procName = "TriggerFire" Then mvarFire = value
    End Sub

    Public Function PluginPropertyGet(procName As String, parms() As Object) As Object Implements IAllRemoteAPI.PluginPropertyGet
        Return Nothing
    End Function

    Public Function PluginFunction(procName As String, parms() As Object) As Object Implements IAllRemoteAPI.PluginFunction
        Return Nothing
    End Function

#Region "Trigger"
    Public ReadOnly Property HasTriggers As Boolean Implements IAllRemoteAPI.HasTriggers
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property TriggerCount As Integer Implements IAllRemoteAPI.TriggerCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property TriggerName(TriggerNumber As Integer) As String Implements IAllRemoteAPI.TriggerName
        Get
            If TriggerNumber = 1 Then Return "Every N seconds"
            Return ""
        End Get
    End Property

    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements IAllRemoteAPI.HasConditions
        Get
            Return False
        End Get
    End Property

    Public Property Condition(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IAllRemoteAPI.Condition
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer Implements IAllRemoteAPI.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String Implements IAllRemoteAPI.SubTriggerName
        Get
            Return ""
        End Get
    End Property

    Public Function TriggerBuildUI(sUnique As String, TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IAllRemoteAPI.TriggerBuildUI
        Return Field("Seconds", "Every how many seconds", sUnique, Data(TrigInfo))
    End Function

    Public Function TriggerProcessPostUI(PostData As NameValueCollection, TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IAllRemoteAPI.TriggerProcessPostUI
        Return Post("Seconds", PostData, TrigInfoIn)
    End Function

    Public Function TriggerFormatUI(TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IAllRemoteAPI.TriggerFormatUI
        Return "LegacyStandIn: every " & WebUtility.HtmlEncode(Data(TrigInfo)) & " seconds"
    End Function

    Public ReadOnly Property TriggerConfigured(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IAllRemoteAPI.TriggerConfigured
        Get
            Return Val(Data(TrigInfo)) >= 1
        End Get
    End Property

    Public Function TriggerReferencesDevice(TrigInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IAllRemoteAPI.TriggerReferencesDevice
        Return False
    End Function

    ''' <summary>
    ''' True on the ticks that are a multiple of the trigger's seconds.
    ''' </summary>
    Public Function TriggerTrue(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IAllRemoteAPI.TriggerTrue
        Dim n As Integer = CInt(Int(Val(Data(TrigInfo))))
        Return n >= 1 AndAlso mvarTicks Mod n = 0
    End Function
#End Region

#Region "Action"
    Public Function ActionCount() As Integer Implements IAllRemoteAPI.ActionCount
        Return 1
    End Function

    Public ReadOnly Property ActionName(ActionNumber As Integer) As String Implements IAllRemoteAPI.ActionName
        Get
            If ActionNumber = 1 Then Return "Record a text"
            Return ""
        End Get
    End Property

    Public Property ActionAdvancedMode As Boolean Implements IAllRemoteAPI.ActionAdvancedMode
        Get
            Return mvarAdvanced
        End Get
        Set(value As Boolean)
            mvarAdvanced = value
        End Set
    End Property

    Public Function ActionBuildUI(sUnique As String, ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IAllRemoteAPI.ActionBuildUI
        Return Field("Text", "Text to record", sUnique, Data(ActInfo))
    End Function

    Public Function ActionProcessPostUI(PostData As NameValueCollection, TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IAllRemoteAPI.ActionProcessPostUI
        Return Post("Text", PostData, TrigInfoIn)
    End Function

    Public Function ActionFormatUI(ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IAllRemoteAPI.ActionFormatUI
        Return "LegacyStandIn: record '" & WebUtility.HtmlEncode(Data(ActInfo)) & "'"
    End Function

    Public Function ActionConfigured(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IAllRemoteAPI.ActionConfigured
        Return Data(ActInfo) <> ""
    End Function

    Public Function ActionReferencesDevice(ActInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IAllRemoteAPI.ActionReferencesDevice
        Return False
    End Function

    Public Function HandleAction(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IAllRemoteAPI.HandleAction
        Dim text As String = Data(ActInfo)
        SyncLock Recorded
            Recorded.Add(text)
            Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs"))
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "LegacyStandIn.log"),
                               Now.ToString("yyyy-MM-dd HH:mm:ss") & " | event " & ActInfo.evRef.ToString & " | " & text & vbCrLf)
        End SyncLock
        Return True
    End Function
#End Region

#Region "Devices and the rest, which this plug-in does not offer"
    Public Function AccessLevel() As Integer Implements IAllRemoteAPI.AccessLevel
        Return 1
    End Function

    Public Function Capabilities() As Integer Implements IAllRemoteAPI.Capabilities
        Return 0
    End Function

    Public Function RaisesGenericCallbacks() As Boolean Implements IAllRemoteAPI.RaisesGenericCallbacks
        Return False
    End Function

    Public Function SupportsMultipleInstances() As Boolean Implements IAllRemoteAPI.SupportsMultipleInstances
        Return False
    End Function

    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IAllRemoteAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    Public Function SupportsAddDevice() As Boolean Implements IAllRemoteAPI.SupportsAddDevice
        Return False
    End Function

    Public Function SupportsConfigDevice() As Boolean Implements IAllRemoteAPI.SupportsConfigDevice
        Return False
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements IAllRemoteAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Public Function ConfigDevice(dvRef As Integer, user As String, userRights As Integer, newDevice As Boolean) As String Implements IAllRemoteAPI.ConfigDevice
        Return ""
    End Function

    Public Function ConfigDevicePost(dvRef As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn Implements IAllRemoteAPI.ConfigDevicePost
        Return Enums.ConfigDevicePostReturn.DoneAndCancel
    End Function

    Public Function PollDevice(dvRef As Integer) As IPlugInAPI.PollResultInfo Implements IAllRemoteAPI.PollDevice
        Return New IPlugInAPI.PollResultInfo
    End Function

    Public Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl)) Implements IAllRemoteAPI.SetIOMulti
    End Sub

    Public Sub HSEvent(EventType As Enums.HSEvent, parms() As Object) Implements IAllRemoteAPI.HSEvent
    End Sub

    Public Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String) Implements IAllRemoteAPI.SpeakIn
    End Sub
#End Region

End Class
