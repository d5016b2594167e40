' Stores and runs an event action that sets one or more devices to a chosen control, can also
' write a string to each device, and can wait a delay first. Each target is a clsDevAction held in
' the devices ordered dictionary under the key "K" plus its ref. BuildUI renders one row per
' target with control IDs that end in "_dvRef" plus the ref. ProcessPostUI reads those IDs back
' from the posted form and rebuilds the dictionary. FormatUI and FormatUIBS render read-only
' summaries. Handle walks DVGetAll and sends each target to SetDevice, either at once or after the
' delay in a thread of its own.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.Util
Imports Scheduler.Util.Devices

Namespace Classes
''' <summary>
''' The action's persisted state is the devices dictionary, the delay and the misc flags. The mvar
''' fields back the EvAct_BASE properties below, and UIMessage is marked JsonIgnore so it is not
''' written to JSON.
''' </summary>
<Serializable> _
Public Class EvACT_DEVICE
    Implements EvAct_BASE
    'Device Action 

#Region "Device Action Public Class Variables"

    ''' <summary>
    ''' Backs evRef. SetDevice passes it to Global_Utils.EventName so a warning can name the owning
    ''' event.
    ''' </summary>
    Private mvarevref As Integer
    ''' <summary>
    ''' Backs Action_Order. Its JSON attributes leave a value of 0 out of the output.
    ''' </summary>
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' A bit set of evActMISC flags, changed one flag at a time by Misc_Set and Misc_Clear.
    ''' ActionConfigured rewrites the ACTION_CONFIGURED bit each time it is read.
    ''' </summary>
    Private mvar_aMisc As UInteger
    ''' <summary>
    ''' Backs UIMessage. The property never hands out Nothing and never stores it.
    ''' </summary>
    Private mvarMessage As String = ""
    Private mvarActionAdvanced As Boolean
    ''' <summary>
    ''' Backs the Object-typed Enabled property, but the value is always stored as a Boolean.
    ''' </summary>
    Private mvarEnabled As Boolean
    ''' <summary>
    ''' Keys are "K" &amp; ref and values are clsDevAction. Insertion order is the order Handle sets
    ''' devices. Because the field is optional for binary deserialization, older data can leave it
    ''' Nothing, so most methods here test for Nothing or create it on demand.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public devices As New System.Collections.Specialized.OrderedDictionary
    <JsonIgnore()> Public work_device As Integer
    ''' <summary>
    ''' Zero means Handle sets every device at once. Any positive span makes Handle set each device
    ''' in a thread of its own after sleeping this long. ProcessPostUI fills it from the
    ''' DeviceActionDelay picker.
    ''' </summary>
    Public delay As New TimeSpan(0)
    ''' <summary>
    ''' One target device: its ref, the chosen control as both a label and a value, and an optional
    ''' string to write to the device. A ControlValue of -10000 means the value has not yet been
    ''' resolved from the label.
    ''' </summary>
    <Serializable> _
    Public Class clsDevAction
        ''' <summary>
        ''' Any value below 1 means no device is assigned. ActionConfigured treats such an entry as
        ''' unconfigured, and BuildUI, FormatUI and DVAdd skip it.
        ''' </summary>
        Public dvRef As Integer = -1
        Private mvarString As String = ""
        Public LegacyCheck As Double = -5
        Private mvarCLabel As String = ""
        ''' <summary>
        ''' -10000 is the sentinel that SetDevice tests before it resolves the value from
        ''' ControlLabel.
        ''' </summary>
        Private mvarCValue As Double = -10000

        ''' <summary>
        ''' With an empty default and IgnoreAndPopulate, an empty string is left out of the JSON and
        ''' comes back as "" on read.
        ''' </summary>
        <DefaultValue("")>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property dvString() As String
            Get
                ' Whitespace-only text reads as "", but other text is returned untrimmed. For
                ' example, "   " gives "", while " abc " stays " abc ".
                If String.IsNullOrEmpty(mvarString) Then Return "" Else If String.IsNullOrEmpty(mvarString.Trim) Then Return "" Else Return mvarString
            End Get
            Set(ByVal value As String)
                ' The setter applies the same rule, so the stored string is either "" or holds at
                ' least one non-space character.
                If String.IsNullOrEmpty(value) Then
                    mvarString = ""
                Else
                    If String.IsNullOrEmpty(value.Trim) Then
                        mvarString = ""
                    Else
                        mvarString = value
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Holds the command as the UI shows it. CommandListFiltered posts it back as a trimmed
        ''' label, ProcessPostUI sets it to "Custom Color" for color pickers, and the summaries show
        ''' it HTML-encoded. Normalization matches dvString.
        ''' </summary>
        Public Property ControlLabel As String
            Get
                If String.IsNullOrEmpty(mvarCLabel) Then Return "" Else If String.IsNullOrEmpty(mvarCLabel.Trim) Then Return "" Else Return mvarCLabel
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    mvarCLabel = ""
                Else
                    If String.IsNullOrEmpty(value.Trim) Then
                        mvarCLabel = ""
                    Else
                        mvarCLabel = value
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' No validation is done. It holds a color integer for color pickers, a control value
        ''' otherwise, or -10000 while unresolved.
        ''' </summary>
        Public Property ControlValue As Double
            Get
                Return mvarCValue
            End Get
            Set(ByVal value As Double)
                mvarCValue = value
            End Set
        End Property

        ''' <summary>
        ''' Scans the device's controls in order and works out each control's display label. The
        ''' first control whose label equals ControlLabel copies its value into ControlValue, and
        ''' later controls with the same label are ignored. With no ref, no device or no match,
        ''' ControlValue is left unchanged, so it can stay at -10000.
        ''' </summary>
        Public Sub SetControlValueFromControlLabel()
            If dvRef < 1 Then Exit Sub
            Dim hs_dev As DeviceClass = Nothing
            Try
                ' Any exception from the lookup, such as a missing key or a failed cast, is
                ' treated as the device not being found.
                hs_dev = DirectCast(Global_Lists.DeviceListSync("K" & dvRef.ToString), DeviceClass)
            Catch ex As Exception
                hs_dev = Nothing
            End Try
            If hs_dev IsNot Nothing Then
                ' Passes False, the same argument CommandListFiltered uses when it fills the
                ' command dropdown this label was picked from.
                Dim controls As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(hs_dev, False)
                For Each capi_control As CAPI.CAPIControl In controls
                    Dim sval As String
                    ' On version 4 and later devices, the label comes from the feature's status
                    ' controls for that value. On older devices, and for Button_Script controls,
                    ' the control's own label is used.
                    If hs_dev.Version >= 4 And capi_control.ControlType <> Enums.CAPIControlType.Button_Script Then
                        ' Find out what the setpoint that matches the control value
                        Dim feature As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(hs_dev)
                        ' For version 4 and later devices, the label is what the feature's status
                        ' control for this value reports, given the feature's additional status
                        ' data. There is no Try here, so an exception goes to the caller.
                        sval = feature.StatusControls(capi_control.ControlValue).GetLabelForValue(capi_control.ControlValue, feature.AdditionalStatusData.ToArray)
                    Else
                        sval = capi_control.Label
                    End If
                    ' Only the first match counts, because Exit For stops the scan.
                    If ControlLabel = sval Then
                        ControlValue = capi_control.ControlValue
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The reverse of SetControlValueFromControlLabel. The first control whose value exactly
        ''' equals ControlValue supplies the label, and with no match ControlLabel is left
        ''' unchanged.
        ''' </summary>
        Public Sub SetControlLabelFromControlValue()
            If dvRef < 1 Then Exit Sub
            Dim hs_dev As DeviceClass = Nothing
            Try
                hs_dev = DirectCast(Global_Lists.DeviceListSync("K" & dvRef.ToString), DeviceClass)
            Catch ex As Exception
                hs_dev = Nothing
            End Try
            If hs_dev IsNot Nothing Then
                Dim controls As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(hs_dev, False)
                For Each capi_control As CAPI.CAPIControl In controls
                    ' This is an exact Double comparison, so a stored value only matches a control
                    ' value that is identical.
                    If ControlValue = capi_control.ControlValue Then
                        If hs_dev.Version >= 4 And capi_control.ControlType <> Enums.CAPIControlType.Button_Script Then
                            ' Find out what the setpoint that matches the control value
                            Dim feature As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(hs_dev)
                            ControlLabel = feature.StatusControls(capi_control.ControlValue).GetLabelForValue(capi_control.ControlValue, feature.AdditionalStatusData.ToArray)
                        Else
                            ControlLabel = capi_control.Label
                        End If
                        Exit For
                    End If
                Next
            End If
        End Sub
    End Class

