' Defines an event action that drives one named timer, holding the timer name, the kind of change
' to make and, for a set, the time span to apply. BuildUI renders drop-downs for the timer and the
' action, plus a time picker when the action is a set. ProcessPostUI parses the posted form back
' into mvarTName, mvarTA/mvarTASet and TimerActionResetTo, and returns any error text.
' ActionConfigured and FormatUI read those fields back. Handle looks the timer up through
' EventManager at run time and calls the timer method that matches the action.
Option Explicit On
Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports Scheduler.Global_Vars2
Imports System.Web
Imports HomeSeer.Web
Imports Scheduler.clsQueue
Namespace Classes
    <Serializable()> _
    Public Class EvACT_TIMER
        Implements EvAct_BASE
        ''' <summary>
        ''' Event reference; Handle passes it to EventName to identify the event in its warning
        ''' message.
        ''' </summary>
        Private mvarevref As Integer
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Short
        Private mvarMessage As String = ""
        ''' <summary>
        ''' Bit mask of evActMISC flags: Misc_Set ORs bits in, Misc_Clear masks them out, and
        ''' MiscCheck tests them.
        ''' </summary>
        Private mvar_aMisc As UInteger
        Private mvarActionAdvanced As Boolean
        Private mvarEnabled As Boolean
        Public mvarTName As String = ""
        ''' <summary>
        ''' Defaults to 0, which is not a member of TIMER_ACTION_TYPE (it starts at 1), so a new
        ''' action has no usable action until one is assigned.
        ''' </summary>
        Private mvarTA As evACT_TIMER.TIMER_ACTION_TYPE
        ''' <summary>
        ''' Records that mvarTA has held a defined action; ActionConfigured requires it.
        ''' </summary>
        Private mvarTASet As Boolean = False
        ''' <summary>
        ''' Set by ProcessPostUI according to whether the posted time value parsed.
        ''' </summary>
        Private mvarTimeSpanSet As Boolean = False
        ''' <summary>
        ''' Span applied by the ResetTo action, e.g. 1.02:03:04 is 1 day, 2 hours, 3 minutes and 4
        ''' seconds. It starts as a zero span.
        ''' </summary>
        Public TimerActionResetTo As TimeSpan
        <Newtonsoft.Json.JsonIgnore()> _
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                ' The getter and setter both map Nothing to "", so callers can concatenate without
                ' null checks.
                If mvarMessage Is Nothing Then
                    mvarMessage = ""
                End If
                Return mvarMessage
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property
        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                Return "Control a Timer"
            End Get
        End Property
        ''' <summary>
        ''' Any nonzero AND result counts as set. With mask 5, a check of 4 gives 4 (True) and a
        ''' check of 2 gives 0 (False).
        ''' </summary>
        Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If (mvar_aMisc And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            ' Sets bits without touching the others: mask 1 with Misc 4 becomes 5.
            mvar_aMisc = mvar_aMisc Or Misc
            Return
        End Sub

        Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            ' Clears only the given bits: mask 5 with Misc 4 becomes 1.
            mvar_aMisc = mvar_aMisc And (Not Misc)
            Return
        End Sub

        Public Property Misc As UInteger Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(value As UInteger)
                mvar_aMisc = value
            End Set
        End Property

        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(ByVal value As Integer)
                mvarevref = value
            End Set
        End Property

        ''' <summary>
        ''' With the ignore handling and a default of 0, JSON output omits Action_Order when it is
        ''' 0.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore), System.ComponentModel.DefaultValue(0)> _
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal value As Integer)
                mvaraction_order = value
            End Set
        End Property

        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_TIMER
            End Get
        End Property
        Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True ' no non-advanced mode implemented yet
            End Get
            Set(value As Boolean)
                ' Writes are discarded, so the getter's fixed True stays in effect.
                Return
            End Set
        End Property
        Public Property Enabled As Object Implements EvAct_BASE.Enabled
            Get
                Return mvarEnabled
            End Get
            Set(value As Object)
                ' The property is typed Object but stored as Boolean. CBool accepts values such as
                ' "True" or 1 and throws on anything it cannot convert.
                mvarEnabled = CBool(value)
            End Set
        End Property
        Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                ' A configured action needs a non-blank timer name and a defined action. Only for
                ' ResetTo does this getter also update the ACTION_CONFIGURED Misc flag.
                Dim confd As Boolean = True
                If String.IsNullOrEmpty(TimerName.Trim) Then confd = False
                If (Not mvarTASet) Then confd = False
                If mvarTASet And mvarTA = evACT_TIMER.TIMER_ACTION_TYPE.ResetTo Then
                    Dim tmpts As System.TimeSpan
                    ' Round-trips the stored span through its string form; a failed parse marks
                    ' the action unconfigured.
                    If System.TimeSpan.TryParse(TimerActionResetTo.ToString, tmpts) = False Then confd = False
                    If confd Then
                        Misc_Set(evActMISC.ACTION_CONFIGURED)
                    Else
                        Misc_Clear(evActMISC.ACTION_CONFIGURED)
                    End If
                End If
                Return confd
            End Get
        End Property
        ''' <summary>
        ''' Always emits the timer-name selector. The action selector appears only when EventManager
        ''' reports at least one timer, and the time picker only when the current action is ResetTo.
        ''' Each control id ends in sUnique, and ProcessPostUI matches controls by their decoded
        ''' name and ActionID.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String
            Dim s As New StringBuilder
            Try
                s.Append(BuildTimerNameSelect(sUnique) & vbCrLf)
                Dim Timers() As clsTIMER
                Timers = EventManager.GetTimers
                If Not Timers Is Nothing Then
                    If Timers.Count > 0 Then
                        s.Append(BuildTimerActionSelect(sUnique) & vbCrLf)
                        If mvarTA = evACT_TIMER.TIMER_ACTION_TYPE.ResetTo Then
                            s.Append("Time value: ")
                            ' The picker id starts with "TimerValue", which ProcessPostUI parses
                            ' with TimeSpan.TryParse; submitForm is set so a change posts the
                            ' form.
                            Dim tspk As New clsJQuery.jqTimeSpanPicker("TimerValue" & sUnique, "", "Events", False)
                            tspk.defaultTimeSpan = TimerActionResetTo
                            tspk.showDays = True
                            tspk.showSeconds = True
                            tspk.submitForm = True
                            s.Append(tspk.Build & vbCrLf)
                        End If
                    End If
                End If

            Catch ex As Exception
                ' The error is logged and also written into the returned markup, so the page still
                ' gets text to render.
                WriteMon("Error", "Exception in (Timer Action)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                s.Append("Exception in (Timer Action)/Build UI: " & ex.Message)
            End Try
            Return s.ToString
        End Function

        ''' <summary>
        ''' The interface members forward to the Friend versions, so internal callers and callers
        ''' through EvAct_BASE get the same result.
        ''' </summary>
        Private Function EvAct_BASE_BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Return BuildUI(sUnique)
        End Function

        Friend Function BuildTimerActionSelect(sUnique As String) As String
            ' Option values are the enum's integer values, e.g. Stop Timer is "3" (ResetTo 1,
            ' StartOrRestart 2, sStop 3, rResume 4).
            Dim jlDD As New clsJQuery.jqDropList("TimerActionSelect" & sUnique, "Events", True)
            Dim bGotAction As Boolean = False
            bGotAction = [Enum].IsDefined(GetType(evACT_TIMER.TIMER_ACTION_TYPE), mvarTA)
            ' The placeholder posts "0". ProcessPostUI clears mvarTASet and then rejects 0 as
            ' undefined, so choosing it leaves the action unconfigured.
            If Not bGotAction Then jlDD.AddItem("(Select Action)", "0", True)
            For Each foundAction As evACT_TIMER.TIMER_ACTION_TYPE In System.Enum.GetValues(GetType(evACT_TIMER.TIMER_ACTION_TYPE))
                Dim bSelected As Boolean = False
                If mvarTA = foundAction Then bSelected = True
                ' Labels differ from member names: ResetTo shows as "Set Timer" and StartOrRestart
                ' as "Restart Timer".
                Select Case foundAction
                    Case evACT_TIMER.TIMER_ACTION_TYPE.ResetTo
                        jlDD.AddItem("Set Timer", Convert.ToInt32(foundAction).ToString, bSelected)
                    Case evACT_TIMER.TIMER_ACTION_TYPE.StartOrRestart
                        jlDD.AddItem("Restart Timer", Convert.ToInt32(foundAction).ToString, bSelected)
                    Case evACT_TIMER.TIMER_ACTION_TYPE.rResume
                        jlDD.AddItem("Resume Timer", Convert.ToInt32(foundAction).ToString, bSelected)
                    Case evACT_TIMER.TIMER_ACTION_TYPE.sStop
                        jlDD.AddItem("Stop Timer", Convert.ToInt32(foundAction).ToString, bSelected)
                End Select
            Next
            Return jlDD.Build
        End Function

        ''' <summary>
        ''' Builds a sorted, de-duplicated list of trimmed timer names and marks the current one
        ''' selected. If no stored timer matches, a blank placeholder is selected instead.
        ''' </summary>
        Friend Function BuildTimerNameSelect(sUnique As String) As String
            Dim Timers() As clsTIMER
            Dim tNames As New SortedList
            Dim bNameFound As Boolean = False
            Dim s As New StringBuilder
            If TimerName Is Nothing Then TimerName = ""
            Try
                Timers = EventManager.GetTimers
                If Not Timers Is Nothing Then
                    If Timers.Count > 0 Then
                        For Each p As clsTIMER In Timers
                            ' Skips null entries. The inner Try swallows SortedList.Add's
                            ' duplicate-key error, so a repeated name is listed once; it also
                            ' swallows failures on a timer whose name is Nothing.
                            If p Is Nothing Then Continue For
                            Try
                                tNames.Add(p.TimerName.Trim, p.TimerName.Trim)
                                If mvarTName IsNot Nothing Then
                                    ' bNameFound needs an exact trimmed match against the stored
                                    ' name.
                                    If p.TimerName.Trim = TimerName.Trim Then bNameFound = True
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
                ' Appended before the drop-down whether or not any timers exist.
                s.Append(Web_UI_Util.TimerOverlay(sUnique, TimerName, "events", False))
                If tNames.Count > 0 Then
                    s.Append("Timer:")
                    Dim jlDD As New clsJQuery.jqDropList("TimerNameSelect" & sUnique, "Events", True)
                    ' The placeholder's value is empty, and ProcessPostUI ignores empty name
                    ' values, so posting it keeps the current timer.
                    If bNameFound = False Then jlDD.AddItem("(Select A Timer)", "", True)
                    Dim sName As String = ""
                    For i As Integer = 0 To tNames.Count - 1
                        sName = CType(tNames.GetByIndex(i), String)
                        If StringIsNullOrEmpty(sName) Then Continue For
                        If (bNameFound And sName.Trim.ToLower = TimerName.Trim.ToLower) Then
                            jlDD.AddItem(sName, sName, True)
                        Else
                            jlDD.AddItem(sName, sName, False)
                        End If
                    Next
                    s.Append(jlDD.Build)
                End If
            Catch ex As Exception
                s.Append("Error building Timer UI: " & ex.Message)
            End Try
            Return s.ToString
        End Function

        ''' <summary>
        ''' Data is a URL-encoded query string. Only keys that decode to a control of this ActionID
        ''' are used. Error text accumulates in em, and an empty return means no problem was
        ''' reported. The timer choice and any rename are applied after the loop, so their order in
        ''' Data does not matter.
        ''' </summary>
        Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim em As New StringBuilder
            Dim objReturn As String = Data
            Dim parts As Collections.Specialized.NameValueCollection
            Dim sKey As String = ""
            Dim sValue As String = ""
            Dim evInfo As eventsPageBuilder.EventWebControlInfo
            Dim bVarNameOK As Boolean = True
            Dim sVarNewName As String = ""
            Dim bNewTimerAdded As Boolean = False
            Dim sNewTimerVar As String = ""
            Dim sTimerNameSel1 As String = ""
            Dim sTimerNameSel2 As String = ""
            Dim bGetTimerSel2 As Boolean = False
            Try
                ' ParseQueryString URL-decodes both keys and values.
                parts = System.Web.HttpUtility.ParseQueryString(Data)
                If parts IsNot Nothing Then
                    If parts.Count > 0 Then
                        For i As Integer = 0 To parts.Count - 1
                            sKey = parts.GetKey(i)
                            sValue = parts.Item(sKey).Trim
                            If sValue Is Nothing Then sValue = ""
                            If StringIsNullOrEmpty(sKey) Then Continue For
                            If sKey.Trim = "id" Then Continue For ' not an HTML control
                            evInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                            If Not evInfo.Decoded Then Continue For
                            If evInfo.TriggerORActionID <> ActionID Then Continue For
                            Select Case evInfo.Name_or_ID
                                Case "SaveTimers"
                                    bGetTimerSel2 = True
                                Case "TimerActionSelect"
                                    If Not StringIsNullOrEmpty(sValue) Then
                                        ' Cleared before parsing, so a rejected value leaves the
                                        ' action unconfigured rather than keeping the previous
                                        ' one.
                                        mvarTASet = False
                                        If IsNumeric(sValue.Trim) Then
                                            Dim action As Integer
                                            Try
                                                ' Val then CInt: "3" gives sStop, and "2.6" rounds
                                                ' to 3. A number too large for Integer throws and
                                                ' becomes -1, which IsDefined rejects.
                                                action = CInt(Val(sValue.Trim))
                                            Catch ex As Exception
                                                action = -1
                                            End Try
                                            If [Enum].IsDefined(GetType(evACT_TIMER.TIMER_ACTION_TYPE), action) Then
                                                mvarTA = CType(action, evACT_TIMER.TIMER_ACTION_TYPE)
                                                mvarTASet = True
                                            End If
                                        End If
                                    End If
                                Case "TimerValue"
                                    If Not StringIsNullOrEmpty(sValue.Trim) Then
                                        ' TryParse writes straight into TimerActionResetTo. On
                                        ' failure it sets the span to TimeSpan.Zero, so a bad
                                        ' entry also wipes the previous span.
                                        If TimeSpan.TryParse(sValue.Trim, TimerActionResetTo) Then
                                            mvarTimeSpanSet = True
                                        Else
                                            mvarTimeSpanSet = False
                                            em.Append("The timer timespan value " & sValue & " was not understood.")
                                        End If
                                    End If
                                Case "TimerNameSelect", "TimerNameSelectTOO"
                                    If Not StringIsNullOrEmpty(sValue.Trim) Then
                                        If sValue.Contains("(") Then Continue For 'no change
                                        ' Once a timer has been created in this post, later name
                                        ' selections are ignored.
                                        If bNewTimerAdded Then Continue For ' don't change this
                                        Dim t As clsTIMER = Nothing
                                        Try
                                            ' A lookup error counts as not found. The stored name
                                            ' is the one EventManager returns rather than the
                                            ' posted text.
                                            t = EventManager.TimerGet(sValue.Trim)
                                        Catch ex As Exception
                                            t = Nothing
                                        End Try
                                        If t IsNot Nothing Then
                                            If evInfo.Name_or_ID = "TimerNameSelect" Then
                                                sTimerNameSel1 = t.TimerName
                                            Else
                                                sTimerNameSel2 = t.TimerName
                                            End If
                                        End If
                                    End If
                                Case "TimerRename"
                                    If Not StringIsNullOrEmpty(sValue.Trim) Then
                                        If sValue.Contains("(") Then Continue For 'no change
                                        sVarNewName = sValue
                                    End If
                                Case "NewTimer"
                                    If Not StringIsNullOrEmpty(sValue.Trim) Then
                                        If sValue.Contains("(") Then Continue For 'no change
                                        ' Set whenever a new name is posted, even if creation then
                                        ' fails, so the rename below is skipped for the whole
                                        ' post.
                                        bVarNameOK = False
                                        Try
                                            If EventManager.TimerExists(sValue.Trim) Then
                                                em.Append("The new timer name provided (" & sValue.Trim & ") already exists as a timer.  Please choose another.")
                                            Else
                                                Dim newt As New clsTIMER(sValue.Trim)
                                                ' On success the new timer becomes this action's
                                                ' timer.
                                                If EventManager.AddTimer(newt) Then
                                                    ' success
                                                    Me.TimerName = newt.TimerName
                                                    bNewTimerAdded = True
                                                    ' A choice posted before the new name must not replace it either.
                                                    sTimerNameSel1 = ""
                                                    sTimerNameSel2 = ""
                                                Else
                                                    em.Append("Failed to add the new timer to the system.  Please try again.")
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                            End Select
                        Next
                        ' Precedence example: with SaveTimers posted, TimerNameSelectTOO "B" beats
                        ' TimerNameSelect "A"; without SaveTimers, "A" wins.
                        If bGetTimerSel2 And Not String.IsNullOrEmpty(sTimerNameSel2) Then
                            Me.TimerName = sTimerNameSel2
                        ElseIf Not String.IsNullOrEmpty(sTimerNameSel1) Then
                            Me.TimerName = sTimerNameSel1
                        End If
                        ' Runs after selection, so it renames the timer just chosen in this post,
                        ' then re-reads it to store the name as EventManager holds it.
                        If bVarNameOK = True AndAlso Not StringIsNullOrEmpty(sVarNewName) Then
                            Try
                                If EventManager.TimerExists(sVarNewName.Trim) Then
                                    em.Append("The timer name " & sVarNewName.Trim & " already exists.  Please choose another.")
                                Else
                                    Dim sTimerName As String = ""
                                    If Not mvarTName Is Nothing Then
                                        sTimerName = Me.TimerName
                                        If Not StringIsNullOrEmpty(sTimerName) Then
                                            ' Skipped when no timer name is set, so a rename with
                                            ' nothing selected changes nothing.
                                            EventManager.TimerRename(sTimerName.Trim, sVarNewName.Trim)
                                            Dim t As clsTIMER = Nothing
                                            Try
                                                t = EventManager.TimerGet(sVarNewName.Trim)
                                            Catch ex As Exception
                                                t = Nothing
                                            End Try
                                            If t IsNot Nothing Then Me.TimerName = t.TimerName.Trim
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                em.Append("Exception processing timer rename: " & ex.Message)
                            End Try
                        End If
                    End If
                End If
            Catch ex As Exception
                em.Append("Error processing timer action UI post: " & ex.Message)
            End Try
            Return em.ToString
        End Function

        Private Function EvAct_BASE_ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            Return ProcessPostUI(Data, ActionID)
        End Function
        ''' <summary>
        ''' Returns the same text as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function
        ''' <summary>
        ''' Produces the one-line event summary, e.g. "Set Timer Porch to time …" with the span
        ''' formatted by Global_Utils.FormatTimeSpan. An action that matches no case, such as the
        ''' initial 0, yields "".
        ''' </summary>
        Friend Function FormatUI() As String
            Dim s As New StringBuilder
            Try
                Select Case TimerAction
                    Case evACT_TIMER.TIMER_ACTION_TYPE.StartOrRestart
                        s.Append("Start Timer " & TimerName)
                    Case evACT_TIMER.TIMER_ACTION_TYPE.sStop
                        s.Append("Stop Timer " & Me.TimerName)
                    Case evACT_TIMER.TIMER_ACTION_TYPE.rResume
                        s.Append("Resume Timer " & Me.TimerName)
                    Case evACT_TIMER.TIMER_ACTION_TYPE.ResetTo
                        s.Append("Set Timer " & Me.TimerName & " to time " & Global_Utils.FormatTimeSpan(Me.TimerActionResetTo, True, True, True))
                End Select
            Catch ex As Exception
                WriteMon("Error", "Exception in (Timer Action)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                s.Append("Exception in (Timer Action)/Format UI: " & ex.Message)
            End Try
            Return s.ToString
        End Function
        Private Function EvAct_BASE_FormatUI() As String Implements EvAct_BASE.FormatUI
            Return FormatUI()
        End Function
        ''' <summary>
        ''' Timers are not devices, so no device reference is reported.
        ''' </summary>
        Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            Return False
        End Function
        ''' <summary>
        ''' The voice and phone arguments are ignored; this overload behaves like the parameterless
        ''' Handle.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            Return Handle()
        End Function
        ''' <summary>
        ''' Starts, stops, resumes or sets the named timer through the event manager as TimerAction says.
        ''' </summary>
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle
            ' The timer is looked up by name on every run, so a renamed or deleted timer is found
            ' missing here. Now is passed as the timestamp for each timer call, and an undefined
            ' action falls to Case Else and returns False.
            Dim t As clsTIMER = EventManager.TimerGet(TimerName)
            If t Is Nothing Then
                WriteMon("Warning", "Event " & EventName(mvarevref) & " could not change timer " & TimerName & ", it is no longer in the system.")
                Return False
            End If
            Select Case TimerAction
                Case evACT_TIMER.TIMER_ACTION_TYPE.StartOrRestart
                    t.T_Start_Restart(Now)
                Case evACT_TIMER.TIMER_ACTION_TYPE.sStop
                    t.T_Stop(Now)
                Case evACT_TIMER.TIMER_ACTION_TYPE.rResume
                    t.T_Resume(Now)
                Case evACT_TIMER.TIMER_ACTION_TYPE.ResetTo
                    t.T_ResetTo(TimerActionResetTo, Now)
                Case Else
                    Return False
            End Select
            Return True
        End Function
        Public Property TimerName() As String
            Get
                ' An empty or null stored name is read back as "".
                If StringIsNullOrEmpty(mvarTName) Then Return ""
                Return mvarTName
            End Get
            Set(ByVal Value As String)
                If StringIsNullOrEmpty(Value) Then Value = ""
                mvarTName = Value
            End Set
        End Property
        Public Property TimerAction() As evACT_TIMER.TIMER_ACTION_TYPE
            Get
                Return mvarTA
            End Get
            Set(ByVal Value As evACT_TIMER.TIMER_ACTION_TYPE)
                ' Undefined values are still stored, but only defined ones set mvarTASet; this
                ' setter never clears it.
                If [Enum].IsDefined(GetType(evACT_TIMER.TIMER_ACTION_TYPE), Value) Then mvarTASet = True
                mvarTA = Value
            End Set
        End Property
        <Serializable()> _
        Public Enum TIMER_ACTION_TYPE
            ResetTo = 1
            StartOrRestart
            sStop
            rResume
        End Enum
    End Class
End Namespace
