' Implements a scheduler condition that holds when the Moon is in one of eight chosen phases. The
' chosen phase is kept in mvarTriggerSubType as an enumMOON_PHASE value from 1 to 8.
' SubTriggerName and FormatUI turn that value into display text. TriggerConfigured validates it
' and records the outcome as a bit in the misc flag word. TriggerTrue gets the current phase name
' from Moon_Real and compares it as text, while BuildUI and ProcessPostUI contribute nothing and
' return empty strings.
Imports System.Text
Imports Scheduler.Classes.DeviceClass
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace Classes
   <Serializable()> Public Class EvTrig_MOON_PHASE
      Implements EvTrig_BASE

      Private mvarMessage As String = ""
      ''' <summary>
      ''' The getter never returns Nothing, and a Nothing passed to the setter is stored as an empty
      ''' string. JsonIgnore keeps the message out of Json.NET output.
      ''' </summary>
      <JsonIgnore()> Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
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
      ''' Returns True whatever TriggerNumber is passed. Together with HasTriggers returning False,
      ''' this reports the class as condition-only.
      ''' </summary>
      Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
         Get
            Return True
         End Get
      End Property
      Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
         Get
            Return False
         End Get
      End Property
      ''' <summary>
      ''' Holds the selected phase as a plain integer. Its default of 0 matches no enumMOON_PHASE
      ''' member, so a new instance reads as unconfigured.
      ''' </summary>
      Private mvarTriggerSubType As Integer
      Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
         Get
            Return mvarTriggerSubType
         End Get
         Set(value As Integer)
            mvarTriggerSubType = value
         End Set
      End Property
      ''' <summary>
      ''' Matches the eight enumMOON_PHASE members, which are numbered 1 to 8.
      ''' </summary>
      Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
         Get
            Return 8
         End Get
      End Property
      Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
         Get
            ' Passing -1 makes the indexed overload fall back to the stored selection.
            Return SubTriggerName(-1)
         End Get
      End Property
      Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
         Get
            Dim Num As Integer
            ' A negative index means "use the current selection". Any other index is looked up
            ' directly, so SubTriggerName(3) gives "Waning Gibbous" and SubTriggerName(9) gives
            ' "".
            If iSubTrig < 0 Then
               Num = mvarTriggerSubType
            Else
               Num = iSubTrig
            End If

            Select Case Num
               Case System.Convert.ToInt32(enumMOON_PHASE.a_WANING_CRESCENT)
                  Return "Waning Crescent"
               Case System.Convert.ToInt32(enumMOON_PHASE.b_LAST_QUARTER)
                  Return "Last Quarter"
               Case System.Convert.ToInt32(enumMOON_PHASE.c_WANING_GIBBOUS)
                  Return "Waning Gibbous"
               Case System.Convert.ToInt32(enumMOON_PHASE.d_FULL_MOON)
                  ' "Full" and "New" are display labels only. TriggerTrue compares Moon_Real's
                  ' text against its own strings, "Full Moon" and "New Moon".
                  Return "Full"
               Case System.Convert.ToInt32(enumMOON_PHASE.e_WAXING_GIBBOUS)
                  Return "Waxing Gibbous"
               Case System.Convert.ToInt32(enumMOON_PHASE.f_FIRST_QUARTER)
                  Return "First Quarter"
               Case System.Convert.ToInt32(enumMOON_PHASE.g_WAXING_CRESCENT)
                  Return "Waxing Crescent"
               Case System.Convert.ToInt32(enumMOON_PHASE.h_NEW_MOON)
                  Return "New"
               Case Else
                  Return ""
            End Select
         End Get
      End Property

      Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
         Get
            ' The ranged Case covers 1 to 8 and has an empty body, which leaves NewVal True. Any
            ' other value, including 0, drops to Case Else.
            Dim NewVal As Boolean = True

            Select Case mvarTriggerSubType
               Case enumMOON_PHASE.a_WANING_CRESCENT To enumMOON_PHASE.h_NEW_MOON
               Case Else
                  NewVal = False
            End Select

            ' Reading this property has a side effect: it sets or clears the TRIGGER_CONFIGURED
            ' bit in mvarTrigMISC. That bit therefore reflects the state at the most recent read.
            If NewVal Then
               Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
               Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If

            Return NewVal
         End Get
      End Property

      Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
         Get
            Return "The Moon phase is..."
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

      Private mvarTriggerGroupID As Short
      ''' <summary>
      ''' With DefaultValue(0) and IgnoreAndPopulate, Json.NET leaves a 0 out when writing. When the
      ''' property is missing while reading, it fills in 0.
      ''' </summary>
      <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
      Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
         Get
            Return mvarTriggerGroupID
         End Get
         Set(value As Short)
            mvarTriggerGroupID = value
         End Set
      End Property
      Private mvarRef As Integer
      Public Property evRef() As Integer Implements EvTrig_BASE.evRef
         Get
            Return mvarRef
         End Get
         Set(value As Integer)
            mvarRef = value
         End Set
      End Property
      Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
         Get
            Return TRIGGER_TYPE.TYPE_MOON_PHASE
         End Get
      End Property

      ''' <summary>
      ''' A bit set of evTrigMISC flags, changed only through Misc_Set and Misc_Clear. Because
      ''' iTrigMisc is JsonIgnore, these bits are not written by Json.NET.
      ''' </summary>
      Private mvarTrigMISC As UInt32

      <JsonIgnore()> Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
         Get
            Return mvarTrigMISC
         End Get
         Set(value As UInteger)
            mvarTrigMISC = value
         End Set
      End Property
      Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
         ' Returns True if any bit of CheckMisc is set. When a combined mask is passed, one
         ' matching bit is enough.
         If (mvarTrigMISC And CheckMisc) <> 0 Then Return True
         Return False
      End Function
      Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
         mvarTrigMISC = mvarTrigMISC Or Misc
      End Sub
      Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
         ' ANDing with the complement clears only the bits passed in and leaves all others. For
         ' example, flags 6 cleared with 2 leave 4.
         mvarTrigMISC = mvarTrigMISC And Not (Misc)
      End Sub

      Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
         Return ""
      End Function
      Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
         Return ""
      End Function

      ''' <summary>
      ''' Any value outside 1 to 8 produces "The moon's phase is (Error, undefined)". Exceptions are
      ''' swallowed, and whatever text was built so far is returned.
      ''' </summary>
      Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
         Dim PrintString As New StringBuilder
         Try
            PrintString.Append("The moon's phase is ")
            Select Case mvarTriggerSubType
               Case System.Convert.ToInt32(enumMOON_PHASE.a_WANING_CRESCENT)
                  PrintString.Append("Waning Crescent")
               Case System.Convert.ToInt32(enumMOON_PHASE.b_LAST_QUARTER)
                  PrintString.Append("Last Quarter")
               Case System.Convert.ToInt32(enumMOON_PHASE.c_WANING_GIBBOUS)
                  PrintString.Append("Waning Gibbous")
               Case System.Convert.ToInt32(enumMOON_PHASE.d_FULL_MOON)
                  PrintString.Append("Full")
               Case System.Convert.ToInt32(enumMOON_PHASE.e_WAXING_GIBBOUS)
                  PrintString.Append("Waxing Gibbous")
               Case System.Convert.ToInt32(enumMOON_PHASE.f_FIRST_QUARTER)
                  PrintString.Append("First Quarter")
               Case System.Convert.ToInt32(enumMOON_PHASE.g_WAXING_CRESCENT)
                  PrintString.Append("Waxing Crescent")
               Case System.Convert.ToInt32(enumMOON_PHASE.h_NEW_MOON)
                  PrintString.Append("New")
               Case Else
                  PrintString.Append("(Error, undefined)")
            End Select
         Catch ex As Exception

         End Try
         Return PrintString.ToString
      End Function

      ''' <summary>
      ''' Numbering starts at 1, so the unset value 0 never names a phase. The range check in
      ''' TriggerConfigured relies on these values being contiguous from 1 to 8.
      ''' </summary>
      <Serializable()> Public Enum enumMOON_PHASE
         a_WANING_CRESCENT = 1
         b_LAST_QUARTER = 2
         c_WANING_GIBBOUS = 3
         d_FULL_MOON = 4
         e_WAXING_GIBBOUS = 5
         f_FIRST_QUARTER = 6
         g_WAXING_CRESCENT = 7
         h_NEW_MOON = 8
      End Enum

      Private mvarCondition As Boolean
      <DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
      Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
         Get
            Return mvarCondition
         End Get
         Set(value As Boolean)
            mvarCondition = value
         End Set
      End Property

      Public Function TriggerTrue(TrigDate As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
         ' The integer subtype is converted implicitly to the enum. No check happens at this
         ' point, so out-of-range numbers pass through until the IsDefined test.
         Dim MoonPhase As enumMOON_PHASE = mvarTriggerSubType
         Dim tmpString As String = ""
         Dim dMoonFullDate As Date
         Dim dMoonNewDate As Date
         Dim iMoonDaysFullToNow As Integer

         ' Rejects 0 and any undefined number before Moon_Real is called.
         If Not [Enum].IsDefined(GetType(enumMOON_PHASE), MoonPhase) Then Return False

         ' Moon_Real is given Now rather than TrigDate, so the result follows the current clock.
         ' Of the values handled here, only tmpString is examined afterwards.
         Moon_Real(Now, dMoonFullDate, dMoonNewDate, iMoonDaysFullToNow, tmpString)

         Select Case MoonPhase
            Case enumMOON_PHASE.a_WANING_CRESCENT
               ' Both sides are trimmed and upper-cased, so the comparison ignores case and
               ' surrounding spaces. For example, " waning crescent " matches.
               If tmpString.Trim.ToUpper = "Waning Crescent".ToUpper Then Return True
            Case enumMOON_PHASE.b_LAST_QUARTER
               If tmpString.Trim.ToUpper = "Last Quarter".ToUpper Then Return True
            Case enumMOON_PHASE.c_WANING_GIBBOUS
               If tmpString.Trim.ToUpper = "Waning Gibbous".ToUpper Then Return True
            Case enumMOON_PHASE.d_FULL_MOON
               ' Matches only the exact text "Full Moon" (ignoring case and spaces). The "Full"
               ' label from SubTriggerName would not match.
               If tmpString.Trim.ToUpper = "Full Moon".ToUpper Then Return True
            Case enumMOON_PHASE.e_WAXING_GIBBOUS
               If tmpString.Trim.ToUpper = "Waxing Gibbous".ToUpper Then Return True
            Case enumMOON_PHASE.f_FIRST_QUARTER
               If tmpString.Trim.ToUpper = "First Quarter".ToUpper Then Return True
            Case enumMOON_PHASE.g_WAXING_CRESCENT
               If tmpString.Trim.ToUpper = "Waxing Crescent".ToUpper Then Return True
            Case enumMOON_PHASE.h_NEW_MOON
               If tmpString.Trim.ToUpper = "New Moon".ToUpper Then Return True
         End Select

         ' Reached when the current phase name differs from the selected one.
         Return False
      End Function


   End Class
End Namespace
