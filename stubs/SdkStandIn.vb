' Stands in for an outside plug-in program written against the SDK (HomeSeer.PluginSdk.IPlugin).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Events

''' <summary>
''' Offers trigger 1, "Every N seconds" (a field Seconds), and action 1, "Record a text" (a field Text). Its own
''' timer ticks once a second and fires trigger 1 through the server's callback, handed over as the property
''' "TriggerFire"; HandleAction records each text in Recorded and in Logs/SdkStandIn.log.
''' </summary>
Public Class SdkStandIn
    Implements IPlugin

    Public ReadOnly Recorded As New List(Of String)
    Private mvarFire As Action(Of TrigActInfo)
    Private mvarTimer As Timer
    Private mvarTicks As Integer

    Private Shared Function Data(info As TrigActInfo) As String
        If info Is Nothing OrElse info.DataIn Is Nothing Then Return ""
        Return Encoding.UTF8.GetString(info.DataIn)
    End Function

    ''' <summary>
    ''' The editor's one field; a change posts it to the events page as a view change (action update_jui_act or
    ''' update_jui_trig, viewchange: base64 of the UTF-16 JSON {Id, Value}), with the item's evref and uid.
    ''' </summary>
    Private Shared Function Field(name As String, label As String, kind As String, info As TrigActInfo) As String
        Return label & ": <input type='text' name='" & name & "' value='" & WebUtility.HtmlEncode(Data(info)) &
            "' onchange=""var s=JSON.stringify({Id:'" & name & "',Value:this.value}),b='';for(var i=0;i<s.length;i++){var c=s.charCodeAt(i);b+=String.fromCharCode(c&amp;255,c>>8);}" &
            "commonAjaxPost('action=update_jui_" & kind & "&amp;viewchange='+encodeURIComponent(btoa(b))+'&amp;evref=" & info.evRef.ToString & "&amp;uid=" & info.UID.ToString & "','Events')"">"
    End Function

    ''' <summary>
    ''' Takes the change named name as the new data, for its one trigger or action.
    ''' </summary>
    Private Shared Function Post(name As String, changes As Dictionary(Of String, String), info As TrigActInfo) As EventUpdateReturnData
        If changes.ContainsKey(name) Then info.DataIn = Encoding.UTF8.GetBytes(changes(name).Trim)
        info.TANumber = 1
        Return New EventUpdateReturnData With {.Result = "", .TrigActInfo = info}
    End Function

    Private Sub Tick(state As Object)
        mvarTicks += 1
        mvarFire?.Invoke(New TrigActInfo With {.TANumber = 1})
    End Sub

    Public ReadOnly Property Name As String Implements IPlugin.Name
        Get
            Return "SdkStandIn"
        End Get
    End Property

    Public Function InitIO() As Boolean Implements IPlugin.InitIO
        mvarTimer = New Timer(AddressOf Tick, Nothing, 1000, 1000)
        Return True
    End Function

    Public Sub ShutdownIO() Implements IPlugin.ShutdownIO
        mvarTimer?.Dispose()
        mvarTimer = Nothing
    End Sub

    Public Function OnStatusCheck() As PluginStatus Implements IPlugin.OnStatusCheck
        Return New PluginStatus With {.Status = If(mvarTimer Is Nothing, 1, 0),
            .StatusText = If(mvarTimer Is Nothing, "Stopped", "Running, " & mvarTicks.ToString & " seconds")}
    End Function

    Public Sub PluginPropertySet(propName As String, value As Object) Implements IPlugin.PluginPropertySet
        If propName = "TriggerFire" Then mvarFire = value
    End Sub

    Public Function PluginPropertyGet(propName As String) As Object Implements IPlugin.PluginPropertyGet
        Return Nothing
    End Function

    Public Function PluginFunction(procName As String, params() As Object) As Object Implements IPlugin.PluginFunction
        Return Nothing
    End Function

