Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace Classes
    ''' <summary>
    ''' A device's value was set or changed (trigger), or a device's value compares with ev_value
    ''' (trigger and condition). AnyDevice makes a trigger fire for every device.
    ''' </summary>
    <Serializable()> Public Class EvTrig_DEVICE_VALUE
        Implements EvTrig_BASE

        Private mvarMessage As String = ""
        Private mvarTriggerSubType As Integer
        Private mvarTriggerGroupID As Short
        Private mvarRef As Integer
        Private mvarTrigMISC As UInteger
        Private mvarCondition As Boolean
        ''' <summary>
        ''' Allowed only for triggers; TriggerConfigured reports a condition that has AnyDevice set
        ''' as not configured.
        ''' </summary>
        Public AnyDevice As Boolean
        ''' <summary>
        ''' Compared with the incoming dvRef in TriggerTrue unless AnyDevice is set.
        ''' </summary>
        Public ev_trig_dvRef As Integer
        ''' <summary>
        ''' Compared with the new value by subtypes 3 to 6 only.
        ''' </summary>
        Public ev_value As Double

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
                ' Returns True for every trigger number, so any subtype may be offered as a
                ' condition, although SubTriggerName blanks 1 and 2 in that role.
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
        Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                ' Six subtypes, matching Cases 1 to 6 in SubTriggerName, FormatUI and TriggerTrue.
                Return 6
            End Get
        End Property
        Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property
        ''' <summary>
        ''' Subtypes 1 and 2 (set, changed) are triggers only; 3 to 6 compare the value with ev_value.
        ''' </summary>
        Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' A negative argument selects the stored subtype.
                Dim Num As Integer = IIf(iSubTrig < 0, mvarTriggerSubType, iSubTrig)
                Select Case Num
                    Case 1
                        ' When used as a condition, subtypes 1 and 2 fall through to "", so for
                        ' example Condition = True with subtype 2 counts as not configured.
                        If Not mvarCondition Then Return "A Device's Value was Set"
                    Case 2
                        If Not mvarCondition Then Return "A Device's Value Changed"
                    Case 3
                        Return "A Device's Value is Equal to..."
                    Case 4
                        Return "A Device's Value is Not Equal to..."
                    Case 5
                        Return "A Device's Value is Greater than..."
                    Case 6
                        Return "A Device's Value is Less than..."
                End Select
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Needs a device (or AnyDevice for a trigger) and a subtype its use allows. Reading it sets or
        ''' clears the TRIGGER_CONFIGURED flag.
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim Ret As Boolean = SubTriggerName(-1) <> ""
                If AnyDevice Then
                    ' A condition needs one concrete device, because evaluating a condition has no
                    ' incoming device to match against.
                    If mvarCondition Then Ret = False
                ElseIf GetDeviceByRef(ev_trig_dvRef) Is Nothing Then
                    Ret = False
                End If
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
                Return "A Device's Value Is..."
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
                Return TRIGGER_TYPE.TYPE_VALUE_CHANGE
            End Get
        End Property

        <JsonIgnore()> Public Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property
        Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (mvarTrigMISC And CheckMisc) <> 0 Then Return True
            Return False
        End Function
        Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        ''' <summary>
        ''' A device list (with "(Any Device)" for a trigger) and, for subtypes 3 to 6, the value box.
        ''' </summary>
        Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim stb As New StringBuilder
            Try
                ' A subtype that is blank for this use builds no controls at all.
                If SubTriggerName(-1) = "" Then Return ""
                Dim dl As New clsJQuery.jqDropList("DeviceValueDevice" & sUnique, "Events", True)
                ' Keys are the device name plus its reference, so the list sorts by name, and two
                ' devices named "Lamp" with references 12 and 30 still get separate keys.
                Dim devs As New SortedList
                Dim devenum As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
                ' Reads the enumerator until it reports Finished, skipping any Nothing entries.
                Do While devenum IsNot Nothing AndAlso Not devenum.Finished
                    Dim dv As DeviceClass = devenum.GetNext
                    If dv IsNot Nothing Then devs(DeviceName(dv) & " " & dv.HSRef.ToString) = dv
                Loop
                ' The placeholder posts "", which ProcessPostUI ignores because Val("") is 0, so
                ' an unset device stays unset.
                If GetDeviceByRef(ev_trig_dvRef) Is Nothing And Not AnyDevice Then dl.AddItem("(Select A Device)", "", True)
                ' The "-1" value is what ProcessPostUI turns into AnyDevice = True.
                If Not mvarCondition Then dl.AddItem("(Any Device)", "-1", AnyDevice)
                For Each dv As DeviceClass In devs.Values
                    ' A device is pre-selected only if its reference matches and AnyDevice is not
                    ' set.
                    dl.AddItem(DeviceName(dv), dv.HSRef.ToString, dv.HSRef = ev_trig_dvRef And Not AnyDevice)
                Next
                stb.Append("Device: " & dl.Build)
                ' Subtypes 1 and 2 need only the device.
                If mvarTriggerSubType > 2 Then
                    Dim tb As New clsJQuery.jqTextBox("DeviceValue" & sUnique, "text", ev_value.ToString, "Events", 6, True)
                    tb.dialogCaption = "Device Value"
                    stb.Append(" Value: " & tb.Build)
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in (Device Value Trigger)/Build UI: " & ex.Message)
                stb.Append("Exception in (Device Value Trigger)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Applies the posted device and value of this trigger; returns a message for the user or "".
        ''' </summary>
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
                    If CI.EventTriggerGroupID <> mvarTriggerGroupID Or CI.TriggerORActionID <> TriggerID Then Continue For
                    Select Case CI.Name_or_ID
                        Case "DeviceValueDevice"
                            ' "-1" selects any device, and a positive reference selects that
                            ' device and clears AnyDevice; "" or 0 leaves both settings as they
                            ' were.
                            If sVal = "-1" Then
                                AnyDevice = True
                            ElseIf Val(sVal) > 0 Then
                                AnyDevice = False
                                ev_trig_dvRef = CInt(Val(sVal))
                            End If
                        Case "DeviceValue"
                            ' A value that is not numeric leaves ev_value as it was and returns a
                            ' message instead.
                            If IsNumeric(sVal) Then
                                ev_value = CDbl(sVal)
                            Else
                                stb.Append("The value " & HttpUtility.HtmlEncode(sVal) & " is not a number.")
                            End If
                    End Select
                Next
            Catch ex As Exception
                WriteMon("Error", "Exception in (Device Value Trigger)/Process Post UI: " & ex.Message)
                stb.Append("Exception in (Device Value Trigger)/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Dim stb As New StringBuilder
            Try
                ' Reading TriggerConfigured also refreshes the TRIGGER_CONFIGURED bit.
                If Not TriggerConfigured Then Return "(Please configure this trigger)"
                ' IIf evaluates both branches, so DeviceName(ev_trig_dvRef) is called even when
                ' AnyDevice is set.
                Dim sDev As String = IIf(AnyDevice, "Any device", HttpUtility.HtmlEncode(DeviceName(ev_trig_dvRef)))
                Dim sVal As String = HTML_Font("", "", "event_Txt_Option") & ev_value.ToString & "</font>"
                stb.Append(HTML_Font("", "", "event_Txt_Selection") & sDev & "</font> ")
                Select Case mvarTriggerSubType
                    Case 1
                        stb.Append("had its value set")
                    Case 2
                        stb.Append("changed its value")
                    Case 3
                        stb.Append("has a value equal to " & sVal)
                    Case 4
                        stb.Append("has a value not equal to " & sVal)
                    Case 5
                        stb.Append("has a value greater than " & sVal)
                    Case 6
                        stb.Append("has a value less than " & sVal)
                End Select
            Catch ex As Exception
                ' Unlike BuildUI and ProcessPostUI, this method does not log the exception; it
                ' only appends the exception text after any text already built.
                stb.Append("Exception in (Device Value Trigger)/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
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

        ''' <summary>
        ''' Value is the device's value before the set and NewValue after it; an invalid new value
        ''' matches no comparison.
        ''' </summary>
        Public Function TriggerTrue(dvRef As Integer, Value As Double, NewValue As Double, Invalid As Boolean, NewInvalid As Boolean, TimeVal As Date) As Boolean
            ' The device filter runs first; with AnyDevice set, every dvRef passes.
            If Not AnyDevice AndAlso dvRef <> ev_trig_dvRef Then Return False
            Select Case mvarTriggerSubType
                Case 1
                    ' "Set" fires on every call for the device, whatever the values are, but never
                    ' when used as a condition.
                    Return Not mvarCondition
                Case 2
                    ' "Changed" also fires when only the invalid flag flips; for example, Value 5,
                    ' NewValue 5, Invalid True and NewInvalid False gives True.
                    Return Not mvarCondition AndAlso (Value <> NewValue Or Invalid <> NewInvalid)
            End Select
            If NewInvalid Then Return False
            Select Case mvarTriggerSubType
                Case 3
                    ' Doubles are compared exactly, with no tolerance.
                    Return NewValue = ev_value
                Case 4
                    Return NewValue <> ev_value
                Case 5
                    Return NewValue > ev_value
                Case 6
                    Return NewValue < ev_value
            End Select
            ' Any other subtype never matches.
            Return False
        End Function

        ''' <summary>
        ''' As a condition: the device's present value, read as Global_Utils.CheckGlobalConditions reads it.
        ''' </summary>
        Public Function TriggerTrue(TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            ' With AnyDevice set, the values passed are 0 and the invalid flags are False, so for
            ' subtype 5 with ev_value -1 the test is 0 > -1, which returns True.
            If AnyDevice Then Return TriggerTrue(ev_trig_dvRef, 0, 0, False, False, TimeVal)
            Dim dv As DeviceClass = GetDeviceByRef(ev_trig_dvRef)
            ' A device that no longer exists makes the condition false.
            If dv Is Nothing Then Return False
            ' HSdevValue is passed as the old value and NewDevValue as the new one, so subtypes 3
            ' to 6 compare NewDevValue, and NEW_InvalidValue decides whether any comparison can
            ' match.
            Return TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, TimeVal)
        End Function
    End Class
End Namespace
