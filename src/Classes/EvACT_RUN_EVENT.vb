' Implements an event action that runs another scheduler event, chosen by its reference. BuildUI
' builds a drop list of every other event, labelled by group and name. ProcessPostUI reads the
' posted form back into run_event_ref, Delay_Time and Check_Conditions, and it keeps a chosen ref
' only when EventManager still resolves it. FormatUI renders the summary sentence, and
' ActionConfigured mirrors whether the target exists into the ACTION_CONFIGURED bit of the Misc
' flags. At run time Handle looks the target up again and either runs it through RunEvent at once
' or does so after sleeping Delay_Time on a separate thread.
Imports System.Text
Imports System.Web
Imports Scheduler.clsJQuery
Imports Scheduler.clsJQuery.Classes
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Classes
<Serializable()> Public Class EvACT_RUN_EVENT
    Implements EvAct_BASE
    ''' <summary>
    ''' Ref of the event that owns this action; the event lists compare against it so that an event
    ''' cannot pick itself.
    ''' </summary>
    Dim mvarevref As Integer
    Dim mvaraction_order As Integer
    Dim mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit set of evActMISC flags, read and changed only through MiscCheck, Misc_Set, Misc_Clear
    ''' and the Misc property.
    ''' </summary>
    Dim mvar_aMisc As UInt32
    Dim mvarActionAdvanced As Boolean
    Dim mvarEnabled As Boolean

    ''' <summary>
    ''' Marked as added in version 2, so older serialized data leaves it at 0, and every check here
    ''' treats a value of 0 or less as no event selected.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public run_event_ref As Integer

    ''' <summary>
    ''' A delay of zero or less means the target runs immediately; BuildUI, FormatUI and Handle all
    ''' test TotalSeconds &gt; 0.
    ''' </summary>
    Public Delay_Time As System.TimeSpan
    Public Check_Conditions As Boolean = False
    ''' <summary>
    ''' No posted field sets this; when true, RunEvent hands the event straight to ProcessEventItem
    ''' instead of queueing it.
    ''' </summary>
    Public RunInSequence As Boolean = False

    ' out of result messages to UI (for internal processing, not saved)
    Dim mvarMessage As String = ""

    ''' <summary>
    ''' Never yields Nothing: a Nothing assignment is stored as an empty string, and the getter
    ''' repairs the field if it is Nothing.
    ''' </summary>
    <JsonIgnore> Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            If IsNothing(mvarMessage) Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If IsNothing(value) Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property

    ' ****************************************************************************************
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Run Another Event"
        End Get
    End Property
    ' ****************************************************************************************
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Any nonzero overlap counts as set, e.g. flags 0b101 checked against 0b100 give 0b100, so
        ' the result is True.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function
    ' ****************************************************************************************
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' OR adds the given bits and leaves every other bit as it was.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    ' ****************************************************************************************
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bits, e.g. 0b101 with 0b100 cleared leaves 0b001.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    ' ****************************************************************************************
    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            evRef = mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property
    ''' <summary>
    ''' With DefaultValue 0 and IgnoreAndPopulate, an order of 0 is left out of the JSON and filled
    ''' back in as 0 when it is missing on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Action_Order = mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_RUN_EVENT
        End Get
    End Property
    ''' <summary>
    ''' The getter returns True whatever is assigned, because the setter stores nothing.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Typed as Object for the interface; CBool throws for a value it cannot convert, and the
    ''' getter hands back a boxed Boolean.
    ''' </summary>
    Public Property Enabled As Object Implements EvAct_BASE.Enabled
        Get
            Return mvarEnabled
        End Get
        Set(value As Object)
            mvarEnabled = CBool(value)
        End Set
    End Property
    ''' <summary>
    ''' True only when run_event_ref is positive and EventManager still returns an event for it; a
    ''' lookup that throws counts as missing.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ActionConfigured = False

            If run_event_ref > 0 Then
                Dim temp As EventClass = Nothing
                Try
                    temp = EventManager.GetEvent(run_event_ref)
                Catch ex As Exception
                    temp = Nothing
                End Try
                If temp Is Nothing Then
                    ActionConfigured = False
                Else
                    ActionConfigured = True ' Means Event Exists
                End If
            Else
                ActionConfigured = False
            End If

            ' Reading this property also has a side effect: it keeps the ACTION_CONFIGURED Misc
            ' bit in step with the result.
            If ActionConfigured Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
        End Get
    End Property

    ' ****************************************************************************************
    ' NOTE: This property is not serialized
    <JsonIgnore> Public Property EventList As List(Of DVSPair)
        Get
            EventList = New List(Of DVSPair)
            Try
                Dim events_processed As New SortedList
                Dim event_name As String = ""

                Dim events As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
                Dim current_event As EventClass = EventManager.GetEvent(evRef)
                Dim current_event_name As String = ""
                Dim current_event_group As String = ""
                If current_event Is Nothing Then
                Else
                    current_event_name = current_event.Name
                    current_event_group = current_event.EvGroup.Group
                End If
                If Not events Is Nothing Then
                    If events.Count > 0 Then
                        ' A blank first entry with value -1 stands for no selection; ProcessPostUI
                        ' ignores it because it accepts only refs above 0.
                        EventList.Add(New DVSPair("", -1, True))
                        For Each evt As EventClass In events
                            If evt Is Nothing Then
                                Continue For
                            End If
                            event_name = ""
                            If Not evt.EvGroup Is Nothing Then
                                ' Writes an empty group name back into the event's group object,
                                ' so the shared event itself is changed, not just the label.
                                If evt.EvGroup.Group Is Nothing Then evt.EvGroup.Group = ""
                                If String.IsNullOrEmpty(evt.EvGroup.Group.Trim) Then
                                    event_name = "(No Group Name) "
                                Else
                                    event_name = evt.EvGroup.Group & " "
                                End If
                            Else
                                event_name = "(No Group Name) "
                            End If
                            ' Gives a nameless event a permanent name on the event object, with
                            ' its ref appended.
                            If evt.Name Is Nothing Then evt.Name = "Unnamed Event " & evt.evRef.ToString
                            event_name = event_name & evt.Name
                            ' Keeps SortedList keys unique. For example, two events "Lights Off"
                            ' in group "Home" with refs 12 and 30 give the keys "Home Lights Off"
                            ' and "Home Lights Off__30"; the loop appends again if the new key is
                            ' also taken.
                            If events_processed.ContainsKey(event_name) Then
                                Do
                                    event_name = event_name & "__" & evt.evRef.ToString
                                Loop While events_processed.ContainsKey(event_name)
                            End If
                            ' Exclude the event itself from the list
                            If evt.evRef <> evRef Then
                                Try
                                    ' A failed Add is swallowed, so that event is simply left out
                                    ' of the list.
                                    events_processed.Add(event_name, evt)
                                Catch ex As Exception
                                End Try
                            End If
                        Next

                        ' ----------------------------------------
                        For c = 0 To events_processed.Count - 1
                            current_event = events_processed.GetByIndex(c)
                            If current_event Is Nothing Then
                                Continue For
                            End If
                            event_name = ""
                            If Not current_event.EvGroup Is Nothing Then
                                If current_event.EvGroup.Group Is Nothing Then current_event.EvGroup.Group = ""
                                If String.IsNullOrEmpty(current_event.EvGroup.Group.Trim) Then
                                    event_name = "(No Group Name) "
                                Else
                                    event_name = current_event.EvGroup.Group & " "
                                End If
                            Else
                                event_name = "(No Group Name) "
                            End If
                            ' The label is rebuilt here without the "__ref" suffix, so duplicate
                            ' names show the same text while their values, the refs, stay
                            ' distinct.
                            If current_event.Name Is Nothing Then current_event.Name = "Unnamed Event"
                            event_name = event_name & current_event.Name
                            ' The entry whose ref equals the current run_event_ref is flagged as
                            ' selected.
                            EventList.Add(New DVSPair(event_name, current_event.evRef.ToString, IIf(current_event.evRef = run_event_ref, True, False)))
                        Next
                    Else
                    End If
                Else
                End If
            Catch ex As Exception
            End Try
        End Get
        Set(value As List(Of DVSPair))

        End Set
    End Property

    ''' <summary>
    ''' Returns the HTML for the editor. Control IDs are "EventChoice", "DelayEvent" and
    ''' "CheckConditions" followed by sUnique; these are the names ProcessPostUI matches after
    ''' decoding posted keys. On an exception it logs the error and returns the text built so far
    ''' plus the message.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder()

        Try

            Dim events_processed As New SortedList
            Dim event_name As String = ""

            Dim events As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            Dim current_event As EventClass = EventManager.GetEvent(evRef)
            Dim current_event_name As String = ""
            Dim current_event_group As String = ""
            If current_event Is Nothing Then
            Else
                current_event_name = current_event.Name
                current_event_group = current_event.EvGroup.Group
            End If
            If Not events Is Nothing Then
                If events.Count > 0 Then
                    Dim EventList As New clsJQuery.jqDropList("EventChoice" & sUnique, "Events", True)
                    ' A blank placeholder entry with value -1; choosing it posts a ref that
                    ' ProcessPostUI rejects, so the earlier choice stays in place.
                    EventList.AddItem(" ", "-1", True)
                    For Each evt As EventClass In events
                        If evt Is Nothing Then
                            Continue For
                        End If
                        event_name = ""
                        If Not evt.EvGroup Is Nothing Then
                            If evt.EvGroup.Group Is Nothing Then evt.EvGroup.Group = ""
                            If String.IsNullOrEmpty(evt.EvGroup.Group.Trim) Then
                                event_name = "(No Group Name) "
                            Else
                                event_name = evt.EvGroup.Group & " "
                            End If
                        Else
                            event_name = "(No Group Name) "
                        End If
                        If evt.Name Is Nothing Then evt.Name = "Unnamed Event " & evt.evRef.ToString
                        event_name = event_name & evt.Name
                        If events_processed.ContainsKey(event_name) Then
                            Do
                                event_name = event_name & "__" & evt.evRef.ToString
                            Loop While events_processed.ContainsKey(event_name)
                        End If
                        ' Exclude the event itself from the list
                        If evt.evRef <> evRef Then
                            Try
                                events_processed.Add(event_name, evt)
                            Catch ex As Exception
                            End Try
                        End If
                    Next

                    ' ----------------------------------------
                    For c = 0 To events_processed.Count - 1
                        current_event = events_processed.GetByIndex(c)
                        If current_event Is Nothing Then
                            Continue For
                        End If
                        event_name = ""
                        If Not current_event.EvGroup Is Nothing Then
                            If current_event.EvGroup.Group Is Nothing Then current_event.EvGroup.Group = ""
                            If String.IsNullOrEmpty(current_event.EvGroup.Group.Trim) Then
                                event_name = "(No Group Name) "
                            Else
                                event_name = current_event.EvGroup.Group & " "
                            End If
                        Else
                            event_name = "(No Group Name) "
                        End If
                        If current_event.Name Is Nothing Then current_event.Name = "Unnamed Event"
                        event_name = event_name & current_event.Name
                        EventList.AddItem(event_name, current_event.evRef.ToString, IIf(current_event.evRef = run_event_ref, True, False))
                    Next
                    stb.Append("Select Event: " & EventList.Build)
                Else
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(There are no events configured in the system.)</font>")
                End If
            Else
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(There are no events configured in the system.)</font>")
            End If

            If Delay_Time.TotalSeconds > 0 Then
                ' Probably Should Show It In Advanced Mode
                ActionAdvancedMode = True
            End If
            If Check_Conditions Then
                ActionAdvancedMode = True
            End If

            If ActionAdvancedMode Then
                stb.Append("Delay:")
                ' Days are hidden and seconds shown, so the picker edits hours, minutes and
                ' seconds of Delay_Time.
                Dim s As New jqTimeSpanPicker("DelayEvent" & sUnique, "Delay Event Period", "Events", True)
                s.defaultTimeSpan = Delay_Time
                s.showDays = False
                s.showSeconds = True
                stb.Append(s.Build)
                stb.Append("<br>" & vbCrLf)
                ' The posted value of this checkbox is matched against "checked" and "unchecked"
                ' in ProcessPostUI.
                Dim c As New jqCheckBox("CheckConditions" & sUnique, "", "Events", True, True)
                c.checked = Check_Conditions
                stb.Append(c.Build & " Run Only If Other Event Conditions are TRUE")
            Else
                stb.Append("<br>" & vbCrLf)
                stb.Append(AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
            End If

        Catch ex As Exception
            ' The error is both logged to the monitor and embedded in the returned HTML, so the
            ' page still renders.
            WriteMon("Error", "Exception in Run Event Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Run Event Action/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Data is a URL-encoded query string of control IDs and values. The function returns an empty
    ''' string on success or when Data is empty, and error text after an exception; fields already
    ''' applied before the exception keep their new values.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

        If StringIsNullOrEmpty(Data) Then
            Return ""
        End If

        Dim colParts As Specialized.NameValueCollection
        Dim stb As New StringBuilder
        Dim sKey As String
        Dim sValue As String
        Dim ctrlInfo As EventWebControlInfo
        Dim ev As EventClass
        Dim tmp_event_ref As Integer = -1


        Try
            colParts = HttpUtility.ParseQueryString(Data)
            If colParts Is Nothing Then Exit Try
            If colParts.Count < 1 Then Exit Try

            For c As Integer = 0 To colParts.Count - 1
                sKey = colParts.GetKey(c)
                ' For a key posted more than once, NameValueCollection returns the values joined
                ' with commas.
                sValue = colParts(sKey).Trim
                If StringIsNullOrEmpty(sKey) Then Continue For

                ' check for special input values
                If sKey.Trim = "id" Then Continue For
                ' Keys that do not decode as event controls, or that belong to another trigger or
                ' action ID, are skipped so that forms holding several actions do not
                ' cross-update.
                ctrlInfo = Util_Get_Control_Info(sKey.Trim)
                If Not ctrlInfo.Decoded Then
                    Continue For
                End If

                If ctrlInfo.TriggerORActionID <> ActionID Then
                    Continue For
                End If

                Select Case ctrlInfo.Name_or_ID
                    Case "EventChoice"
                        ev = Nothing
                        Try
                            ' Val reads the leading number, so "42x" gives 42 and "abc" gives 0. A
                            ' value too large for Int32 throws on conversion and falls back to -1.
                            tmp_event_ref = Convert.ToInt32(Val(sValue.Trim))
                        Catch ex As Exception
                            tmp_event_ref = -1
                        End Try
                        ' The stored target changes only for a positive ref that EventManager
                        ' resolves; anything else leaves the previous run_event_ref.
                        If tmp_event_ref > 0 Then
                            ev = Nothing
                            Try
                                ev = EventManager.GetEvent(tmp_event_ref)
                            Catch ex As Exception
                                ev = Nothing
                            End Try
                            If Not ev Is Nothing Then
                                run_event_ref = tmp_event_ref
                            End If
                        End If
                    Case "DelayEvent"
                        ' TryParse writes a default into Delay_Time even when it fails, so the
                        ' saved value is put back. For example, "00:05:30" parses to five minutes
                        ' thirty seconds, while "soon" keeps the old delay.
                        Dim save = Delay_Time
                        If Not TimeSpan.TryParse(sValue.Trim, Delay_Time) Then
                            Delay_Time = save
                        End If
                    Case "CheckConditions"
                        ' Values other than these two leave Check_Conditions unchanged.
                        If sValue.ToLower = "checked" Then
                            Check_Conditions = True
                        ElseIf sValue.ToLower = "unchecked" Then
                            Check_Conditions = False
                        End If
                End Select
            Next
        Catch ex As Exception
            WriteMon("Error", "Exception in Run Event Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Run Event Action/Process Post UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    ''' <summary>
    ''' Builds the one-line description, e.g. with conditions, a delay and RunInSequence all set:
    ''' "If the Event Conditions are True, Run Event &lt;name&gt; After waiting &lt;delay&gt; And
    ''' Run Events in Order". An error message is shown instead when run_event_ref does not resolve.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New StringBuilder()
        Try
            Dim ev As EventClass = Nothing
            Try
                If run_event_ref > 0 Then ev = EventManager.GetEvent(run_event_ref)
            Catch ex As Exception
                ev = Nothing
            End Try
            If Not ev Is Nothing Then
                If Check_Conditions = True Then
                    stb.Append("If the Event Conditions are True, Run Event ")
                Else
                    stb.Append("Run Event ")
                End If
                stb.Append(HTML_Font("", "", "event_Txt_Selection") & EventName(ev) & "</font>")
                If Delay_Time.TotalSeconds > 0 Then
                    stb.Append(" After waiting " & HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(Delay_Time, True, True, False) & "</font>")
                End If
                If RunInSequence Then
                    stb.Append(" And Run Events in Order")
                End If
            Else
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected or the Selected Event Is No Longer in the System)</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Run Event Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Run Event Action/Format UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' This action never refers to a device, so device checks always get False.
    ''' </summary>
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        Return False
    End Function
    ''' <summary>
    ''' The voice command and phone line are ignored; the overload just runs the action.
    ''' </summary>
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Return Handle()
    End Function
    ''' <summary>
    ''' Runs the selected event, after Delay_Time in a thread of its own (DelayedEvent, named by the event) that a
    ''' cancel action can stop; with Check_Conditions only when that event's conditions are true.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        ' There is no Try here, so an exception from GetEvent reaches the caller. The warning
        ' names the owning event through evRef, not the missing target.
        Dim ev As EventClass = EventManager.GetEvent(run_event_ref)
        If ev Is Nothing Then
            WriteMon("Warning", "Event " & EventName(evRef) & " could not run the event with ref " & run_event_ref.ToString & ", it is no longer in the system.")
            Return False
        End If
        ' With a delay, True is returned as soon as the thread is started, and RunEvent's eventual
        ' result is not reported back to the caller.
        If Delay_Time.TotalSeconds > 0 Then
            StartEventThread("DelayedEvent", EventName(ev), Sub()
                                                                 System.Threading.Thread.Sleep(Delay_Time)
                                                                 RunEvent(ev)
                                                             End Sub)
            Return True
        End If
        Return RunEvent(ev)
    End Function

    ''' <summary>
    ''' Shared by the immediate and delayed paths, so the condition check happens when the event
    ''' actually runs, after any delay has passed.
    ''' </summary>
    Private Function RunEvent(ev As EventClass) As Boolean
        ' Conditions are evaluated against the current time. When they are false the call still
        ' returns True, so a skipped run is not reported as a failure.
        If Check_Conditions AndAlso Not ConditionsTrue(ev, Now) Then Return True
        ' The item is stamped with the current time and marked force_retrigger.
        Dim ei As New EventItem(ev.evRef, Now, "", "", 0) With {.event_name = EventName(ev), .force_retrigger = True}
        ' In sequence mode, the item goes straight to ProcessEventItem and True is returned
        ' whatever happens there.
        If RunInSequence Then
            ProcessEventItem(ei)
            Return True
        End If
        ' Otherwise, the result is whatever QueueEvent reports.
        Return QueueEvent(ei)
    End Function
End Class
End Namespace
