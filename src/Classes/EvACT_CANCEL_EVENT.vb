Option Strict On
Imports System.Text
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Action that ends running event threads by calling Abort on them. It targets either every live
''' thread in gEventThreads or only those whose name matches the selected event. Handle returns True
''' only if at least one thread was aborted.
''' </summary>
<Serializable()> Public Class EvACT_CANCEL_EVENT
    Implements EvAct_BASE

#Region "Common Properties Required for Action Plugin"
    Dim mvarevref As Integer                                                'Event reference So the action can retrieve info from the parent event.
    Dim mvaraction_order As Integer                                         'this is the order of the action in the event, this property is set/retrieved by the event for the action.

    Dim mvarTriggerGroupID As Short
    ''' <summary>
    ''' Zero means no event was chosen, and -1 comes from the blank drop-down entry or a post that
    ''' throws while parsing. -2 is stored together with Cancel_ANY_Event. Only values above zero
    ''' name a real event.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public Cancel_evRef As Integer         'Event_Ref of the event to cancel
    ''' <summary>
    ''' Marked optional so older serialized actions without this field still load; it then keeps its
    ''' default of False.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public Cancel_ANY_Event As Boolean = False 'When true, cancels any Event currently executing.


    Dim mvar_aMisc As UInt32                                                'REM this is the long version of the action's misc property.
    Dim mvarActionAdvanced As Boolean
    Dim mvarEnabled As Boolean
    Dim mvarMessage As String = ""

#End Region

