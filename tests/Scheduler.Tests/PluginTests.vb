Imports System.IO
Imports System.Text

Public Class PluginTests
    ''' <summary>
    ''' Puts both plug-in names on the start list and starts the plug-ins; each test calls this
    ''' before it needs them.
    ''' </summary>
    Private Shared Sub StartStandIns()
        TestServer.EnsureStarted()
        pluginSetting.AddPlugin("LegacyStandIn", "")
        pluginSetting.AddPlugin("SdkStandIn", "")
        PluginUtil.StartPlugins()
    End Sub

    ''' <summary>
    ''' Builds the form an SDK view change posts. The JSON {"Id":..,"Value":..} is encoded as UTF-16
    ''' bytes, then Base64, then percent-escaped, because Base64 can contain +, / and =.
    ''' </summary>
    Private Shared Function JuiChange(action As String, id As String, value As String) As String
        Dim json As String = "{""Id"":""" & id & """,""Value"":""" & value & """}"
        Return "action=" & action & "&viewchange=" & Uri.EscapeDataString(Convert.ToBase64String(Encoding.Unicode.GetBytes(json)))
    End Function

    Private Shared Function NewEvent(name As String) As EventClass
        Dim grp As EventGroup = EventManager.GetEvGroup("Plug-in tests")
        If grp Is Nothing Then
            grp = New EventGroup With {.Group = "Plug-in tests"}
            EventManager.AddGroup(grp)
        End If
        ' The "N" format adds 32 hex digits with no hyphens, so repeated calls with the same name
        ' still give distinct events.
        Dim ev As New EventClass With {.Name = name & " " & Guid.NewGuid.ToString("N")}
        ev.SetEvGroup = grp.Ref
        EventManager.AddEvent(ev)
        Return ev
    End Function

    <Fact>
    Public Sub StartListNamingBothStandInsGivesTheirHoldersWhichTheEditorsOffer()
        StartStandIns()
        ' A legacy plug-in is wrapped in PluginHolder and an SDK plug-in in ModernPluginHolder,
        ' and GetInterface returns the plug-in object itself.
        Assert.IsType(Of LegacyStandIn)(Assert.IsType(Of PluginHolder)(PluginUtil.GetPlugin("LegacyStandIn", "")).GetInterface)
        Assert.IsType(Of SdkStandIn)(Assert.IsType(Of ModernPluginHolder)(PluginUtil.GetPlugin("SdkStandIn", "")).GetInterface)
        Assert.Equal(2, PluginUtil.IOobjs.Count)
        ' Both the action editor and the trigger editor must list both plug-ins.
        For Each html As String In {New EvACT_PLUGIN().BuildUI("_1_A1"), New EvTrig_PLUGIN().BuildUI("_1_G0_T1")}
            Assert.Contains("value='LegacyStandIn'", html)
            Assert.Contains("value='SdkStandIn'", html)
        Next
    End Sub

    <Fact>
    Public Sub ActionOfEachStandInSetThroughItsEditorReachesItsHandleAction()
        StartStandIns()
        Dim ev As EventClass = NewEvent("Plug-in actions")
        Dim legacy As New EvACT_PLUGIN
        Dim sdk As New EvACT_PLUGIN
        ev.ConditionalActions(0).Add(legacy)
        ev.ConditionalActions(0).Add(sdk)
        ' ProcessPostUI returns an empty string when it accepts the post. The second argument is
        ' the action's position and matches the _A1 or _A2 suffix.
        Assert.Equal("", legacy.ProcessPostUI("PlugSelect_" & ev.evRef & "_A1=LegacyStandIn", 1))
        ' The legacy plug-in reads a plain form field, where + decodes to a space. The SDK plug-in
        ' is set through a view change instead.
        Assert.Equal("", legacy.ProcessPostUI("Text_" & ev.evRef & "_A1=porch+on", 1))
        Assert.Equal("", sdk.ProcessPostUI("PlugSelect_" & ev.evRef & "_A2=SdkStandIn", 2))
        Assert.Equal("", sdk.ProcessPostUI(JuiChange("update_jui_act", "Text", "hall off"), 2))
        Assert.Equal("LegacyStandIn: record 'porch on'", legacy.FormatUI)
        Assert.Equal("SdkStandIn: record 'hall off'", sdk.FormatUI)

        ' Handling each action must reach that plug-in, which records the text it was given.
        Assert.True(legacy.Handle())
        Assert.True(sdk.Handle())
        Assert.Equal("porch on", CType(PluginUtil.GetPlugin("LegacyStandIn", "").GetInterface, LegacyStandIn).Recorded.Last)
        Assert.Equal("hall off", CType(PluginUtil.GetPlugin("SdkStandIn", "").GetInterface, SdkStandIn).Recorded.Last)
        EventManager.DeleteEvent(ev.evRef)
    End Sub

    <Fact>
    Public Sub SdkViewChangePostedToTheEventsPageReachesTheTriggerBeingEdited()
        StartStandIns()
        Dim ev As EventClass = NewEvent("Sdk on the page")
        Dim r As String = ev.evRef.ToString
        ' The three posts add a plug-in trigger, select the SDK plug-in for it, and send its
        ' Seconds value as a view change, all through the page's postBackProc.
        For Each data As String In {"Trig_" & r & "=" & CInt(TRIGGER_TYPE.TYPE_PLUGIN).ToString & "&AddTrigger_" & r & "=Submit",
                                    "PlugSelect_" & r & "_G0_T0=SdkStandIn", JuiChange("update_jui_trig", "Seconds", "5")}
            clsPageBuilder.findRegisteredPage("Events").postBackProc("Events", data, "admin", 0)
        Next
        Assert.Equal("SdkStandIn: every 5 seconds", ev.Triggers.GetOne(0, 0).FormatUI)
        EventManager.DeleteEvent(ev.evRef)
    End Sub

    <Fact>
    Public Sub TriggerOfEachStandInFiredQueuesItsEvent()
        StartStandIns()
        Dim legacyEv As EventClass = NewEvent("Legacy each second")
        Dim sdkEv As EventClass = NewEvent("Sdk each second")
        Try
            Dim legacy As New EvTrig_PLUGIN
            legacyEv.Triggers.Add(legacy)
            legacy.ProcessPostUI("PlugSelect_" & legacyEv.evRef & "_G0_T1=LegacyStandIn", 1)
            legacy.ProcessPostUI("Seconds_" & legacyEv.evRef & "_G0_T1=1", 1)
            Dim sdk As New EvTrig_PLUGIN
            sdkEv.Triggers.Add(sdk)
            sdk.ProcessPostUI("PlugSelect_" & sdkEv.evRef & "_G0_T1=SdkStandIn", 1)
            ' The legacy trigger is configured through a plain Seconds field, and the SDK trigger
            ' through a view change, both to 1 second.
            sdk.ProcessPostUI(JuiChange("update_jui_trig", "Seconds", "1"), 1)
            Assert.True(legacy.TriggerConfigured)
            Assert.True(sdk.TriggerConfigured)

            ' The plug-ins fire asynchronously, so the loop polls every 200 ms for up to 10 s
            ' until both events are marked Triggered.
            Dim until As Date = Now.AddSeconds(10)
            Do
                Threading.Thread.Sleep(200)
            Loop Until (legacyEv.Triggered AndAlso sdkEv.Triggered) OrElse Now > until
            Assert.True(legacyEv.Triggered)
            Assert.True(sdkEv.Triggered)
        Finally
            ' The events are deleted even when an assert fails, so that they stop being fired
            ' during later tests.
            EventManager.DeleteEvent(legacyEv.evRef)
            EventManager.DeleteEvent(sdkEv.evRef)
        End Try
    End Sub

    <Fact>
    Public Sub HolderWhoseInterfaceIsClearedAnswersNoneInsteadOfThrowing()
        ' Neither holder is given a plug-in, so this checks how both holder kinds answer once the
        ' interface is cleared.
        Dim legacy As New PluginHolder, modern As New ModernPluginHolder
        legacy.ClearInterface()
        modern.ClearInterface()
        For Each holder As AbstractPluginHolder In {legacy, modern}
            Assert.Equal(0, holder.TriggerCount)
            Assert.False(holder.HandleAction(New HomeSeerAPI.IPlugInAPI.strTrigActInfo))
        Next
    End Sub
End Class
