' Defines the event trigger that compares a named timer's elapsed time with a stored time span.
' Sub-type 1 tests for equality, worded "is" or "becomes" depending on the Condition flag; 2 tests
' less than and 3 tests more than. The timer is kept only by name in mvarTIMERName and is looked
' up through EventManager on each access to mvarTIMER, so a deleted timer stops resolving. BuildUI
' and BuildTimerNameSelect render the timer picker and the time-span picker, and ProcessPostUI
' writes the posted choices back into the name and the span. FormatUI describes the setting, and
' TriggerTrue(Date) is the runtime test made against the owning event.
Imports System.Text
Imports Newtonsoft.Json
Imports Scheduler.clsTIMER

Namespace Classes
    <Serializable()>
    Public Class EvTrig_TIMER
        Implements EvTrig_BASE

        Private mvarMessage As String = ""

        ''' <summary>
        ''' The message text never comes back as Nothing, since a null stored in either direction
        ''' becomes an empty string, and it is not written to JSON.
        ''' </summary>
        <JsonIgnore> _
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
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
        '=====================================================================================
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                'This will always return true
                Return True
            End Get
        End Property

        ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Holds the selected comparison, 1 to 3. Any other value leaves the trigger unconfigured:
        ''' BuildUI and FormatUI then return an empty string and TriggerTrue returns False.
        ''' </summary>
        Private mvarTriggerSubType As Integer
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal Value As Integer)
                mvarTriggerSubType = Value
            End Set
        End Property

        ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                'One for each trigger type
                Return 3
            End Get
        End Property

        ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' Passing -1 makes the indexed overload read the stored sub-type.
                Return SubTriggerName(-1)
            End Get
        End Property

        ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim lKey As Integer
                If iSubTrig < 0 Then
                    'Get name for assigned sub-trigger type
                    lKey = mvarTriggerSubType
                Else
                    lKey = iSubTrig
                End If
                Select Case lKey
                    Case 1
                        ' Only sub-type 1 changes its wording with Condition; sub-types 2 and 3
                        ' read the same in both roles.
                        If Condition Then Return "A Timer's Value Is..." Else Return "A Timer's Value Becomes..."
                    Case 2
                        Return "A Timer's Value is Less than..."
                    Case 3
                        Return "A Timer's Value is More than..."
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim Ret As Boolean = True
                Select Case mvarTriggerSubType
                    Case 1, 2, 3
                        ' A valid sub-type also needs the named timer to still resolve. Deleting
                        ' or renaming the timer elsewhere therefore makes a saved trigger read as
                        ' unconfigured on the next check.
                        If mvarTIMER Is Nothing Then Ret = False
                    Case Else
                        Ret = False
                End Select
                If Ret Then
                    ' As in the other triggers, reading this property also writes the result into
                    ' the TRIGGER_CONFIGURED bit.
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return Ret
            End Get
        End Property

        ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Timer's Value is..."
            End Get
        End Property

        ReadOnly Property Version As Double Implements EvTrig_BASE.Version
            Get
                Return 2.0
            End Get
        End Property
        Public ReadOnly Property CounterName As String Implements EvTrig_BASE.CounterName
            Get
                Return ""
            End Get
        End Property
        Public ReadOnly Property Value_Trigger_Set As Boolean Implements EvTrig_BASE.Value_Trigger_Set
            Get
                Return False
            End Get
        End Property

        '=====================================================================================
        Private mvarTriggerGroupID As Short
        ''' <summary>
        ''' Json.NET leaves out a value of 0 when writing and fills in 0 when the property is
        ''' missing on reading.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal Value As Short)
                mvarTriggerGroupID = Value
            End Set
        End Property

        Private mvarRef As Integer
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property

        ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_TIMER
            End Get
        End Property

        Private mvarTriggered As Boolean
        Private mvarTrigMISC As UInt32
        <JsonIgnore()> _
        Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInt32)
                mvarTrigMISC = value
            End Set
        End Property

        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            ' Returns True when any of the requested bits is set.
            If (mvarTrigMISC And CheckMisc) Then Return True Else Return False
        End Function

        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            ' Or adds the given bits and leaves the others untouched.
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            ' And Not clears only the given bits.
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub


        Private mvarLast_Trigger_Time As Date
        Private mvarlasttriggertimevalid As Boolean

        '==============================================================================================
        Friend Function BuildUI(ByVal sUnique As String) As String
            Dim stb As New StringBuilder

            Try
                ' Controls are built only for sub-types 1 to 3. Any other sub-type returns an
                ' empty string rather than an error message.
                Select Case mvarTriggerSubType
                    Case 1, 2, 3
                        'We need to allow a selection of a timer  
                        stb.Append(BuildTimerNameSelect(sUnique))

                        ' The control ID carries sUnique, so several triggers can share one page.
                        ' ProcessPostUI matches this control by its decoded name, TimerValue.
                        Dim WC As New clsJQuery.jqTimeSpanPicker("TimerValue" & sUnique, "Time:", "Events", False)
                        WC.showSeconds = True
                        WC.showDays = True
                        ' The picker is pre-filled with the stored span, so reopening the page
                        ' shows the saved value.
                        WC.defaultTimeSpan = mvarTrigger
                        WC.width = 3
                        WC.submitForm = True
                        stb.Append(WC.Build)

                    Case Else
                        'Nothing to do yet
                        Return ""
                End Select
            Catch ex As Exception
                ' Errors are returned as text inside the markup instead of being thrown to the
                ' page builder.
                stb.Append("Error building Timer UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Private Function EvTrig_BASE_BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return BuildUI(sUnique)
        End Function

        ''' <summary>
        ''' Builds the timer overlay followed by a sorted drop list of every timer name, with the
        ''' timer this trigger currently names pre-selected.
        ''' </summary>
        Friend Function BuildTimerNameSelect(ByVal sUnique As String) As String
            Dim Tmrs() As clsTIMER
            Dim NameList As New SortedList
            Dim NameMatch As Boolean = False
            Dim sb As New StringBuilder
            Dim sName As String = ""

            Try

                ' The current name is empty when no timer resolves, which also leaves NameMatch
                ' False.
                If mvarTIMER IsNot Nothing Then sName = mvarTIMER.TimerName
                If sName Is Nothing Then sName = ""

                'Add overlay code - have to call it before the hs manager drop list...
                Tmrs = EventManager.GetTimers
                If Tmrs IsNot Nothing AndAlso Tmrs.Count > 0 Then
                    For Each tmr As clsTIMER In Tmrs
                        If tmr Is Nothing Then Continue For
                        Try
                            ' The SortedList keeps the names sorted and unique by their trimmed
                            ' form. A duplicate name, or a timer whose name is Nothing, throws
                            ' inside the inner Try and is left out.
                            NameList.Add(tmr.TimerName.Trim, tmr.TimerName.Trim)
                            If Not String.IsNullOrEmpty(sName.Trim) Then
                                If tmr.TimerName.Trim = sName.Trim Then NameMatch = True
                            End If
                        Catch ex2 As Exception
                        End Try
                    Next
                End If

                sb.Append(Web_UI_Util.TimerOverlay(sUnique, sName, "events", False))

                ' When there are no timers, only the overlay is returned and no drop list is
                ' built.
                If NameList.Count > 0 Then

                    'Build drop lists to select the timer
                    sb.Append("Timer:")
                    Dim DL As New clsJQuery.jqDropList("TimerNameSelect" & sUnique, "Events", True)
                    ' The placeholder is added, and selected, only when the current name is not
                    ' among the timers. Its parentheses are what ProcessPostUI uses to ignore it
                    ' if it is posted back.
                    If NameMatch = False Then DL.AddItem("(Select A Timer)", "", True)

                    Dim s As String = ""
                    For i = 0 To NameList.Count - 1
                        s = NameList.GetByIndex(i)
                        If StringIsNullOrEmpty(s) Then Continue For
                        ' This comparison ignores case, so the matching entry is selected even if
                        ' its casing differs from the stored name.
                        If NameMatch = True And s.Trim.ToLower = sName.Trim.ToLower Then
                            DL.AddItem(s, s, True)
                        Else
                            DL.AddItem(s, s, False)
                        End If
                    Next
                    sb.Append(DL.Build)

                End If

            Catch ex As Exception
                sb.Append("Error building Timer UI: " & ex.Message)
            End Try

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Collects the timer choices, the rename request and the new-timer request for this
        ''' trigger across all posted keys, then applies them after the loop in a fixed order: pick
        ''' the timer first, then rename. It returns user-facing error text, or an empty string when
        ''' nothing went wrong.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String

            ' An empty post changes nothing and returns an empty string.
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim col As Collections.Specialized.NameValueCollection
            Dim sb As New StringBuilder
            Dim sKey As String
            Dim sValue As String
            Dim ControlInfo As eventsPageBuilder.EventWebControlInfo

            '--- A bunch of what we need to do here making sure only one value 
            '    ends up getting changed, if the user has changed more than one
            '    thing. Because we don't know what they want to edit if they
            '    change more than one thing.
            Dim RenameTo As String = ""
            Dim ValidString_RenameTo As Boolean = True
            Dim AddNewTimer As Boolean = False
            Dim newT As clsTIMER = Nothing
            Dim sFrom As String = ""
            Dim sTo As String = ""
            Dim DoTimerRename As Boolean = False
            Try
                col = System.Web.HttpUtility.ParseQueryString(Data)
                If col IsNot Nothing Then
                    If col.Count > 0 Then
                        For i As Integer = 0 To col.Count - 1
                            sKey = col.GetKey(i)
                            sValue = col(sKey).Trim
                            If sValue Is Nothing Then sValue = ""
                            If StringIsNullOrEmpty(sKey) Then Continue For
                            ' The "id" key is not a control, so it is skipped.
                            If sKey.Trim = "id" Then Continue For

                            ControlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                            If ControlInfo.Decoded = True Then
                                ' Only controls whose group ID and trigger ID both match this
                                ' trigger are applied.
                                If ControlInfo.EventTriggerGroupID = mvarTriggerGroupID And ControlInfo.TriggerORActionID = TriggerID Then
                                    Select Case ControlInfo.Name_or_ID
                                        Case "SaveTimers"
                                            ' SaveTimers only records that the second timer choice
                                            ' (sTo) should win after the loop.
                                            DoTimerRename = True
                                        Case "TimerValue"
                                            If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                ' A span that parses goes straight into mvarTrigger;
                                                ' text that does not parse is reported back to the
                                                ' user.
                                                If Not System.TimeSpan.TryParse(sValue.Trim, mvarTrigger) Then
                                                    sb.Append("The time value " & sValue & " was not understood.")
                                                End If
                                            End If

                                        Case "TimerNameSelect", "TimerNameSelectTOO"
                                            If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                ' Values containing "(" are placeholder entries such
                                                ' as "(Select A Timer)", and they are skipped.
                                                If sValue.Contains("(") Then Continue For
                                                ' Once a new timer has been created in this post,
                                                ' later picks are ignored, so the new timer stays
                                                ' selected.
                                                If AddNewTimer Then Continue For
                                                newT = Nothing
                                                Try
                                                    newT = EventManager.TimerGet(sValue.Trim)
                                                Catch ex As Exception
                                                    newT = Nothing
                                                End Try
                                                If newT IsNot Nothing Then
                                                    ' TimerNameSelect feeds sFrom and TimerNameSelectTOO
                                                    ' feeds sTo. Only names that resolve to an existing
                                                    ' timer are kept.
                                                    If ControlInfo.Name_or_ID = "TimerNameSelect" Then
                                                        sFrom = newT.TimerName
                                                    Else
                                                        sTo = newT.TimerName
                                                    End If
                                                End If
                                            End If

                                        Case "TimerRename"
                                            If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                If sValue.Contains("(") Then Continue For
                                                ' The new name is only recorded here; it is applied
                                                ' after the loop, once the timer choice is settled.
                                                RenameTo = sValue
                                            End If

                                        Case "NewTimer"
                                            If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                If sValue.Contains("(") Then Continue For
                                                ' Any non-empty NewTimer value blocks a rename in
                                                ' the same post, whether or not the add succeeds.
                                                ValidString_RenameTo = False
                                                Try
                                                    If EventManager.TimerExists(sValue.Trim) Then
                                                        sb.Append("The new timer name provided (" & sValue.Trim & ") already exists as a timer.  Please choose another.")
                                                    Else
                                                        newT = New clsTIMER(sValue.Trim)
                                                        If EventManager.AddTimer(newT) = True Then
                                                            ' The new timer becomes this trigger's timer at
                                                            ' once.
                                                            mvarTIMERName = newT.TimerName
                                                            AddNewTimer = True
                                                            ' A choice posted before the new name must not replace it either.
                                                            sFrom = ""
                                                            sTo = ""
                                                        Else
                                                            sb.Append("Failed to add the new timer to the system.  Please try again.")
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If

                                    End Select
                                End If
                            End If
                        Next

                        ' Example: with TimerNameSelect=A and TimerNameSelectTOO=B, the trigger
                        ' points at B only if SaveTimers was also posted; otherwise it points at
                        ' A. If neither choice resolved, the stored name is left unchanged.
                        If DoTimerRename And Not String.IsNullOrEmpty(sTo) Then
                            newT = Nothing
                            Try
                                newT = EventManager.TimerGet(sTo.Trim)
                            Catch ex As Exception
                                newT = Nothing
                            End Try
                            If newT IsNot Nothing Then mvarTIMERName = newT.TimerName
                        ElseIf Not String.IsNullOrEmpty(sFrom) Then
                            newT = Nothing
                            Try
                                newT = EventManager.TimerGet(sFrom.Trim)
                            Catch ex As Exception
                                newT = Nothing
                            End Try
                            If newT IsNot Nothing Then mvarTIMERName = newT.TimerName
                        End If

                        ' The rename runs after the selection step, so it acts on the timer just
                        ' selected. For example, TimerNameSelect=Kitchen with TimerRename=Oven
                        ' first points the trigger at Kitchen, then renames Kitchen to Oven and
                        ' stores Oven.
                        If ValidString_RenameTo AndAlso Not StringIsNullOrEmpty(RenameTo) Then
                            Try
                                ' A name that is already taken is rejected, and no timer is
                                ' renamed.
                                If EventManager.TimerExists(RenameTo.Trim) Then
                                    sb.Append("The timer name " & RenameTo.Trim & " already exists.  Please choose another.")
                                Else
                                    Dim ns As String = ""
                                    If mvarTIMER IsNot Nothing Then
                                        ns = mvarTIMER.TimerName
                                        If Not StringIsNullOrEmpty(ns) Then
                                            EventManager.TimerRename(ns.Trim, RenameTo.Trim)
                                            newT = Nothing
                                            Try
                                                newT = EventManager.TimerGet(RenameTo.Trim)
                                            Catch ex As Exception
                                                newT = Nothing
                                            End Try
                                            ' The stored name is updated to follow the rename,
                                            ' because mvarTIMER finds the timer only by this name.
                                            If newT IsNot Nothing Then mvarTIMERName = newT.TimerName
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                sb.Append("Exception processing timer rename: " & ex.Message)
                            End Try
                        End If

                    End If
                End If

            Catch ex As Exception
                sb.Append("Error processing timer UI post: " & ex.Message)
            End Try
            ' The result is the joined messages; an empty string means every posted change was
            ' applied.
            Return sb.ToString

        End Function

        Private Function EvTrig_BASE_ProcessPostUI(Data As String, TriggerID As Integer) As String _
            Implements EvTrig_BASE.ProcessPostUI
            Return ProcessPostUI(Data, TriggerID)
        End Function

        Friend Function FormatUI() As String
            Dim stb As New StringBuilder
            Dim timersname As String = ""

            ' Without a resolvable timer, the text uses "A timer" in place of the name.
            If mvarTIMER IsNot Nothing Then
                timersname = mvarTIMER.TimerName
            Else
                timersname = "A timer"
            End If
            Dim tevaltext As String = ""
            tevaltext = FormatTimeSpan(mvarTrigger, True, True, False)

            Try
                ' Example: sub-type 2 with timer Oven gives "Timer Oven's value is less than "
                ' followed by the span as FormatTimeSpan renders it. Sub-types outside 1 to 3 give
                ' an empty string.
                Select Case mvarTriggerSubType
                    Case 1
                        If Condition Then
                            Return "Timer " & timersname & "'s value is " & tevaltext
                        Else
                            Return "Timer " & timersname & "'s value becomes " & tevaltext
                        End If

                    Case 2
                        Return "Timer " & timersname & "'s value is less than " & tevaltext

                    Case 3
                        Return "Timer " & timersname & "'s value is more than " & tevaltext

                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                stb.Append("Error formatting Timer trigger UI: " & ex.Message)
            End Try
            Return stb.ToString

        End Function

        Private Function EvTrig_BASE_FormatUI() As String Implements EvTrig_BASE.FormatUI
            Return FormatUI()
        End Function

        '======================================================================================

        Private mvarCondition As Boolean
        <System.ComponentModel.DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                mvarCondition = Value
            End Set
        End Property

        ''' <summary>
        ''' The target span is read and written through Trigger_Time, the copy helpers, the picker
        ''' and ProcessPostUI.
        ''' </summary>
        Private mvarTrigger As TimeSpan
        Public Function GetTimerTimespan() As TimeSpan
            'This is used for the group actions copy method
            Return mvarTrigger
        End Function
        Public Sub SetTimerTimespan(ts As TimeSpan)
            'This is only used for the group actions copy
            mvarTrigger = ts
        End Sub
        Public Sub SetTimerName(name As String)
            'This is only used for the group actions copy
            mvarTIMERName = name
        End Sub
        ''' <summary>
        ''' This is the only stored link to the timer; each use looks the timer up again from this
        ''' name.
        ''' </summary>
        Public mvarTIMERName As String = ""

        ''' <summary>
        ''' Does a fresh lookup on every access. It returns Nothing when there is no EventManager,
        ''' the name is blank, or the lookup throws.
        ''' </summary>
        Private ReadOnly Property mvarTIMER As clsTIMER
            Get
                If EventManager Is Nothing Then Return Nothing
                If mvarTIMERName Is Nothing Then Return Nothing
                If String.IsNullOrEmpty(mvarTIMERName.Trim) Then Return Nothing
                Dim Tmr As clsTIMER = Nothing
                Try
                    Tmr = EventManager.TimerGet(mvarTIMERName)
                Catch ex As Exception
                    Tmr = Nothing
                End Try
                Return Tmr
            End Get
        End Property

        ''' <summary>
        ''' Gives an empty string in place of Nothing.
        ''' </summary>
        ReadOnly Property TimerName As String
            Get
                If mvarTIMERName Is Nothing Then
                    Return ""
                Else
                    Return mvarTIMERName
                End If
            End Get
        End Property

        Property Trigger_Time As TimeSpan
            Get
                Return mvarTrigger
            End Get
            Set(ByVal value As TimeSpan)
                mvarTrigger = value
            End Set
        End Property

        '==============================================================================================
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            Dim Ev As EventClass = Nothing
            Try
                ' The owning event is looked up by evRef; if it cannot be found, the trigger does
                ' not fire.
                Ev = EventManager.GetEvent(evRef)
            Catch ex As Exception
                Ev = Nothing
            End Try
            If Ev Is Nothing Then Return False
            '-------------------
            If gCatchingUp = True Then
                ' While gCatchingUp is set, only events flagged INCLUDE_PF go on to be tested.
                If Ev.MiscCheck(evMISC.INCLUDE_PF) = False Then
                    'Pass this event, we are catching up
                    Return False
                End If
            End If
            '--- Get the timer and the matching info
            If mvarTIMER Is Nothing Then Return False
            Select Case mvarTriggerSubType
                Case 1
                    '--- Is the timer's value becomes (condition = false)
                    If mvarTIMER.Running = False Then Return False
                    ' Sub-type 1 needs a running timer and equality to the whole second after
                    ' rounding. Convert.ToInt32 rounds to the nearest whole number, so a 300 s
                    ' target matches an elapsed 299.6 s, since both become 300.
                    If Convert.ToInt32(mvarTIMER.T_Elapsed(TimeVal).TotalSeconds) = Convert.ToInt32(mvarTrigger.TotalSeconds) Then Return True
                    Return False

                Case 2
                    '--- If less than
                    If Convert.ToInt32(mvarTIMER.T_Elapsed(TimeVal).TotalSeconds) < Convert.ToInt32(mvarTrigger.TotalSeconds) Then Return True
                    Return False

                Case 3
                    '--- If more than
                    If Convert.ToInt32(mvarTIMER.T_Elapsed(TimeVal).TotalSeconds) > Convert.ToInt32(mvarTrigger.TotalSeconds) Then Return True
                    Return False
            End Select
            Return False   'to be safe
        End Function

    End Class
End Namespace
