Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace Classes
    ''' <summary>
    ''' A condition on the date or the day, through the date helpers of Global_Utils. ev_dates holds
    ''' dates separated by commas, in which M, D and Y stand for this month, day and year
    ''' (DateStringReplaceWildcards).
    ''' </summary>
    <Serializable()> Public Class EvTrig_DATE_DAY
        Implements EvTrig_BASE

        Private mvarMessage As String = ""
        Private mvarTriggerSubType As Integer
        ''' <summary>
        ''' ProcessPostUI applies only those posted controls whose EventTriggerGroupID equals this
        ''' value.
        ''' </summary>
        Private mvarTriggerGroupID As Short
        Private mvarRef As Integer
        Private mvarTrigMISC As UInteger
        Private mvarCondition As Boolean
        ''' <summary>
        ''' Read only by subtypes 1 and 2 through Dates(); for Between, the earliest and latest
        ''' parsed dates bound the range, so the order in which the dates are entered does not
        ''' matter.
        ''' </summary>
        Public ev_dates As String = ""
        ''' <summary>
        ''' Used by subtype 3 and, together with ev_inst, by subtype 8.
        ''' </summary>
        Public ev_dow As DayOfWeek
        ''' <summary>
        ''' The drop list posts a zero-based position among the enum names, ProcessPostUI stores
        ''' that position plus 1, and BuildUI subtracts 1 to reselect it, so those two adjustments
        ''' must always change together.
        ''' </summary>
        Public ev_inst As enumDAY_IS_TYPE = enumDAY_IS_TYPE.FIRST
        ''' <summary>
        ''' Compared with the result of EvenOddDay_Real for subtype 6 and of EvenOddMonth_Real for
        ''' subtype 7.
        ''' </summary>
        Public ev_evenodd As enumDAY_EvenOdd

        <JsonIgnore()> Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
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

        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                ' Returns True for every trigger number, so every subtype can be used as a
                ' condition.
                Return True
            End Get
        End Property
        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                ' Returns False, so this type never acts as a trigger, unlike EvTrig_DEVICE_VALUE.
                Return False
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
        Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                ' Nine subtypes, matching Cases 1 to 9 in SubTriggerName, BuildUI, FormatUI and
                ' TriggerTrue.
                Return 9
            End Get
        End Property
        Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property
        Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' A negative argument selects the stored subtype; for example, SubTriggerName(-1)
                ' with subtype 4 returns "It is a Weekday".
                Dim Num As Integer = IIf(iSubTrig < 0, mvarTriggerSubType, iSubTrig)
                Select Case Num
                    Case 1
                        Return "The Date is..."
                    Case 2
                        Return "The Date is Between..."
                    Case 3
                        Return "The Day is..."
                    Case 4
                        Return "It is a Weekday"
                    Case 5
                        Return "It is a Weekend"
                    Case 6
                        Return "The Day of the Year is..."
                    Case 7
                        Return "The Day of the Month is..."
                    Case 8
                        Return "It is the ... of the Month"
                    Case 9
                        Return "It is the Last Weekday of the Month"
                End Select
                ' Subtype 0 or any unknown number yields "", which TriggerConfigured treats as not
                ' configured.
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' The date subtypes need a date that parses (two for Between). Reading it sets or clears the
        ''' TRIGGER_CONFIGURED flag.
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim Ret As Boolean = SubTriggerName(-1) <> ""
                ' And does not short-circuit, so ev_dates is parsed on every read of this
                ' property, whatever the subtype.
                If mvarTriggerSubType = 1 And Dates.Count < 1 Then Ret = False
                ' Duplicates count separately, so entering one date twice gives a count of 2 and a
                ' Between range that covers a single day.
                If mvarTriggerSubType = 2 And Dates.Count < 2 Then Ret = False
                If Ret Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return Ret
            End Get
        End Property

        Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "The Date or Day is..."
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

        <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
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
                Return TRIGGER_TYPE.TYPE_DATE_DAY
            End Get
        End Property

        ''' <summary>
        ''' Not written to JSON; the TRIGGER_CONFIGURED bit is rebuilt whenever TriggerConfigured is
        ''' read.
        ''' </summary>
        <JsonIgnore()> Public Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property
        Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            ' True if any one of the bits in CheckMisc is set.
            If (mvarTrigMISC And CheckMisc) <> 0 Then Return True
            Return False
        End Function
        Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            ' Not binds tighter than And, so only the bits of Misc are cleared.
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        ''' <summary>
        ''' The dates of ev_dates that parse, wildcards replaced; the others are left out.
        ''' </summary>
        Private Function Dates() As List(Of Date)
            Dim lst As New List(Of Date)
            Dim d As Date
            ' A null ev_dates yields an empty list instead of throwing an exception.
            If ev_dates Is Nothing Then Return lst
            For Each s As String In ev_dates.Split(","c)
                ' Each piece goes through DateStringReplaceWildcards and is then parsed with the
                ' current culture; blank or unreadable pieces are skipped, and .Date removes the
                ' time so comparisons are made by whole day.
                If Date.TryParse(DateStringReplaceWildcards(s), d) Then lst.Add(d.Date)
            Next
            Return lst
        End Function

        ''' <summary>
        ''' Item values are the positions 0 to Names.Length - 1, and the item whose position equals
        ''' Selected is pre-selected.
        ''' </summary>
        Private Function DayList(sName As String, Selected As Integer, Names As String()) As String
            Dim dl As New clsJQuery.jqDropList(sName, "Events", True)
            For i As Integer = 0 To Names.Length - 1
                dl.AddItem(Names(i), i.ToString, i = Selected)
            Next
            Return dl.Build
        End Function

        Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim stb As New StringBuilder
            ' The culture's DayNames begin with Sunday, so each list position equals the matching
            ' DayOfWeek value and can be stored directly in ev_dow.
            Dim DayNames As String() = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames
            Try
                ' Subtypes 4, 5 and 9 have no settings, so no controls are built for them.
                Select Case mvarTriggerSubType
                    Case 1, 2
                        Dim tb As New clsJQuery.jqTextBox("DateDayDates" & sUnique, "text", ev_dates, "Events", 20, True)
                        tb.dialogCaption = "Dates, separated by commas (M, D and Y stand for this month, day and year)"
                        stb.Append(tb.Build)
                    Case 3
                        stb.Append(DayList("DateDayDOW" & sUnique, ev_dow, DayNames))
                    Case 6, 7
                        ' The stored ev_evenodd value is matched against each name's position in
                        ' GetNames to choose the selected item.
                        stb.Append(DayList("DateDayEvenOdd" & sUnique, ev_evenodd, [Enum].GetNames(GetType(enumDAY_EvenOdd))))
                    Case 8
                        stb.Append(DayList("DateDayInst" & sUnique, ev_inst - 1, [Enum].GetNames(GetType(enumDAY_IS_TYPE))))
                        stb.Append(DayList("DateDayDOW" & sUnique, ev_dow, DayNames))
                End Select
            Catch ex As Exception
                WriteMon("Error", "Exception in (Date/Day Condition)/Build UI: " & ex.Message)
                stb.Append("Exception in (Date/Day Condition)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim stb As New StringBuilder
            Try
                Dim parts As Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)
                For i As Integer = 0 To parts.Count - 1
                    Dim sKey As String = parts.GetKey(i)
                    If StringIsNullOrEmpty(sKey) OrElse sKey.Trim = "id" Then Continue For
                    Dim sVal As String = parts.Item(sKey).Trim
                    Dim CI As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                    If Not CI.Decoded Then Continue For
                    ' Or evaluates both tests; a control is applied only when both the group ID
                    ' and the trigger ID match this instance.
                    If CI.EventTriggerGroupID <> mvarTriggerGroupID Or CI.TriggerORActionID <> TriggerID Then Continue For
                    Select Case CI.Name_or_ID
                        Case "DateDayDates"
                            ev_dates = sVal
                            ' ev_dates is kept even when none of its dates parse; the message is
                            ' returned so the user sees the problem.
                            If Dates.Count < 1 Then stb.Append("No date could be read from " & HttpUtility.HtmlEncode(sVal) & ".")
                        Case "DateDayDOW"
                            ' Val reads only a leading number, so text that is not numeric becomes
                            ' 0, which is Sunday here.
                            ev_dow = CInt(Val(sVal))
                        Case "DateDayEvenOdd"
                            ev_evenodd = CInt(Val(sVal))
                        Case "DateDayInst"
                            ev_inst = CInt(Val(sVal)) + 1
                    End Select
                Next
            Catch ex As Exception
                WriteMon("Error", "Exception in (Date/Day Condition)/Process Post UI: " & ex.Message)
                stb.Append("Exception in (Date/Day Condition)/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Dim sOpt As String = HTML_Font("", "", "event_Txt_Option")
            Dim sDay As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(ev_dow)
            Try
                ' Reading TriggerConfigured here also refreshes the TRIGGER_CONFIGURED bit.
                If Not TriggerConfigured Then Return "(Please configure this condition)"
                Select Case mvarTriggerSubType
                    Case 1
                        Return "The date is " & sOpt & HttpUtility.HtmlEncode(ev_dates) & "</font>"
                    Case 2
                        ' Only the Between form passes the text through DateStringDisplayFormat;
                        ' subtype 1 shows the raw text.
                        Return "The date is between " & sOpt & HttpUtility.HtmlEncode(DateStringDisplayFormat(ev_dates)) & "</font>"
                    Case 3
                        Return "The day is " & sOpt & sDay & "</font>"
                    Case 4, 5, 9
                        Return SubTriggerName(-1)
                    Case 6
                        Return "The day of the year is " & sOpt & ev_evenodd.ToString & "</font>"
                    Case 7
                        Return "The day of the month is " & sOpt & ev_evenodd.ToString & "</font>"
                    Case 8
                        ' The enum name is shown in lower case, so a member named FIRST appears as
                        ' "first".
                        Return "It is the " & sOpt & ev_inst.ToString.ToLower & " " & sDay & "</font> of the month"
                End Select
            Catch ex As Exception
                Return "Exception in (Date/Day Condition)/Format UI: " & ex.Message
            End Try
            Return ""
        End Function

        <DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(value As Boolean)
                mvarCondition = value
            End Set
        End Property

        Public Function TriggerTrue(TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            ' Dropping the time means any moment of the day matches.
            Dim d As Date = TimeVal.Date
            Select Case mvarTriggerSubType
                Case 1
                    ' Dates are re-parsed on every evaluation, so the M, D and Y wildcards follow
                    ' the day being tested.
                    Return Dates.Contains(d)
                Case 2
                    Dim lst As List(Of Date) = Dates()
                    ' For example, if the dates parse to March 10 and March 1, then lst.Min is
                    ' March 1 and lst.Max is March 10, so the 1st through the 10th match
                    ' inclusive; adding a third date can only widen that span.
                    Return lst.Count > 1 AndAlso d >= lst.Min AndAlso d <= lst.Max
                Case 3
                    Return d.DayOfWeek = ev_dow
                Case 4
                    Return IsWeekday_Real(d)
                Case 5
                    Return IsWeekend_Real(d)
                Case 6
                    Return EvenOddDay_Real(d) = ev_evenodd
                Case 7
                    Return EvenOddMonth_Real(d) = ev_evenodd
                Case 8
                    Return IsSpecialDay_Real(d, ev_dow, ev_inst, d)
                Case 9
                    ' Only the date parts are compared, so any time of day on the last weekday
                    ' matches.
                    Return GetLastWeekday_Real(d).Date = d
            End Select
            ' Subtype 0 or any unknown subtype is never true.
            Return False
        End Function
    End Class
End Namespace
