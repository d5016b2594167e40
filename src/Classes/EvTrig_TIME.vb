Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Classes

    ''' <summary>
    ''' Time-of-day trigger and condition. The subtype selects the rule, and mvarCondition switches
    ''' between trigger use at second granularity and condition use at minute granularity.
    ''' </summary>
    <Serializable()>
    Public Class EvTrig_TIME
        Implements EvTrig_BASE

#Region "Persisted Properties"

        ''' <summary>
        ''' Ranges 1 to 16. Each value's meaning is given by SubTriggerName and the Select blocks
        ''' below.
        ''' </summary>
        Private mvarTriggerSubType As Integer

#Region "Trigger decoding properties"

        Private mvarTriggerGroupID As Short
        Private mvarRef As Integer
        ''' <summary>
        ''' True when this instance is used as a condition. This makes subtypes 2, 3 and 10 to 15
        ''' valid and switches comparisons and display from seconds to whole minutes.
        ''' </summary>
        Private mvarCondition As Boolean

#End Region

        ''' <summary>
        ''' Misc variable contains misc bit flags for event trigger emulation, etc.
        ''' </summary>
        ''' <remarks>Don't use this directly for reading, use the 'Misc' helper property! Use the misc_set and misc_clear functions to write it!</remarks>
        Private mvarTrigMISC As UInteger

        ''' <summary>
        ''' Minutes added to the event's time, sunrise or sunset when the event is secure and
        ''' gSecurityMode is on. Zero means no offset has been generated yet. BuildUI, FormatUI and
        ''' TriggerTrue each fill it on first use for a secure event and leave it alone while it is
        ''' nonzero.
        ''' </summary>
        <OptionalField(VersionAdded:=2)>
        Public security_offset As Short

        ''' <summary>
        ''' Only the time of day is used. DateTime.MinValue marks "not set".
        ''' </summary>
        <OptionalField(VersionAdded:=2)>
        Public ev_time As DateTime
        Dim mvar_ev_time As DateTime 'to store temp stringified time value from POST
        <OptionalField(VersionAdded:=2)>
        Public ev_offset As TimeSpan
        ''' <summary>
        ''' Time-of-day bounds for subtype 16. from is inclusive and to is exclusive, and the window
        ''' may wrap midnight.
        ''' </summary>
        Public ev_between_time_from As DateTime
        Public ev_between_time_to As DateTime

        Private mvarMessage As String

#End Region

#Region "EvTrig_Base properties and methods"

        ''' <summary>
        ''' Never returns Nothing. A null value is stored as empty text.
        ''' </summary>
        <JsonIgnore()>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(value As Integer)
                mvarTriggerSubType = value
            End Set
        End Property

        ''' <summary>
        ''' Matches the subtypes 1 to 16 named in SubTriggerName.
        ''' </summary>
        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 16
            End Get
        End Property

        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property

        ''' <summary>
        ''' A negative index means the current subtype. Condition-only subtypes fall through to
        ''' empty text when mvarCondition is false.
        ''' </summary>
        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim subTypeTest As Integer

                If iSubTrig < 0 Then
                    subTypeTest = mvarTriggerSubType
                Else
                    subTypeTest = iSubTrig
                End If

                Select Case subTypeTest
                    Case 1
                        Return "The Time is This:"
                    Case 2
                        If mvarCondition Then Return "The Time is Before This:"
                    Case 3
                        If mvarCondition Then Return "The Time is After This:"
                    Case 4
                        Return "The Time is Sunrise"
                    Case 5
                        Return "The Time is This Before Sunrise"
                    Case 6
                        Return "The Time is This After Sunrise"
                    Case 7
                        Return "The Time is Sunset"
                    Case 8
                        Return "The Time is This Before Sunset"
                    Case 9
                        Return "The Time is This After Sunset"
                    Case 10
                        If mvarCondition Then Return "The Time is Daytime (after Sunrise, before Sunset)."
                    Case 11
                        If mvarCondition Then Return "The Time is Nighttime (after Sunset, before Sunrise)."
                    Case 12
                        If mvarCondition Then Return "The Time is Before Sunrise, but After This:"
                    Case 13
                        If mvarCondition Then Return "The Time is Before Sunset, but After This:"
                    Case 14
                        If mvarCondition Then Return "The Time is After Sunrise, but Before This:"
                    Case 15
                        If mvarCondition Then Return "The Time is After Sunset, but Before This:"
                    Case 16
                        If mvarCondition Then Return "The Time is Between..."
                End Select

                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Every read also sets or clears the TRIGGER_CONFIGURED bit in mvarTrigMISC to match the
        ''' result, so reading this has a side effect.
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get

                Dim retval As Boolean = False

                Select Case mvarTriggerSubType
                    Case 4, 7

                        'does not need variables to run
                        retval = True

                    Case 5, 6, 8, 9 'require time span first
                        ' A zero offset counts as unset. Subtypes 4 and 7 cover the exact sunrise
                        ' and sunset moments.
                        If ev_offset.TotalSeconds = 0 Then
                            retval = False
                        Else
                            retval = True
                        End If
                    Case 1, 2, 3, 12, 13, 14, 15
                        ' DateTime.MinValue, set in New and by a failed parse, means no time has
                        ' been entered.
                        If DateTime.Compare(ev_time, DateTime.MinValue) = 0 Then
                            retval = False
                        Else
                            retval = True
                        End If
                    Case 10, 11
                        retval = True

                    Case 16
                        ' Both bounds must be set. One missing bound leaves the trigger
                        ' unconfigured.
                        If DateTime.Compare(ev_between_time_from, DateTime.MinValue) = 0 Or _
                            DateTime.Compare(ev_between_time_to, DateTime.MinValue) = 0 Then
                            retval = False
                        Else
                            retval = True
                        End If
                    Case Else
                        retval = False
                End Select

                'Handle the modifier condition
                Select Case mvarTriggerSubType
                    ' Even when its value is set, a condition-only subtype is unconfigured unless
                    ' Condition is true.
                    Case 2, 3, 10, 11, 12, 13, 14, 15

                        'condition is only used with the before after conditions 
                        If Not mvarCondition Then retval = False
                End Select

                'Handle misc bit flag setting
                If retval Then Misc_Set(evTrigMISC.TRIGGER_CONFIGURED) Else Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)

                Return retval
            End Get
        End Property

        Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "The Time Is..."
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

        ''' <summary>The grouping for or/or clauses.</summary>
        <System.ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property

        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(value As Integer)
                mvarRef = value
            End Set
        End Property

        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_TIME
            End Get
        End Property

        <JsonIgnore()>
        Public Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property

        ''' <summary>
        ''' True when any bit of CheckMisc is set in mvarTrigMISC.
        ''' </summary>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (Me.mvarTrigMISC And CheckMisc) <> 0 Then Return True Else Return False
        End Function

        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            Me.mvarTrigMISC = Me.mvarTrigMISC Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            ' Clears only the bits in Misc and leaves the others unchanged.
            Me.mvarTrigMISC = Me.mvarTrigMISC And Not Misc
        End Sub

        ''' <summary>
        ''' Builds the editor HTML for the current subtype. Like FormatUI and TriggerTrue, it may
        ''' assign security_offset for a secure event. Subtypes with no editor fields return empty
        ''' text.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI

            'Variables
            Dim stb As New System.Text.StringBuilder
            Dim ctrlDate As clsJQuery.jqTimePicker
            Dim ctrlSpan As clsJQuery.jqTimeSpanPicker
            Dim edt As EventClass
            Dim dt As DateTime = DateTime.MinValue
            Dim secure As Boolean = False
            Dim secAppend As String = ""

            'Check security status of event
            Try
                ' A failed lookup is treated as a non-secure event.
                edt = EventManager.GetEvent(Me.evRef)
            Catch
                edt = Nothing
            End Try
            If Not edt Is Nothing Then
                If edt.MiscCheck(evMISC.SECURITY) Then secure = True
            End If

            'If secure then apply security offset at random
            If secure And security_offset = 0 Then Me.security_offset = GenerateSecurityOffset()

            'If secure then set HTML code to be appended
            If secure Then secAppend = " " & HTML_Font("", "", "event_Txt_String") & "(Security)</font>"

            'Decode
            Try
                Select Case mvarTriggerSubType
                    Case 4, 7
                        'Sunrise or sunset
                        stb.Append("which is at ")
                        stb.Append(HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                        If mvarTriggerSubType = 4 Then
                            ' The security offset is shown only when the event is secure and
                            ' gSecurityMode is on, the same rule TriggerTrue uses.
                            dt = TriggerDateTimeSunrise(secure And gSecurityMode)
                        Else
                            dt = TriggerDateTimeSunset(secure And gSecurityMode)
                        End If
                        If mvarCondition Then
                            stb.Append(dt.ToShortTimeString & secAppend)
                        Else
                            stb.Append(dt.ToLongTimeString & secAppend)
                        End If
                        stb.Append("</font>" & vbCrLf)

                    Case 5, 6, 8, 9
                        'Span
                        ctrlSpan = New clsJQuery.jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
                        ' Seconds are hidden in condition mode because conditions compare whole
                        ' minutes.
                        ctrlSpan.showSeconds = IIf(mvarCondition, False, True)
                        ctrlSpan.showDays = False
                        ctrlSpan.defaultTimeSpan = Me.ev_offset
                        ctrlSpan.width = 3
                        ctrlSpan.submitForm = True
                        stb.Append(ctrlSpan.Build() & secAppend)

                    Case 1, 2, 3, 12, 13, 14, 15

                        'Absolute time
                        ctrlDate = New clsJQuery.jqTimePicker("evTime" & sUnique, "Time:", "Events", True)
                        ctrlDate.ampm = True
                        ctrlDate.showSeconds = IIf(mvarCondition, False, True)
                        If mvarCondition Then
                            ctrlDate.defaultValue = Me.ev_time.ToShortTimeString()
                        Else
                            ctrlDate.defaultValue = Me.ev_time.ToLongTimeString()
                        End If
                        ctrlDate.editable = False
                        ctrlDate.width = 5
                        stb.Append(ctrlDate.Build() & secAppend)

                    Case 16
                        'Between two times of day
                        ctrlDate = New clsJQuery.jqTimePicker("evTimeFrom" & sUnique, "From:", "Events", True)
                        ctrlDate.ampm = True
                        ctrlDate.showSeconds = True
                        ctrlDate.defaultValue = Me.ev_between_time_from.ToLongTimeString()
                        ctrlDate.width = 5
                        stb.Append(ctrlDate.Build())
                        ctrlDate = New clsJQuery.jqTimePicker("evTimeTo" & sUnique, " To:", "Events", True)
                        ctrlDate.ampm = True
                        ctrlDate.showSeconds = True
                        ctrlDate.defaultValue = Me.ev_between_time_to.ToLongTimeString()
                        ctrlDate.width = 5
                        stb.Append(ctrlDate.Build())

                    ' Daytime and nighttime need no input, so no editor is built.
                    Case 10, 11
                        Return ""

                    Case Else
                        Return ""

                End Select
            Catch ex As Exception
            End Try

            'Build HTML string
            Return stb.ToString

        End Function

        ''' <summary>
        ''' Display counterpart of SunriseFix. Subtypes 5 and 8 subtract ev_offset and 6 and 9 add
        ''' it, then security_offset minutes are added when Security is set. For example, sunrise at
        ''' 06:40 with a 00:20 offset, subtype 5 and security_offset 7 gives 06:27.
        ''' </summary>
        Private Function TriggerDateTimeSunrise(ByVal Security As Boolean) As DateTime

            'Purpose: Helper Function for the Format function.  Gets the raw sunrise value, with offsets applied

            Dim tm As DateTime

            Select Case mvarTriggerSubType
                Case 5, 8
                    tm = gSunriseDt.Subtract(ev_offset)
                Case 6, 9
                    tm = gSunriseDt.Add(ev_offset)
                Case Else
                    tm = gSunriseDt
            End Select

            If Security = True Then
                tm = tm.AddMinutes(security_offset)
            End If

            TriggerDateTimeSunrise = tm

        End Function

        ''' <summary>
        ''' Display counterpart of SunsetFix, with the same offset rules applied to gSunsetDt.
        ''' </summary>
        Private Function TriggerDateTimeSunset(ByVal Security As Boolean) As DateTime

            'Purpose: Helper Function for the Format function.  Gets the raw sunset value, with offsets applied

            Dim tm As DateTime

            Select Case mvarTriggerSubType
                Case 5, 8
                    tm = gSunsetDt.Subtract(ev_offset)
                Case 6, 9
                    tm = gSunsetDt.Add(ev_offset)
                Case Else
                    tm = gSunsetDt
            End Select

            If Security = True Then
                tm = tm.AddMinutes(security_offset)
            End If

            TriggerDateTimeSunset = tm

        End Function


        ''' <summary>
        ''' Applies posted values for this trigger and returns accumulated error text. Empty text
        ''' means nothing failed, including when Data is empty.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI

            'Variables

            'shared / for all triggers
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim Ctls As Specialized.NameValueCollection
            Dim stb As New System.Text.StringBuilder
            Dim ThisKey As String
            Dim ThisValue As String
            Dim info As eventsPageBuilder.EventWebControlInfo
            Dim TS As String = ""
            Dim hasTS As Boolean = False

            Try

                ' Parsing also URL-decodes the keys and values.
                Ctls = System.Web.HttpUtility.ParseQueryString(Data)

                If Not Ctls Is Nothing Then
                    If Ctls.Count > 0 Then
                        For i As Integer = 0 To Ctls.Count - 1

                            'Now process each control value
                            ThisKey = Ctls.GetKey(i)
                            ' A key posted more than once comes back as its values joined by
                            ' commas.
                            ThisValue = Ctls(ThisKey).Trim
                            If StringIsNullOrEmpty(ThisValue) Then ThisValue = ""

                            If StringIsNullOrEmpty(ThisKey) Then
                                Continue For 'For some reason this happens on OK/SAVE and Apply submits
                            End If

                            'Ignore the event id hidden variable, this is already handled by the PageBuilder!
                            If ThisKey.Trim = "id" Then
                                Continue For
                            End If

                            'special variable names sometimes get appended to ctrls
                            'in pagebuilder we denote the control type w/ a hidden data var
                            'so it doesn't matter what was appended.  We just retrieve and decode
                            info = eventsPageBuilder.Util_Get_Control_Info(ThisKey.Trim)
                            If info.Decoded Then
                                'add a special variable catcher for the group ID
                                If info.EventTriggerGroupID = mvarTriggerGroupID And info.TriggerORActionID = TriggerID Then
                                    'by butting this here, we handle any technical exceptions when juggling this specific control
                                    Select Case info.Name_or_ID
                                        Case "evTime" 'Format mm/dd/yyyy -or- also Special exception for time (hh:nn AM/PM)
                                            If Not StringIsNullOrEmpty(ThisValue) Then
                                                'all items require an Absolute date, so we will try to make one here
                                                'using the value we were given.  Maybe this first will not be formatted properly:
                                                Try
                                                    ' On failure TryParse still writes DateTime.MinValue
                                                    ' into ev_time. TriggerConfigured reads that as "no
                                                    ' time entered", so a bad entry unconfigures
                                                    ' subtypes 1, 2, 3 and 12 to 15 as well as reporting
                                                    ' the error.
                                                    If Not Date.TryParse(ThisValue.Trim, Me.ev_time) Then
                                                        stb.Append("Time value of " & ThisValue & " is not formatted properly.")
                                                    End If
                                                Catch ex As Exception
                                                    stb.Append("Exception parsing the value entered (" & ThisValue & "): " & ex.Message)
                                                End Try
                                            End If
                                        Case "evTimeFrom", "evTimeTo"
                                            If Not StringIsNullOrEmpty(ThisValue) Then
                                                Dim tm As DateTime
                                                If Not Date.TryParse(ThisValue.Trim, tm) Then
                                                    stb.Append("Time value of " & ThisValue & " is not formatted properly.")
                                                ElseIf info.Name_or_ID = "evTimeFrom" Then
                                                    Me.ev_between_time_from = tm
                                                Else
                                                    Me.ev_between_time_to = tm
                                                End If
                                            End If
                                        Case "Offset"
                                            If Not StringIsNullOrEmpty(ThisValue) Then
                                                'we found the value, reconstruct it
                                                TS = ThisValue.Trim
                                                ' The offset is only collected here and parsed once
                                                ' after the loop. If several matching Offset
                                                ' controls are posted, the last one seen wins.
                                                hasTS = True
                                            End If
                                    End Select

                                End If
                            End If
                        Next
                    End If
                End If

                'Build final time-span value
                If (hasTS) And (Not StringIsNullOrEmpty(TS)) Then
                    Try
                        ' On failure TryParse sets ev_offset to TimeSpan.Zero. TriggerConfigured
                        ' treats a zero offset as unset for subtypes 5, 6, 8 and 9.
                        If Not TimeSpan.TryParse(TS, Me.ev_offset) Then
                            stb.Append("Time value of " & TS & " is not formatted properly.")
                        End If
                    Catch ex As Exception
                        stb.Append("Exception parsing the value entered (" & TS & "): " & ex.Message)
                    End Try
                End If

            Catch ex As Exception
            End Try

            Return stb.ToString

        End Function


        ''' <summary>
        ''' Wraps a time in styled parentheses, with Append placed inside them. Condition mode shows
        ''' a short time and trigger mode a long time.
        ''' </summary>
        Private Function tfmt(ByVal dt As DateTime, ByVal Append As String) As String
            If Append Is Nothing Then Append = ""
            tfmt = ""
            tfmt = tfmt & HTML_Font("", "", "event_Txt_Selection") & "(</font>"
            tfmt = tfmt & HTML_Font("", "", "event_Txt_Option")
            If mvarCondition Then
                tfmt = tfmt & dt.ToShortTimeString
            Else
                tfmt = tfmt & dt.ToLongTimeString
            End If
            tfmt = tfmt & "</font>"
            tfmt = tfmt & Append
            tfmt = tfmt & HTML_Font("", "", "event_Txt_Selection") & ")</font>"
        End Function

        ''' <summary>
        ''' Builds the readable description of the trigger. A secure event may get its
        ''' security_offset assigned here.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI

            'Variables
            Dim str As New System.Text.StringBuilder
            Dim dt As DateTime = DateTime.MinValue
            Dim tStr As String = ""
            Dim secure As Boolean = False
            Dim secAppend As String = ""
            Dim edt As EventClass
            Dim tm As DateTime

            'Circumvent error in ev_time
            Try

                'Check security status of event
                Try
                    edt = EventManager.GetEvent(Me.evRef)
                Catch
                    edt = Nothing
                End Try
                If Not edt Is Nothing Then
                    If edt.MiscCheck(evMISC.SECURITY) Then secure = True
                End If

                'If secure then apply security offset at random
                If secure And security_offset = 0 Then Me.security_offset = GenerateSecurityOffset()

                'Set ev_time to correct temporary var
                tm = ev_time

                ' When no time is set, tStr stays empty and the description shows no time.
                If tm <> DateTime.MinValue Then

                    If mvarCondition Then
                        ' Rounded to the same granularity TriggerTrue uses, so the text shows the
                        ' time actually compared.
                        tm = DateTimeRound(tm, DateInterval.Minute, False)
                    Else
                        tm = DateTimeRound(tm, DateInterval.Second, False)
                    End If

                    'If secure then set HTML code to be appended
                    If secure Then secAppend = " " & HTML_Font("", "", "event_Txt_String") & "(S)</font>"

                    'Get security offset, if enabled (gSecurity is global property)
                    If gSecurityMode And secure Then
                        tm = tm.Add(TimeSpan.FromMinutes(security_offset))
                    End If

                    If mvarCondition Then
                        tStr = tm.ToShortTimeString
                    Else
                        tStr = tm.ToLongTimeString
                    End If

                End If

            Catch
                'Strict IsObject warning ignore genarated, borrowed code from Previous Version
                WriteMon("Warning", "Incorrect trigger date/time format in event Val=" & ev_time.ToString & ": " & EventName(evRef), "", 0, "HomeSeer", 0, True)
            End Try

            'Decode
            Try

                Select Case mvarTriggerSubType

                    Case 1 'absolute, must be now
                        str.Append("The time is at " & HTML_Font("", "", "event_Txt_Selection") & tStr & "</font>" & secAppend)

                    Case 2 'absolute, before
                        str.Append("The time is before " & HTML_Font("", "", "event_Txt_Selection") & tStr & "</font>" & secAppend)

                    Case 3 'absolute, after
                        str.Append("The time is after " & HTML_Font("", "", "event_Txt_Selection") & tStr & "</font>" & secAppend)

                    Case 4, 7
                        'Sunrise or sunset
                        If mvarTriggerSubType = 4 Then
                            str.Append("The time is sunrise. ")
                            dt = TriggerDateTimeSunrise(secure And gSecurityMode)
                            str.Append(tfmt(dt, secAppend))
                        Else
                            str.Append("The time is sunset. ")
                            dt = TriggerDateTimeSunset(secure And gSecurityMode)
                            str.Append(tfmt(dt, secAppend))
                        End If

                    Case 5
                        str.Append("The time is ")
                        str.Append(HTML_Font("", "", "event_Txt_Selection") & _
                                   FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
                        str.Append(" before sunrise. ")
                        dt = TriggerDateTimeSunrise(secure And gSecurityMode)
                        str.Append(tfmt(dt, secAppend))

                    Case 6
                        str.Append("The time is ")
                        str.Append(HTML_Font("", "", "event_Txt_Selection") & _
                                   FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
                        str.Append(" after sunrise. ")
                        dt = TriggerDateTimeSunrise(secure And gSecurityMode)
                        str.Append(tfmt(dt, secAppend))

                    Case 8
                        str.Append("The time is ")
                        str.Append(HTML_Font("", "", "event_Txt_Selection") & _
                                   FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
                        str.Append(" before sunset. ")
                        dt = TriggerDateTimeSunset(secure And gSecurityMode)
                        str.Append(tfmt(dt, secAppend))

                    Case 9
                        str.Append("The time is ")
                        str.Append(HTML_Font("", "", "event_Txt_Selection") & _
                                   FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
                        str.Append(" after sunset. ")
                        dt = TriggerDateTimeSunset(secure And gSecurityMode)
                        str.Append(tfmt(dt, secAppend))

                    Case 10
                        str.Append("The time is daytime (after sunrise, before sunset)." & secAppend)

                    Case 11
                        str.Append("The time is nighttime (after sunset, before sunrise)." & secAppend)

                    Case 12 'absolute, before
                        str.Append("The time is before sunrise, but after " & tStr & secAppend)

                    Case 13 'absolute, end of day.
                        str.Append("The time is before sunset, but after " & tStr & secAppend)

                    Case 14 'absolute, after
                        str.Append("The time is after sunrise, but before " & tStr & secAppend)

                    Case 15 'absolute, start of day.
                        str.Append("The time is after sunset, but before " & tStr & secAppend)

                    Case 16
                        ' Always shown as long times and without any security offset.
                        str.Append("The time is between " & ev_between_time_from.ToLongTimeString & " and " & ev_between_time_to.ToLongTimeString)

                    Case Else
                        Return ""

                End Select
            Catch ex As Exception

            End Try

            'Return formatted string
            Return str.ToString
        End Function

        <System.ComponentModel.DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(value As Boolean)
                mvarCondition = value
            End Set
        End Property

#End Region

#Region "0 Argument Constructor"

        ''' <summary>
        ''' MinValue marks every time as unset until the editor or deserialization fills it.
        ''' </summary>
        Public Sub New()
            ev_time = DateTime.MinValue
            ev_between_time_from = DateTime.MinValue
            ev_between_time_to = DateTime.MinValue
            mvarMessage = ""
            TriggerTrueTimeLock = New Object()
        End Sub

        '-- Thread sync object(s) - Do not persist
#Region "Thread Sync - Don't persist"
        Dim TriggerTrueTimeLock As Object
#End Region

#End Region

#Region "Trigger True Detection"

        ''' <summary>
        ''' In this method, there is enough typing to make my fingers numb.
        ''' </summary>
        ''' <param name="TimeVal"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function TriggerTrue(ByVal TimeVal As DateTime) As Boolean Implements EvTrig_BASE.TriggerTrue

            'limited amount of time to evaluate conditions (HOLD THE LINE!!)
            If TriggerTrueTimeLock Is Nothing Then TriggerTrueTimeLock = New Object()
            ' The lock keeps concurrent evaluations of one trigger from overlapping. It is
            ' recreated just above when missing, because an instance restored by deserialization
            ' may not have run New.
            SyncLock TriggerTrueTimeLock

                Dim edt As EventClass
                Try
                    edt = EventManager.GetEvent(Me.evRef)
                Catch
                    edt = Nothing
                End Try

                ' An event that cannot be found never makes its trigger true.
                If edt Is Nothing Then Return False

                'We dont count this as trigger true.
                If gCatchingUp Then
                    ' While gCatchingUp is set, only events flagged INCLUDE_PF can be true.
                    If Not edt.MiscCheck(evMISC.INCLUDE_PF) Then Return False
                End If

                'Variables
                Dim sunriseNOW As TimeSpan
                Dim sunsetNOW As TimeSpan
                Dim secure As Boolean = False

                'Check Misc state for security checking
                If edt.MiscCheck(evMISC.SECURITY) Then secure = True

                'If secure then apply security offset at random
                If secure And security_offset = 0 Then Me.security_offset = GenerateSecurityOffset()

                'Neutralize Date Portion of Time Stamp
                'This just helps us to make our comparisons viable

                'Determine the current quotient solution of these such items
                Dim etRelative As TimeSpan
                Dim setRelative As TimeSpan

                'Begin our return-value logic
                Try

                    Try
                        ' Only the time of day of ev_time is used and the date part is dropped.
                        ' For example, 01/01/0001 18:30:00 becomes 18:30:00.
                        etRelative = New TimeSpan(ev_time.Hour, ev_time.Minute, ev_time.Second)
                        setRelative = New TimeSpan(TimeVal.Hour, TimeVal.Minute, TimeVal.Second)

                        'round for precision
                        'the condition only works with minute granularity based on the UI, NOT On/After/Before!
                        If mvarCondition Then
                            ' Condition mode compares at whole-minute granularity and trigger mode
                            ' at whole seconds. Both sides are rounded the same way so equality
                            ' and ordering stay consistent.
                            etRelative = TimeSpanRound(etRelative, DateInterval.Minute, True, False)
                            setRelative = TimeSpanRound(setRelative, DateInterval.Minute, True, False)
                        Else
                            etRelative = TimeSpanRound(etRelative, DateInterval.Second, True, False)
                            setRelative = TimeSpanRound(setRelative, DateInterval.Second, True, False)
                        End If


                    Catch
                        'Strict IsObject warning ignore genarated, borrowed code, last line causes error because unknown
                        'method is used to retrieve time info.
                        WriteMon("Warning", "Incorrect trigger date/time format in event Val=" & ev_time.ToString & ": " & EventName(edt), "", 0, "HomeSeer", 0, True)
                        ' A time that cannot be split into hour, minute and second is logged and
                        ' counts as not true, rather than propagating.
                        Return False
                    End Try

                    'Get our security offset value (if enabled)
                    If secure = True And gSecurityMode = True Then
                        ' The security offset is applied in minutes to the configured time only,
                        ' never to the current time. With security_offset 7, 18:30:00 is treated
                        ' as 18:37:00. Sunrise and sunset get the same offset inside SunriseFix
                        ' and SunsetFix.
                        etRelative = etRelative.Add(TimeSpan.FromMinutes(security_offset))
                    End If

                    'We can expect the time to be off by a maximum of 1 second (trust me, I
                    'worked with MH long enough to know)

                    'Go from off highly likely to ever true
                    '
                    'Special note for time defaults
                    'We want to make all of our time values seconds, because for 
                    'sunset, homeseer like many systems works on minute values only
                    'for trigger firing.  While the quotient value is allow to be
                    'in seconds, it will never fire runtime because the timer is set to fire once a minute
                    'At the turn of the minute.  I.E. you can't set it to fire
                    '2:45:14 pm, even if that is the specific value HS would returrn,
                    'so we round to closest minute when we do the sunrise quotient

                    'Did NOT take into account trigday here, as not all setups use triggerdays at all.
                    'We would have to likely try to figure out if this specific item uses triggerdays,
                    'and then if so, loads a full week of True/False values?  Perhaps in the future
                    'we can implement a triggerdays universal routine as an add-on to everything below
                    'that performs after all else has conditionally returned a value of True - 
                    'making the default state for anything not True, false as we do now.

                    'Round Sunrise/SunsetNOW values to nearest second for comparison
                    'gSunrise and gSunset variables offset the Timer.vb timer's
                    'cyclic raising of the time fire, so the event triggers actually run
                    'an additional 30 seconds before the real sunrise/set event.

                    sunriseNOW = TimeSpanRound( _
                                    SunriseFix(secure And gSecurityMode).TimeOfDay, _
                                    DateInterval.Second, _
                                    True, _
                                    False)
                    ' sunriseNOW and sunsetNOW already include the offset for subtypes 5, 6, 8 and
                    ' 9 and the security offset when applicable. The cases below therefore compare
                    ' against them directly.
                    sunsetNOW = TimeSpanRound( _
                                    SunsetFix(secure And gSecurityMode).TimeOfDay, _
                                    DateInterval.Second, _
                                    True, _
                                    False)

                    'Handle the modifier condition
                    Select Case mvarTriggerSubType
                        Case 2, 3, 10, 11, 12, 13, 14, 15
                            ' These subtypes are only meaningful as conditions. Used as plain
                            ' triggers they never evaluate true, matching TriggerConfigured.
                            If Not mvarCondition Then Return False
                    End Select

                    Select Case mvarTriggerSubType
                        Case 1 'absolute, must be now
                            'Compare etRelative/ev_time value to the current setRelative/TimeVal value
                            If TimeSpan.Equals(etRelative, setRelative) Then Return True

                        Case 2 'absolute, before
                            If mvarCondition Then
                                If setRelative.Subtract(etRelative).TotalMinutes < 0 Then Return True
                            Else
                                If setRelative.Subtract(etRelative).TotalSeconds < 0 Then Return True
                            End If

                        Case 3 'absolute, after
                            If mvarCondition Then
                                If setRelative.Subtract(etRelative).TotalMinutes > 0 Then Return True
                            Else
                                If setRelative.Subtract(etRelative).TotalSeconds > 0 Then Return True
                            End If

                        Case 4 'sunrise
                            If mvarCondition Then
                                'remove seconds if mvarCondition applied
                                If Convert.ToInt32(sunriseNOW.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                            Else
                                'include seconds
                                If Convert.ToInt32(sunriseNOW.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                            End If

                        ' Cases 5 and 6 share the body of case 4 because the offset direction was
                        ' already applied when sunriseNOW was computed. For example, sunrise at
                        ' 06:40 with a 00:15 offset gives 06:25 for subtype 5 and 06:55 for
                        ' subtype 6.
                        Case 5 'sunrise +/- time span
                            If mvarCondition Then
                                'remove seconds if mvarCondition applied
                                If Convert.ToInt32(sunriseNOW.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                            Else
                                'include seconds
                                If Convert.ToInt32(sunriseNOW.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                            End If

                        Case 6 'sunrise +/- time span
                            If mvarCondition Then
                                'remove seconds if mvarCondition applied
                                If Convert.ToInt32(sunriseNOW.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                            Else
                                'include seconds
                                If Convert.ToInt32(sunriseNOW.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                            End If

                        Case 7 'sunset
                            If mvarCondition Then
                                'remove seconds if mvarCondition applied
                                If Convert.ToInt32(sunsetNOW.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                            Else
                                'include seconds
                                If Convert.ToInt32(sunsetNOW.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                            End If


                        ' Same as the sunrise cases: the offset direction is already inside
                        ' sunsetNOW.
                        Case 8 'sunset +/- time span
                            If mvarCondition Then
                                'remove seconds if mvarCondition applied
                                If Convert.ToInt32(sunsetNOW.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                            Else
                                'include seconds
                                If Convert.ToInt32(sunsetNOW.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                            End If

                        Case 9 'sunset +/- time span
                            If mvarCondition Then
                                'remove seconds if mvarCondition applied
                                If Convert.ToInt32(sunsetNOW.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                            Else
                                'include seconds
                                If Convert.ToInt32(sunsetNOW.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                            End If

                        ' Daytime runs from sunrise inclusive to sunset exclusive, both taken as
                        ' time of day on the same day.
                        Case 10 'daytime
                            'Round TimeVal TimeSpan portion for comparisons
                            setRelative = TimeSpanRound( _
                                           DateTime.Parse(TimeVal).TimeOfDay, _
                                           DateInterval.Second, _
                                           True, _
                                           False)
                            'Val after or is sunrise
                            'And val before or is sunset
                            If (setRelative.Subtract(sunriseNOW).TotalSeconds >= 0) AndAlso _
                               (setRelative.Subtract(sunsetNOW).TotalSeconds < 0) Then Return True

                        ' Night wraps midnight, so it is tested as two separate checks: at or
                        ' after sunset, or before sunrise.
                        Case 11 'nightttime
                            'Round TimeVal TimeSpan portion for comparisons
                            setRelative = TimeSpanRound( _
                                           DateTime.Parse(TimeVal).TimeOfDay, _
                                           DateInterval.Second, _
                                           True, _
                                           False)
                            'Val is after or Sunset
                            'Or val is before or sunrise
                            If setRelative.Subtract(sunsetNOW).TotalSeconds >= 0 Then Return True
                            If setRelative.Subtract(sunriseNOW).TotalSeconds < 0 Then Return True

                        ' Both bounds are exclusive and compared as time of day with no wrap past
                        ' midnight. The window is therefore empty whenever ev_time is at or after
                        ' sunrise.
                        Case 12 'absolute, before But after this time
                            'We must check against sunrise if mvarCondition = False
                            If mvarCondition Then
                                If (setRelative.Subtract(sunriseNOW).TotalMinutes < 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalMinutes > 0) Then Return True
                            Else
                                If (setRelative.Subtract(sunriseNOW).TotalSeconds < 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalSeconds > 0) Then Return True
                            End If

                        ' The window is after ev_time and before sunset, both exclusive and with
                        ' no wrap past midnight.
                        Case 13 'absolute, before sunset after specific time
                            If mvarCondition Then
                                If (setRelative.Subtract(sunsetNOW).TotalMinutes < 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalMinutes > 0) Then Return True
                            Else
                                If (setRelative.Subtract(sunsetNOW).TotalSeconds < 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalSeconds > 0) Then Return True
                            End If

                        ' The window is after sunrise and before ev_time, both exclusive. It is
                        ' empty when ev_time is at or before sunrise.
                        Case 14 'absolute, after sunrise but before specified time ##
                            If mvarCondition Then
                                If (setRelative.Subtract(sunriseNOW).TotalMinutes > 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalMinutes < 0) Then Return True
                            Else
                                If (setRelative.Subtract(sunriseNOW).TotalSeconds > 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalSeconds < 0) Then Return True
                            End If

                        Case 15 'absolute, sunset after but before specific time ##
                            If mvarCondition Then
                                If (setRelative.Subtract(sunsetNOW).TotalMinutes > 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalSeconds < 0) Then Return True
                            Else
                                If (setRelative.Subtract(sunsetNOW).TotalSeconds > 0) AndAlso _
                                    (setRelative.Subtract(etRelative).TotalSeconds < 0) Then Return True
                            End If
                        Case 16
                            Try
                                ' Each time is reduced to seconds since midnight, and any date
                                ' part is ignored. For example, 18:30:15 gives (18*60+30)*60+15 =
                                ' 66615.
                                Dim from_seconds = (ev_between_time_from.Hour * 60 + ev_between_time_from.Minute) * 60 + ev_between_time_from.Second
                                Dim to_seconds = (ev_between_time_to.Hour * 60 + ev_between_time_to.Minute) * 60 + ev_between_time_to.Second
                                ' When to is later than from, the window is from inclusive to to
                                ' exclusive within one day. Otherwise it wraps midnight: 22:00 to
                                ' 06:00 holds from 22:00:00 through 05:59:59. Equal from and to
                                ' take the wrap branch, and the two checks then cover every second
                                ' of the day.
                                Dim current_seconds = (TimeVal.Hour * 60 + TimeVal.Minute) * 60 + TimeVal.Second
                                'We have to handle the during the day trigger differently, if the time goes after midnight
                                If to_seconds > from_seconds Then
                                    'Normal day, start time operator is GTEQ first, less than second
                                    If current_seconds >= from_seconds And current_seconds < to_seconds Then
                                        Return True
                                    End If
                                Else
                                    'start is in the afternoon, and end time is sometime after midnight
                                    'First check if time is between start time and midnight
                                    If current_seconds >= from_seconds And current_seconds < 86400 Then
                                        Return True
                                    End If
                                    'Next check if the time is less the end time but greater than midnight.
                                    If current_seconds >= 0 And current_seconds < to_seconds Then
                                        Return True
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure here is logged and evaluation falls through to the
                                ' final Return False.
                                WriteMon("Error", "Unable to evaluate time trigger between " & ev_between_time_from & " and " & ev_between_time_to & ":" &
                                ex.Message, "", 0, "HomeSeer", 0, True)
                            End Try


                    End Select

                    'Was not true
                    Return False

                Catch ex As Exception

                    'Compensate indeterminate failure
                    WriteMon("Error", "Exception evaluating TIME trigger: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    ' Any other failure during evaluation is logged and reported as not true.
                    Return False

                End Try

            End SyncLock

        End Function


#End Region

#Region "Real Time Conversion"

        ''' <summary>
        ''' Used by TriggerTrue. It applies the same offsets as TriggerDateTimeSunrise, but any
        ''' exception is logged and the raw gSunriseDt is returned instead.
        ''' </summary>
        Private Function SunriseFix(ByVal Security As Boolean) As DateTime

            'Purpose: Helper Function to PreProcess TriggerTrue.  Gets the current Q value based on offsets and triggertype
            'Handles exceptions, does not offset for SunriseNOW if only time delta is in place
            Try

                Dim tm As DateTime

                Select Case mvarTriggerSubType
                    Case 5, 8
                        tm = gSunriseDt.Subtract(ev_offset)
                    Case 6, 9
                        tm = gSunriseDt.Add(ev_offset)
                    Case Else
                        tm = gSunriseDt
                End Select

                If Security = True Then
                    ' DateAdd with DateInterval.Minute shifts by security_offset whole minutes,
                    ' and a negative value moves earlier.
                    tm = DateAdd(DateInterval.Minute, security_offset, tm)
                End If

                SunriseFix = tm

            Catch ex As Exception
                WriteMon("Error", "Exception calculating real time from Sunrise offset: " & ex.Message, "", 0, "HomeSeer", 0, True)
                SunriseFix = gSunriseDt
            End Try

        End Function

        ''' <summary>
        ''' Used by TriggerTrue. It applies the same offsets as TriggerDateTimeSunset, but any
        ''' exception is logged and the raw gSunsetDt is returned instead.
        ''' </summary>
        Private Function SunsetFix(ByVal Security As Boolean) As DateTime

            'Purpose: Helper Function to PreProcess TriggerTrue.  Gets the current Q value based on offsets and triggertype
            'Handles exceptions, does not offset for SunsetNOW if only time delta is in place
            Try

                Dim tm As DateTime

                Select Case mvarTriggerSubType
                    Case 5, 8
                        tm = gSunsetDt.Subtract(ev_offset)
                    Case 6, 9
                        tm = gSunsetDt.Add(ev_offset)
                    Case Else
                        tm = gSunsetDt
                End Select

                If Security = True Then
                    tm = DateAdd(DateInterval.Minute, security_offset, tm)
                End If

                SunsetFix = tm

            Catch ex As Exception
                WriteMon("Error", "Exception calculating real time from Sunset offset: " & ex.Message, "", 0, "HomeSeer", 0, True)
                SunsetFix = gSunsetDt
            End Try

        End Function

#End Region

    End Class

End Namespace
