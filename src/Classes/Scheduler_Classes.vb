Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports System.ComponentModel
Imports Newtonsoft.Json


Namespace Classes 'Create a namespace for the classes - only classes are allowed in here!

  <Serializable()>
  Public Class EventClass

    Public ReadOnly Property Version As Double
      Get
        Return 1.2
      End Get
    End Property

    Private mvarevRef As Integer
    Public mvarGroupRef As Integer
    Private mvarName As String = ""
    Private mvarVoiceCommand As String = ""
    Private mvar_evMisc As UInteger
    Private RenumberNeeded As Boolean = False
    Private mvarUserAccess As String = "Any"
    ''' <summary>
    ''' With IgnoreAndPopulate the value is left out when it equals DefaultValue, and filled from
    ''' DefaultValue when missing on load. The attribute must therefore match the initializer, or
    ''' files without the value would load a different one.
    ''' </summary>
    <DefaultValue(True), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Enabled As Boolean = True    ' whether this event is active
    <DefaultValue(""), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public UserNote As String = ""   ' user notes for this event
    <JsonIgnore> Public IOMisc As String = "" 'holds any miscellaneous information related to the event in string form
    ''' <summary>
    ''' Date.MinValue means never triggered, and RetriggerChkOK skips the delay check in that case.
    ''' </summary>
    Public Last_Trigger_Time As Date = Date.MinValue
    <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Retrigger_Delay As Integer   'Number of seconds before the event can be triggered again after its last trigger time. 0 means allows immediate re-triggering
    <JsonIgnore> Public Triggered As Boolean   'has the event been triggered (even if log event disabled)
    ''' <summary>
    ''' Field initializers run while mvarevRef is still 0, so Triggers and Actions start with ref 0
    ''' until the evRef setter assigns the real one.
    ''' </summary>
    Public Triggers As New clsTriggersInEvent(mvarevRef)
    Public Actions As New clsActionsInEvent(mvarevRef)  'legacy
    ''' <summary>
    ''' Replace makes deserialization swap in the stored list instead of adding to the one-group
    ''' list that New already built. Without it, every loaded event would gain an extra empty group
    ''' at index 0.
    ''' </summary>
    <JsonProperty(ObjectCreationHandling:=ObjectCreationHandling.Replace)> Public ConditionalActions As New List(Of clsActionsInEvent)
    Private mvarPlugExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData
    Public ReassignGroupTextBoxMode As Boolean = False
    Public ReassignTypeTextBoxMode As Boolean = False
    Public UIExpanded As Boolean = False
    Private mvarType As String = ""
    Private mvarVRTag As Integer = 0 'FROM OLD EVENT CLASS


    Public Sub New()
      ' Keeps the rule that ConditionalActions holds at least one group.
      ' UpgradeActionsToConditionalActions reads index 0 without checking. The -1 ref is replaced
      ' once evRef is set.
      ConditionalActions.Add(New clsActionsInEvent(-1))      'only need to create one conditional action - none are needed to match triggers
    End Sub

    ''' <summary>
    ''' Runs after deserialization. Legacy Actions move into the first conditional group only when
    ''' it is the sole group and is empty. If conditional actions already exist, the legacy ones are
    ''' logged and dropped.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub UpgradeActionsToConditionalActions(ByVal sc As System.Runtime.[Serialization].StreamingContext)
      If Actions Is Nothing Then Exit Sub
      If Actions.Count < 1 Then Exit Sub
      If ConditionalActions.Count > 1 Or ConditionalActions(0).Count > 0 Then
        WriteMon("Warning", String.Format("Detected event legacy actions as well as event conditional actions for event {0}", EventName(Me)), "", 0, "HomeSeer", 0, True)
      Else
        ConditionalActions(0) = Actions
      End If
      ' Legacy Actions are always emptied afterwards, so the same actions are not held in two
      ' places.
      Actions = New clsActionsInEvent(mvarevRef)
    End Sub

    ''' <summary>
    ''' Json.NET calls ShouldSerialize&lt;Name&gt; by convention. Returning False means Actions is
    ''' read on load but never written.
    ''' </summary>
    Public Function ShouldSerializeActions() As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Setting evRef pushes the same ref down to the triggers, the legacy actions and every
    ''' conditional group. Children created before the ref was known therefore end up matching the
    ''' event.
    ''' </summary>
    Public Property evRef() As Integer
      Get
        Return mvarevRef
      End Get
      Set(ByVal Value As Integer)
        mvarevRef = Value
        If Me.Triggers IsNot Nothing Then Me.Triggers.evRef = Value
        If Me.Actions IsNot Nothing Then Me.Actions.evRef = Value
        If Me.ConditionalActions IsNot Nothing Then
          For Each act As clsActionsInEvent In ConditionalActions
            act.evRef = Value
          Next
        End If
      End Set
    End Property
    Public Property Name() As String
      Get
        ' Catches a Nothing field set without going through the setter, so the getter always
        ' returns a string.
        If mvarName Is vbNullString Then
          mvarName = ""
        End If
        Return mvarName
      End Get
      Set(ByVal Value As String)
        If String.IsNullOrEmpty(Value) Then
          mvarName = ""
        Else
          ' Quotes are removed after HTML stripping, so Hall's "Lamp" is stored as Halls Lamp. An
          ' empty or Nothing value is stored as "".
          mvarName = StripHTML(Value, False).Replace("'", "").Replace(ControlChars.Quote, "")
        End If
      End Set
    End Property

    <DefaultValue(""), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property VoiceCommand As String
      Get
        If mvarVoiceCommand Is vbNullString Then
          mvarVoiceCommand = ""
        End If
        Return mvarVoiceCommand
      End Get
      Set(ByVal Value As String)
        If String.IsNullOrEmpty(Value) Then
          mvarVoiceCommand = ""
        Else
          mvarVoiceCommand = Value
        End If
      End Set
    End Property

    <DefaultValue(""), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property sType As String
      Get
        If mvarType Is vbNullString Then
          mvarType = ""
        End If
        Return mvarType
      End Get
      Set(value As String)
        If String.IsNullOrEmpty(value) Then
          mvarType = ""
        Else
          ' Same cleaning as Name: HTML stripped, then single and double quotes removed.
          mvarType = StripHTML(value, False).Replace("'", "").Replace(ControlChars.Quote, "")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for a group ref below 1 or while EventManager is not available. Only
    ''' mvarGroupRef itself is saved.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property EvGroup As EventGroup
      Get
        If mvarGroupRef < 1 Then Return Nothing
        If EventManager IsNot Nothing Then
          Return EventManager.GetEvGroup(mvarGroupRef)
        Else
          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' Values below 1 clear the group to 0. While EventManager is Nothing the ref is stored
    ''' unchecked. Otherwise it is kept only if the group can be looked up, and a lookup that throws
    ''' counts as not found.
    ''' </summary>
    Public WriteOnly Property SetEvGroup() As Integer
      Set(ByVal value As Integer)
        If value < 1 Then
          mvarGroupRef = 0
        Else
          If EventManager Is Nothing Then
            mvarGroupRef = value
          Else
            Dim EvGroup As EventGroup = Nothing
            Try
              EvGroup = EventManager.GetEvGroup(value)
            Catch ex As Exception
              EvGroup = Nothing 'must not be set...
            End Try
            If EvGroup Is Nothing Then
              mvarGroupRef = 0
            Else
              mvarGroupRef = value
            End If
          End If
        End If
      End Set
    End Property
    ''' <summary>
    ''' Bit-mask test over the evMISC flags. Example: with Misc = 5, checking 4 gives True;
    ''' Misc_Clear(4) leaves 1, and Misc_Set(2) then makes 3.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evMISC) As Boolean
      If ((mvar_evMisc And CheckMisc) <> 0) Then Return True
      Return False
    End Function
    Public Sub Misc_Set(ByVal Misc As evMISC)
      mvar_evMisc = mvar_evMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evMISC)
      mvar_evMisc = mvar_evMisc And (Not Misc)
    End Sub
    ''' <summary>
    ''' Raw flag word used for saving; a value of 0 is omitted from output.
    ''' </summary>
    <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Misc As UInteger
      Get
        Return mvar_evMisc
      End Get
      Set(ByVal Value As UInteger)
        mvar_evMisc = Value
      End Set
    End Property

    'Plug-in any extra data
    Public ReadOnly Property PlugExtraData() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
      Get
        If mvarPlugExtraData Is Nothing Then
          mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
        End If
        Return mvarPlugExtraData
      End Get
    End Property
    ''' <summary>
    ''' Assigning Nothing stores a new empty object instead, which keeps the getter's never-Nothing
    ''' rule.
    ''' </summary>
    Public WriteOnly Property PlugExtraDataSET() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
      Set(value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
        If value Is Nothing Then
          mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Else
          mvarPlugExtraData = value
        End If
      End Set
    End Property


    ''' <summary>
    ''' Flattens all conditional groups in list order, skipping Nothing groups and Nothing actions.
    ''' </summary>
    Public Function GetEventActions() As EvAct_BASE()
      Dim actions As New List(Of EvAct_BASE)
      If ConditionalActions IsNot Nothing Then
        For Each condact As clsActionsInEvent In ConditionalActions
          If condact Is Nothing Then Continue For
          For Each evAct As EvAct_BASE In condact.GetAll()
            If evAct Is Nothing Then Continue For
            actions.Add(evAct)
          Next
        Next
      End If
      Return actions.ToArray
    End Function
    ''' <summary>
    ''' Requires the event to be in a group EventManager can return; EvGroup is Nothing otherwise.
    ''' </summary>
    Public Function GetEventGlobalActions() As EvAct_BASE()
      Return EvGroup.GlobalActions.GetAll
    End Function
    ''' <summary>
    ''' Event actions come first, followed by the group's global actions. This has the same group
    ''' requirement as GetEventGlobalActions.
    ''' </summary>
    Public Function GetAllEventActionsForSearch() As EvAct_BASE()
      Return GetEventActions.Concat(GetEventGlobalActions).ToArray
    End Function

    Public Function GetAllActionConditions() As EvTrig_BASE()
      Dim conditions As New List(Of EvTrig_BASE)
      If ConditionalActions IsNot Nothing Then
        For Each condact As clsActionsInEvent In ConditionalActions
          ' The null-conditional call skips a Nothing group as well as a group with no condition
          ' list.
          If condact?.GetAllConditions() Is Nothing Then Continue For
          For Each evCond As EvTrig_BASE In condact.GetAllConditions()
            If evCond Is Nothing Then Continue For
            conditions.Add(evCond)
          Next
        Next
      End If
      Return conditions.ToArray
    End Function

    ''' <summary>
    ''' Each group is cleared before the list is emptied, then one empty group is added back so the
    ''' list never has zero groups.
    ''' </summary>
    Public Sub ClearAllConditionalActionGroups()
      If ConditionalActions IsNot Nothing Then
        For Each condaction As clsActionsInEvent In ConditionalActions
          condaction.ClearAll()
        Next
        ConditionalActions.Clear()
        ConditionalActions.Add(New clsActionsInEvent(mvarevRef))
      End If
    End Sub
    ''' <summary>
    ''' index may equal Count to append at the end; any other out-of-range index is ignored without
    ''' error.
    ''' </summary>
    Public Sub AddConditionalActionGroup(index As Integer)
      If ConditionalActions IsNot Nothing AndAlso index >= 0 AndAlso index <= ConditionalActions.Count Then
        ConditionalActions.Insert(index, New clsActionsInEvent(mvarevRef))
        ResetActionConditionsGroupId()
      End If
    End Sub
    ''' <summary>
    ''' Removing the only group leaves one new empty group, so the list is never empty.
    ''' </summary>
    Public Sub RemoveConditionalActionGroup(index As Integer)
      If ConditionalActions IsNot Nothing AndAlso index >= 0 AndAlso index < ConditionalActions.Count Then
        ConditionalActions(index).ClearAll()
        ConditionalActions.RemoveAt(index)
        If ConditionalActions.Count = 0 Then
          ConditionalActions.Add(New clsActionsInEvent(mvarevRef))
        End If
        ResetActionConditionsGroupId()
      End If
    End Sub
    ''' <summary>
    ''' Moving the first group up or the last group down changes nothing, but IDs are still
    ''' renumbered.
    ''' </summary>
    Public Sub MoveConditionalActionGroup(index As Integer, moveUp As Boolean)
      If ConditionalActions IsNot Nothing AndAlso index >= 0 AndAlso index < ConditionalActions.Count Then
        If ConditionalActions.Count < 2 Then Exit Sub
        If moveUp Then
          If index > 0 Then
            Dim temp As clsActionsInEvent = ConditionalActions(index)
            ConditionalActions(index) = ConditionalActions(index - 1)
            ConditionalActions(index - 1) = temp
          End If
        Else
          If index < ConditionalActions.Count - 1 Then
            Dim temp As clsActionsInEvent = ConditionalActions(index)
            ConditionalActions(index) = ConditionalActions(index + 1)
            ConditionalActions(index + 1) = temp
          End If
        End If
        ResetActionConditionsGroupId()
      End If
    End Sub
    ''' <summary>
    ''' Each condition's TriggerGroupID is set to the index of its group in ConditionalActions. The
    ''' index also advances for a Nothing group, so IDs keep matching list positions: groups [A,
    ''' Nothing, B] give A's conditions 0 and B's 2. Must run after any insert, remove or move.
    ''' </summary>
    Private Sub ResetActionConditionsGroupId()
      If ConditionalActions IsNot Nothing Then
        Dim conditionIndex As Integer = 0
        For Each condaction As clsActionsInEvent In ConditionalActions
          Dim evConds As List(Of EvTrig_BASE) = condaction?.GetAllConditions()
          If evConds IsNot Nothing Then
            For Each cond As EvTrig_BASE In evConds
              If cond Is Nothing Then Continue For
              cond.TriggerGroupID = conditionIndex
            Next
          End If
          conditionIndex += 1
        Next
      End If
    End Sub

    ''' <summary>
    ''' Only device actions whose ControlValue is -10000, the marker for an unknown value, are
    ''' filled in from their control label. The list includes the group's global actions, so the
    ''' group requirement of GetEventGlobalActions applies here too.
    ''' </summary>
    Public Sub PopulateDeviceActionControlValue()
      'During upgrade from versions with no actions, the control value is unknown, need to populate the lable 1st
      Dim evActs As EvAct_BASE() = GetAllEventActionsForSearch()
      If evActs Is Nothing OrElse evActs.Count = 0 Then Exit Sub
      For Each evAct As EvAct_BASE In evActs
        If evAct Is Nothing Then Continue For
        If Not evAct.Action_Type = ACTION_TYPE.ACTION_DEVICE Then Continue For
        Dim evDev As EvACT_DEVICE
        Try
          evDev = Nothing
          ' The cast throws if an action reports ACTION_DEVICE but is another type; the catch
          ' turns that into a skip.
          evDev = DirectCast(evAct, EvACT_DEVICE)
        Catch ex As Exception
          evDev = Nothing
        End Try
        If evDev Is Nothing Then Continue For 'not this one wrong type
        ' Each action has its own Try, so one failing action does not stop the rest. Failures are
        ' dropped without logging.
        Try 'catch any unforseen issues
          Dim arr As Integer() = Nothing
          Dim DVA As EvACT_DEVICE.clsDevAction = Nothing
          Dim computed() As EvACT_DEVICE.clsDevAction = Nothing
          computed = evDev.DVGetAll 'get each dev action
          If computed IsNot Nothing AndAlso computed.Count > 0 Then
            For Each DVA In computed
              If DVA Is Nothing Then Continue For
              If DVA.ControlValue <> -10000 Then Continue For 'get the label if the control value is not known
              DVA.SetControlValueFromControlLabel()
            Next
          End If
        Catch ex As Exception

        End Try

      Next
    End Sub

    ' FROM OLD EVENT CLASS
    Public Property Voice_Rec_Tag() As Integer
      Get
        Return mvarVRTag
      End Get
      Set(ByVal Value As Integer)
        mvarVRTag = Value
      End Set
    End Property
    ''' <summary>
    ''' True when any voice-recognition trigger carries the VOICE_CONFIRM flag; False when there are
    ''' no triggers.
    ''' </summary>
    Public Function VoiceRecConfirm() As Boolean
      'run through all triggers looking for a voice trigger that require confirmation
      If Me.Triggers Is Nothing Then Return False
      For Each trig As EvTrig_BASE In Me.Triggers.GetAll
        If trig Is Nothing Then Continue For
        If Not trig.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then Continue For
        If trig.Misc(evTrigMISC.VOICE_CONFIRM) Then Return True
      Next
      Return False
    End Function
    ''' <summary>
    ''' Returns True at the first voice-recognition trigger found; Nothing entries are skipped.
    ''' </summary>
    Public Function HasVoiceTrigger() As Boolean
      'run through all triggers looking for a voice trigger
      If Me.Triggers Is Nothing Then Return False
      For Each trig As EvTrig_BASE In Me.Triggers.GetAll
        If trig Is Nothing Then Continue For
        If Not trig.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then Continue For
        Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' Returns False only while fewer than Retrigger_Delay seconds have passed since
    ''' Last_Trigger_Time; both times first go through DateTimeRound at second resolution. Example:
    ''' delay 30 and last 10:00:00; now 10:00:29 gives 29 and blocks, while 10:00:30 gives 30 and
    ''' passes. A never-triggered event, or a delay of 0 or less, always passes. A now earlier than
    ''' the last trigger gives a negative difference and blocks.
    ''' </summary>
    Public Function RetriggerChkOK(ByVal dateNtime As DateTime) As Boolean
      Try
        If Not Me.Last_Trigger_Time = Date.MinValue Then
          If Me.Retrigger_Delay > 0 Then
            If DateDiff(DateInterval.Second, DateTimeRound(Me.Last_Trigger_Time, DateInterval.Second, True), DateTimeRound(dateNtime, DateInterval.Second, True)) < Me.Retrigger_Delay Then
              Return False
            End If
          End If
        End If
      Catch ex As Exception
        ' Any exception is logged and the check falls through to True, so an error lets the event
        ' run.
        fDEBUG_EVENTS("Exception checking Retrigger time: " & ex.Message)
      End Try
      Return True
    End Function


  End Class

  ''' <summary>
  ''' Carries the details of one counter trigger while it is evaluated. As in every evaluation class
  ''' here, the Host and Voice_CMD setters turn Nothing into "".
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_COUNTER
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarName As String = ""
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_COUNTER
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    ''' <summary>
    ''' Nothing or empty reads and stores as "".
    ''' </summary>
    Public Property CounterName() As String
      Get
        If StringIsNullOrEmpty(mvarName) Then
          Return ""
        End If
        Return mvarName
      End Get
      Set(ByVal value As String)
        If StringIsNullOrEmpty(value) Then
          mvarName = ""
        Else
          mvarName = value
        End If
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        ' The check follows the assignment, so a Nothing value never remains in the field.
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Date/day trigger details; holds only the shared time, host, voice and phone line fields.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_DATE_DAY
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_DATE_DAY
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Moon phase trigger details; holds only the shared time, host, voice and phone line fields.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_MOON_PHASE
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_MOON_PHASE
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Timer trigger details. TimerName follows the same Nothing-to-"" rule as CounterName.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_TIMER
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarName As String = ""
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_TIMER
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property TimerName() As String
      Get
        If StringIsNullOrEmpty(mvarName) Then
          Return ""
        End If
        Return mvarName
      End Get
      Set(ByVal value As String)
        If StringIsNullOrEmpty(value) Then
          mvarName = ""
        Else
          mvarName = value
        End If
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Device change trigger details: the device ref with its old and new values and strings.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_DEVICE
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Public dvRef As Integer
    Public Old_Value As Double
    Public New_Value As Double
    Public Old_String As String = ""
    Public New_String As String = ""
    Public Old_InvalidValue As Boolean
    Public New_InvalidValue As Boolean
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_VALUE_CHANGE
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Email trigger details; mEntry starts as Nothing until an entry is assigned.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_EMAIL
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Public mEntry As eMailEntry = Nothing
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_POP_MAIL
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Manual trigger details, with the ref of the event being run.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_MANUAL
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Public evRef As Integer 'this is so that additional manual events that are triggered immediatly in other scripts can be dealt with cleanly.
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_MANUAL
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Plugin trigger details. PlugName reads as "" when Nothing or empty.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_PLUGIN
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarPlugin As String = ""
    Private mvarTrigger As IPlugInAPI.strTrigActInfo
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_PLUGIN
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property PlugName() As String
      Get
        If StringIsNullOrEmpty(mvarPlugin) Then
          Return ""
        End If
        Return mvarPlugin
      End Get
      Set(ByVal value As String)
        If StringIsNullOrEmpty(value) Then
          mvarPlugin = ""
        Else
          mvarPlugin = value
        End If
      End Set
    End Property
    Public Property PlugTrigger() As IPlugInAPI.strTrigActInfo
      Get
        Return mvarTrigger
      End Get
      Set(ByVal value As IPlugInAPI.strTrigActInfo)
        mvarTrigger = value
      End Set
    End Property

    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Phone trigger details; holds only the shared time, host, voice and phone line fields.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_PHONE
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_PHONE
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Time trigger details; TimeVal starts at Date.MinValue.
  ''' </summary>
  <Serializable()> Public Class clsEventTriggerEval_TIME
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date = Date.MinValue
    Private mvarHost As String = "" ' for mobile triggers, this is the IP address of the host, "ALL_HOSTS", if the event is being processed on the host for los
    Private mvarVoice_CMD As String = "" ' if this is a voice trigger, this contains the voice command
    Private mvarPhone_Line As Integer ' the phone line this trigger relates to when processed in ActionStacks


    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
      Get
        Return TRIGGER_TYPE.TYPE_TIME
      End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
      Get
        TimeVal = mvarTV
      End Get
      Set(ByVal Value As Date)
        mvarTV = Value
      End Set
    End Property
    Public Property Host As String Implements clsEventTriggerEval_BASE.Host
      Get
        Host = mvarHost
      End Get
      Set(ByVal value As String)
        mvarHost = value
        If mvarHost Is vbNullString Then
          mvarHost = ""
        End If
      End Set
    End Property
    Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
      Get
        Voice_CMD = mvarVoice_CMD
      End Get
      Set(ByVal value As String)
        mvarVoice_CMD = value
        If mvarVoice_CMD Is vbNullString Then
          mvarVoice_CMD = ""
        End If
      End Set
    End Property
    Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
      Get
        Return mvarPhone_Line
      End Get
      Set(ByVal value As Integer)
        mvarPhone_Line = value
      End Set
    End Property
  End Class

End Namespace 'End of the namespace - this must be at the very end of the file.
