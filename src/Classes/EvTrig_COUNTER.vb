Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text
Imports System.Web
Imports Scheduler.Classes.clsJQuery
Imports Newtonsoft.Json
Imports HomeSeerAPI

Namespace Classes

    <Serializable>
    Public Class EvTrig_COUNTER
        Implements EvTrig_BASE
#Region "Private vars"
        Private mvarMessage As String = ""
        Private mvarCondition As Boolean
        Private mvarTriggerSubType As Integer
        Private mvarTriggerGroupID As Short
        Private mvarRef As Integer
        Private mvarTrigMISC As UInt32
        ''' <summary>
        ''' mvarValueTriggerSet tells "no value entered" apart from a value of 0. TriggerConfigured
        ''' and CheckTrigger both require it.
        ''' </summary>
        Private mvarValueTrigger As Double
        'Trigger:
        Private mvarValueTriggerSet As Boolean = False
        Public Inc_Dec_Value As Double = 1
        ''' <summary>
        ''' These flags are overwritten whenever TriggerSubType is assigned, so a direct change
        ''' lasts only until the subtype is next set.
        ''' </summary>
        Public Trigger_Pos_and_Neg As Boolean = False
        Public Trigger_Every_Value As Boolean = False
        Public Trigger_Exceed As Boolean = True
        'END Trigger
        'Condition:
        Public mvarCounterName As String = ""
        Private mvarNameSet As Boolean = False