#Region "Common Methods Required for Action Plugin"

    <Newtonsoft.Json.JsonIgnore()> Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then mvarMessage = "" Else mvarMessage = value
        End Set
    End Property
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Cancel Another Running Event"
        End Get
    End Property
    ''' <summary>
    ''' True when any one of the bits in CheckMisc is set, not only when all of them are.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        'This function is provided by every new acction plugin.  Your EvActions will set it's own MISC properties.
        If ((mvar_aMisc And CheckMisc) > 0) Then Return True
        Return False
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        'This function is provided by every new acction plugin.  Your EvActions will set it's own MISC properties.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        'This function is provided by every new acction plugin.  Your EvActions will set it's own MISC properties.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef              'IMPORTANT * This is the Events Reference ID Number, the action creator must *Get and *Set this value using the value passed.  it is used to save and retrieve information belonging to the event.
        Get
            Return mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property

    ''' <summary>
    ''' With IgnoreAndPopulate a zero order is left out of the JSON, and a missing value reads back
    ''' as zero.
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type                     'This is a permanent number, previously issued to your action plugin.
        Get
            Return ACTION_TYPE.ACTION_CANCEL_EVENT
        End Get
    End Property
    ''' <summary>
    ''' Always reports advanced mode; values written to it are discarded.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Public Property Enabled As Object Implements EvAct_BASE.Enabled
        Get
            Return mvarEnabled
        End Get
        Set(value As Object)
            mvarEnabled = CBool(value)
        End Set
    End Property
    ''' <summary>
    ''' Reading this also sets or clears the ACTION_CONFIGURED bit in Misc, so the flag follows
    ''' whatever the property last returned. ANY mode always counts as configured. Otherwise the
    ''' stored reference must be above zero and still resolve to an event, and a lookup that throws
    ''' counts as not configured.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim ReturnVal As Boolean = False
            If (Cancel_ANY_Event = True) Then
                ReturnVal = True
            Else
                If (Cancel_evRef > 0) Then
                    Dim cancelEvent As EventClass = Nothing
                    Try
                        cancelEvent = Global_Vars2.EventManager.GetEvent(Cancel_evRef)
                    Catch ex As Exception
                        cancelEvent = Nothing
                    End Try
                    If cancelEvent IsNot Nothing Then
                        ReturnVal = True
                    Else
                        ReturnVal = False
                    End If
                Else
                    ReturnVal = False
                End If
            End If
            If ReturnVal = True Then Misc_Set(evActMISC.ACTION_CONFIGURED) Else Misc_Clear(evActMISC.ACTION_CONFIGURED)
            Return ReturnVal
        End Get
    End Property

    ''' <summary>
    ''' Builds the same choices as the BuildUI drop-down as value pairs, with the same -1 and -2
    ''' entries. Writes are discarded and the list is never serialized.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> Public Property EventList() As List(Of DVSPair)
        Get
            Dim stb As New System.Text.StringBuilder
            Dim evt As EventClass = Nothing
            Dim allEvents As List(Of EventClass)
            Dim sSortedEventList As New SortedList
            Dim sEventname As String
            Dim itemFound As Boolean = False
            Dim eventPairs As New List(Of DVSPair)
            Try
                allEvents = Global_Vars2.EventManager.GetEvents("All Groups", "All Types")                  'Dig up all the events
                If allEvents IsNot Nothing Then
                    If allEvents.Count > 0 Then
                        For Each evt In allEvents
                            If evt Is Nothing Then Continue For

                            'Sort the list of events so they are added to the list in alphabetical order.
                            sEventname = EventName(evt)
                            ' Checked against the real evRef before any renaming, so a duplicate
                            ' name does not hide the current selection.
                            If evt.evRef = Cancel_evRef Then itemFound = True
                            If sSortedEventList.ContainsKey(sEventname) Then
                                ' Keys only decide the order; the shown text still comes from
                                ' EventName. Two events named "Lights" with refs 5 and 9 give keys
                                ' "Lights" and "Lights__9". If that key is also taken, "__9" is
                                ' appended again until the key is unique.
                                Do Until sSortedEventList.ContainsKey(sEventname) = False
                                    sEventname = sEventname & "__" & evt.evRef.ToString
                                Loop
                            End If
                            ' An event whose key still cannot be added is silently left out of the
                            ' list.
                            Try
                                sSortedEventList.Add(sEventname, evt)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If

                If sSortedEventList IsNot Nothing Then
                    If sSortedEventList.Count > 0 Then
                        ' When the stored reference matches no listed event (unset, deleted or
                        ' ANY), a blank -1 entry is added as selected, so no real event appears
                        ' chosen.
                        If itemFound = False Then eventPairs.Add(New DVSPair(" ", CStr(-1), True))
                        If Me.Cancel_ANY_Event = True Then
                            ' -2 is the value ProcessPostUI turns back into Cancel_ANY_Event.
                            eventPairs.Add(New DVSPair("- ANY Currently Running Event -", CStr(-2), True))
                        Else
                            eventPairs.Add(New DVSPair("(Cancel ANY Currently Running Event)", CStr(-2), False))
                        End If
                        ' SortedList returns entries in key order, which gives the alphabetical
                        ' order of the list.
                        For Ctr As Integer = 0 To sSortedEventList.Count - 1
                            evt = DirectCast(sSortedEventList.GetByIndex(Ctr), EventClass)
                            If evt Is Nothing Then
                                Continue For
                            Else
                                If evt.evRef = Cancel_evRef Then
                                    eventPairs.Add(New DVSPair(EventName(evt), evt.evRef.ToString, True))
                                Else
                                    eventPairs.Add(New DVSPair(EventName(evt), evt.evRef.ToString, False))
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' On error the pairs gathered so far are still returned; the text added to stb is
                ' not returned.
                WriteMon("Error", "Exception in Cancel Event/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Cancel Event/Build UI: " & ex.Message)
            End Try
            Return eventPairs
        End Get
        Set(ByVal value As List(Of DVSPair))
        End Set
    End Property

    ''' <summary>
    ''' Renders the drop-down for choosing the event to cancel. The control is named "EventSelect"
    ''' plus sUnique, and ProcessPostUI only reacts to the decoded name "EventSelect", so both must
    ''' change together.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        'sUnique is passed in by the HSPI_SDKACTIONS.vb interface when it calls this function.  This string does't need to be used,
        '  but you should include this string in the HTML or JQuery controls to keep them unique within the HTML document.
        '  This string always starts with a _ (underscore).

        Dim stb As New System.Text.StringBuilder
        Dim evt As EventClass = Nothing
        Dim EventList As List(Of EventClass) = Nothing
        Dim sSortedEventList As New SortedList
        Dim sEventname As String
        Dim itemFound As Boolean = False
        Try
            EventList = Global_Vars2.EventManager.GetEvents("All Groups", "All Types")                  'Dig up all the events
            If EventList IsNot Nothing Then
                If EventList.Count > 0 Then
                    For Each evt In EventList
                        If evt Is Nothing Then Continue For

                        'Sort the list of events so they are added to the dropdown list in alphabetical order.
                        sEventname = EventName(evt)
                        If evt.evRef = Cancel_evRef Then itemFound = True
                        If sSortedEventList.ContainsKey(sEventname) Then
                            Do Until sSortedEventList.ContainsKey(sEventname) = False
                                sEventname = sEventname & "__" & evt.evRef.ToString
                            Loop
                        End If
                        Try
                            sSortedEventList.Add(sEventname, evt)
                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If

            'Begin Building the User Interface
            If sSortedEventList IsNot Nothing Then
                If sSortedEventList.Count > 0 Then

                    Dim webEventListDropList As New clsJQuery.jqDropList("EventSelect" & sUnique, "Events", True)
                    If itemFound = False Then webEventListDropList.AddItem(" ", "-1", True)
                    If Me.Cancel_ANY_Event = True Then
                        webEventListDropList.AddItem("- ANY Currently Running Event -", "-2", True)
                    Else
                        webEventListDropList.AddItem("(Cancel ANY Currently Running Event)", "-2", False)
                    End If
                    For Ctr As Integer = 0 To sSortedEventList.Count - 1
                        evt = DirectCast(sSortedEventList.GetByIndex(Ctr), EventClass)
                        If evt Is Nothing Then
                            Continue For
                        Else
                            If evt.evRef = Cancel_evRef Then
                                webEventListDropList.AddItem(EventName(evt), evt.evRef.ToString, True)
                            Else
                                webEventListDropList.AddItem(EventName(evt), evt.evRef.ToString, False)
                            End If
                        End If
                    Next

                    ' The prompt wording is used only when nothing valid is selected yet;
                    ' otherwise the text reads as a description of the current choice.
                    If itemFound = False And Me.Cancel_ANY_Event = False Then
                        stb.Append("Select the Event to be Cancelled:" & webEventListDropList.Build)
                    Else
                        If Me.Cancel_ANY_Event = True Then
                            stb.Append("Cancel " & webEventListDropList.Build)
                        Else
                            stb.Append("Cancel Event " & webEventListDropList.Build)
                        End If
                    End If
                Else
                    ' Shown when GetEvents returned no usable events, so no drop-down is built.
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Events Were Found to Display)</font>")
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Cancel Event/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Cancel Event/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' Reads the posted drop-down value and stores the choice. Only keys whose decoded action ID
    ''' equals ActionID are used, so controls of other actions on the same page are ignored. Returns
    ''' an empty string, or the exception text on failure.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        'The ActionID is not used here, it is used internally and passed in only for your information.

        ' This function is called when the user presses a submit button (save or controls with AutoPostBack=True) on an action in the event UI.
        '  The Data string contains all the name value pairs from the html page and are URL Encoded.
        If StringIsNullOrEmpty(Data) = True Then Return ""              'This should never happen, but could if you called it incorrectly.
        Dim parts As NameValueCollection
        Dim stb As New System.Text.StringBuilder

        Try
            parts = System.Web.HttpUtility.ParseQueryString(Data)
            If parts Is Nothing Then
            ElseIf parts.Count = 0 Then
            Else
                Dim sKey As String
                Dim sValue As String
                Dim Info As eventsPageBuilder.EventWebControlInfo

                'Here we loop through the returned name value pairs from the page, finding your controls that we added above and we look at the value to see
                'If that's something we need to pay attention to.  You'll want to make sure these didn't come back from another action in the event, so you
                'should check the trigger/action number stored in the name against a diferent Action_ID passed into this function by the event.
                For PairCtr As Integer = 0 To parts.Count - 1
                    sKey = parts.GetKey(PairCtr)
                    sValue = parts.Item(sKey).Trim

                    If StringIsNullOrEmpty(sKey) Then Continue For
                    ' The "id" field is not one of this action's controls.
                    If sKey.Trim = "id" Then Continue For

                    Info = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                    If Info.Decoded = True Then
                        If Info.TriggerORActionID = ActionID Then
                            Select Case Info.Name_or_ID
                                Case "EventSelect"                                            'This event cancels an event..
                                    Dim EventSelectedString As String = sValue.Trim                     'sValue is the ID of the event to cancel
                                    Dim evRefSelected As Integer
                                    Try
                                        ' Val gives 0 for text that does not start with a number,
                                        ' which leaves the action unconfigured. A value too large
                                        ' for Integer throws and becomes -1.
                                        evRefSelected = Convert.ToInt32(Val(EventSelectedString))
                                    Catch ex As Exception
                                        evRefSelected = -1
                                    End Try

                                    ' Choosing ANY also stores -2 as the reference, and any other
                                    ' choice clears ANY mode, so the two settings never disagree
                                    ' after a post.
                                    If evRefSelected = -2 Then
                                        Cancel_ANY_Event = True
                                        Cancel_evRef = -2
                                    Else
                                        Cancel_ANY_Event = False
                                        Cancel_evRef = evRefSelected
                                    End If

                            End Select
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Cancel Event/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Cancel Event/Process Post UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function
    ''' <summary>
    ''' Describes the saved choice for the event page. In ANY mode no lookup is made; a reference
    ''' that no longer resolves shows the error text.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New System.Text.StringBuilder
        Dim CancelEvent As EventClass = Nothing
        Try
            If Cancel_ANY_Event = True Then
                stb.Append("Cancel ANY Event That Is Currently Executing")
                Return stb.ToString
            Else
                Try
                    CancelEvent = Global_Vars2.EventManager.GetEvent(Cancel_evRef)
                Catch ex As Exception
                    CancelEvent = Nothing
                End Try
                If CancelEvent IsNot Nothing Then
                    stb.Append("Cancel Event " & HTML_Font("", "", "event_Txt_Selection") & EventName(CancelEvent) & "</font> If It Is Executing")
                Else
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected/Configured)</font>")
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        Return False
    End Function
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Return Handle()
    End Function
    ''' <summary>
    ''' Aborts the target threads. Returns False without any lookup when no target is set, meaning
    ''' there is no reference above zero and ANY mode is off.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle

        'Return True if action succeeds, else return False.

        If Cancel_evRef < 1 And Cancel_ANY_Event = False Then Return False

        Dim t As System.Threading.Thread
        Dim thisThreadName As String = ""
        Dim thisThreadTime As Date
        Dim thisThreadEventName As String = ""
        Dim x As Integer
        Dim evCalling As EventClass = Nothing

        Try
            ' Only used for log text. A failed lookup leaves it Nothing, and then the warnings
            ' after the search and the error log are skipped.
            evCalling = Global_Vars2.EventManager.GetEvent(evRef)       'get this event's name, we'll need it for the log, if there is a problem.
        Catch ex As Exception
            evCalling = Nothing
        End Try
        Dim bCancelThisEvent As Boolean = False

        Dim foundEventToCancel As EventClass = Nothing
        If Cancel_ANY_Event = False Then
            Try
                ' Running threads are matched by name, so the event must still exist to know which
                ' name to look for.
                foundEventToCancel = Global_Vars2.EventManager.GetEvent(Cancel_evRef)       'see if the event still exists (if not, there is no wait list for it in the TList!)
            Catch ex As Exception
                foundEventToCancel = Nothing
            End Try
            If foundEventToCancel Is Nothing Then
                WriteMon("Warning", "Event " & EventName(evCalling) & " could not cancel the event referenced by ID " & Cancel_evRef.ToString & " because it is no longer in the system.", "", 0, "HomeSeer", 0, True)
                Return False
            End If
        End If

        Try
            'Find any running events and cancel them.
            Dim gotEventToCancel As Boolean = False         'When true cancels the event.
            x = 0
            ' The lock is held across Abort and Join, so code taking the same lock cannot change
            ' the list while it is being walked.
            SyncLock gEventThreadsLock
                Do While x < gEventThreads.Count
                    t = DirectCast(gEventThreads.GetByIndex(x), System.Threading.Thread)
                    bCancelThisEvent = False
                    If t.IsAlive Then
                        GetThreadName(t.Name, thisThreadEventName, thisThreadTime, thisThreadName)                                              'REM Extract the event name and time from a thread's name.
                        If StringIsNullOrEmpty(thisThreadName) And Cancel_ANY_Event = False Then
                            ' A thread whose name holds no event name cannot match; it is passed over.
                        Else
                            If Cancel_ANY_Event = True Then
                                bCancelThisEvent = True
                            Else
                                If foundEventToCancel IsNot Nothing Then
                                    ' Compared trimmed and case-insensitively against both
                                    ' EventName and the plain Name, so a thread named either way
                                    ' matches. Every live thread carrying a matching name is
                                    ' aborted, not only the first.
                                    If (thisThreadName.Trim.ToUpper = EventName(foundEventToCancel).Trim.ToUpper) Or (thisThreadName.Trim.ToUpper = foundEventToCancel.Name.Trim.ToUpper) Then
                                        bCancelThisEvent = True
                                    End If
                                End If
                            End If

                            If bCancelThisEvent = True Then
                                gotEventToCancel = True
                                ' Abort raises ThreadAbortException in the event thread; Join then
                                ' blocks until that thread has actually ended.
                                t.Abort()                            'KILL EVENT
                                t.Join()                             'Make absolutely sure this guy's not running!
                            End If
                        End If
                    End If
                    x = x + 1
                Loop
            End SyncLock
            ' Nothing was aborted. Warnings are written only when the calling event is known and
            ' does not have its EVNO_LOG bit set, and the result is False either way.
            If gotEventToCancel = False Then
                If evCalling IsNot Nothing Then
                    If evCalling.MiscCheck(evMISC.EVNO_LOG) = False Then
                        If foundEventToCancel IsNot Nothing Then
                            WriteMon("Warning", "Event " & EventName(foundEventToCancel) & " could not be cancelled, it was not found.", "", 0, "HomeSeer", 0, True)
                        Else
                            If Cancel_ANY_Event = True Then
                                WriteMon("Warning", "No Events were cancelled, none were found.", "", 0, "HomeSeer", 0, True)
                            Else
                                WriteMon("Warning", "Event at Ref ID=" & Cancel_evRef.ToString & " could not be cancelled, it was not found.", "", 0, "HomeSeer", 0, True)
                            End If
                        End If
                        WriteMon("Warning", "Only events with 'WAIT' actions can be cancelled.", "", 0, "HomeSeer", 0, True)
                    End If
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' Any exception during the search returns False; it is logged only if the calling
            ' event was found.
            If evCalling Is Nothing Then Return False
            If foundEventToCancel IsNot Nothing Then
                WriteMon("Error", "Event " & EventName(evCalling) & " action 'cancel event' (" & EventName(foundEventToCancel) & ") failed: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Else
                If Cancel_ANY_Event = True Then
                    WriteMon("Error", "Event " & EventName(evCalling) & " action 'cancel event' (Any Event) failed: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Else
                    WriteMon("Error", "Event " & EventName(evCalling) & " action 'cancel event' (evRef=" & Cancel_evRef.ToString & ") failed: " & ex.Message, "", 0, "HomeSeer", 0, True)
                End If
            End If
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