#End Region

#Region "Device Action Properties"
    ''' <summary>
    ''' Leaves every field at its declared default: an empty devices dictionary, zero delay, no misc
    ''' flags and a disabled action.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Not persisted to JSON. The getter also replaces a Nothing field with "" before returning it.
    ''' </summary>
    <JsonIgnore()> Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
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

    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Control a Device"
        End Get
    End Property
    ''' <summary>
    ''' True when any bit of CheckMisc is set in the flags. For example, flags 5 checked with 4
    ''' gives 4, which is nonzero and so True. A mask of several flags passes if any one of them is
    ''' set.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck

        If (Me.mvar_aMisc And CheckMisc) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Ors the bits in and leaves every other flag alone. For example, flags 1 set with 4 gives 5.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        Me.mvar_aMisc = Me.mvar_aMisc Or Misc
    End Sub
    ''' <summary>
    ''' Clears only the given bits. For example, flags 5 cleared with 4 gives 1.
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        Me.mvar_aMisc = Me.mvar_aMisc And Not (Misc)
    End Sub

    ''' <summary>
    ''' Raw access that overwrites every flag at once, including ACTION_CONFIGURED.
    ''' </summary>
    Public Property Misc() As UInteger Implements EvAct_BASE.Misc
        Get
            Return Me.mvar_aMisc
        End Get
        Set(ByVal Value As UInteger)
            Me.mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property

    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return Me.mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            Me.mvaraction_order = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed, because this class only ever represents a device action.
    ''' </summary>
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_DEVICE
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns True and the setter discards its value. So BuildUI always shows
    ''' the string boxes and the help text, and never the advanced-mode button.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Typed Object to match the interface. CBool converts the value, so a value CBool cannot
    ''' convert throws from the setter.
    ''' </summary>
    Public Property Enabled As Object Implements EvAct_BASE.Enabled
        Get
            Return mvarEnabled
        End Get
        Set(value As Object)
            mvarEnabled = CBool(value)
        End Set
    End Property
    ''' <summary>
    ''' Reading this property has a side effect: it sets or clears ACTION_CONFIGURED to match the
    ''' result. The result is False when the dictionary is Nothing or empty, or when any non-Nothing
    ''' entry has no ref, a device that no longer exists, or no control label. Nothing entries are
    ''' skipped, and the first failing entry stops the loop.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim b As Boolean = True
            Dim dva As EvACT_DEVICE.clsDevAction = Nothing
            If devices IsNot Nothing Then
                If devices.Count > 0 Then
                    For dv_idx As Integer = 0 To devices.Count - 1
                        ' Indexing by position returns the value. This is outside any Try, so an
                        ' entry that is not a clsDevAction throws to the caller.
                        dva = DirectCast(devices(dv_idx), EvACT_DEVICE.clsDevAction)
                        If dva IsNot Nothing Then
                            If dva.dvRef < 1 Then 'no device assigned
                                b = False
                                Exit For
                            Else
                                If Not Global_Utils.DeviceExists(dva.dvRef) Then
                                    b = False
                                    Exit For
                                Else
                                    ' An entry with a string to write but no command still counts
                                    ' as unconfigured.
                                    If Global_Utils.StringIsNullOrEmpty(dva.ControlLabel) Then
                                        b = False
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                Else
                    b = False
                End If
            Else
                b = False
            End If
            ' The flag reflects the latest read, so it can change when a device is deleted even if
            ' the action itself is not edited.
            If b Then
                Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return b
        End Get
    End Property
#End Region


