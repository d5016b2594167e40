Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes

#Region "RECURRING TRIGGER"

    ''' <summary>
    ''' These events trigger on a recurring basis
    ''' THIS CLASS DOES NOT MANAGE THE TRIGGERING.  THAT IS HANDLED BY THE RECURRING TRIGGER MANAGER.
    ''' </summary>
    <Serializable()>
    Public Class EvTrig_RECURRING
        Implements EvTrig_BASE

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' This is a message to display to the user in the UI
        ''' </summary>
        Dim mvarMessage As String = ""
        ''' <summary>
        ''' UIMessage is left out of the JSON. The accessors turn Nothing into "", so callers never
        ''' get Nothing.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The recurring trigger does not support conditions
        ''' </summary>
        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The recurring trigger has triggers
        ''' </summary>
        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property


        ''' <summary>
        ''' Stores the specific type of this trigger instance
        ''' </summary>
        Dim mvarTriggerSubType As Integer
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal value As Integer)
                mvarTriggerSubType = value
                ' These two flags drive the timing rules in TriggerTrue, so they must follow the
                ' subtype. Any other value leaves them as they were.
                Select Case value
                    Case 1 '1.  The Event Will Automatically Trigger Every...
                        Reference_Hour = False
                        Once_Per_Hour = False
                    Case 2 '2.  The Event Will Automatically Trigger from the Top of the Hour Every...
                        Reference_Hour = True
                        Once_Per_Hour = False
                    Case 3 '3.  The Event Will Automatically Trigger Once per Hour at Minute...
                        Reference_Hour = True
                        Once_Per_Hour = True
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Matches the three subtypes, numbered 1 to 3, that SubTriggerName names.
        ''' </summary>
        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 3
            End Get
        End Property


        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property

        ''' <summary>
        ''' A negative argument means the stored subtype. Unknown numbers give "".
        ''' </summary>
        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get

                If mvarCondition Then Return ""

                Dim iTmp As Integer
                If iSubTrig < 0 Then
                    iTmp = mvarTriggerSubType
                Else
                    iTmp = iSubTrig
                End If

                Select Case iTmp
                    Case 1
                        Return "The Event Will Automatically Trigger Every..."
                    Case 2
                        Return "The Event Will Automatically Trigger from the Top of the Hour Every..."
                    Case 3
                        Return "The Event Will Automatically Trigger Once per Hour from the Top of the Hour at..."
                    Case Else
                        Return ""
                End Select

            End Get
        End Property


        ''' <summary>
        ''' Has the trigger been fully configured?
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim bResult As Boolean = False

                bResult = RecurrIntervalSet
                ' If the trigger is not configured AND the flag is not set, set the flag.
                ' IF it is configured and the flag is set, clear the flag.
                ' Basically make sure the flag matches the fact that there are actions needed
                If bResult AndAlso mvarTriggerSubType = 1 Then
                    ' With subtype 1 and a zero interval every check would pass, so that pairing
                    ' counts as unconfigured. Subtypes 2 and 3 accept zero, which aligns firing to
                    ' the top of the hour.
                    If Me.RecurringInterval.TotalSeconds = 0 Then
                        bResult = False
                    End If
                End If
                ' A negative subtype is unconfigured even when an interval has been set. Other
                ' subtypes, including 0, depend on the interval alone.
                If mvarTriggerSubType < 0 Then
                    bResult = False
                End If
                ' Reading this property also keeps the TRIGGER_CONFIGURED flag in step with the
                ' result, so it has a side effect.
                If bResult Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If

                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' The trigger name is a title for the trigger
        ''' </summary>
        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Recurring Trigger Happens"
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
        Public ReadOnly Property Version As Double Implements EvTrig_BASE.Version
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' This determines the grouping of triggers/conditions.  
        ''' This feature is not really used in Scheduler, but is included in order to be
        ''' compatible with forms/events created from Event Trigger &amp; Actions
        ''' </summary>
        Dim mvarTriggerGroupID As Short
        ''' <summary>
        ''' With IgnoreAndPopulate and a default of 0, a group ID of 0 is left out of the JSON and a
        ''' missing one is read back as 0.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        <System.ComponentModel.DefaultValue(0)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property

        ''' <summary>
        ''' This is the index of the parent event in the event manager
        ''' </summary>
        Dim mvarRef As Integer
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal value As Integer)
                mvarRef = value
            End Set
        End Property

        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_RECURRING
            End Get
        End Property

        ''' <summary>
        ''' Event Trigger Misc comes from Events2.vb and applies to specific types of triggers
        ''' </summary>
        Private mvarTrigMISC As UInteger
        <JsonIgnore()>
        Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property
        Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            ' Any shared bit counts, so with a multi-bit mask this returns True if any one of its
            ' bits is set.
            If (mvarTrigMISC And CheckMisc) Then Return True
            Return False
        End Function
        Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            ' And Not clears only the given bits and keeps the others.
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        'The recurring interval - AND other info required for the interval (e.g., hour)

        Friend Function BuildUI(sUnique As String) As String
            Dim sbHTML As New StringBuilder
            Try
                ' The control name "RecurringInterval" must match the name ProcessPostUI looks
                ' for. sUnique keeps several triggers on one page apart.
                Dim timePicker As New clsJQuery.jqTimeSpanPicker("RecurringInterval" & sUnique, "", "Events", False)
                timePicker.showSeconds = True
                ' Days are not offered, and FormatUI reads only the Hours, Minutes and Seconds
                ' parts.
                timePicker.showDays = False
                timePicker.defaultTimeSpan = Me.RecurringInterval
                timePicker.width = 3
                timePicker.submitForm = True
                sbHTML.Append(timePicker.Build)
            Catch ex As Exception
                sbHTML.Append("Exception building UI for recurring trigger: " & ex.Message)
            End Try
            Return sbHTML.ToString
        End Function

        Private Function EvTrig_BASE_BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return Me.BuildUI(sUnique)
        End Function

        Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String
            ' Nothing or empty posted data changes nothing and returns no message.
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim collection As Specialized.NameValueCollection
            Dim sbResult As New StringBuilder

            Try
                collection = System.Web.HttpUtility.ParseQueryString(Data)
                If collection Is Nothing Then Return ""
                If collection.Count < 1 Then Return ""

                Dim sKey As String
                Dim sValue As String
                Dim ctrlInfo As eventsPageBuilder.EventWebControlInfo
                For iIndex As Integer = 0 To collection.Count - 1
                    sKey = collection.GetKey(iIndex)
                    sValue = collection(sKey).Trim
                    If StringIsNullOrEmpty(sKey) Then Continue For
                    ' The "id" field is skipped and not treated as a control.
                    If sKey.Trim = "id" Then Continue For
                    ctrlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                    If Not ctrlInfo.Decoded Then Continue For
                    ' Posted data can hold controls of other triggers. Only those with this
                    ' trigger's group ID and the given trigger ID are applied.
                    If Not (ctrlInfo.EventTriggerGroupID = Me.mvarTriggerGroupID And ctrlInfo.TriggerORActionID = TriggerID) Then Continue For

                    'We only have 1 control to handle
                    If ctrlInfo.Name_or_ID = "RecurringInterval" Then
                        Dim bResult As Boolean
                        ' An empty value leaves the current interval unchanged.
                        If Not StringIsNullOrEmpty(sValue) Then
                            Try
                                ' Passing the property ByRef makes VB call its setter once
                                ' TryParse returns, even on failure. TryParse then writes
                                ' TimeSpan.Zero and the setter marks the interval as set, which is
                                ' why the flag is cleared after the call and not before it.
                                bResult = TimeSpan.TryParse(sValue.Trim, Me.RecurringInterval)
                                If Not bResult Then
                                    Me.RecurrIntervalSet = False
                                    sbResult.Append("Timespan value of " & sValue & " is not formatted properly.")
                                    ' Resetting the last fire time makes the next TriggerTrue
                                    ' rebase it. A successful parse leaves the last fire time as
                                    ' it was.
                                    Me.Recurring_Last = DateTime.MinValue
                                End If
                            Catch ex As Exception
                                sbResult.Append("Exception parsing the value entered (" & sValue & "): " & ex.Message)
                            End Try
                        End If
                    End If


                Next
            Catch ex As Exception
            End Try

            ' Returns the accumulated error messages, which are empty on success. An exception
            ' outside the parse is swallowed, and the messages gathered so far are returned.
            Return sbResult.ToString()
        End Function

        Private Function EvTrig_BASE_ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            Return Me.ProcessPostUI(Data, TriggerID)
        End Function

        Friend Function FormatUI() As String
            Dim sbHTML As New StringBuilder
            Try
                Dim sTime As String = FormatTimeSpan(Me.RecurringInterval, True, True, False)

                Select Case Me.mvarTriggerSubType
                    Case 1 '1.  The Event Will Automatically Trigger Every...
                        sbHTML.Append("The event will automatically trigger every " & sTime)
                    Case 2 '2.  The Event Will Automatically Trigger from the Top of the Hour Every...
                        'Special case - just one hour...
                        If Me.RecurringInterval.TotalSeconds = 0 Then
                            ' Subtype 2 with a zero interval fires at minute 0 of every hour,
                            ' hence the every-hour wording.
                            sbHTML.Append("The event will automatically trigger from the top of the hour every hour.")
                        ElseIf Me.RecurringInterval.Hours = 0 Then
                            sbHTML.Append("The event will automatically trigger from the top of the hour every " & sTime)
                        Else
                            ' Splits the interval into a whole-hour count and a
                            ' minutes-and-seconds offset after the hour. Any days are dropped.
                            Dim iHours As Integer = Me.RecurringInterval.Hours
                            Dim newTimeSpan As TimeSpan = New TimeSpan(0, Me.RecurringInterval.Minutes, Me.RecurringInterval.Seconds)
                            sbHTML.Append("The event will automatically trigger every ")
                            If iHours = 1 Then
                                sbHTML.Append("other hour at ")
                            Else
                                sbHTML.Append(iHours.ToString & " hours at ")
                            End If
                            sbHTML.Append(FormatTimeSpan(newTimeSpan, True, True, False))
                            sbHTML.Append(" after the hour.")
                        End If
                    Case 3 '3.  The Event Will Automatically Trigger Once per Hour from the Top of the Hour at...
                        ' Uses the same split as subtype 2: the hour part is the spacing and the
                        ' rest is the offset after the hour.
                        If Me.RecurringInterval.Hours = 0 Then
                            sbHTML.Append("The event will automatically trigger once every " & sTime & " after the hour.")
                        Else
                            Dim iHours As Integer = Me.RecurringInterval.Hours
                            Dim newTimeSpan As TimeSpan = New TimeSpan(0, Me.RecurringInterval.Minutes, Me.RecurringInterval.Seconds)
                            sbHTML.Append("The event will automatically trigger once every ")
                            If iHours = 1 Then
                                sbHTML.Append("other hour at ")
                            Else
                                sbHTML.Append(iHours.ToString & " hours at ")
                            End If
                            sbHTML.Append(FormatTimeSpan(newTimeSpan, True, True, False))
                            sbHTML.Append(" after the hour.")
                        End If
                End Select

            Catch ex As Exception
                sbHTML.Append("Exception formatting display of recurring trigger: " & ex.Message)
            End Try
            Return sbHTML.ToString
        End Function

        Private Function EvTrig_BASE_FormatUI() As String Implements EvTrig_BASE.FormatUI
            Return Me.FormatUI()
        End Function

        ''' <summary>
        ''' Not applicable for the type of trigger
        ''' </summary>
        <System.ComponentModel.DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                ' Always False, and the setter discards the value, so a recurring trigger can
                ' never be loaded or set as a condition.
                Return False
            End Get
            Set(ByVal Value As Boolean)
                'Do nothing.
            End Set
        End Property

        ''' <summary>
        ''' Condition applied to the event.
        ''' </summary>
        Dim mvarCondition As Boolean

        ''' <summary>
        ''' This is the recurring interval
        ''' </summary>
        Public mvarRI As TimeSpan
        Private mvarRecurringInterval As TimeSpan
        Private RecurrIntervalSet As Boolean = False
        ''' <summary>
        ''' If formatting throws, the function ends without a Return and yields Nothing.
        ''' </summary>
        Public Function RecurringimeSpanFormatted() As String
            Try
                Return FormatTimeSpan(Me.mvarRecurringInterval, True, True, False)
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Returns the same value as the RecurringInterval getter.
        ''' </summary>
        Public Function GetRecurringInterval() As TimeSpan
            Return mvarRecurringInterval
        End Function

        Public Property RecurringInterval() As TimeSpan
            Get
                Return mvarRecurringInterval
            End Get
            Set(value As TimeSpan)
                ' Rounds sub-second intervals to whole seconds; Convert.ToInt32 rounds half to
                ' even. Example: 90.6 seconds becomes 91 seconds. Every assignment, including a
                ' zero interval, marks the interval as set.
                If value.Milliseconds > 0 Then
                    value = New TimeSpan(0, 0, Convert.ToInt32(value.TotalSeconds))
                End If
                mvarRecurringInterval = value
                RecurrIntervalSet = True
            End Set
        End Property

        ''' <summary>
        ''' DateTime.MinValue means no fire has been recorded yet. TriggerTrue then backdates it,
        ''' and a failed interval parse sets it back to this value.
        ''' </summary>
        Public Recurring_Last As Date = DateTime.MinValue
        Private mvarPaused As Boolean = False
        ''' <summary>
        ''' Both flags are set only through TriggerSubType.
        ''' </summary>
        Public Reference_Hour As Boolean = False
        Public Once_Per_Hour As Boolean = False
        Private TriggerTrueRecurringLock As New Object
        Public Function TriggerTrue(TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            ' SyncLock throws on Nothing, so a missing lock object is recreated before locking.
            If TriggerTrueRecurringLock Is Nothing Then TriggerTrueRecurringLock = New Object
            ' The whole check and the update of the last fire time run under one lock, so two
            ' concurrent calls cannot both fire for the same moment.
            SyncLock TriggerTrueRecurringLock


                ' This also refreshes the TRIGGER_CONFIGURED flag as a side effect.
                If Not Me.TriggerConfigured Then Return False

                'Get the parent event
                Dim evt As EventClass = Nothing
                Try
                    ' A lookup failure is handled the same way as a missing event.
                    evt = Global_Vars2.EventManager.GetEvent(Me.evRef)
                Catch ex As Exception
                    evt = Nothing
                End Try

                'If we are catching up, only process events that are enabled
                If gCatchingUp Then
                    ' While catching up, only events with the INCLUDE_PF flag are checked, and a
                    ' missing event never fires.
                    If evt Is Nothing Then Return False
                    If evt.MiscCheck(evMISC.INCLUDE_PF) = False Then Return False
                End If

                ' Without a parent event the trigger never fires, whether catching up or not.
                If evt IsNot Nothing Then
                    'OK, we need to figure out what time frame to start with based on the first time the event checks it
                    If Not RecurrIntervalSet Then Return False

                    Dim Last_Minus_Time_Do_Not_Check As Date
                    Dim TimeDiff As TimeSpan

                    Try
                        'First time through after a re-start, the Recurring_Last won't be set to anything.  Set it now.
                        If Recurring_Last = DateTime.MinValue Then
                            ' Backdates the last fire to one interval plus a year before now, so
                            ' the first elapsed-time check passes at once. For a 15 minute
                            ' interval that is about 365 days and 15 minutes ago. Leaving it at
                            ' DateTime.MinValue would make the seconds count below too large for
                            ' an Int32.
                            Last_Minus_Time_Do_Not_Check = Now.AddDays((Me.RecurringInterval.TotalDays + 365.25) * -1)
                            Recurring_Last = Last_Minus_Time_Do_Not_Check
                        End If

                        ' The difference is rounded to whole seconds as an Int32, which holds
                        ' about 68 years. A larger gap makes Convert.ToInt32 throw, and the catch
                        ' returns False. A TimeVal earlier than the last fire gives a negative
                        ' difference, which always fails the interval check.
                        TimeDiff = New TimeSpan(0, 0, Convert.ToInt32(TimeVal.Subtract(Recurring_Last).TotalSeconds))
                    Catch ex As Exception
                        WriteMon("Error", "Exception calculating the last time the event was triggered for the recurring trigger: Event " & EventName(evt) & ", Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
                        Return False
                    End Try

                    ' Every subtype needs at least one full interval since the last fire. The
                    ' hour-aligned checks below only narrow which moments within that can fire.
                    ' TimeVal is recorded as the new last fire time only when every check passes.
                    If TimeDiff.TotalSeconds < Me.RecurringInterval.TotalSeconds Then Return False

                    'Only want to run once, and it has been too soon...
                    If Me.Once_Per_Hour Then
                        ' Keeps subtype 3 from firing twice within an hour, even when the interval
                        ' is shorter than an hour.
                        If TimeDiff.TotalSeconds < 3600 Then Return False 'Only run once per hour
                    End If

                    'Are we referncing the top of the hour AND it has not been configured to trigger once per hour?
                    If Me.Reference_Hour Then

                        If Once_Per_Hour Then
                            ' Only the interval's minute and second are compared, so its hour part
                            ' only sets the minimum gap through the elapsed-time check. Example:
                            ' 00:15:30 fires at 15 minutes 30 seconds past each hour.
                            If TimeVal.Minute <> Me.RecurringInterval.Minutes Then Return False
                            If TimeVal.Second <> Me.RecurringInterval.Seconds Then Return False
                        Else
                            'How many times should this thing trigger per hour?
                            Dim iTriggersPerHour As Integer
                            Try
                                If Me.RecurringInterval.TotalSeconds = 0 Then
                                    iTriggersPerHour = 0
                                Else
                                    ' This is the number of whole triggers that fit in an hour,
                                    ' truncated. Example: a 20 minute interval gives 3600 / 1200 =
                                    ' 3, and a 25 minute interval gives 3600 / 1500 = 2.4, so 2.
                                    iTriggersPerHour = CInt(Fix(3600 / Convert.ToInt32(Me.RecurringInterval.TotalSeconds))) '3600 seconds in an hour
                                End If
                            Catch
                                iTriggersPerHour = 0
                            End Try

                            ' Intervals longer than an hour give zero triggers per hour, and so
                            ' does a zero interval. These fire only when the minute and second
                            ' equal those of the interval. For example, 01:20:00 fires at minute
                            ' 20 once at least 80 minutes have passed.
                            If iTriggersPerHour < 1 Then 'Default to 1 trigger per hour
                                If TimeVal.Minute <> Me.RecurringInterval.Minutes Then Return False
                                If TimeVal.Second <> Me.RecurringInterval.Seconds Then Return False
                            Else
                                Dim iMinute, iSecond As Integer
                                Dim ts As TimeSpan
                                Dim bFound As Boolean = False
                                ' Minutes and seconds are multiplied separately, and TimeSpan
                                ' carries the overflow. Example: 00:07:30 at idx 2 builds 14
                                ' minutes 60 seconds, which is 00:15:00. A 20 minute interval at
                                ' idx 3 builds 60 minutes, whose Minutes part is 0, so the third
                                ' match is the top of the hour.
                                For idx As Integer = 1 To iTriggersPerHour
                                    iMinute = Me.RecurringInterval.Minutes * idx
                                    iSecond = Me.RecurringInterval.Seconds * idx
                                    ts = New TimeSpan(0, iMinute, iSecond)
                                    If TimeVal.Minute = ts.Minutes AndAlso TimeVal.Second = ts.Seconds Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next
                                If bFound = False Then Return False
                            End If

                        End If

                    End If 'If Me.Reference_Hour

                    'OK, we obviously will have triggered now, keep track
                    Recurring_Last = TimeVal

                    'We should trigger!
                    Return True

                End If

                'This shouldn't run, but just in case
                Return False

            End SyncLock
        End Function ' Function TriggerTrue(ByVal TimeVal As Date) As Boolean

        ''' <summary>
        ''' Records TimeVal as the last fire, so the next fire needs a full interval from then.
        ''' </summary>
        Public Sub TriggerReset(TimeVal As Date)
            Me.Recurring_Last = TimeVal
        End Sub

    End Class

#End Region


#Region "EVENT"

    ''' <summary>
    ''' Handles event triggers.  This is mostly ignored by scheduler.
    ''' </summary>
    <Serializable()>
    Public Class EvTrig_MANUAL
        Implements EvTrig_BASE

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' This is a message to display to the user in the UI
        ''' </summary>
        Dim mvarMessage As String = ""
        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The mnaual trigger does not support conditions
        ''' </summary>
        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The manual trigger has triggers
        ''' </summary>
        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property


        ''' <summary>
        ''' Stores the specific type of this trigger instance
        ''' </summary>
        Dim mvarTriggerSubType As Integer
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal value As Integer)
                mvarTriggerSubType = value
            End Set
        End Property

        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return Me.SubTriggerName(-1)
            End Get
        End Property

        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' This trigger is always configured as it is can be manually triggered without configuration
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                ' Always configured, and every read sets the TRIGGER_CONFIGURED flag.
                Me.Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The trigger name is a title for the trigger
        ''' </summary>
        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "This Event Is Manually Triggered"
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
        Public ReadOnly Property Version As Double Implements EvTrig_BASE.Version
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' This determines the grouping of triggers/conditions.  
        ''' This feature is not really used in Scheduler, but is included in order to be
        ''' compatible with forms/events created from Event Trigger &amp; Actions
        ''' </summary>
        Dim mvarTriggerGroupID As Short
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        <System.ComponentModel.DefaultValue(0)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property

        ''' <summary>
        ''' This is the index of the parent event in the event manager
        ''' </summary>
        Dim mvarRef As Integer
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal value As Integer)
                mvarRef = value
            End Set
        End Property

        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_MANUAL
            End Get
        End Property

        ''' <summary>
        ''' Event Trigger Misc comes from Events2.vb and applies to specific types of triggers
        ''' </summary>
        Private mvarTrigMISC As UInteger
        <JsonIgnore()>
        Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property
        Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (mvarTrigMISC And CheckMisc) Then Return True
            Return False
        End Function
        Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        Friend Function BuildUI(sUnique As String) As String
            Return ""
        End Function

        Private Function EvTrig_BASE_BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return Me.BuildUI(sUnique)
        End Function

        Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String
            Return ""
        End Function

        Private Function EvTrig_BASE_ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            Return Me.ProcessPostUI(Data, TriggerID)
        End Function

        Friend Function FormatUI() As String
            Return "This event is MANUALLY triggered"
        End Function

        Private Function EvTrig_BASE_FormatUI() As String Implements EvTrig_BASE.FormatUI
            Return Me.FormatUI()
        End Function

        ''' <summary>
        ''' Not applicable for the type of trigger
        ''' </summary>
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
        ''' Condition applied to the event.
        ''' </summary>
        Dim mvarCondition As Boolean


        ''' <summary>
        ''' Always False, so time-based polling never fires this event.
        ''' </summary>
        Public Function TriggerTrue(TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            'This is triggered manually only.
            Return False
        End Function

    End Class ' Public Class EvTrig_MANUAL


#End Region

#Region "GLOBAL_CONDITIONS"

    ''' <summary>
    ''' Handles global condition triggers.  This is mostly ignored by scheduler.
    ''' </summary>
    <Serializable()>
    Public Class EvTrig_GLOBAL_CONDITIONS
        Implements EvTrig_BASE

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' This is a message to display to the user in the UI
        ''' </summary>
        Dim mvarMessage As String = ""
        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The global conditions trigger supports conditions
        ''' </summary>
        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The global conditions trigger has no triggers
        ''' </summary>
        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Stores the specific type of this trigger instance
        ''' </summary>
        Dim mvarTriggerSubType As Integer
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal value As Integer)
                mvarTriggerSubType = value
            End Set
        End Property

        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 2
            End Get
        End Property

        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return Me.SubTriggerName(-1)
            End Get
        End Property

        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim iSub As Integer = -1
                If iSubTrig < 0 Then
                    iSub = mvarTriggerSubType
                Else
                    iSub = iSubTrig
                End If
                Select Case iSub
                    Case 1
                        Return "The Group Conditions are All True"
                    Case 2
                        Return "The Group Conditions are All False"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' This trigger is configured once a sub type (all true or all false) has been chosen
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim bResult As Boolean = False
                ' Only subtypes 1 and 2 count as configured. Reading this also keeps the
                ' TRIGGER_CONFIGURED flag in step.
                Select Case mvarTriggerSubType
                    Case 1 'All are true
                        bResult = True
                    Case 2 'All are false
                        bResult = True
                End Select
                If bResult Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' The trigger name is a title for the trigger
        ''' </summary>
        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "The Group Conditions Are..."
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
        Public ReadOnly Property Version As Double Implements EvTrig_BASE.Version
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' This determines the grouping of triggers/conditions.  
        ''' This feature is not really used in Scheduler, but is included in order to be
        ''' compatible with forms/events created from Event Trigger &amp; Actions
        ''' </summary>
        Dim mvarTriggerGroupID As Short
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        <System.ComponentModel.DefaultValue(0)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property

        ''' <summary>
        ''' This is the index of the parent event in the event manager
        ''' </summary>
        Dim mvarRef As Integer
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal value As Integer)
                mvarRef = value
            End Set
        End Property

        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
            End Get
        End Property

        ''' <summary>
        ''' Event Trigger Misc comes from Events2.vb and applies to specific types of triggers
        ''' </summary>
        Private mvarTrigMISC As UInteger
        <JsonIgnore()>
        Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property
        Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (mvarTrigMISC And CheckMisc) Then Return True
            Return False
        End Function
        Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        Friend Function BuildUI(sUnique As String) As String
            Return ""
        End Function

        Private Function EvTrig_BASE_BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return Me.BuildUI(sUnique)
        End Function

        Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String
            Return ""
        End Function

        Private Function EvTrig_BASE_ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            Return Me.ProcessPostUI(Data, TriggerID)
        End Function

        Friend Function FormatUI() As String
            ' Subtypes other than 1 and 2 report a configuration problem, matching
            ' TriggerConfigured.
            Select Case mvarTriggerSubType
                Case 1
                    Return "The Group Conditions are all TRUE"
                Case 2
                    Return "The Group Conditions are all FALSE"
                Case Else
                    Return "This condition is not configured properly."
            End Select
        End Function

        Private Function EvTrig_BASE_FormatUI() As String Implements EvTrig_BASE.FormatUI
            Return Me.FormatUI()
        End Function

        ''' <summary>
        ''' Not applicable for the type of trigger
        ''' </summary>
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
        ''' Condition applied to the event.
        ''' </summary>
        Dim mvarCondition As Boolean


        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue

            Dim evt As EventClass = Global_Vars2.EventManager.GetEvent(Me.evRef)
            ' Subtype 1 fires when the group conditions hold, and subtype 2 fires when they do
            ' not. Any other subtype never fires.
            If mvarTriggerSubType = 1 Then
                Return CheckGlobalConditions(evt, TimeVal)
            ElseIf mvarTriggerSubType = 2 Then
                Return Not CheckGlobalConditions(evt, TimeVal)
            End If
            Return False
        End Function

    End Class


#End Region

End Namespace