#Region "Trigger"
    Public ReadOnly Property TriggerCount As Integer Implements IPlugin.TriggerCount
        Get
            Return 1
        End Get
    End Property

    Public Function GetTriggerNameByNumber(triggerNumber As Integer) As String Implements IPlugin.GetTriggerNameByNumber
        If triggerNumber = 1 Then Return "Every N seconds"
        Return ""
    End Function

    Public Function TriggerCanBeCondition(triggerNumber As Integer) As Boolean Implements IPlugin.TriggerCanBeCondition
        Return False
    End Function

    Public Function GetSubTriggerCount(triggerNumber As Integer) As Integer Implements IPlugin.GetSubTriggerCount
        Return 0
    End Function

    Public Function GetSubTriggerNameByNumber(triggerNumber As Integer, subTriggerNumber As Integer) As String Implements IPlugin.GetSubTriggerNameByNumber
        Return ""
    End Function

    Public Function TriggerBuildUI(trigInfo As TrigActInfo) As String Implements IPlugin.TriggerBuildUI
        Return Field("Seconds", "Every how many seconds", "trig", trigInfo)
    End Function

    Public Function TriggerProcessPostUI(changes As Dictionary(Of String, String), trigInfo As TrigActInfo) As EventUpdateReturnData Implements IPlugin.TriggerProcessPostUI
        Return Post("Seconds", changes, trigInfo)
    End Function

    Public Function TriggerFormatUI(trigInfo As TrigActInfo) As String Implements IPlugin.TriggerFormatUI
        Return "SdkStandIn: every " & WebUtility.HtmlEncode(Data(trigInfo)) & " seconds"
    End Function

    Public Function IsTriggerConfigValid(trigInfo As TrigActInfo) As Boolean Implements IPlugin.IsTriggerConfigValid
        Return Val(Data(trigInfo)) >= 1
    End Function

    Public Function TriggerReferencesDeviceOrFeature(trigInfo As TrigActInfo, devOrFeatRef As Integer) As Boolean Implements IPlugin.TriggerReferencesDeviceOrFeature
        Return False
    End Function

    ''' <summary>
    ''' True on the ticks that are a multiple of the trigger's seconds.
    ''' </summary>
    Public Function TriggerTrue(trigInfo As TrigActInfo, isCondition As Boolean) As Boolean Implements IPlugin.TriggerTrue
        Dim n As Integer = CInt(Int(Val(Data(trigInfo))))
        Return n >= 1 AndAlso mvarTicks Mod n = 0
    End Function
#End Region

#Region "Action"
    Public ReadOnly Property ActionCount As Integer Implements IPlugin.ActionCount
        Get
            Return 1
        End Get
    End Property

    Public Function GetActionNameByNumber(actionNumber As Integer) As String Implements IPlugin.GetActionNameByNumber
        If actionNumber = 1 Then Return "Record a text"
        Return ""
    End Function

    Public Function ActionBuildUI(actInfo As TrigActInfo) As String Implements IPlugin.ActionBuildUI
        Return Field("Text", "Text to record", "act", actInfo)
    End Function

    Public Function ActionProcessPostUI(changes As Dictionary(Of String, String), actInfo As TrigActInfo) As EventUpdateReturnData Implements IPlugin.ActionProcessPostUI
        Return Post("Text", changes, actInfo)
    End Function

    Public Function ActionFormatUI(actInfo As TrigActInfo) As String Implements IPlugin.ActionFormatUI
        Return "SdkStandIn: record '" & WebUtility.HtmlEncode(Data(actInfo)) & "'"
    End Function

    Public Function ActionConfigured(actInfo As TrigActInfo) As Boolean Implements IPlugin.ActionConfigured
        Return Data(actInfo) <> ""
    End Function

    Public Function ActionReferencesDevice(actInfo As TrigActInfo, devOrFeatRef As Integer) As Boolean Implements IPlugin.ActionReferencesDevice
        Return False
    End Function

    Public Function HandleAction(actInfo As TrigActInfo) As Boolean Implements IPlugin.HandleAction
        Dim text As String = Data(actInfo)
        SyncLock Recorded
            Recorded.Add(text)
            Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs"))
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "SdkStandIn.log"),
                               Now.ToString("yyyy-MM-dd HH:mm:ss") & " | event " & actInfo.evRef.ToString & " | " & text & vbCrLf)
        End SyncLock
        Return True
    End Function
#End Region

#Region "Devices and the rest, which this plug-in does not offer"
    Public ReadOnly Property AccessLevel As Integer Implements IPlugin.AccessLevel
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property SupportsConfigDevice As Boolean Implements IPlugin.SupportsConfigDevice
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsConfigDeviceAll As Boolean Implements IPlugin.SupportsConfigDeviceAll
        Get
            Return False
        End Get
    End Property

    Public Function UpdateStatusNow(devOrFeatRef As Integer) As Integer Implements IPlugin.UpdateStatusNow
        Return 0
    End Function

    Public Sub SetIOMulti(colSend As List(Of ControlEvent)) Implements IPlugin.SetIOMulti
    End Sub

    Public Sub HsEvent(eventType As Constants.HSEvent, params() As Object) Implements IPlugin.HsEvent
    End Sub

    Public Sub SpeakIn(speakDevice As Integer, spokenText As String, wait As Boolean, host As String) Implements IPlugin.SpeakIn
    End Sub

    Public Function HasJuiDeviceConfigPage(devOrFeatRef As Integer) As Boolean Implements IPlugin.HasJuiDeviceConfigPage
        Return False
    End Function
#End Region

End Class