#Region "Device Action UI Code"

    ''' <summary>
    ''' Builds action UI to select devices and commands
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        ' HTML builds up here. On an exception, the message is appended to what was already built
        ' and both are returned.
        Dim sa As New System.Text.StringBuilder
        Dim dv As DeviceClass = Nothing
        Dim dva As EvACT_DEVICE.clsDevAction = Nothing
        ' A local dictionary that shadows the field. It holds the same entries in the same order,
        ' keyed by display name plus ref so that two devices with the same name do not collide.
        Dim devices As New System.Collections.Specialized.OrderedDictionary 'added for v2.0.6
        Dim dname As String = ""
        ' Refs already rendered. They are passed as Exclude so that later rows and the final
        ' add-device list do not offer them again.
        Dim device_refs As New List(Of Integer)
        Try
            Dim ddl As clsJQuery.jqDropList = Nothing
            Dim idx As Integer = 0
            ' The field can be Nothing after deserializing older data.
            If Me.devices Is Nothing Then Me.devices = New System.Collections.Specialized.OrderedDictionary
            'populate the ordered dictionary with devices so we sort out the action based on device name
            If Me.devices.Count > 0 Then

                For da As Integer = 0 To Me.devices.Count - 1
                    dva = Nothing

                    Try
                        dva = DirectCast(Me.devices(da), EvACT_DEVICE.clsDevAction)
                    Catch ex As Exception
                        dva = Nothing
                    End Try
                    If dva Is Nothing Then Continue For
                    If dva.dvRef < 1 Then Continue For
                    Try
                        dv = Nothing
                        ' Any lookup failure leaves dv as Nothing, and the row is then keyed by an
                        ' underscore placeholder followed by the ref.
                        dv = DirectCast(Global_Lists.DeviceListSL("K" & dva.dvRef.ToString), DeviceClass)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If dv Is Nothing Then
                        dname = "______________" & dva.dvRef.ToString
                    Else
                        dname = Global_Utils.DeviceName(dv, False, False, False) & " _" & dva.dvRef.ToString
                    End If
                    devices.Add(dname, dva)
                Next
            End If
            If devices IsNot Nothing Then

                If devices.Count > 0 Then

                    'advanced mode starts here
                    If Me.ActionAdvancedMode Then
                        sa.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                        sa.Append("Use 'clear' in the Set Display field to CLEAR the current device string setting.<br>" & vbCrLf & vbCrLf)
                        sa.Append("</font>" & vbCrLf)
                    End If
                    ' Each row holds a device dropdown, then either a color picker or a command
                    ' dropdown, then the string box.
                    For da As Integer = 0 To devices.Count - 1
                        dva = Nothing
                        Try
                            dva = DirectCast(devices(da), EvACT_DEVICE.clsDevAction)
                        Catch ex As Exception
                            dva = Nothing
                        End Try
                        If dva Is Nothing Then Continue For
                        If dva.dvRef < 1 Then Continue For
                        ' A 1-based row number that keeps control IDs distinct. ProcessPostUI
                        ' identifies the device from the "_dvRef" suffix, not from this number.
                        idx += 1
                        ' The ref is added to device_refs only after this call, so the row's own
                        ' device is not excluded from its own list. Because the device is
                        ' required, the result is Nothing when it no longer has controls or is
                        ' gone.
                        ddl = DeviceListFiltered(sUnique, idx, dva.dvRef, True, device_refs)

                        device_refs.Add(dva.dvRef)

                        If ddl IsNot Nothing AndAlso ddl.items IsNot Nothing AndAlso ddl.items.Count > 0 Then
                            sa.Append(ddl.Build)
                            sa.Append(" ")
                            ddl = Nothing

                            Dim controls As List(Of CAPI.CAPIControl)
                            Dim cc As CAPI.CAPIControl = Nothing
                            Dim color_shown As Boolean = False
                            dv = Nothing
                            Try
                                dv = DirectCast(Global_Lists.DeviceListSL("K" & dva.dvRef.ToString), DeviceClass)
                            Catch ex As Exception
                                dv = Nothing
                            End Try
                            controls = CAPICode.CAPIGetAllControls(dv, True)
                            If controls IsNot Nothing Then
                                ' Only the first control is checked. If it is a color picker, the
                                ' row gets a picker instead of a command list.
                                cc = controls(0)
                                If cc IsNot Nothing Then
                                    If cc.ControlType = Enums.CAPIControlType.Color_Picker Then
                                        ' Negative values, including the -10000 sentinel, show the
                                        ' default grey 303030. Otherwise the color is six hex
                                        ' digits, so 16711680 shows as FF0000.
                                        Dim col As Integer = CInt(dva.ControlValue)
                                        ' The "_ccp" in the ID is how ProcessPostUI knows the
                                        ' posted value is a hex color and not a label.
                                        Dim cp As New clsJQuery.jqColorPicker("ActionCommandList" & sUnique & "_ccp" & idx.ToString & "_dvRef" & dv.HSRef.ToString, "Events", 8, If(col >= 0, col.ToString("X6"), "303030"))
                                        ' Picking a color posts the form at once, so ProcessPostUI
                                        ' runs without a separate save.
                                        cp.submitForm = True
                                        sa.Append(cp.Build())
                                        color_shown = True
                                    End If
                                End If
                            End If

                            If Not color_shown Then
                                ' The command list's ID uses "_ccc", and the stored label
                                ' pre-selects the matching item.
                                ddl = CommandListFiltered(sUnique, idx, dva.dvRef, dva.ControlLabel)
                                If ddl IsNot Nothing AndAlso ddl.items IsNot Nothing AndAlso ddl.items.Count > 0 Then
                                    sa.Append(ddl.Build)
                                Else
                                    ' Shown when the device has no labeled controls, because
                                    ' CommandListFiltered then returns a list with no items.
                                    sa.Append("(No Control Options)")
                                End If
                            End If
                        Else
                            ' This runs when DeviceListFiltered returned Nothing: either the
                            ' device is gone or it no longer offers any control.
                            dv = Nothing
                            Try
                                dv = DirectCast(Global_Lists.DeviceListSL("K" & dva.dvRef.ToString), DeviceClass)
                            Catch ex As Exception
                                dv = Nothing
                            End Try
                            If dv IsNot Nothing Then
                                sa.Append(Global_Utils.DeviceName(dv, False, False, False) & " does not support the selected command." & vbCrLf)
                            Else
                                sa.Append("Device with ref=" & dva.dvRef.ToString & " is no longer in the system. " & vbCrLf)
                            End If
                        End If
                        If Me.ActionAdvancedMode Then
                            sa.Append("<br>Set Device String to:")
                            ' ProcessPostUI matches this ID by the "ActionStringSet" name and
                            ' takes the device ref from the text after "_dvRef".
                            Dim txt_box As New clsJQuery.jqTextBox("ActionStringSet" & sUnique & "_ccc" & idx.ToString & "_dvRef" & dva.dvRef.ToString, "text", dva.dvString, "Events", 40, True)
                            sa.Append(txt_box.Build())
                        End If
                        sa.Append("<br>" & vbCrLf)
                    Next


                    ' The trailing dropdown adds another device. It has row 0 and no ref, so its
                    ' ID has no "_dvRef" suffix. It is shown only with more than one item, because
                    ' the first item is always the blank placeholder.
                    ddl = DeviceListFiltered(sUnique, 0, 0, False, device_refs)
                    If ddl IsNot Nothing AndAlso ddl.items IsNot Nothing AndAlso ddl.items.Count > 1 Then
                        sa.Append(ddl.Build)
                    End If
                Else
                    ' With no stored devices, this add-device dropdown is the only control, and
                    ' any non-empty list is shown.
                    ddl = DeviceListFiltered(sUnique, 0, 0, False, device_refs)
                    If ddl IsNot Nothing AndAlso ddl.items IsNot Nothing AndAlso ddl.items.Count > 0 Then
                        sa.Append(ddl.Build)
                    End If
                End If


                ' ProcessPostUI reads back this ID, "DeviceActionDelay" plus the unique suffix.
                ' The picker starts at the current delay and posts the form when it changes.
                Dim ts_waiting As New clsJQuery.jqTimeSpanPicker("DeviceActionDelay" & sUnique, "After Waiting:", "Events", False)
                ts_waiting.defaultTimeSpan = Me.delay
                ts_waiting.showDays = True
                ts_waiting.showSeconds = True
                ts_waiting.submitForm = True

                sa.Append("<br>" & vbCrLf & vbCrLf)
                sa.Append(ts_waiting.Build)
                sa.Append("<br>" & vbCrLf)
                ' Shown only when ActionAdvancedMode is False.
                If Not Me.ActionAdvancedMode Then
                    sa.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", Me.ActionAdvancedMode, Me.evRef.ToString, True))
                End If
            End If
            Return sa.ToString
        Catch ex As Exception
            ' Logged to the monitor. The message is then appended and returned by the final
            ' Return.
            Global_Utils.WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sa.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try
        Return sa.ToString
    End Function

    ''' <summary>
    ''' Parses form POST data from the action UI page and updates this object with the
    ''' data entered.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' An empty post returns no errors and leaves the stored devices and delay untouched.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""

        Dim objParams As System.Collections.Specialized.NameValueCollection
        Dim sErrors As New System.Text.StringBuilder
        Dim pKey As String, pVal As String
        Dim eWC As eventsPageBuilder.EventWebControlInfo
        ' Targets built from this post, keyed "K" & ref, in the order their fields arrive.
        Dim action_dic As New System.Collections.Specialized.OrderedDictionary
        ' Refs whose device dropdown posted a value of 0 or less, which means blank or remove.
        ' Command and string fields for these refs are then ignored.
        Dim dev_action_dic As New SortedList 'sort by ref, get all devices that don't really belong here 

        Dim dev_action As EvACT_DEVICE.clsDevAction = Nothing
        Dim i_action_num As Integer = -1
        Try
            ' The post is URL-decoded into name and value pairs. A name posted more than once
            ' yields its values joined by commas.
            objParams = HttpUtility.ParseQueryString(Data)
            If objParams IsNot Nothing Then
                If objParams.Count > 0 Then
                    For da As Integer = 0 To objParams.Count - 1
                        pKey = ""
                        pVal = ""
                        pKey = objParams.GetKey(da)
                        pVal = objParams(pKey)
                        pVal = pVal.Trim
                        If Global_Utils.StringIsNullOrEmpty(pKey) Then GoTo proc_next_get
                        ' The "id" field carries no action data.
                        If pKey.Trim = "id" Then GoTo proc_next_get
                        i_action_num = -1

                        ' Keys that cannot be decoded, or that belong to another action (a
                        ' different TriggerORActionID), are skipped.
                        eWC = eventsPageBuilder.Util_Get_Control_Info(pKey.Trim)
                        If eWC.Decoded Then
                            If eWC.TriggerORActionID = ActionID Then
                                Select Case eWC.Name_or_ID
                                    ' The posted value is the chosen ref. A positive ref adds a
                                    ' target with no label. That target's command comes from a
                                    ' later ActionCommandList field in the same post.
                                    Case "ActionDeviceList"
                                        Try
                                            ' Val reads the leading number, so "" gives 0 and "-2"
                                            ' gives -2. Both count as removal below.
                                            i_action_num = CInt(Val(pVal.Trim))
                                        Catch ex As Exception
                                            i_action_num = -1
                                        End Try

                                        If i_action_num > 0 Then
                                            ' If a ref has already been added, its first entry is
                                            ' kept and the repeat is ignored.
                                            If Not action_dic.Contains("K" & i_action_num.ToString) Then
                                                dev_action = New EvACT_DEVICE.clsDevAction 'shouldn't need but...
                                                dev_action.dvRef = i_action_num
                                                action_dic.Add("K" & i_action_num.ToString, dev_action)
                                            End If
                                        Else
                                            If pKey.Contains("_dvRef") Then
                                                Dim sTmp As String = ""
                                                ' Takes the text after "_dvRef", which is six
                                                ' characters. For example, a key ending
                                                ' "_xxx2_dvRef345" gives "345".
                                                sTmp = pKey.Substring(pKey.IndexOf("_dvRef") + 6)
                                                If IsNumeric(sTmp.Trim) Then
                                                    Try
                                                        i_action_num = CInt(Val(sTmp.Trim))
                                                    Catch ex As Exception
                                                        i_action_num = -1
                                                    End Try
                                                    If i_action_num > 0 Then
                                                        dev_action = Nothing
                                                        Try
                                                            ' The Add throws on a ref that is already listed.
                                                            ' That exception is swallowed, so each ref is marked
                                                            ' only once.
                                                            dev_action_dic.Add("K" & i_action_num.ToString, i_action_num)
                                                        Catch ex As Exception

                                                        End Try
                                                        ' The ref is dropped from this post's targets and
                                                        ' from the field. The field is cleared and refilled
                                                        ' after the loop anyway.
                                                        If action_dic.Contains("K" & i_action_num.ToString) Then
                                                            action_dic.Remove("K" & i_action_num.ToString)
                                                            If devices IsNot Nothing Then
                                                                If devices.Contains("K" & i_action_num.ToString) Then
                                                                    devices.Remove("K" & i_action_num.ToString)
                                                                End If
                                                            End If
                                                        Else
                                                            If devices IsNot Nothing Then
                                                                If devices.Contains("K" & i_action_num.ToString) Then
                                                                    devices.Remove("K" & i_action_num.ToString)
                                                                End If
                                                            End If
                                                        End If 'action_dic.contains(K & iactionnum)
                                                    End If 'if iactionnum> 0
                                                End If 'if is numeric(stmp.trim)
                                            End If 'if pkey.contains _dvref
                                        End If

                                    ' A command is applied only if its device field came earlier
                                    ' in the post and did not mark the ref for removal. If it
                                    ' arrives first, it is ignored.
                                    Case "ActionCommandList"

                                        If pKey.Contains("_dvRef") Then
                                            Dim sTmp As String = ""
                                            sTmp = pKey.Substring(pKey.IndexOf("_dvRef") + 6)
                                            If IsNumeric(sTmp.Trim) Then
                                                Try
                                                    i_action_num = CInt(Val(sTmp.Trim))
                                                Catch ex As Exception
                                                    i_action_num = -1
                                                End Try
                                                If i_action_num > 0 Then
                                                    dev_action = Nothing
                                                    If dev_action_dic.ContainsKey("K" & i_action_num.ToString) Then
                                                        'should not add device to page if it already exists in the ordered dictionary
                                                    Else
                                                        If action_dic.Contains("K" & i_action_num.ToString) Then
                                                            dev_action = DirectCast(action_dic("K" & i_action_num.ToString), EvACT_DEVICE.clsDevAction)
                                                            ' A color picker posts hex, possibly followed by
                                                            ' more comma-separated parts. The first part becomes
                                                            ' the value, so FF0000 becomes 16711680. The label
                                                            ' is fixed as "Custom Color", which the summaries
                                                            ' test for to draw a swatch.
                                                            If eWC.Additional.Contains("ccp") Then
                                                                Dim args() As String = pVal.Split(","c)
                                                                Dim d As Double = Global_Utils.HexToDec(args(0))
                                                                dev_action.ControlValue = d
                                                                dev_action.ControlLabel = "Custom Color"
                                                            Else
                                                                ' Only the label is set here. A new target therefore
                                                                ' keeps ControlValue at -10000, and SetDevice
                                                                ' resolves it from the label when the action runs.
                                                                dev_action.ControlLabel = pVal
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    ' Unlike a command, a string field creates the target if its
                                    ' device field has not been seen, as long as the ref is not
                                    ' marked for removal.
                                    Case "ActionStringSet"

                                        If pKey.Contains("_dvRef") Then
                                            Dim sTmp As String = ""
                                            sTmp = pKey.Substring(pKey.IndexOf("_dvRef") + 6)
                                            If IsNumeric(sTmp.Trim) Then
                                                Try
                                                    i_action_num = CInt(Val(sTmp.Trim))
                                                Catch ex As Exception
                                                    i_action_num = -1
                                                End Try
                                                If i_action_num > 0 Then
                                                    dev_action = Nothing
                                                    If dev_action_dic.ContainsKey("K" & i_action_num.ToString) Then
                                                        'should not add device to page if it already exists in the ordered dictionary
                                                    Else
                                                        If action_dic.Contains("K" & i_action_num.ToString) Then
                                                            dev_action = DirectCast(action_dic("K" & i_action_num.ToString), EvACT_DEVICE.clsDevAction)
                                                            ' The dvString setter turns whitespace-only text
                                                            ' into "", so a blank box clears the string.
                                                            dev_action.dvString = pVal
                                                        Else
                                                            dev_action = New EvACT_DEVICE.clsDevAction
                                                            dev_action.dvRef = i_action_num
                                                            dev_action.dvString = pVal
                                                            action_dic.Add("K" & i_action_num.ToString, dev_action)
                                                        End If



                                                    End If
                                                End If
                                            End If
                                        End If

                                    ' TryParse writes straight into the field and sets it to zero
                                    ' on failure, so the saved copy is put back. For example,
                                    ' "0:05:00" gives five minutes, while "abc" keeps the old
                                    ' delay.
                                    Case "DeviceActionDelay"
                                        Dim dDelay As TimeSpan = Me.delay
                                        If Not TimeSpan.TryParse(pVal.Trim, Me.delay) Then
                                            Me.delay = dDelay
                                        End If
                                End Select
                            End If
                        End If


' The GoTo target for skipped keys, which just moves on to the next posted field.
proc_next_get:
                    Next
                End If
            End If

            ' The field is replaced wholesale. Devices absent from this post are dropped, and
            ' previous clsDevAction objects are discarded, along with any value SetDevice had
            ' resolved.
            If Me.devices IsNot Nothing Then
                Me.devices.Clear()
            Else
                Me.devices = New System.Collections.Specialized.OrderedDictionary
            End If
            If action_dic.Count > 0 Then
                ' Keys already match each entry's ref, so the Contains check only guards the Add.
                ' Entries keep the order of the post.
                For gda As Integer = 0 To action_dic.Count - 1 'clean out duplicates
                    dev_action = DirectCast(action_dic(gda), EvACT_DEVICE.clsDevAction)
                    If dev_action IsNot Nothing Then
                        If Not Me.devices.Contains("K" & dev_action.dvRef.ToString) Then
                            Me.devices.Add("K" & dev_action.dvRef.ToString, dev_action)
                        End If
                    End If
                Next

            End If



        Catch ex As Exception
            ' The exception is logged and returned. Depending on where it was thrown, the field
            ' may be untouched, cleared, or partly refilled.
            Global_Utils.WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sErrors.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try
        ' An empty string means the post was applied without errors.
        Return sErrors.ToString 'return any errors and failures, ONLY!!!!!
    End Function

    ''' <summary>
    ''' Returns a string displaying the selected data for this event.  Can include HTML formatting as is used for the
    ''' Event summary page.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        ' The same summary as FormatUI, laid out as div elements with the 'row' and 'col' classes
        ' instead of a table.
        Dim sb As New System.Text.StringBuilder
        Dim dv As DeviceClass = Nothing
        Dim dva As EvACT_DEVICE.clsDevAction = Nothing
        Dim dname As String = ""
        ' Entries are re-keyed by display name and ref. A key that is already present throws on
        ' Add, and that entry is silently dropped.
        Dim devices As New System.Collections.Specialized.OrderedDictionary
        Try

            ' When the field is Nothing or empty, nothing is appended and the result is "".
            If Me.devices IsNot Nothing Then

                If Me.devices.Count > 0 Then

                    For da As Integer = 0 To Me.devices.Count - 1
                        dva = Nothing

                        Try
                            dva = DirectCast(Me.devices(da), EvACT_DEVICE.clsDevAction)
                        Catch ex As Exception
                            dva = Nothing
                        End Try
                        If dva Is Nothing Then Continue For
                        dv = Nothing
                        Try
                            dv = DirectCast(Global_Lists.DeviceListSL("K" & dva.dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                        If dv Is Nothing Then
                            dname = "___________" & dva.dvRef.ToString
                        Else
                            dname = Global_Utils.DeviceName(dv, True, False, False) & " _____" & dva.dvRef.ToString
                        End If
                        Try
                            devices.Add(dname, dva)
                        Catch ex As Exception

                        End Try
                    Next
                    If devices IsNot Nothing Then
                        If devices.Count > 0 Then
                            Dim has_devices As Boolean = False 'make sure if we have a list of devices to set they actually exist. 

                            sb.Append("<div class='row'>")
                            sb.Append("<div class='col'>")

                            ' The heading counts the stored entries, not the rendered ones, so
                            ' entries without a ref still make it plural.
                            If Me.devices.Count > 1 Then
                                sb.Append("Set Devices:")
                            Else
                                sb.Append("Set Device:")
                            End If


                            sb.Append("</div></div>")
                            For da As Integer = 0 To devices.Count - 1
                                sb.Append("<div class='row'>")
                                sb.Append("<div class='col'>")
                                dva = Nothing

                                Try
                                    dva = DirectCast(devices(da), EvACT_DEVICE.clsDevAction)
                                Catch ex As Exception
                                    dva = Nothing
                                End Try
                                If dva Is Nothing Then Continue For
                                If dva.dvRef < 1 Then Continue For
                                dv = Nothing
                                Try
                                    dv = DirectCast(Global_Lists.DeviceListSL("K" & dva.dvRef.ToString), DeviceClass)
                                Catch ex As Exception
                                    dv = Nothing
                                End Try
                                has_devices = True
                                If dv Is Nothing Then
                                    dname = "(Device not found: Ref=" & dva.dvRef.ToString & ")"
                                    sb.Append(dname)
                                Else
                                    dname = Global_Utils.DeviceName(dv, True, False, False)
                                    sb.Append(dname)
                                End If
                                sb.Append(" to ")
                                ' The label is HTML-encoded before it is written into the markup.
                                sb.Append(HttpUtility.HtmlEncode(dva.ControlLabel) & vbCrLf)
                                If dva.ControlLabel = "Custom Color" Then
                                    ' X6 pads to at least six hex digits, and the three substrings
                                    ' read the first six. For example, 16711680 gives FF0000,
                                    ' which becomes rgb(255,0,0).
                                    Dim hex_c As String = CInt(dva.ControlValue).ToString("X6")
                                    Dim r As Integer = Convert.ToInt32(hex_c.Substring(0, 2), 16)
                                    Dim g As String = Convert.ToInt32(hex_c.Substring(2, 2), 16)
                                    Dim b As Integer = Convert.ToInt32(hex_c.Substring(4, 2), 16)
                                    sb.Append("<img style='width:16px; height:16px; background-color: rgb(" & r.ToString & "," & g.ToString & "," & b.ToString & ");' src='/images/HomeSeer/ui/20-x-20_trans.png'>")
                                End If
                                ' The string clause appears only when the device will also get a
                                ' string.
                                If Not Global_Utils.StringIsNullOrEmpty(dva.dvString) Then
                                    sb.Append(" and set the string to ")
                                    sb.Append(HttpUtility.HtmlEncode(dva.dvString))
                                End If
                                sb.Append("</div></div>")
                            Next
                            ' The delay line appears only for a positive delay, matching the delay
                            ' test in Handle.
                            If Me.delay.TotalSeconds > 0 Then
                                sb.Append("<div class='row'>")
                                sb.Append("<div class='col'>")
                                sb.Append("after a delay of ")
                                sb.Append(Global_Utils.FormatTimeSpan(Me.delay, True, True, True) & vbCrLf)
                                sb.Append("</div></div>")
                            End If

                        Else
                            ' Reached only when every stored entry was Nothing.
                            sb.Append("<div class='row'>")
                            sb.Append("<div class='col'>")

                            sb.Append("(No Devices Selected)")
                            sb.Append("</div></div>")
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' The error is only logged. Any partial HTML built so far is still returned.
            Global_Utils.WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)

        End Try
        Return sb.ToString 'html formatted string
    End Function


    ''' <summary>
    ''' Returns a string displaying the selected data for this event.  Can include HTML formatting as is used for the
    ''' Event summary page.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' Renders the same content as FormatUIBS as a table with font-class tags. The heading sits
        ' in the first cell, and each device gets its own row.
        Dim sb As New System.Text.StringBuilder
        Dim dv As DeviceClass = Nothing
        Dim dva As EvACT_DEVICE.clsDevAction = Nothing
        Dim dname As String = ""
        ' A local copy keyed by display name plus ref. Entries keep the field's order.
        Dim devices As New System.Collections.Specialized.OrderedDictionary
        Try

            If Me.devices IsNot Nothing Then

                If Me.devices.Count > 0 Then

                    For da As Integer = 0 To Me.devices.Count - 1
                        dva = Nothing

                        Try
                            dva = DirectCast(Me.devices(da), EvACT_DEVICE.clsDevAction)
                        Catch ex As Exception
                            dva = Nothing
                        End Try
                        If dva Is Nothing Then Continue For

                        dv = Nothing
                        Try
                            dv = DirectCast(Global_Lists.DeviceListSL("K" & dva.dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                        If dv Is Nothing Then
                            dname = "___________" & dva.dvRef.ToString
                        Else
                            dname = Global_Utils.DeviceName(dv, False, False, False) & " _____" & dva.dvRef.ToString
                        End If
                        ' A key that is already present throws on Add here, and that entry is
                        ' skipped.
                        Try
                            devices.Add(dname, dva)
                        Catch ex As Exception

                        End Try
                    Next
                    If devices IsNot Nothing Then
                        If devices.Count > 0 Then
                            Dim has_devices As Boolean = False 'make sure if we have a list of devices to set they actually exist. 
                            sb.Append(Web_UI_Util.HTML_StartTable())
                            sb.Append(Web_UI_Util.HTML_StartRow())
                            sb.Append(Web_UI_Util.HTML_StartCell("set_devices", 1))
                            sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                            If Me.devices.Count > 1 Then
                                sb.Append("Set Devices ")
                            Else
                                sb.Append("Set Device ")
                            End If
                            sb.Append(vbCrLf & "</font>" & vbCrLf)
                            sb.Append("</td>")
                            For da As Integer = 0 To devices.Count - 1
                                ' The first device shares the heading row. Later rows start with
                                ' an empty indent cell so the devices line up.
                                If da > 0 Then
                                    sb.Append(Web_UI_Util.HTML_StartRow())
                                    sb.Append(Web_UI_Util.HTML_StartCell("", 1)) 'indent
                                    sb.Append("</td>")
                                End If
                                sb.Append(Web_UI_Util.HTML_StartCell("set_devices", 1))
                                dva = Nothing

                                Try
                                    dva = DirectCast(devices(da), EvACT_DEVICE.clsDevAction)
                                Catch ex As Exception
                                    dva = Nothing
                                End Try
                                If dva Is Nothing Then Continue For
                                If dva.dvRef < 1 Then Continue For
                                dv = Nothing
                                Try
                                    dv = DirectCast(Global_Lists.DeviceListSL("K" & dva.dvRef.ToString), DeviceClass)
                                Catch ex As Exception
                                    dv = Nothing
                                End Try
                                has_devices = True
                                If dv Is Nothing Then
                                    dname = "(Device not found: Ref=" & dva.dvRef.ToString & ")"
                                    sb.Append(dname & vbCrLf)
                                Else
                                    dname = Global_Utils.DeviceName(dv, False, False, False)
                                    sb.Append(dname & vbCrLf)
                                End If
                                sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                sb.Append("to </font>" & vbCrLf)
                                sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                                sb.Append(HttpUtility.HtmlEncode(dva.ControlLabel) & vbCrLf)
                                sb.Append("</font>" & vbCrLf)
                                ' The swatch is built the same way as in FormatUIBS: six hex
                                ' digits split into red, green and blue.
                                If dva.ControlLabel = "Custom Color" Then
                                    Dim i_color As Integer = CInt(dva.ControlValue)
                                    Dim hex_c As String = i_color.ToString("X6")
                                    Dim r As Integer = Convert.ToInt32(hex_c.Substring(0, 2), 16)
                                    Dim g As String = Convert.ToInt32(hex_c.Substring(2, 2), 16)
                                    Dim b As Integer = Convert.ToInt32(hex_c.Substring(4, 2), 16)
                                    sb.Append("<img style='width:16px; height:16px; background-color: rgb(" & r.ToString & "," & g.ToString & "," & b.ToString & ");' src='/images/HomeSeer/ui/20-x-20_trans.png'>")
                                End If
                                If Not Global_Utils.StringIsNullOrEmpty(dva.dvString) Then
                                    sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                    sb.Append(" and set the string to ")
                                    sb.Append(vbCrLf & "</font>" & vbCrLf)
                                    sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_String") & vbCrLf)
                                    sb.Append(HttpUtility.HtmlEncode(dva.dvString))
                                    sb.Append(vbCrLf & "</font>" & vbCrLf)
                                End If
                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)
                            Next
                            ' The delay row is added only for a positive delay.
                            If Me.delay.TotalSeconds > 0 Then
                                sb.Append(Web_UI_Util.HTML_StartRow())
                                sb.Append(Web_UI_Util.HTML_StartCell("set_devices", 1))
                                sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                sb.Append("after a delay of</font>" & vbCrLf)
                                sb.Append("</td>")
                                sb.Append(Web_UI_Util.HTML_StartCell("set_devices", 1))
                                sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                                sb.Append(Global_Utils.FormatTimeSpan(Me.delay, True, True, True) & vbCrLf)
                                sb.Append("</font>" & vbCrLf)
                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)
                            End If
                            sb.Append("</table>" & vbCrLf)
                        Else
                            ' Reached only when every stored entry was Nothing.
                            sb.Append("(No Devices Selected)")
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            ' Unlike FormatUIBS, the exception message is also shown in the summary.
            sb.Append("<br>" & vbCrLf & "Exception in (Action Name)/Format UI: " & ex.Message & "<br>" & vbCrLf)
        End Try
        Return sb.ToString 'html formatted string
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        ' Looks up the "K" & ref key, so it finds exactly the refs stored through this class's
        ' methods.
        Return devices IsNot Nothing AndAlso DVRefsContain(dvRef)
    End Function
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        ' The voice command and phone line are ignored, and the action runs as usual.
        Return Handle()
    End Function
    ''' <summary>
    ''' Sets each device in the list through CAPI; with a delay, each device is set later in a thread of its own
    ''' (DelayedDevice, named by its ref), which a remove delayed device action can stop.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        ' Reports False if any immediate set fails. A delayed set counts as success, because its
        ' result is not known when Handle returns.
        Dim ok As Boolean = True
        For Each dva As clsDevAction In DVGetAll()
            ' The thread captures this copy of the entry, and it reads the delay field when it
            ' starts.
            Dim dvaSet As clsDevAction = dva
            If delay.TotalSeconds > 0 Then
                StartEventThread("DelayedDevice", dva.dvRef.ToString, Sub()
                                                                           System.Threading.Thread.Sleep(delay)
                                                                           SetDevice(dvaSet)
                                                                       End Sub)
            ElseIf Not SetDevice(dva) Then
                ok = False
            End If
        Next
        Return ok
    End Function

    ''' <summary>
    ''' The string (with its replacement variables) is set first, then the control that matches the value goes to
    ''' CAPIControlHandler.
    ''' </summary>
    Private Function SetDevice(dva As clsDevAction) As Boolean
        ' Resolves the ref at run time, so a device deleted since setup only produces a warning.
        Dim dv As DeviceClass = Global_Utils.GetDeviceByRef(dva.dvRef)
        If dv Is Nothing Then
            Global_Utils.WriteMon("Warning", "Event " & Global_Utils.EventName(evRef) & " could not set the device with ref " & dva.dvRef.ToString & ", it is no longer in the system.")
            Return False
        End If
        ' The string is written before the control. Replacement variables in it are expanded
        ' first.
        If Not Global_Utils.StringIsNullOrEmpty(dva.dvString) Then Global_Utils.SetDevString(dv, Global_Utils.ReplacementVariables(dva.dvString), True)
        ' An unresolved value is looked up from the label. This writes into the stored entry, so
        ' later runs skip the lookup. If no label matches, the value stays -10000.
        If dva.ControlValue = -10000 Then dva.SetControlValueFromControlLabel()
        ' When no control on the device has this value, such as a custom color like 16711680, an
        ' ad-hoc control is built from the stored value and label.
        Dim cc As CAPI.CAPIControl = Global_Utils.GetDeviceCAPIControlMatch(dv, dva.ControlValue)
        If cc Is Nothing Then cc = New CAPI.CAPIControl With {.ControlValue = dva.ControlValue, .Label = dva.ControlLabel}
        ' The ref is always set, whether the control was matched or built here.
        cc.Ref = dva.dvRef
        ' Only All_Success counts as success. Any other response makes Handle return False.
        Return CAPICode.CAPIControlHandler(cc) = CAPI.CAPIControlResponse.All_Success
    End Function

#End Region

#Region "Device Functions"

    ''' <summary>
    ''' Builds a DropDownList object containing all of the devices that have control pairs for use by the UI.
    ''' </summary>
    ''' <param name="dvRef">Device to be selected</param>
    ''' <param name="dvRef_Required">If true, the specified device must be present in the list of devices to display.
    ''' If the device is not in the list, then this function will return Nothing.</param>
    ''' <returns>jqDropList object to be displayed by the UI</returns>
    ''' <remarks></remarks>
    Public Function DeviceListFiltered(ByVal sUnique As String, ByVal Count As Integer, ByVal dvRef As Integer, ByVal dvRef_Required As Boolean, ByVal Exclude As List(Of Integer)) As clsJQuery.jqDropList
        ' With no unique suffix, no list is built. The "_dvRef" suffix is added only for a real
        ' device, so that ProcessPostUI can tell which row posted a removal.
        If Global_Utils.StringIsNullOrEmpty(sUnique) Then Return Nothing
        Dim ddl As clsJQuery.jqDropList = Nothing
        If dvRef > 0 Then
            ddl = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)
        Else
            ddl = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString, "Events", True)
        End If
        ddl.style = "width: 300px"

        Dim hs_dev As DeviceClass = Nothing
        Dim dev_sort_list As New SortedList
        Dim devenum As clsDeviceEnumeration = Nothing
        Dim controls As List(Of CAPI.CAPIControl)
        Dim cc As CAPI.CAPIControl = Nothing
        ' Ensures the field exists for the Contains checks below.
        If Me.devices Is Nothing Then Me.devices = New System.Collections.Specialized.OrderedDictionary

        Dim b_selected As Boolean = False

        Try
            'only include the devices with control pairs
            devenum = Global_Utils.DV_Request(DeviceList_Request.Get_Enumerator, "")
            If devenum Is Nothing Then Return ddl

            While Not devenum.Finished
                hs_dev = devenum.GetNext()

                If hs_dev Is Nothing Then
                    Continue While
                End If
                If Exclude.Contains(hs_dev.HSRef) Then Continue While
                controls = CAPICode.CAPIGetAllControls(hs_dev, True)
                If controls Is Nothing Then Continue While
                If controls.Count < 1 Then Continue While

                If hs_dev.HSRef = dvRef Then b_selected = True
                ' The SortedList orders candidates by name. The ref suffix keeps devices with
                ' equal names apart.
                dev_sort_list.Add(Global_Utils.DeviceName(hs_dev, False, False, False) & " " & hs_dev.HSRef.ToString, hs_dev)
            End While
            If dev_sort_list Is Nothing Then Return ddl
            If dev_sort_list.Count < 1 Then Return ddl
            ' The first item is either a blank placeholder (-1) or, when this row's device is a
            ' candidate, "(Remove this Device)" (-2). ProcessPostUI treats either value as removal
            ' for a key with "_dvRef".
            If Not b_selected Then
                ddl.AddItem(" ", "-1", True)
            Else
                ddl.AddItem("(Remove this Device)", -2, False)
            End If
            b_selected = False
            Dim b_added As Boolean = False
            For idx As Integer = 0 To dev_sort_list.Count - 1
                hs_dev = DirectCast(dev_sort_list.GetByIndex(idx), DeviceClass)
                If hs_dev Is Nothing Then Continue For
                ' The row's own device is pre-selected. Every other device already in the action
                ' is left out, so a device is never offered twice.
                If hs_dev.HSRef = dvRef Then
                    b_selected = True
                    ddl.AddItem(Global_Utils.DeviceName(hs_dev, False, False, False), hs_dev.HSRef.ToString, True)
                    b_added = True
                Else
                    If Not Me.devices Is Nothing Then
                        If Not Me.devices.Contains("K" & hs_dev.HSRef.ToString) Then
                            ddl.AddItem(Global_Utils.DeviceName(hs_dev, False, False, False), hs_dev.HSRef.ToString, False)
                            b_added = True
                        End If
                    End If
                End If
            Next

            ' When a required device is missing from the candidates, the result is Nothing, and
            ' BuildUI then explains why.
            If Not b_selected And dvRef_Required Then Return Nothing
            ' A list holding only the first item is treated as empty.
            If Not b_added Then Return Nothing '6/17/2013 added to prevent adding an empty list control to the page

            Return ddl
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception generating a list of devices for the event action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Global_Utils.fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
        End Try
        ' After an exception, the list may be only partly filled.
        Return ddl
    End Function

    ''' <summary>
    ''' Returns dropdownlist control of commands for a specified device.  Option to have only those with pairs.
    ''' </summary>
    ''' <param name="dvRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CommandListFiltered(ByVal sUnique As String, ByVal Count As Integer, ByVal dvRef As Integer, ByVal Control_Label As String) As clsJQuery.jqDropList

        ' Builds the command dropdown with a "_ccc" ID ending in the device ref. A missing device
        ' or a device with no controls gives a list with no items, which BuildUI shows as "(No
        ' Control Options)".
        If Global_Utils.StringIsNullOrEmpty(sUnique) Then Return Nothing
        Dim ddl As New clsJQuery.jqDropList("ActionCommandList" & sUnique & "_ccc" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)
        If Global_Utils.StringIsNullOrEmpty(Control_Label) Then Control_Label = ""
        Dim hs_dev As DeviceClass = Nothing
        Dim controls As List(Of CAPI.CAPIControl)
        Dim cc As CAPI.CAPIControl = Nothing
        Try
            'only include the devices with control pairs
            If dvRef > 0 Then

                hs_dev = Nothing
                Try
                    hs_dev = DirectCast(Global_Lists.DeviceListSL("K" & dvRef.ToString), DeviceClass)
                Catch ex As Exception
                    hs_dev = Nothing
                End Try

                If hs_dev Is Nothing Then Return ddl 'can't find device, don't populate control list


                controls = CAPICode.CAPIGetAllControls(hs_dev, False)
                If controls Is Nothing Then Return ddl
                If controls.Count < 1 Then Return ddl
                ' A blank first item lets the user leave the command unset. It also stays selected
                ' when the stored label matches nothing.
                ddl.AddItem(" ", " ", True)
                For Each cc In controls
                    If Global_Utils.StringIsNullOrEmpty(cc.Label) Then Continue For
                    ' Labels are compared trimmed and lower-cased, so a stored "On" selects a
                    ' control labelled " on ". The posted value is the trimmed label.
                    If cc.Label.Trim.ToLower = Control_Label.Trim.ToLower Then
                        ddl.AddItem(cc.Label, cc.Label.Trim, True)
                    Else
                        ddl.AddItem(cc.Label, cc.Label.Trim, False)
                    End If
                Next
            End If
            Return ddl
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception generating a list of device commands (" & dvRef.ToString & ") for the event action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Global_Utils.fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
        End Try
        Return ddl
    End Function
    ''' <summary>
    ''' Returns all controls for a device
    ''' </summary>
    ''' <param name="dvRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function controlsbyref(ByVal dvRef As Integer) As List(Of ControlAction)
        ' Lists the commands of a device that is already a target of this action. If the action
        ' does not hold the ref, the list is empty.
        Dim l_out As New List(Of ControlAction)


        Dim hs_dev As DeviceClass = Nothing
        Dim controls As List(Of CAPI.CAPIControl)
        Dim cc As CAPI.CAPIControl = Nothing
        Dim dva As clsDevAction = Nothing

        If Me.devices Is Nothing Then Return l_out
        ' The indexer returns Nothing for a missing key, so unknown refs fall through to the empty
        ' list.
        dva = DirectCast(Me.devices("K" & dvRef.ToString), clsDevAction)
        If dva Is Nothing Then Return l_out
        Try
            'only include the devices with control pairs
            If dvRef > 0 Then

                hs_dev = Nothing
                Try
                    hs_dev = DirectCast(Global_Lists.DeviceListSL("K" & dvRef.ToString), DeviceClass)
                Catch ex As Exception
                    hs_dev = Nothing
                End Try

                If hs_dev Is Nothing Then Return l_out 'can't find device, don't populate control list

                'try to get a color control if it exists

                Dim has_color_control As Boolean = False

                ' Only the first control is checked for a color picker, the same check BuildUI
                ' makes.
                controls = CAPICode.CAPIGetAllControls(hs_dev, True)
                If controls IsNot Nothing AndAlso controls.Count > 0 Then
                    cc = controls(0)
                    If cc IsNot Nothing Then
                        If cc.ControlType = Enums.CAPIControlType.Color_Picker Then
                            ' The label carries the current color as #RRGGBB, or grey #303030
                            ' while none is set. The value is the picker control's own value, not
                            ' the stored color.
                            Dim color As String = "#303030"
                            If dva.ControlValue >= 0 Then
                                Dim col As Integer = CInt(dva.ControlValue)
                                color = "#" & col.ToString("X6")
                            End If
                            l_out.Add(New ControlAction(color, cc.ControlType, cc.ControlValue, cc.ControlUse))
                            has_color_control = True
                        End If
                    End If
                End If
                If Not has_color_control Then 'get other controls

                    ' For ordinary controls, the same False argument is used as in the command
                    ' dropdown, and one entry is added per labeled control.
                    controls = CAPICode.CAPIGetAllControls(hs_dev, False)
                    If controls Is Nothing Then Return l_out
                    If controls.Count < 1 Then Return l_out
                    Dim s_action As String = ""

                    For Each cc In controls
                        If Global_Utils.StringIsNullOrEmpty(cc.Label) Then Continue For
                        If hs_dev.Version >= 4 And cc.ControlType <> Enums.CAPIControlType.Button_Script Then
                            ' Find out what the setpoint that matches the control value
                            Dim feature As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(hs_dev)
                            Try
                                ' Unlike SetControlValueFromControlLabel, a failed feature lookup
                                ' falls back to the control's own label.
                                s_action = feature.StatusControls(cc.ControlValue).GetLabelForValue(cc.ControlValue, feature.AdditionalStatusData.ToArray)
                            Catch ex As Exception
                                s_action = cc.Label
                            End Try
                        Else
                            s_action = cc.Label
                        End If
                        l_out.Add(New ControlAction(s_action, cc.ControlType, cc.ControlValue, cc.ControlUse))
                    Next
                End If
            End If
            Return l_out
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception generating a list of device commands (" & dvRef.ToString & ") for the event action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Global_Utils.fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
        End Try
        Return l_out
    End Function

    ''' <summary>
    ''' A plain holder for one command row returned by controlsbyref.
    ''' </summary>
    Public Class ControlAction
        Public label As String = ""
        Public value As Double
        Public control_type As Integer
        Public controluse As HomeSeer.PluginSdk.Devices.Controls.EControlUse
        Public Sub New(
         ByVal s_control_string As String,
         ByVal i_control_type As Integer,
         ByVal d_control_value As Double,
         ByVal i_control_use As Integer)
            label = s_control_string
            control_type = i_control_type
            value = d_control_value
            ' The Integer control use is assigned to an EControlUse field.
            controluse = i_control_use
        End Sub
    End Class
    ''' <summary>
    ''' This replaces the entry at index with DVA, keyed by its ref. A ref already held by another
    ''' entry leaves the dictionary unchanged. Any exception, such as an index out of range, is
    ''' swallowed.
    ''' </summary>
    Public Sub DVInsert(ByVal index As Integer, ByRef DVA As clsDevAction)
        Try
            If DVA Is Nothing Then Exit Sub
            If DVA.dvRef < 1 Then Exit Sub
            If Me.devices Is Nothing Then Me.devices = New System.Collections.Specialized.OrderedDictionary
            If devices.Contains("K" & DVA.dvRef.ToString) AndAlso Not Object.ReferenceEquals(devices(index), devices("K" & DVA.dvRef.ToString)) Then Exit Sub
            ' Removing and then inserting at the same index keeps the position. The ref check
            ' above still allows an entry to be replaced by a new object with the same ref.
            devices.RemoveAt(index)
            devices.Insert(index, "K" & DVA.dvRef.ToString, DVA)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends to the end, so the device is set last. Entries that are Nothing, have no ref, or
    ''' repeat an existing ref are ignored.
    ''' </summary>
    Public Sub DVAdd(ByRef DVA As clsDevAction)
        If DVA Is Nothing Then Exit Sub
        If DVA.dvRef < 1 Then Exit Sub
        If Me.devices Is Nothing Then Me.devices = New System.Collections.Specialized.OrderedDictionary
        If Not devices.Contains("K" & DVA.dvRef.ToString) Then
            devices.Add("K" & DVA.dvRef.ToString, DVA)

        End If

    End Sub
    ''' <summary>
    ''' Returns True whether or not the ref was present. It returns False only when an exception is
    ''' thrown, such as when the dictionary is Nothing.
    ''' </summary>
    Friend Function DVRemove(ByVal dvref As Integer) As Boolean
        Try
            If devices.Contains("K" & dvref.ToString) Then devices.Remove("K" & dvref.ToString)
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Matches the "K" &amp; ref keys that every method in this class uses.
    ''' </summary>
    Public Function DVRefsContain(ByVal dvref As Integer) As Boolean
        If devices Is Nothing Then Return False
        Return devices.Contains("K" & dvref.ToString)
    End Function
    ''' <summary>
    ''' Returns a new array in dictionary order, without Nothing values. The elements are the stored
    ''' objects themselves, so SetDevice's cached ControlValue lands in the saved entries.
    ''' </summary>
    Public Function DVGetAll() As clsDevAction()
        Dim outL As New List(Of clsDevAction)
        If Me.devices Is Nothing Then Return outL.ToArray
        If Me.devices.Count < 1 Then Return outL.ToArray
        Dim result As clsDevAction = Nothing

        For dv As Integer = 0 To devices.Count - 1
            result = DirectCast(devices(dv), clsDevAction)
            If result IsNot Nothing Then outL.Add(result)
        Next
        Return outL.ToArray
    End Function

#End Region

End Class
End Namespace
