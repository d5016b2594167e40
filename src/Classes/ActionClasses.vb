' Defines two event actions that share the EvAct_BASE contract: one that acts on commands carried
' by the e-mail that fired its event, and one that changes a named counter. Each keeps its status
' flags in a bit mask reached through Misc, MiscCheck, Misc_Set and Misc_Clear. Reading
' ActionConfigured re-checks the action's settings and copies the result into the
' ACTION_CONFIGURED bit. The events page calls BuildUI to draw the editor controls, ProcessPostUI
' to read the posted form back, FormatUI to describe the action, and Handle to run it. The counter
' action holds only the counter's name and looks the counter up again on each run.
Option Strict On

Imports System.Web
Imports HomeSeerAPI
Imports System.Text
Imports System.ComponentModel
Imports Newtonsoft.Json


Namespace Classes

#Region "eMail Command Action"
    ''' <summary>
    ''' Holds only an on/off flag. It counts as configured only while the event it belongs to has at
    ''' least one POP mail trigger.
    ''' </summary>
    <Serializable> _
    Public Class EvACT_eMail_COMMAND
        Implements EvAct_BASE

        ''' <summary>
        ''' Reference of the owning event, also reached through evRef. ActionConfigured uses it to
        ''' fetch the event, and Handle uses it to name the event in the log.
        ''' </summary>
        Public mvarevref As Integer
        Dim mvaraction_order As Integer
        Dim mvarTriggerGroupID As Short
        ''' <summary>
        ''' Bit mask of evActMISC flags. The three Misc methods change single bits, while the Misc
        ''' property reads or replaces the whole mask at once.
        ''' </summary>
        Dim mvar_aMisc As UInt32
        Dim mvarActionAdvanced As Boolean
        ''' <summary>
        ''' Starts False, so a new action does nothing in Handle until the checkbox is posted as
        ''' "checked".
        ''' </summary>
        Public mvarEnabled As Boolean = False

        Private mvarMessage As String = ""
        ''' <summary>
        ''' Newtonsoft.Json skips this property when it serializes. The getter never returns
        ''' Nothing, because a null value is stored and read as "".
        ''' </summary>
        <JsonIgnore()> _
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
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

        ''' <summary>
        ''' The setter converts with CBool, so "True" or 1 becomes True. A value that cannot be
        ''' converted, such as "abc", throws InvalidCastException to the caller.
        ''' </summary>
        Public Property Enabled As Object Implements EvAct_BASE.Enabled
            Get
                Return mvarEnabled
            End Get
            Set(value As Object)
                mvarEnabled = CBool(value)
            End Set
        End Property

        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                ActionName = "Run Commands from a Received Email"
            End Get
        End Property

        ''' <summary>
        ''' True when any bit of CheckMisc is also set in the mask. For example, a mask of 5 (binary
        ''' 101) checked against 4 (binary 100) gives 4, so the result is True. When flags are
        ''' combined, any one of them set is enough.
        ''' </summary>
        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If (mvar_aMisc And CheckMisc) <> 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' ORs the flag into the mask, so setting a bit that is already set changes nothing.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        ''' <summary>
        ''' ANDs the mask with the complement of the flag. For example, a mask of 6 (binary 110)
        ''' with 2 cleared becomes 4. Clearing a bit that is not set changes nothing.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        Public Property Misc As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal value As UInt32)
                mvar_aMisc = value
            End Set
        End Property

        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                evRef = mvarevref
            End Get
            Set(ByVal value As Integer)
                mvarevref = value
            End Set
        End Property

        ''' <summary>
        ''' DefaultValue(0) together with DefaultValueHandling.Include makes the JSON writer emit a
        ''' zero order instead of leaving it out.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)> _
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Action_Order = mvaraction_order
            End Get
            Set(ByVal value As Integer)
                mvaraction_order = value
            End Set
        End Property

        Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_EMAIL_COMMAND
            End Get
        End Property

        ''' <summary>
        ''' Result is True only when evref is positive, the event can be fetched, and that event has
        ''' at least one TYPE_POP_MAIL trigger. An exception from GetEvent is treated as "event not
        ''' found". Reading this property also sets or clears the ACTION_CONFIGURED bit.
        ''' </summary>
        Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim tmp_bool As Boolean = False

                If mvarevref > 0 Then
                    Dim tmp_event As EventClass
                    Try
                        tmp_event = EventManager.GetEvent(mvarevref)
                    Catch ex As Exception
                        tmp_event = Nothing
                    End Try

                    If tmp_event IsNot Nothing Then

                        ' Must have a POP TRIGGER

                        Dim tmp_list As List(Of EvTrig_BASE)
                        tmp_list = tmp_event.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_POP_MAIL)

                        If tmp_list IsNot Nothing AndAlso tmp_list.Count > 0 Then
                            tmp_bool = True
                        End If
                    End If
                End If

                If tmp_bool Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If

                ActionConfigured = tmp_bool
            End Get
        End Property

        ''' <summary>
        ''' Always reports advanced mode. The setter discards the value it is given.
        ''' </summary>
        Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Draws a single checkbox. Its name starts with "eMailProcess", which is the Name_or_ID
        ''' that ProcessPostUI looks for, followed by sUnique. If an exception occurs, the message
        ''' goes both to the monitor log and into the returned HTML.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New Text.StringBuilder

            Try

                Dim chk As New clsJQuery.jqCheckBox("eMailProcess" & sUnique, "", "Events", True, True)
                If Me.mvarEnabled Then
                    chk.checked = True
                Else
                    chk.checked = False
                End If
                stb.Append(chk.Build & " Process eMails that trigger this event for embedded commands.")

            Catch ex As Exception
                WriteMon("Error", "Exception in eMail Command/Build UI: " & ex.Message)
                stb.Append("Exception in eMail Command/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Data is a URL-encoded form post, and an empty post returns "" at once. Each key is
        ''' decoded, and only keys whose decoded TriggerORActionID equals ActionID are applied, so
        ''' controls of other triggers and actions on the same page are ignored. The result is "" on
        ''' success, or error text otherwise.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

            If StringIsNullOrEmpty(Data) Then Return ""
            Dim parts As Collections.Specialized.NameValueCollection
            Dim stb As New StringBuilder
            Try

                'parse POST from event page
                parts = System.Web.HttpUtility.ParseQueryString(Data)

                If parts Is Nothing = False Then
                    If parts.Count > 0 Then 'we have some parts

                        Dim myKey As String
                        Dim myVal As String
                        Dim objInfo As eventsPageBuilder.EventWebControlInfo

                        For i = 0 To parts.Count - 1
                            myKey = parts.GetKey(i)
                            myVal = parts(myKey).Trim

                            If StringIsNullOrEmpty(myKey) = True Then Continue For
                            ' The "id" field is the page's own field and never names a control of
                            ' this action.
                            If myKey.Trim = "id" Then Continue For

                            'A valid key/value hit
                            objInfo = eventsPageBuilder.Util_Get_Control_Info(myKey.Trim) 'decode it

                            If objInfo.Decoded = True Then
                                If objInfo.TriggerORActionID = ActionID Then

                                    Select Case objInfo.Name_or_ID
                                        Case "eMailProcess"
                                            ' The comparison ignores case. Any value other than
                                            ' "checked" or "unchecked" leaves the flag as it was.
                                            If myVal.Trim.ToLower = "checked" Then
                                                Me.mvarEnabled = True
                                            ElseIf myVal.Trim.ToLower = "unchecked" Then
                                                Me.mvarEnabled = False
                                            End If

                                    End Select

                                End If
                            End If

                        Next

                    End If

                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in eMail Command/Process Post UI: " & ex.Message)
                stb.Append("Exception in eMail Command/Process Post UI: " & ex.Message)
            End Try

            Return stb.ToString

        End Function

        ''' <summary>
        ''' Produces exactly the same text as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder

            Try

                If Me.mvarEnabled Then
                    stb.Append("eMails that trigger this event will be checked for embedded commands.")
                Else
                    stb.Append("eMails that trigger this event will NOT be processed for embedded commands.")
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in eMail Command/Format UI: " & ex.Message)
                stb.Append("Exception in eMail Command/Format UI: " & ex.Message)
            End Try


            Return stb.ToString

        End Function

        ''' <summary>
        ''' When enabled, the commands of the e-mail that triggered the event are handed on here; no mail server is
        ''' reached in this build, so no e-mail is there to hand on, and the log says so.
        ''' </summary>
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle

            ' A disabled action returns True at once and writes nothing to the log.
            If Not mvarEnabled Then Return True
            ' An empty gLastEmailReceived is shown as "(none)". After writing this warning, the
            ' method reports failure by returning False.
            WriteMon("Warning", "Event " & EventName(mvarevref) & ": the commands of the e-mail received from " & If(gLastEmailReceived = "", "(none)", gLastEmailReceived) & " would be handed on now, but no mail server is reached, so there is no e-mail to process.")
            Return False

        End Function
        ''' <summary>
        ''' Both arguments are ignored. The call goes to the overload that takes no arguments.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            Return Handle()
        End Function
        Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            Return False
        End Function

        ''' <summary>
        ''' One parsed command: up to two location parts, a name and a value.
        ''' </summary>
        Private Structure Email_Command

            Public Location1 As String
            Public Location2 As String
            Public Name As String
            Public Value As String

        End Structure


        ''' <summary>
        ''' Fills CMD from a list of one to three parts. The last part is always the name, and the
        ''' parts before it are the locations, counted back from the end. For example,
        ''' {"Kitchen","Lamp"} gives Location1 "Kitchen" and Name "Lamp".
        ''' {"Upstairs","Kitchen","Lamp"} gives Location2 "Upstairs", Location1 "Kitchen" and Name
        ''' "Lamp". A list of four or more parts matches no case, so CMD stays unchanged, yet the
        ''' method still returns True. Value is never set here.
        ''' </summary>
        Private Function PutInCMD(ByRef M As List(Of String), ByRef CMD As Email_Command) As Boolean

            If M Is Nothing Then Return False
            If M.Count < 1 Then Return False

            Try
                Select Case M.Count
                    Case 1
                        ' CMD Only
                        CMD.Name = M(0)
                    Case 2
                        ' LOC & CMD
                        CMD.Name = M(1)
                        CMD.Location1 = M(0)
                    Case 3
                        ' LOC & LOC2 & CMD
                        CMD.Name = M(2)
                        CMD.Location1 = M(1)
                        CMD.Location2 = M(0)

                End Select


            Catch ex As Exception
                WriteMon("Error", "Exception in eMail Command Handler/PutInCmd: " & ex.Message)
                Return False
            End Try


            Return True

        End Function


    End Class
#End Region

#Region "COUNTER Class"
    ''' <summary>
    ''' Changes one counter, chosen by name, in the way CounterAction names. The by-value actions
    ''' and the set-to-value action also need CounterActionValue to have been entered.
    ''' </summary>
    <Serializable> _
    Public Class EvACT_COUNTER
        Implements EvAct_BASE


        ''' <summary>
        ''' Private here, unlike the same field in the e-mail action. It is reached only through
        ''' evRef.
        ''' </summary>
        Private mvarevref As Integer
        Dim mvaraction_order As Integer
        Dim mvarTriggerGroupID As Short
        Dim mvar_aMisc As UInt32
        Private mvarMessage As String = ""
        <JsonIgnore()> _
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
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

        Dim mvarActionAdvanced As Boolean
        Dim mvarEnabled As Boolean
        ''' <summary>
        ''' The only link to the counter is its name. Handle resolves the name through EventManager
        ''' each time it runs, so no counter object is held between runs.
        ''' </summary>
        Private mvarCName As String = ""

        ''' <summary>
        ''' -1 is not a member of COUNTER_ACTION_TYPE, because the members start at 1, so it means
        ''' "no action chosen yet". ActionConfigured, BuildCounterActionSelect and Handle detect
        ''' this state through Enum.IsDefined or a Case Else branch.
        ''' </summary>
        Public CounterAction As COUNTER_ACTION_TYPE = CType(-1, COUNTER_ACTION_TYPE)
        Private mvarValue As Double
        ''' <summary>
        ''' Tells an entered value of 0 apart from a value that was never entered. The
        ''' CounterActionValue setter sets it, and ProcessPostUI clears it when a plain action is
        ''' chosen or when parsing the value fails.
        ''' </summary>
        Private mvarValueSet As Boolean = False

        ''' <summary>
        ''' This constructor will initialize the action variables
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

            ' Initialize Properties

        End Sub

        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                Return "Control a Counter"
            End Get
        End Property

        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If (mvar_aMisc And CheckMisc) <> 0 Then
                Return True
            End If
            Return False
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        Public Property Misc As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal value As UInt32)
                mvar_aMisc = value
            End Set
        End Property


        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                evRef = mvarevref
            End Get
            Set(ByVal Value As Integer)
                mvarevref = Value
            End Set
        End Property

        <System.ComponentModel.DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)> _
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Action_Order = mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property

        Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_COUNTER
            End Get
        End Property

        Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get

            Set(value As Boolean)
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
        ''' Valid only when a name is set, the action is a defined member, and, for
        ''' IncrementByValue, DecrementByValue and ResetToValue, a value has been entered. For
        ''' example, ResetToValue with no value entered is not configured even though the stored
        ''' value is 0. The result is also copied into the ACTION_CONFIGURED bit.
        ''' </summary>
        Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                ActionConfigured = True

                If String.IsNullOrEmpty(CounterName) Then
                    ActionConfigured = False
                    'BAD
                Else
                    If Not [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), CounterAction) Then
                        ActionConfigured = False
                        'BAD
                    Else

                        Select Case CounterAction
                            Case COUNTER_ACTION_TYPE.Increment
                                'GOOD
                            Case COUNTER_ACTION_TYPE.Decrement
                                'GOOD
                            Case COUNTER_ACTION_TYPE.IncrementByValue
                                If Not mvarValueSet Then ActionConfigured = False 'bad
                            Case COUNTER_ACTION_TYPE.DecrementByValue
                                If Not mvarValueSet Then ActionConfigured = False 'bad
                            Case COUNTER_ACTION_TYPE.Reset
                                'GOOD
                            Case COUNTER_ACTION_TYPE.ResetToValue
                                If Not mvarValueSet Then ActionConfigured = False 'bad
                        End Select

                    End If
                End If

                If ActionConfigured Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If

            End Get
        End Property

        ''' <summary>
        ''' The counter-name control is always drawn. The action list appears only when at least one
        ''' counter exists, and a value box appears only for the three actions that take a value.
        ''' All three value boxes share the control name "CounterValue", which ProcessPostUI reads
        ''' back whatever the action is.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New Text.StringBuilder

            Try

                stb.Append(BuildCounterNameSelect(sUnique) & vbCrLf)

                Dim myList As clsCOUNTER()
                myList = EventManager.GetCounters
                If myList IsNot Nothing Then
                    If myList.Count > 0 Then
                        stb.Append(BuildCounterActionSelect(sUnique) & vbCrLf)


                        Select Case CounterAction

                            Case COUNTER_ACTION_TYPE.Increment
                                'nothing more to do

                            Case COUNTER_ACTION_TYPE.Decrement
                                'nothing more to do

                            Case COUNTER_ACTION_TYPE.IncrementByValue
                                ' The box starts empty unless a value has been entered, so a
                                ' stored 0 that was never entered does not show up as "0".
                                Dim txtBox1 As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", CStr(IIf(mvarValueSet = True, CounterActionValue.ToString, "")), "Events", 8, True)
                                txtBox1.dialogCaption = "Counter Value"
                                stb.Append(txtBox1.Build & vbCrLf)

                            Case COUNTER_ACTION_TYPE.DecrementByValue
                                Dim txtBox1 As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", CStr(IIf(mvarValueSet = True, CounterActionValue.ToString, "")), "Events", 8, True)
                                txtBox1.dialogCaption = "Counter Value"
                                stb.Append(txtBox1.Build & vbCrLf)

                            Case COUNTER_ACTION_TYPE.Reset
                                'nothing more to do

                            Case COUNTER_ACTION_TYPE.ResetToValue
                                Dim txtBox1 As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", CStr(IIf(mvarValueSet = True, CounterActionValue.ToString, "")), "Events", 8, True)
                                txtBox1.dialogCaption = "Counter Value"
                                stb.Append(txtBox1.Build & vbCrLf)

                        End Select

                    End If
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message)
                stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' The option values are the enum's integers, so choosing "Reset Counter" posts "5". The
        ''' "(Select Action)" placeholder posts "0" and is added only while no defined action is
        ''' chosen. ProcessPostUI rejects "0" because 0 is not a member.
        ''' </summary>
        Private Function BuildCounterActionSelect(ByVal sUnique As String) As String
            Dim drpAction As New clsJQuery.jqDropList("CounterAction" & sUnique, "Events", True)

            Dim bSelected As Boolean = False

            If [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), CounterAction) Then
                bSelected = True
            End If

            drpAction.autoPostBack = True
            If Not bSelected Then drpAction.AddItem("(Select Action)", "0", True)

            Dim isSel As Boolean

            For Each ct As COUNTER_ACTION_TYPE In [Enum].GetValues(GetType(COUNTER_ACTION_TYPE))
                If ct = CounterAction Then
                    isSel = True
                Else
                    isSel = False
                End If
                Select Case ct
                    Case COUNTER_ACTION_TYPE.Increment
                        drpAction.AddItem("Increment Counter", Convert.ToInt32(ct).ToString, isSel)
                    Case COUNTER_ACTION_TYPE.Decrement
                        drpAction.AddItem("Decrement Counter", Convert.ToInt32(ct).ToString, isSel)
                    Case COUNTER_ACTION_TYPE.IncrementByValue
                        drpAction.AddItem("Increment Counter by...", Convert.ToInt32(ct).ToString, isSel)
                    Case COUNTER_ACTION_TYPE.DecrementByValue
                        drpAction.AddItem("Decrement Counter by...", Convert.ToInt32(ct).ToString, isSel)
                    Case COUNTER_ACTION_TYPE.Reset
                        drpAction.AddItem("Reset Counter", Convert.ToInt32(ct).ToString, isSel)
                    Case COUNTER_ACTION_TYPE.ResetToValue
                        drpAction.AddItem("Set Counter to...", Convert.ToInt32(ct).ToString, isSel)
                End Select
            Next
            Return drpAction.Build
        End Function

        ''' <summary>
        ''' Reads the posted fields in the order they arrive, but holds back the name choice and any
        ''' rename until the loop ends. A successfully created new counter always wins over a name
        ''' chosen from the lists, and a rename is tried only when no new counter name was posted.
        ''' Warnings and errors for the user are gathered in stb and returned. An empty string means
        ''' nothing needs to be reported.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

            If StringIsNullOrEmpty(Data) Then Return ""
            Dim parts As Collections.Specialized.NameValueCollection
            Dim stb As New StringBuilder
            Dim myKey As String
            Dim myVal As String
            Dim objInfo As eventsPageBuilder.EventWebControlInfo
            ' Cleared as soon as a non-empty NewCounter value is posted, even if creating that
            ' counter then fails.
            Dim bOKToRenameCounter As Boolean = True
            Dim myRenameToName As String = ""
            Dim bNewCounterDefined As Boolean = False
            Dim mySavedCounterName As String = ""
            Dim myNewCounterName As String = ""
            Dim bSaveCounters As Boolean = False
            Try

                'parse POST from event page
                parts = System.Web.HttpUtility.ParseQueryString(Data)

                If parts Is Nothing = False Then
                    If parts.Count > 0 Then 'we have some parts

                        For i = 0 To parts.Count - 1
                            myKey = parts.GetKey(i)
                            myVal = parts(myKey).Trim

                            If myVal Is Nothing Then myVal = ""

                            If StringIsNullOrEmpty(myKey) = True Then Continue For
                            If myKey.Trim = "id" Then Continue For

                            'A valid key/value hit
                            objInfo = eventsPageBuilder.Util_Get_Control_Info(myKey.Trim) 'decode it

                            If objInfo.Decoded = True Then
                                If objInfo.TriggerORActionID = ActionID Then

                                    Select Case objInfo.Name_or_ID
                                        Case "SaveCounters"
                                            bSaveCounters = True

                                        Case "CounterAction"
                                            ' The value must be numeric and convert to an Int32
                                            ' that is a member of the enum. Anything else leaves
                                            ' CounterAction unchanged.
                                            If StringIsNullOrEmpty(myVal.Trim) = True Then Continue For
                                            If IsNumeric(myVal) = True Then
                                                Dim myAct As COUNTER_ACTION_TYPE = CType(-1, COUNTER_ACTION_TYPE)
                                                Try
                                                    myAct = CType(Convert.ToInt32(myVal.Trim), COUNTER_ACTION_TYPE)
                                                Catch ex As Exception
                                                    myAct = CType(-1, COUNTER_ACTION_TYPE)
                                                End Try

                                                If [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), myAct) Then
                                                    CounterAction = myAct

                                                    Select Case myAct
                                                        Case COUNTER_ACTION_TYPE.Increment, COUNTER_ACTION_TYPE.Decrement, COUNTER_ACTION_TYPE.Reset
                                                            ' Increment, Decrement and Reset take no value, so
                                                            ' any earlier value stops counting as entered.
                                                            Me.mvarValueSet = False

                                                        Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue
                                                            ' Switching to a by-value action turns a stored
                                                            ' negative value positive, so -3 becomes 3. Because
                                                            ' the assignment goes through the CounterActionValue
                                                            ' setter, it also marks the value as entered.
                                                            ' ResetToValue keeps a negative value as it is.
                                                            Me.CounterActionValue = Math.Abs(Me.CounterActionValue)
                                                    End Select

                                                End If
                                            End If
                                        ' Val reads the leading number and stops at the first
                                        ' character that is not part of it, so "12.5abc" gives
                                        ' 12.5. For the two by-value actions the sign is then
                                        ' dropped, so "-4" is stored as 4.
                                        Case "CounterValue"
                                            If StringIsNullOrEmpty(myVal.Trim) = True Then Continue For
                                            ' A value containing "(" is skipped. Placeholder
                                            ' entries such as "(Select A Counter)" carry this
                                            ' character.
                                            If myVal.Contains("(") Then Continue For
                                            Try
                                                Me.CounterActionValue = Val(myVal.Trim)
                                                Select Case Me.CounterAction
                                                    Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue
                                                        Me.CounterActionValue = Math.Abs(Me.CounterActionValue)
                                                    Case Else
                                                End Select
                                            Catch ex As Exception
                                                Me.mvarValueSet = False
                                            End Try
                                        ' The plain list fills mySavedCounterName, and the "TOO"
                                        ' list fills myNewCounterName. Either name is kept only if
                                        ' CounterGet finds the counter, and the counter's own
                                        ' CounterName is what gets stored. Both lists are ignored
                                        ' once a new counter has been created in this post.
                                        Case "CounterNameSelect", "CounterNameSelectTOO"
                                            If StringIsNullOrEmpty(myVal.Trim) = True Then Continue For
                                            If myVal.Contains("(") Then Continue For
                                            If bNewCounterDefined Then Continue For
                                            Dim tmpCount As clsCOUNTER = Nothing
                                            Try
                                                tmpCount = EventManager.CounterGet(myVal.Trim)
                                            Catch ex As Exception
                                                tmpCount = Nothing
                                            End Try
                                            If tmpCount IsNot Nothing Then
                                                If objInfo.Name_or_ID = "CounterNameSelect" Then
                                                    mySavedCounterName = tmpCount.CounterName
                                                Else
                                                    myNewCounterName = tmpCount.CounterName
                                                End If
                                            End If
                                        Case "CounterRename"
                                            If StringIsNullOrEmpty(myVal.Trim) = True Then Continue For
                                            If myVal.Contains("(") Then Continue For
                                            myRenameToName = myVal
                                        Case "NewCounter"
                                            If StringIsNullOrEmpty(myVal.Trim) = True Then Continue For
                                            If myVal.Contains("(") Then Continue For
                                            bOKToRenameCounter = False
                                            Try
                                                ' A name that already exists produces a message, and
                                                ' the action keeps its current counter.
                                                If EventManager.CounterExists(myVal.Trim) Then
                                                    stb.Append("The new counter name provided (" & myVal.Trim & ") already exists as a counter.  Please choose another.")
                                                Else
                                                    Dim tmpCounter As New clsCOUNTER(myVal.Trim)
                                                    If EventManager.AddCounter(tmpCounter) Then
                                                        ' The new name is applied at once and both pending
                                                        ' list choices are cleared, so the name choice after
                                                        ' the loop cannot replace it. Exceptions raised
                                                        ' while adding the counter are caught and ignored.
                                                        Me.mvarCName = tmpCounter.CounterName
                                                        bNewCounterDefined = True
                                                        ' A choice posted before the new name must not replace it either.
                                                        mySavedCounterName = ""
                                                        myNewCounterName = ""
                                                    Else
                                                        stb.Append("Failed to add the new counter to the system.  Please try again.")
                                                    End If
                                                End If
                                            Catch ex As Exception

                                            End Try

                                    End Select

                                End If
                            End If

                        Next

                        ' The "TOO" choice wins only when SaveCounters was also posted. Otherwise
                        ' the plain list's choice is used. For example, with CounterNameSelect=A,
                        ' CounterNameSelectTOO=B and SaveCounters present, the action uses B.
                        ' Without SaveCounters, it uses A. If neither list gave a name, the
                        ' current name stays.
                        If bSaveCounters And Not String.IsNullOrEmpty(myNewCounterName) Then
                            Me.mvarCName = myNewCounterName
                        ElseIf Not String.IsNullOrEmpty(mySavedCounterName) Then
                            Me.mvarCName = mySavedCounterName
                        End If

                        ' Runs after the name choice above, so it renames whichever counter the
                        ' action points at after this post. The new name must not already exist,
                        ' and the current name must not be empty. The return value of
                        ' CounterRename is not checked, and the action is moved to the new name
                        ' right after the call.
                        If bOKToRenameCounter Then
                            If Not StringIsNullOrEmpty(myRenameToName) Then
                                Try
                                    If EventManager.CounterExists(myRenameToName.Trim) Then
                                        stb.Append("The counter name " & myRenameToName.Trim & " already exists.  Please choose another.")
                                    Else
                                        'try renaming (first time is usually the NEW counter name field) NOW - since it is defined
                                        Dim tmpName As String = ""
                                        If Not StringIsNullOrEmpty(mvarCName) Then
                                            tmpName = mvarCName
                                            If Not StringIsNullOrEmpty(tmpName) Then
                                                EventManager.CounterRename(tmpName.Trim, myRenameToName.Trim) 'attempt rename
                                                mvarCName = myRenameToName.Trim
                                            End If
                                        End If

                                    End If
                                Catch ex As Exception
                                    stb.Append("Exception processing counter rename: " & ex.Message)
                                End Try
                            End If
                        End If

                    End If

                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in (Counter Action)/Process Post UI: " & ex.Message)
                stb.Append("Exception in (Counter Action)/Process Post UI: " & ex.Message)
            End Try


            Return stb.ToString

        End Function

        ''' <summary>
        ''' Produces exactly the same text as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        ''' <summary>
        ''' An action that is not defined matches no case, so the summary is an empty string. Plain
        ''' Reset is described as going to zero.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder

            Try

                Select Case CounterAction

                    Case COUNTER_ACTION_TYPE.Increment
                        stb.Append("Increment counter " & CounterName)
                    Case COUNTER_ACTION_TYPE.Decrement
                        stb.Append("Decrement counter " & CounterName)
                    Case COUNTER_ACTION_TYPE.IncrementByValue
                        stb.Append("Increment counter " & CounterName & " by " & CounterActionValue.ToString)
                    Case COUNTER_ACTION_TYPE.DecrementByValue
                        stb.Append("Decrement counter " & CounterName & " by " & CounterActionValue.ToString)
                    Case COUNTER_ACTION_TYPE.Reset
                        stb.Append("Reset counter " & CounterName & " (To Zero)")
                    Case COUNTER_ACTION_TYPE.ResetToValue
                        stb.Append("Reset counter " & CounterName & " to value " & CounterActionValue.ToString)

                End Select

            Catch ex As Exception
                WriteMon("Error", "Exception in (Counter Action)/Format UI: " & ex.Message)
                stb.Append("Exception in (Counter Action)/Format UI: " & ex.Message)
            End Try


            Return stb.ToString

        End Function
        Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            Return False
        End Function
        ''' <summary>
        ''' Both arguments are ignored, and the call goes to the overload that takes no arguments.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            Return Handle()
        End Function
        ''' <summary>
        ''' Changes the named counter through the event manager as CounterAction says.
        ''' </summary>
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle
            ' The counter is found by name at run time. A name that no longer resolves causes a
            ' warning in the log and a False result.
            Dim c As clsCOUNTER = EventManager.CounterGet(CounterName)
            If c Is Nothing Then
                WriteMon("Warning", "Event " & EventName(mvarevref) & " could not change counter " & CounterName & ", it is no longer in the system.")
                Return False
            End If
            Select Case CounterAction
                Case COUNTER_ACTION_TYPE.Increment
                    c.Increment()
                Case COUNTER_ACTION_TYPE.Decrement
                    c.Decrement()
                Case COUNTER_ACTION_TYPE.IncrementByValue
                    c.Increment(CounterActionValue)
                Case COUNTER_ACTION_TYPE.DecrementByValue
                    c.Decrement(CounterActionValue)
                Case COUNTER_ACTION_TYPE.Reset
                    c.Reset()
                Case COUNTER_ACTION_TYPE.ResetToValue
                    c.Reset(CounterActionValue)
                ' An undefined action, such as the initial -1, returns False and writes nothing to
                ' the log.
                Case Else
                    Return False
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Lists every counter by trimmed name, in the order the SortedList keeps them. Adding a
        ''' name equal to one already listed throws, and that throw is caught for each counter, so
        ''' only the first counter with that name appears. bNameFound needs an exact, case-sensitive
        ''' match with CounterName. The option is then marked as selected by a comparison that
        ''' ignores case.
        ''' </summary>
        Friend Function BuildCounterNameSelect(ByVal sUnique As String) As String
            Dim myList As clsCOUNTER()
            Dim myNameList As New SortedList
            Dim bNameFound As Boolean = False
            Dim stb As New Text.StringBuilder
            Dim selectCounter As String = ""

            Try

                If String.IsNullOrEmpty(CounterName) = False Then selectCounter = CounterName

                myList = EventManager.GetCounters
                If myList Is Nothing = False Then
                    If myList.Count > 0 Then
                        For Each c In myList
                            If c Is Nothing Then Continue For
                            Try
                                myNameList.Add(c.CounterName.Trim, c.CounterName.Trim)
                                If mvarCName IsNot Nothing Then
                                    If c.CounterName.Trim = CounterName.Trim Then bNameFound = True
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If

                ' The counter overlay is drawn even when no counters exist. In that case only the
                ' overlay and the spaces are returned, with no drop list.
                stb.Append(CounterOverlay(sUnique, selectCounter, "events", False))

                stb.Append(AddNBSP(4))

                If myNameList.Count > 0 Then
                    stb.Append("Counter:")
                    Dim drpCounter As New clsJQuery.jqDropList("CounterNameSelect" & sUnique, "Events", True)
                    ' The "(Select A Counter)" placeholder, with an empty value, appears and is
                    ' selected only when the current name is not among the listed counters.
                    If Not bNameFound Then drpCounter.AddItem("(Select A Counter)", "", True)

                    Dim sVar As String = ""

                    For i = 0 To myNameList.Count - 1

                        sVar = CStr(myNameList.GetByIndex(i))
                        If StringIsNullOrEmpty(sVar) = True Then Continue For

                        If bNameFound Then
                            If sVar.Trim.ToLower = selectCounter.Trim.ToLower Then
                                drpCounter.AddItem(sVar, sVar, True)
                            Else
                                drpCounter.AddItem(sVar, sVar, False)
                            End If
                        Else
                            drpCounter.AddItem(sVar, sVar, False)
                        End If

                    Next
                    stb.Append(drpCounter.Build)
                End If


            Catch ex As Exception
                stb.Append("Error building Counter UI: " & ex.Message)

            End Try


            Return stb.ToString
        End Function

        ''' <summary>
        ''' Values run from 1 (Increment) to 6 (ResetToValue). This leaves 0 and -1 free, and both
        ''' are used as "nothing chosen".
        ''' </summary>
        <Serializable()>
        Public Enum COUNTER_ACTION_TYPE
            Increment = 1
            Decrement
            IncrementByValue
            DecrementByValue
            Reset
            ResetToValue
        End Enum

        ''' <summary>
        ''' Never returns Nothing. Both null and empty input are stored as "".
        ''' </summary>
        Public Property CounterName As String
            Get
                If StringIsNullOrEmpty(mvarCName) Then Return ""
                Return mvarCName
            End Get
            Set(ByVal value As String)
                If StringIsNullOrEmpty(value) Then value = ""
                mvarCName = value
            End Set
        End Property
        ''' <summary>
        ''' Each assignment marks the value as entered, even an assignment of 0. The property offers
        ''' no way to clear that mark, so ProcessPostUI clears the field directly.
        ''' </summary>
        Public Property CounterActionValue As Double
            Get
                Return mvarValue
            End Get
            Set(ByVal value As Double)
                mvarValue = value
                mvarValueSet = True
            End Set
        End Property

    End Class
#End Region


End Namespace
