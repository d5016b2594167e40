' Keeps a comma-separated start list of plug-ins, each entry written as name:instance in one
' config entry, and starts those plug-ins in-process. clsPluginSetting reads the list with Load,
' which drops malformed names. Each edit (AddPlugin, RemovePlugin) reloads the whole list and
' writes it back through Save. StartPlugins walks the list, finds each named class by reflection
' and wraps it in a holder; once InitIO succeeds, it stores the holder in IOobjs under
' "name:instance". Lookups check IOobjs before IOobjsPending, and PluginHolder adapts an
' IAllRemoteAPI object to AbstractPluginHolder by forwarding each call to obj_ref.
Imports System.Threading

#Region "Imports"
Imports Scheduler.Classes
#End Region


Public Module PluginUtil
    ''' <summary>
    ''' Shared settings object. PluginIsLoadedRemotely and StartPlugins read the start list through
    ''' it, so its iniEntry must be set before either of them runs.
    ''' </summary>
    Public pluginSetting As PluginUtil.clsPluginSetting
    Public pluginSettingInstances As PluginUtil.clsPluginSetting
    ''' <summary>
    ''' Started holders, keyed "name:instance" (StartPlugins writes that key). Because this is a
    ''' SortedList, Values come back in key order, and that order sets the order of every scan
    ''' below.
    ''' </summary>
    Public IOobjs As New SortedList(Of String, AbstractPluginHolder)
    ''' <summary>
    ''' Holders that are not in IOobjs. GetPlugin and GetPluginHolderByID search this list only
    ''' after IOobjs gives no match.
    ''' </summary>
    Public IOobjsPending As New List(Of AbstractPluginHolder)

    Public Class clsPluginSetting
        Public pluginName As String = ""
        Public instanceName As String = ""

        ''' <summary>
        ''' Rebuilds the whole entry from al; for example, (A,"") and (B,"x") become "A:,B:x". An
        ''' empty list writes an empty string, which Load reads back as no plug-ins. Names are not
        ''' checked here, so a name holding a comma or colon would split differently on the next
        ''' Load.
        ''' </summary>
        Public Sub Save(ByVal al As List(Of clsPluginSetting))
            Dim temp As String = ""
            For I = 0 To al.Count - 1
                If temp = "" Then
                    temp = al(I).pluginName & ":" & al(I).instanceName
                Else
                    temp = temp & "," & al(I).pluginName & ":" & al(I).instanceName
                End If

            Next
            SaveConfigSetting("HomeSeer", "Settings", iniEntry, temp, False, "")
        End Sub

        ''' <summary>
        ''' Allows only space, hyphen, period, digits and ASCII letters. It rejects control codes
        ''' (0-31), the punctuation from ! through the comma, the slash, : through @, [ through `
        ''' (which includes the underscore), and anything above z. Nothing or a whitespace-only name
        ''' fails at once. Example: "My-Plug 2" passes, but "My_Plug" fails on the underscore (95).
        ''' </summary>
        Public Shared Function CheckName(ByVal PlugName As String) As Boolean
            If PlugName Is Nothing Then
                Return False
            End If
            If String.IsNullOrEmpty(PlugName.Trim()) Then
                Return False
            End If
            For I = 0 To PlugName.Length - 1
                Dim o = Asc(PlugName.Substring(I, 1))
                If o >= 0 AndAlso o <= 31 Then
                    Return False
                End If
                If o >= 33 AndAlso o <= 44 Then
                    Return False
                End If
                If o = 47 Then
                    Return False
                End If
                If o >= 58 AndAlso o <= 64 Then
                    Return False
                End If
                If o >= 91 AndAlso o <= 96 Then
                    Return False
                End If
                If o > 122 Then
                    Return False
                End If
            Next
            Return True
        End Function


        ''' <summary>
        ''' Key of the config entry that Load, Save and every edit read and write. It starts empty,
        ''' so callers must set it first.
        ''' </summary>
        Public iniEntry As String = ""

        ''' <summary>
        ''' Parses the entry by splitting on commas and then on colons. The part before the first
        ''' colon is the name, the part after it is the instance, and any further parts are ignored.
        ''' An entry whose untrimmed name fails CheckName is skipped. A pluginName of "" returns all
        ''' entries; otherwise the match is exact and case-sensitive. Example:
        ''' "Alpha:,Beta:Den,bad!:x" yields Alpha with instance "" and Beta with instance "Den".
        ''' </summary>
        Public Function Load(pluginName As String) As List(Of clsPluginSetting)
            Dim ret As New List(Of clsPluginSetting)
            Dim temp = ""
            temp = GetConfigSetting("HomeSeer", "Settings", iniEntry, "")
            If temp = "" Then Return ret
            Dim t1() = temp.Split(","c)
            For I = 0 To UBound(t1)
                Dim t2() = t1(I).Split(":"c)
                Dim plug As New clsPluginSetting
                If Not CheckName(t2(0)) Then Continue For
                Try
                    plug.pluginName = t2(0).Trim
                Catch ex As Exception
                    Continue For
                End Try
                ' An entry with no colon keeps the empty instance, so "Alpha" and "Alpha:" load
                ' the same way.
                If UBound(t2) > 0 Then
                    Try
                        plug.instanceName = t2(1).Trim
                    Catch ex As Exception
                        Continue For
                    End Try
                End If
                If String.IsNullOrEmpty(plug.pluginName.Trim) Then Continue For
                If pluginName = "" Or pluginName = plug.pluginName Then ret.Add(plug)
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Returns the list in the form Save writes, after Load's filtering and trimming, so the
        ''' result can differ from the stored text. For example, " Beta : Den" comes back as
        ''' "Beta:Den".
        ''' </summary>
        Public Function GetList() As String
            Dim temp = ""
            Dim al = Load("")
            For I = 0 To al.Count - 1
                If temp = "" Then
                    temp = al(I).pluginName & ":" & al(I).instanceName
                Else
                    temp = temp & "," & al(I).pluginName & ":" & al(I).instanceName
                End If

            Next
            Return temp
        End Function

        ''' <summary>
        ''' The name compares case-insensitively, but the instance must match exactly. So
        ''' ("alpha","Den") finds Alpha:Den, while ("Alpha","den") does not.
        ''' </summary>
        Public Function PluginSetToLoad(plugin As String, instance As String) As Boolean
            Dim t1 = Load("")
            For I = 0 To t1.Count - 1
                If plugin.ToLower = t1(I).pluginName.ToLower And t1(I).instanceName = instance Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Appends only when PluginSetToLoad finds no such pair. It then saves the reloaded list,
        ''' which also rewrites any entries that Load dropped or trimmed.
        ''' </summary>
        Public Sub AddPlugin(plugin As String, instance As String)
            If PluginSetToLoad(plugin, instance) Then Exit Sub
            Dim plugs = Load("")
            Dim temp As New clsPluginSetting
            temp.pluginName = plugin
            temp.instanceName = instance
            plugs.Add(temp)
            Save(plugs)
        End Sub

        ''' <summary>
        ''' Both name and instance compare case-sensitively, and only the first match is removed.
        ''' Exit For also stops the fixed loop bound from indexing past the shortened list. Save
        ''' runs even when nothing matched.
        ''' </summary>
        Public Sub RemovePlugin(PlugName As String, instance As String)
            Dim plugs = Load("")
            For I = 0 To plugs.Count - 1
                If plugs(I).pluginName = PlugName And plugs(I).instanceName = instance Then
                    plugs.RemoveAt(I)
                    Exit For
                End If
            Next
            Save(plugs)
        End Sub

        ''' <summary>
        ''' Returns True when a holder with exactly this name and instance is in IOobjs but the pair
        ''' is absent from the start list. The start list is read through the shared pluginSetting,
        ''' not Me.
        ''' </summary>
        Public Function PluginIsLoadedRemotely(ByVal PlugName As String, ByVal Instance As String) As Boolean
            For I = 0 To IOobjs.Count - 1
                Dim t As AbstractPluginHolder = IOobjs.Values(I)
                If t.PluginName = PlugName And t.InstanceName = Instance Then
                    If Not pluginSetting.PluginSetToLoad(t.PluginName, Instance) Then Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' A holder matches by PluginId when it has one, and otherwise by exact name and instance.
        ''' Both branches make the same start-list check with the holder's own name and instance, so
        ''' the result does not depend on which rule matched; an absent pair gives True.
        ''' </summary>
        Public Function PluginIsLoadedRemotely(ByVal plugin As Classes.clsPlugInfo) As Boolean
            For I = 0 To IOobjs.Count - 1
                Dim t As AbstractPluginHolder = IOobjs.Values(I)
                If (t.PluginId <> "" And t.PluginId = plugin.ID) Or
                    (t.PluginId = "" And t.PluginName = plugin.PluginName And t.InstanceName = plugin.InstanceName) Then

                    If t.PluginId <> "" Then
                        If Not pluginSetting.PluginSetToLoad(t.PluginName, t.InstanceName) Then Return True
                    Else
                        If Not pluginSetting.PluginSetToLoad(t.PluginName, t.InstanceName) Then Return True
                    End If

                End If
            Next
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Searches IOobjs and then IOobjsPending by exact, case-sensitive PluginId. An exception
    ''' during the pending scan gives Nothing, as does no match at all. IOobjsPendingGet(pluginId),
    ''' by contrast, trims and ignores case.
    ''' </summary>
    Public Function GetPluginHolderByID(id As String) As AbstractPluginHolder
        For I = 0 To IOobjs.Count - 1
            Dim o = IOobjs.Values(I)
            If o IsNot Nothing Then
                If o.PluginId = id Then Return o
            End If
        Next
        Try
            For I = 0 To IOobjsPending.Count - 1
                Dim o = IOobjsPending(I)
                If o IsNot Nothing Then
                    If o.PluginId = id Then Return o
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    Public Function GetPlugin(ByVal PluginName As String, PluginInstance As String) As AbstractPluginHolder
        ' A combined "name:instance" in PluginName overrides PluginInstance, so
        ' GetPlugin("Beta:Den", "") looks for Beta with instance Den. Text after a second colon is
        ' dropped.
        If PluginName.Contains(":") Then
            Dim t1 = PluginName.Split(":"c)
            PluginName = t1(0)
            PluginInstance = t1(1)

        End If
        For I = 0 To IOobjs.Count - 1
            Dim o = IOobjs.Values(I)
            If o IsNot Nothing Then
                ' Both parts compare case-insensitively and without trimming. Only when IOobjs has
                ' no match is the pending list tried.
                If o.PluginName.ToLower = PluginName.ToLower And o.InstanceName.ToLower = PluginInstance.ToLower Then Return o
            End If
        Next
        Return IOobjsPendingGet(PluginName, PluginInstance)
    End Function

    ''' <summary>
    ''' Names are trimmed and compared case-insensitively. Any exception during the scan ends it
    ''' with Nothing.
    ''' </summary>
    Public Function IOobjsPendingGet(name As String, instance As String)
        ' Because it has no As clause, the function returns Object; GetPlugin's declared return
        ' type converts it back to AbstractPluginHolder.
        Try
            For i = 0 To IOobjsPending.Count - 1
                Dim o As AbstractPluginHolder = IOobjsPending(i)
                If o Is Nothing Then Continue For
                If o.PluginName.Trim.ToLower = name.Trim.ToLower And o.InstanceName.Trim.ToLower = instance.Trim.ToLower Then
                    Return o
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Does the same scan keyed by PluginId, trimmed and case-insensitive, so " abc " matches a
    ''' holder whose PluginId is "ABC".
    ''' </summary>
    Public Function IOobjsPendingGet(pluginId As String) As AbstractPluginHolder
        Try
            For i = 0 To IOobjsPending.Count - 1
                Dim o As AbstractPluginHolder = IOobjsPending(i)
                If o Is Nothing Then Continue For
                If o.PluginId.Trim.ToLower = pluginId.Trim.ToLower Then
                    Return o
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates each plug-in of the start list in-process: the name is the class name (or full name) of a
    ''' loaded IPlugin (held by a ModernPluginHolder, whose PluginId is that name) or IAllRemoteAPI (held by a
    ''' PluginHolder). The plug-in gets the callback for its trigger fires as the property "TriggerFire",
    ''' then its InitIO; a holder whose init succeeds goes into IOobjs.
    ''' </summary>
    Public Sub StartPlugins()
        For Each plug As clsPluginSetting In pluginSetting.Load("")
            Dim plugName As String = plug.pluginName
            Dim instance As String = plug.instanceName
            Try
                ' Skips pairs already known in IOobjs or IOobjsPending, so calling StartPlugins
                ' again starts only what is missing.
                If GetPlugin(plugName, instance) IsNot Nothing Then Continue For
                Dim plugType As Type = Nothing
                For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    Try
                        ' The class's short or full name must equal the listed name, ignoring
                        ' case. The class must also be concrete and implement one of the two
                        ' plug-in interfaces. The first assembly that holds such a class wins.
                        plugType = asm.GetTypes().FirstOrDefault(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso
                            (t.Name.ToLower = plugName.ToLower OrElse t.FullName.ToLower = plugName.ToLower) AndAlso
                            (GetType(HomeSeer.PluginSdk.IPlugin).IsAssignableFrom(t) OrElse GetType(IAllRemoteAPI).IsAssignableFrom(t)))
                    Catch ex As Exception
                        ' GetTypes can throw for an assembly whose types fail to load. That
                        ' assembly then counts as holding no match, and the search moves on to the
                        ' next one.
                        plugType = Nothing
                    End Try
                    If plugType IsNot Nothing Then Exit For
                Next
                If plugType Is Nothing Then
                    WriteMon("Error", "Plug-in " & plugName & " was not found")
                    Continue For
                End If

                ' Needs a public parameterless constructor. Otherwise the exception lands in the
                ' outer Catch, and only this plug-in is skipped.
                Dim obj As Object = Activator.CreateInstance(plugType)
                Dim holder As AbstractPluginHolder
                If TypeOf obj Is HomeSeer.PluginSdk.IPlugin Then
                    holder = New ModernPluginHolder With {.PluginInterface = obj, .PluginId = plugName}
                    ' The callback captures plugName, so every trigger fire is reported under the
                    ' name from the start list after conversion to the legacy trigger structure.
                    holder.PluginPropertySet("TriggerFire", New Action(Of HomeSeer.PluginSdk.Events.TrigActInfo)(
                        Sub(ti) mdlEvents.TriggerFire(plugName, HomeSeerUtil.PluginLegacyTypeUtil.ToLegacyType(ti))))
                Else
                    holder = New PluginHolder With {.obj_ref = obj}
                    holder.PluginPropertySet("TriggerFire", New Action(Of IPlugInAPI.strTrigActInfo)(
                        Sub(ti) mdlEvents.TriggerFire(plugName, ti)))
                End If
                holder.PluginName = plugName
                holder.InstanceName = instance
                ' An empty or Nothing result means success. Any other text is the error message,
                ' and the holder is then not registered.
                Dim sErr As String = holder.InitIO(holder.sPortNumber)
                If Not String.IsNullOrEmpty(sErr) Then
                    WriteMon("Error", "Plug-in " & plugName & " failed to initialize: " & sErr)
                    Continue For
                End If
                ' The key uses the same "name:instance" form that GetPlugin splits. Assigning by
                ' key replaces any holder already stored under it.
                IOobjs(plugName & ":" & instance) = holder
                WriteMon("Startup", "Plug-in " & plugName & If(instance = "", "", " instance " & instance) & " started")
            Catch ex As Exception
                WriteMon("Error", "Starting plug-in " & plugName & ": " & ex.Message)
            End Try
        Next
    End Sub

    Public Sub StopPlugins()
        ' Iterates a copy of the values, so a ShutdownIO that changes IOobjs cannot break the
        ' loop. Holders stay in IOobjs afterwards, and one failure is logged without stopping the
        ' rest.
        For Each holder As AbstractPluginHolder In IOobjs.Values.ToList
            Try
                holder.ShutdownIO()
            Catch ex As Exception
                WriteMon("Error", "Shutting down plug-in " & holder.PluginName & ": " & ex.Message)
            End Try
        Next
    End Sub

End Module


''' <summary>
''' Wraps a plug-in that implements IAllRemoteAPI as an AbstractPluginHolder. StartPlugins sets
''' obj_ref, and ClearInterface detaches it.
''' </summary>
<Serializable(), Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginHolder
    Inherits AbstractPluginHolder


    Public regmode As Integer
    ' Plugin management
    Public obj_ref As HomeSeerAPI.IAllRemoteAPI

    ' Supports conditions 
    Public SupportsConditionHTML As Boolean = False
    Public SupportsConditionHTML_Set As Boolean = False

    ' Event queue
    Private HSEventQueue As New Queue
    Private HSEventQueueEvent As New System.Threading.AutoResetEvent(False)

    Private LastWarning As DateTime = DateTime.Now.AddHours(-1)

    Private HSEventTH As System.Threading.Thread

    ''' <summary>
    ''' Every member below forwards to obj_ref. When obj_ref is Nothing, "?." yields Nothing, and
    ''' If or the conversion gives the return type's default: False, 0, Nothing or an empty
    ''' structure. For example, ActionCount then returns 0.
    ''' </summary>
    Public Overrides Function GetInterface() As Object
        Return obj_ref
    End Function

    Public Overrides Function HasNoInterface() As Boolean
        Return obj_ref Is Nothing
    End Function

    Public Overrides Function AccessLevel() As Integer
        Return If(obj_ref?.AccessLevel(), 0)
    End Function


    Public Overrides Function ActionCount() As Integer
        Return If(obj_ref?.ActionCount(), 0)
    End Function


    Public Overrides Function ActionName(actionNumber As Integer) As String
        Return obj_ref?.ActionName(actionNumber)
    End Function

    Public Overrides Function ActionBuildUI(unique As String, actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Return obj_ref?.ActionBuildUI(unique, actInfo)
    End Function

    Public Overrides Function ActionConfigured(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Return If(obj_ref?.ActionConfigured(actInfo), False)
    End Function

    Public Overrides Function ActionFormatUI(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Return obj_ref?.ActionFormatUI(actInfo)
    End Function

    Public Overrides Function ActionProcessPostUI(
        ByVal postData As Specialized.NameValueCollection, trigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        Return If(obj_ref?.ActionProcessPostUI(postData, trigInfoIn), New HomeSeerAPI.IPlugInAPI.strMultiReturn)
    End Function

    Public Overrides Function ActionReferencesDevice(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Return If(obj_ref?.ActionReferencesDevice(actInfo, devRef), False)
    End Function

    Public Overrides Function HandleAction(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Return If(obj_ref?.HandleAction(actInfo), False)
    End Function

    'triggers
    Public Overrides Function HasTriggers() As Boolean
        Return If(obj_ref?.HasTriggers, False)
    End Function


    Public Overrides Function TriggerCount() As Integer
        Return If(obj_ref?.TriggerCount, 0)
    End Function


    Public Overrides Function TriggerName(triggerNumber As Integer) As String
        Return obj_ref?.TriggerName(triggerNumber)
    End Function


    Public Overrides Function HasConditions(TriggerNumber As Integer) As Boolean
        Return If(obj_ref?.HasConditions(TriggerNumber), False)
    End Function


    Public Overrides Function SubTriggerCount(triggerNumber As Integer) As Integer
        Return If(obj_ref?.SubTriggerCount(triggerNumber), 0)
    End Function

    Public Overrides Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        Return obj_ref?.SubTriggerName(triggerNumber, subTriggerNumber)
    End Function

    Public Overrides Function TriggerConfigured(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Return If(obj_ref?.TriggerConfigured(trigInfo), False)
    End Function

    Public Overrides Function TriggerBuildUI(unique As String, trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Return obj_ref?.TriggerBuildUI(unique, trigInfo)
    End Function

    Public Overrides Function TriggerProcessPostUI(
        ByVal postData As Specialized.NameValueCollection, trigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        Return If(obj_ref?.TriggerProcessPostUI(postData, trigInfoIn), New HomeSeerAPI.IPlugInAPI.strMultiReturn)
    End Function

    Public Overrides Function TriggerFormatUI(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Return obj_ref?.TriggerFormatUI(trigInfo)
    End Function

    Public Overrides Function TriggerReferencesDevice(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Return If(obj_ref?.TriggerReferencesDevice(trigInfo, devRef), False)
    End Function

    Public Overrides Function TriggerTrue(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        ' Sets the plug-in's Condition flag for this trigger before calling TriggerTrue, so the
        ' plug-in can tell a condition check from a trigger check. Unlike the other members, this
        ' line does not use "?.", so it needs obj_ref to be set.
        obj_ref.Condition(trigInfo) = isCondition
        Return obj_ref?.TriggerTrue(trigInfo)
    End Function

    Public Overrides Function LoadCapabilities() As Integer
        ' Stores the result in the Capabilities field as well as returning it, so later reads of
        ' Capabilities see the last loaded value. Without an interface the value is 0.
        Capabilities = If(obj_ref?.Capabilities(), 0)
        Return Capabilities
    End Function

    Public Overrides Function RaisesGenericCallbacks() As Boolean
        Return If(obj_ref?.RaisesGenericCallbacks(), False)
    End Function

    Public Overrides Function InitIO(PortNumber As String) As String
        Return obj_ref?.InitIO(PortNumber)
    End Function

    Public Overrides Sub ShutdownIO()
        obj_ref?.ShutdownIO()
    End Sub

    Public Overrides Function Name() As String
        Return obj_ref?.Name
    End Function

    Public Overrides Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus
        Return If(obj_ref?.InterfaceStatus(), New HomeSeerAPI.IPlugInAPI.strInterfaceStatus)
    End Function


    Public Overrides Function SupportsMultipleInstances() As Boolean
        Return If(obj_ref?.SupportsMultipleInstances(), False)
    End Function


    Public Overrides Function SupportsMultipleInstancesSingleEXE() As Boolean
        Return If(obj_ref?.SupportsMultipleInstancesSingleEXE(), False)
    End Function

    Public Overrides Function PollDevice(deviceRef As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo
        Return obj_ref?.PollDevice(deviceRef)
    End Function

    Public Overrides Sub SetIOMulti(ByVal data As List(Of HomeSeerAPI.CAPI.CAPIControl))
        obj_ref?.SetIOMulti(data)
    End Sub


    Public Overrides Function SupportsConfigDeviceAll() As Boolean
        Return If(obj_ref?.SupportsConfigDeviceAll(), False)
    End Function

    Public Overrides Function SupportsConfigDevice() As Boolean
        Return If(obj_ref?.SupportsConfigDevice(), False)
    End Function

    Public Overrides Function SupportsAddDevice() As Boolean
        Return If(obj_ref?.SupportsAddDevice(), False)
    End Function


    Public Overrides Function PluginFunction(func As String, params As Object()) As Object
        Return obj_ref?.PluginFunction(func, params)
    End Function


    Public Overrides Function PluginPropertyGet(propName As String, params As Object()) As Object
        Return obj_ref?.PluginPropertyGet(propName, params)
    End Function


    Public Overrides Sub PluginPropertySet(propName As String, value As Object)
        obj_ref?.PluginPropertySet(propName, value)
    End Sub


    Public Overrides Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String
        Return obj_ref?.ConfigDevice(deviceRef, user, rights, isNewDevice)
    End Function

    Public Overrides Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn
        ' With no interface, the result is DoneAndCancel rather than the enum's default value.
        Return If(obj_ref?.ConfigDevicePost(deviceRef, data, user, rights), HomeSeerAPI.Enums.ConfigDevicePostReturn.DoneAndCancel)
    End Function

    Public Overrides Sub HSEvent(eventType As HomeSeerAPI.Enums.HSEvent, params As Object())
        obj_ref?.HSEvent(eventType, params)
    End Sub


    Public Overrides Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        obj_ref?.SpeakIn(device, txt, w, host)
    End Sub


    Public Overrides Sub ClearInterface()
        ' After this call, HasNoInterface is True and every forwarding member returns its default.
        obj_ref = Nothing
    End Sub
    Public Overrides Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
        ' Always returns True, whatever the device and whether or not an interface is attached.
        Return True
    End Function

End Class