#End Region
#Region "Plugin API Functions & Properties"
        <JsonIgnore()>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If (mvarMessage Is Nothing) Then
                    mvarMessage = "" 'we have to NEVER return a nothing/null value.
                End If
                Return mvarMessage
            End Get
            Set(value As String)
                If (value Is Nothing) Then
                    mvarMessage = "" 'we have to NEVER return a nothing/null value.
                Else
                    mvarMessage = value
                End If
            End Set
        End Property
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return True
            End Get
        End Property 'HasConditions

        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property 'HasTriggers

        Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(value As Integer)
                mvarTriggerSubType = value
                ' The subtype alone decides the three comparison flags. Subtype minus one, read as
                ' bits, gives Every (1), Exceed (2) and Pos_and_Neg (4). For example, subtype 6
                ' gives 5, which sets Every and Pos_and_Neg. Values outside 1 to 8 keep whatever
                ' flags were set before.
                Select Case mvarTriggerSubType
                    Case 1 ' comparison becomes
                        Trigger_Every_Value = False
                        Trigger_Exceed = False
                        Trigger_Pos_and_Neg = False
                    Case 2 ' comparison is a multiple of
                        Trigger_Every_Value = True
                        Trigger_Exceed = False
                        Trigger_Pos_and_Neg = False
                    Case 3 ' comparison has exceeded
                        Trigger_Every_Value = False
                        Trigger_Exceed = True
                        Trigger_Pos_and_Neg = False
                    Case 4 ' comparison has exceeded a multiple of
                        Trigger_Every_Value = True
                        Trigger_Exceed = True
                        Trigger_Pos_and_Neg = False
                    Case 5 ' comparison is absolute value
                        Trigger_Every_Value = False
                        Trigger_Exceed = False
                        Trigger_Pos_and_Neg = True
                    Case 6 ' comparison is a multiple of the absolute value
                        Trigger_Every_Value = True
                        Trigger_Exceed = False
                        Trigger_Pos_and_Neg = True
                    Case 7 ' comparison has exceeded the absolute value
                        Trigger_Every_Value = False
                        Trigger_Exceed = True
                        Trigger_Pos_and_Neg = True
                    Case 8 ' comparison has exceeded a multiple of the absolute value
                        Trigger_Every_Value = True
                        Trigger_Exceed = True
                        Trigger_Pos_and_Neg = True
                End Select
            End Set
        End Property
        Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 8
            End Get
        End Property

        ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return Me.SubTriggerName(-1)
            End Get
        End Property

        ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim iType As Integer
                Dim sName As String = ""
                ' A negative index means this trigger's own subtype. Outside 1 to 8 the name is
                ' empty. The prefix is the configured counter's name once it resolves.
                If (iSubTrig < 0) Then
                    iType = mvarTriggerSubType
                Else
                    iType = iSubTrig
                End If
                If (mvarCounter IsNot Nothing) Then
                    sName = mvarCounter.CounterName
                Else
                    sName = "A Counter's"
                End If
                Select Case iType
                    Case 1 ' comparison becomes
                        Return sName & " Value becomes this:"
                    Case 2 ' comparison is a multiple of
                        Return sName & " Value is this or a Multiple of this:"
                    Case 3 ' comparison has exceeded
                        Return sName & " Value has Exceeded this:"
                    Case 4 ' comparison has exceeded a multiple of
                        Return sName & " Value has Exceeded this or a Multiple of this:"
                    Case 5 ' comparison is absolute value
                        Return sName & " Value is this Absolute Value:"
                    Case 6 ' comparison is a multiple of the absolute value
                        Return sName & " Value is this or a Multiple of this Absolute Value:"
                    Case 7 ' comparison has exceeded the absolute value
                        Return sName & " Value has Exceeded this Absolute Value:"
                    Case 8 ' comparison has exceeded a multiple of the absolute value
                        Return sName & " Value has Exceeded this or a Multiple of this Absolute Value:"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property 'SubTriggerName

        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                ' Configured needs a value entered, a counter that resolves, and a subtype from 1
                ' to 8. Reading this property also sets or clears the TRIGGER_CONFIGURED bit in
                ' iTrigMisc.
                Dim Result As Boolean = True
                If (Not mvarValueTriggerSet) Then Result = False
                If (mvarCounter Is Nothing) Then Result = False
                Select Case mvarTriggerSubType
                    Case 1, 2, 3, 4, 5, 6, 7, 8
                    Case Else
                        Result = False
                End Select
                If (Result) Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return Result
            End Get
        End Property 'Configured
        ''' <summary>
        ''' returns name of trigger.
        ''' When we need to change the name of the trigger, change it here.  We won't have to find/replace the text throughout the code.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Counter's Value is..."
            End Get
        End Property 'TriggerName

        ReadOnly Property Version As Double Implements EvTrig_BASE.Version
            Get
                Return 2.0 ' Version 2 = Scheduler Version 3.0.0.0 + b/c of EvTrig_BASE changes
            End Get
        End Property

        <DefaultValueAttribute(0)>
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
                Return TRIGGER_TYPE.TYPE_COUNTER
            End Get
        End Property
        ''' <summary>
        ''' This is not serialized. Its TRIGGER_CONFIGURED bit is recomputed whenever
        ''' TriggerConfigured is read.
        ''' </summary>
        <JsonIgnore()>
        Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInt32)
                mvarTrigMISC = value
            End Set
        End Property
        ''' <summary>
        ''' The evTrigMISC values act as bit masks. Misc tests the given bits, Misc_Set ORs them in
        ''' and Misc_Clear masks them out, leaving other bits untouched.
        ''' </summary>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If CBool(mvarTrigMISC And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub
        Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim stb As New StringBuilder  'this holds the return html/jquery that we must pass back to the caller
            Try

                ' Subtypes outside 1 to 8 produce no UI at all.
                Select Case mvarTriggerSubType
                    Case 1 ' comparison becomes
                    Case 2 ' comparison is a multiple of
                    Case 3 ' comparison has exceeded
                    Case 4 ' comparison has exceeded a multiple of
                    Case 5 ' comparison is absolute value
                    Case 6 ' comparison is a multiple of the absolute value
                    Case 7 ' comparison has exceeded the absolute value
                    Case 8 ' comparison has exceeded a multiple of the absolute value
                    Case Else
                        Return ""
                End Select

                'Counter Name UI: Dropdown
                stb.Append(BuildCounterNameSelect(sUnique))

                stb.Append(" Value:")
                ' The box stays empty until a value has been entered, so an unset trigger is not
                ' shown as 0. ProcessPostUI matches this control by the Name_or_ID CounterValue.
                Dim inpValue As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", IIf(mvarValueTriggerSet, mvarValueTrigger.ToString, ""), "Events", 3, True)
                inpValue.dialogCaption = "Counter Value"
                stb.Append(inpValue.Build)

            Catch ex As Exception
                stb.Append("Error building Trigger UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' Builds the counter overlay and a sorted dropdown of all counters. The list is keyed by
        ''' trimmed name, so a duplicate name makes Add throw. That is caught and only the first
        ''' entry is kept. A counter with a null name is skipped the same way.
        ''' </summary>
        Friend Function BuildCounterNameSelect(sUnique As String) As String
            Dim Counters() As clsCOUNTER = Nothing
            Dim ctList As New SortedList
            Dim bFound As Boolean = False
            Dim stb As New StringBuilder()
            Dim sCurrCtr As String = ""
            Try
                'in this section, we'll populate the counter list with our options
                If (mvarCounter IsNot Nothing) Then
                    sCurrCtr = mvarCounter.CounterName
                End If
                Counters = Global_Vars2.EventManager.GetCounters
                If (Counters IsNot Nothing) AndAlso (Counters.Count > 0) Then 'we must ensure we have a return
                    ' value before checking it for a count
                    For Each C As clsCOUNTER In Counters
                        If (C Is Nothing) Then Continue For
                        Try
                            ctList.Add(C.CounterName.Trim, C.CounterName.Trim)
                            If (mvarCounter IsNot Nothing) Then
                                If (C.CounterName.Trim = mvarCounter.CounterName.Trim) Then
                                    bFound = True
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If

                stb.Append(CounterOverlay(sUnique, sCurrCtr, "events", False))
                stb.Append(AddNBSP(4))

                'Counter Name UI: Dropdown
                If (ctList.Count > 0) Then
                    stb.Append("Counter:")
                    Dim inpName As New clsJQuery.jqDropList("CounterNameSelect" & sUnique, "Events", True)
                    ' When the current counter is not in the list, a placeholder with an empty
                    ' value is selected. An empty posted value is ignored by ProcessPostUI, so
                    ' submitting it keeps the old counter.
                    If Not bFound Then
                        inpName.AddItem("(Select A Counter)", "", True)
                    End If
                    Dim sCounterName As String = ""
                    For xx = 0 To ctList.Count - 1
                        sCounterName = ctList.GetByIndex(xx)
                        If StringIsNullOrEmpty(sCounterName) Then Continue For
                        If (bFound And (sCounterName.Trim.ToLower = sCurrCtr.Trim.ToLower)) Then
                            inpName.AddItem(sCounterName, sCounterName, True)
                        Else
                            inpName.AddItem(sCounterName, sCounterName, False)
                        End If
                    Next
                    stb.Append(inpName.Build)
                End If
            Catch ex As Exception
                stb.Append("Error building Counter UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' Applies the posted form values. It returns text to show the user, which is empty when
        ''' there is nothing to report.
        ''' </summary>
        Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim stb As New StringBuilder
            Dim keyName As String, sAns As String, CI As eventsPageBuilder.EventWebControlInfo
            Dim parts As Collections.Specialized.NameValueCollection
            Dim bGoodCounter As Boolean = True
            Dim sNewCtrName As String = ""
            Dim bNewCtrNameProcessed As Boolean = False
            Dim sSelCtrName As String = ""
            Dim sNameRequested As String = ""
            Dim bSaveEvent As Boolean = False
            Dim sRenameCtr As String = ""
            Dim bNewCtrClicked As Boolean = False
            Try
                'the response must be parsed and the values must be set.
                parts = HttpUtility.ParseQueryString(Data)

                If (parts Is Nothing) Then Return ""
                If (parts.Count <= 0) Then Return ""

                For pndx = 0 To parts.Count - 1
                    keyName = parts.GetKey(pndx)
                    sAns = parts.Item(keyName).Trim
                    If (sAns Is Nothing) Then sAns = ""
                    If StringIsNullOrEmpty(keyName) Then Continue For
                    If (keyName.Trim = "id") Then Continue For
                    CI = eventsPageBuilder.Util_Get_Control_Info(keyName.Trim)
                    If (CI.Decoded = False) Then
                        Continue For
                    End If
                    ' A key belongs to this trigger only when both its decoded group ID and
                    ' trigger ID match. Controls of other triggers in the same post are skipped.
                    If CI.EventTriggerGroupID <> mvarTriggerGroupID Then Continue For
                    If (CI.TriggerORActionID <> TriggerID) Then Continue For
                    Select Case CI.Name_or_ID
                        Case "SaveCounters"
                            bSaveEvent = True

                        Case "CounterValue"
                            If StringIsNullOrEmpty(sAns.Trim) Then
                            Else
                                ' Values containing "(" are treated as placeholder text and
                                ' ignored. Val reads the leading number and gives 0 for
                                ' non-numeric text; for example, "12abc" gives 12.
                                If sAns.Contains("(") Then
                                Else
                                    Try
                                        Me.Value_Trigger = Val(sAns.Trim)
                                        mvarValueTriggerSet = True
                                    Catch ex As Exception
                                        'value is not set at all... when processed, the value is mvarValue, which is set to the orig value
                                        mvarValueTriggerSet = False
                                    End Try
                                End If
                            End If
                        Case "CounterNameSelect", "CounterNameSelectTOO"
                            If StringIsNullOrEmpty(sAns.Trim) Then
                            Else
                                If (sAns.Contains("(")) Then
                                Else
                                    ' Once a new counter has been created in this post, select
                                    ' entries that come after it are skipped so they cannot
                                    ' replace it.
                                    If (bNewCtrNameProcessed) Then Continue For
                                    Dim epCtr As clsCOUNTER = Nothing
                                    Try
                                        epCtr = Global_Vars2.EventManager.CounterGet(sAns.Trim)
                                    Catch ex As Exception
                                        epCtr = Nothing
                                    End Try
                                    If (epCtr IsNot Nothing) Then
                                        ' A CounterNameSelectTOO choice is kept in sRenameCtr and
                                        ' takes effect only if SaveCounters is also posted.
                                        If (CI.Name_or_ID = "CounterNameSelect") Then
                                            sSelCtrName = epCtr.CounterName
                                        Else
                                            sRenameCtr = epCtr.CounterName
                                        End If
                                    End If
                                End If
                            End If
                        Case "CounterRename" ' means that the name is typed into the textbox "new name"
                            If StringIsNullOrEmpty(sAns.Trim) Then
                            Else
                                If (sAns.Contains("(")) Then   'ignore contents between parentheses.
                                Else
                                    sNameRequested = sAns
                                End If
                            End If
                        Case "NewCounter" ' must flag the check for bgoodcounter to NOT occur if this button was clicked
                            ' Any NewCounter key, even an empty one, turns off the rename step
                            ' below.
                            bGoodCounter = False ' but must flag that the wanr to create a counter was issued.  But wait... what if they change their mind?  We'll see if there is text later.
                            If StringIsNullOrEmpty(sAns.Trim) Then
                            Else
                                If (sAns.Contains("(")) Then   'ignore contents between parentheses.
                                Else
                                    Try
                                        ' A name that already exists is reported back
                                        ' HTML-encoded, and nothing is created.
                                        If (Global_Vars2.EventManager.CounterExists(sAns.Trim)) Then
                                            stb.Append("The new counter name provided (" & HttpUtility.HtmlEncode(sAns.Trim) & ") already exists as a counter.  Please choose another.")
                                        Else 'Does not exist...
                                            Dim newC As New clsCOUNTER(sAns.Trim)
                                            ' On success, the trigger points at the new counter at
                                            ' once.
                                            If (Global_Vars2.EventManager.AddCounter(newC)) Then
                                                mvarCounterName = newC.CounterName
                                                bNewCtrNameProcessed = True
                                                ' A choice posted before the new name must not replace it either.
                                                sSelCtrName = ""
                                                sRenameCtr = ""
                                            Else
                                                stb.Append("Failed to add the new counter to the system.  Please try again.")
                                            End If

                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If

                    End Select
                Next


                'what we need to do at THIS point in the processing is to decode which action is hitting... and if it's a save, process THIS name item.
                '  For all subsequent calls, I think we can just ignore until the save occurs.
                If (bSaveEvent And Not String.IsNullOrEmpty(sRenameCtr)) Then
                    Dim returnC As clsCOUNTER = Nothing
                    Try
                        returnC = Global_Vars2.EventManager.CounterGet(sRenameCtr.Trim)
                    Catch ex As Exception
                        returnC = Nothing
                    End Try
                    If (returnC IsNot Nothing) Then
                        mvarCounterName = returnC.CounterName
                    End If
                ElseIf (Not String.IsNullOrEmpty(sSelCtrName)) Then
                    Dim returnC As clsCOUNTER = Nothing
                    Try
                        returnC = Global_Vars2.EventManager.CounterGet(sSelCtrName.Trim)
                    Catch ex As Exception
                        returnC = Nothing
                    End Try
                    If (returnC IsNot Nothing) Then
                        mvarCounterName = returnC.CounterName
                    End If
                End If
                ' The rename runs only when no NewCounter key was posted and the current counter
                ' resolves with a non-blank name. A target name that already exists is refused.
                If (bGoodCounter) Then
                    'now check for rename text.
                    If Not StringIsNullOrEmpty(sNameRequested) Then
                        Try
                            If (Global_Vars2.EventManager.CounterExists(sNameRequested.Trim)) Then
                                stb.Append("The counter name " & HttpUtility.HtmlEncode(sNameRequested.Trim) & " already exists.  Please choose another.")
                            Else
                                Dim sOldName As String = ""
                                If (mvarCounter IsNot Nothing) Then
                                    sOldName = mvarCounter.CounterName
                                    If (Not StringIsNullOrEmpty(sOldName)) Then  'process rename
                                        ' After renaming, the counter is fetched under its new
                                        ' name and mvarCounterName is updated, since mvarCounter
                                        ' resolves by name.
                                        Global_Vars2.EventManager.CounterRename(sOldName.Trim, sNameRequested.Trim)
                                        Dim returnC As clsCOUNTER = Nothing
                                        Try
                                            returnC = Global_Vars2.EventManager.CounterGet(sNameRequested.Trim)
                                        Catch ex As Exception
                                            returnC = Nothing
                                        End Try
                                        If (returnC IsNot Nothing) Then
                                            mvarCounterName = returnC.CounterName
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            stb.Append("Exception processing counter rename: " & ex.Message)
                        End Try


                    End If
                End If

            Catch ex As Exception

            End Try
            Return stb.ToString
        End Function
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Dim stb As New StringBuilder 'this holds the return html/jquery that we must pass back to the caller
            Try
                ' Returns a prompt when no counter resolves, and "" for an unknown subtype. The
                ' counter name is HTML-encoded.
                If (mvarCounter Is Nothing) Then
                    Return "(Please configure this trigger)"
                Else
                    With mvarCounter
                        If (StringIsNullOrEmpty(.CounterName)) Then
                            Return "(The configured counter is invalid - please choose another.)"
                        End If
                    End With
                End If
                'show the formatted UI.
                stb.Append(HTML_Font("", "", "event_Txt_Option") & "Counter " & HttpUtility.HtmlEncode(mvarCounter.CounterName) & "</font> ")
                Select Case mvarTriggerSubType
                    Case 1 ' comparison becomes
                        ' The "g" format drops trailing zeros, so 3.0 shows as 3.
                        stb.Append("value becomes this: " & mvarValueTrigger.ToString("g"))
                    Case 2 ' comparison is a multiple of
                        stb.Append("value has become this or a multiple of this: " & mvarValueTrigger.ToString("g"))
                    Case 3 ' comparison has exceeded
                        stb.Append("value has exceeded this: " & mvarValueTrigger.ToString("g"))
                    Case 4 ' comparison has exceeded a multiple of
                        stb.Append("value has exceeded this or a multiple of this: " & mvarValueTrigger.ToString("g"))
                    Case 5 ' comparison is absolute value
                        stb.Append("value has become this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case 6 ' comparison is a multiple of the absolute value
                        stb.Append("value has become this or a multiple of this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case 7 ' comparison has exceeded the absolute value
                        stb.Append("value has exceeded this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case 8 ' comparison has exceeded a multiple of the absolute value
                        stb.Append("value has exceeded this or a multiple of this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception

            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' When True, CheckTrigger reads the counter's committed Value instead of New_Value and
        ''' does not require a pending value.
        ''' </summary>
        <DefaultValue(False)>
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
        ''' <summary>
        ''' The counter is looked up by name on every access and is never cached, so mvarCounterName
        ''' is the only link to it. After a rename, the name must point at the new counter or this
        ''' returns Nothing. It also returns Nothing when the event manager is not ready, the name
        ''' is blank, or the lookup throws.
        ''' </summary>
        Private ReadOnly Property mvarCounter() As clsCOUNTER
            Get
                If Global_Vars2.EventManager Is Nothing Then Return Nothing
                If (mvarCounterName Is Nothing) Then Return Nothing
                If (String.IsNullOrEmpty(mvarCounterName.Trim)) Then Return Nothing
                Dim C As clsCOUNTER = Nothing
                Try
                    C = Global_Vars2.EventManager.CounterGet(mvarCounterName)
                Catch ex As Exception
                    C = Nothing
                End Try
                Return C
            End Get
        End Property

        Public ReadOnly Property CounterName As String Implements EvTrig_BASE.CounterName
            Get
                If (mvarCounterName Is Nothing) Then Return ""
                Return mvarCounterName
            End Get
        End Property 'CounterName
        Public Property Value_Trigger As Double
            Get
                Return Me.mvarValueTrigger
            End Get
            Set(ByVal Val As Double)
                Me.mvarValueTrigger = Val
                Me.mvarValueTriggerSet = True
            End Set
        End Property 'Value_Trigger
        Public ReadOnly Property Value_Trigger_Set As Boolean Implements EvTrig_BASE.Value_Trigger_Set
            Get
                Return mvarValueTriggerSet
            End Get
        End Property 'Value_Trigger_Set

        ''' <summary>
        ''' Runs the configured comparison against the counter. Every match jumps to skip1 with
        ''' result True, so the checks run in a fixed order: exact, multiple, exceeded, then the
        ''' absolute-value forms. The first test that matches decides, and the later ones are not
        ''' reached.
        ''' </summary>
        Private Function CheckTrigger() As Boolean
            Dim result As Boolean = False
            Dim tVal As Integer
            Dim evt As EventClass = Nothing
            Try
                evt = Global_Vars2.EventManager.GetEvent(Me.evRef)
            Catch ex As Exception
                evt = Nothing
            End Try
            If (evt Is Nothing) Then
                Return False
            End If

            ' While the scheduler is catching up, only events carrying the INCLUDE_PF flag can
            ' fire this trigger. All others return False before the counter is looked up.
            If gCatchingUp Then ' may need to exit if the option is not flagged.
                If Not evt.MiscCheck(evMISC.INCLUDE_PF) Then
                    Return False
                End If
            End If
            If (Me.mvarCounter Is Nothing) Then
                Return False
            End If
            If (Condition) Then 'we check the counter value and not new value
                tVal = mvarCounter.Value
            Else
                tVal = mvarCounter.New_Value 'we use it for the trigger check b/c the .Value is secured until execute evt
            End If

            'if we reach this point in a condition check, the new counter must be set.
            If (Not Condition) Then
                ' As a trigger, nothing fires unless a new value is pending. A condition has no
                ' such requirement because it reads the committed value.
                If (mvarCounter.New_Value_Set = False) Then
                    Return False
                End If
            End If
            ' If no value has been entered, the trigger never matches, whatever the subtype.
            If (mvarValueTriggerSet = False) Then
                result = False
            Else 'first, check for numbers that match
                ' Exact equality is tested only for the non-exceed subtypes (1, 2, 5, 6). With a
                ' value of 5, subtype 1 fires when the new value is 5, but subtype 3 does not fire
                ' at 5.
                If Not Me.Trigger_Exceed Then
                    If (tVal = mvarValueTrigger) Then
                        result = True
                        GoTo skip1
                    End If
                End If

                If (Me.Trigger_Every_Value) Then 'Check for the value being a multiple of the trigger value
                    ' A trigger value of 0 makes the Mod result NaN, so the multiple test never
                    ' passes. With value 5 and new value -10, Mod gives 0 but the signs differ, so
                    ' this branch fails and only the absolute-value subtypes can fire on it.
                    If tVal Mod mvarValueTrigger = 0 Then
                        'special case for multiples --- counter goes from positive to negative and lands on a multiple of (x)
                        If (System.Math.Sign(tVal) = System.Math.Sign(mvarValueTrigger)) Then
                            result = True
                            GoTo skip1
                        End If
                    End If
                End If

                If (Trigger_Exceed) Then
                    If tVal > mvarValueTrigger Then
                        result = True
                        GoTo skip1
                    End If
                    If (Trigger_Every_Value) Then 'Check for exceeding by increment
                        ' Fires when the new value is more than the trigger's magnitude above the
                        ' committed value. With Value 10, trigger 5 and new value 16, 16 > 15, so
                        ' it fires.
                        If (tVal > (mvarCounter.Value + System.Math.Abs(mvarValueTrigger))) Then
                            result = True
                            GoTo skip1
                        End If
                    End If
                End If

                'then, check for same absolute value
                If (Trigger_Pos_and_Neg) Then
                    ' Signs are ignored here, so trigger 5 matches new values of 5 and -5, and so
                    ' does a trigger entered as -5.
                    If Math.Abs(tVal) = System.Math.Abs(mvarValueTrigger) Then
                        result = True
                        GoTo skip1
                    End If
                    If (Trigger_Every_Value) Then 'Check for the value being a multiple of the trigger value
                        ' With trigger -4 and new value 12, 12 Mod 4 is 0, so it fires regardless
                        ' of either sign.
                        If Math.Abs(tVal) Mod System.Math.Abs(mvarValueTrigger) = 0 Then
                            result = True
                            GoTo skip1
                        End If
                    End If
                    If (Trigger_Exceed) Then
                        If Math.Abs(tVal) > Math.Abs(mvarValueTrigger) Then
                            result = True
                            GoTo skip1
                        End If
                        If (Trigger_Every_Value) Then 'Check for the value being a multiple of the trigger value
                            If Math.Abs(tVal) > (mvarCounter.Value + System.Math.Abs(mvarValueTrigger)) Then
                                result = True
                                GoTo skip1
                            End If
                        End If
                    End If
                End If
                ' Reached only when no test above matched.
                result = False
            End If
skip1:
            Return result
        End Function

        ''' <summary>
        ''' checks whether a new/incoming value of the counter fulfills the condition for the trigger. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function TriggerTrue() As Boolean
            Return CheckTrigger()
        End Function
        Function TriggerTrue(ByVal TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            Return TriggerTrue()
        End Function

    End Class 'EvTrig_COUNTER
End Namespace
