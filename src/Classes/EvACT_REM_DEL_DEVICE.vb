Imports System.Text

Imports Scheduler.Classes.clsDeviceEnumeration
Imports HomeSeerAPI
Imports Scheduler.eventsPageBuilder

Imports System.Web.HttpUtility
Imports System.Collections.Specialized
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Action that cancels pending delayed actions on the devices listed in Devices. It counts as
''' configured once the list holds at least one entry.
''' </summary>
<Serializable()> _
Public Class EvACT_REM_DEL_DEVICE
    Implements EvAct_BASE


    Private mvarevref As Integer 'local copy
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Can be Nothing, for instance after deserialization. BuildUI, ProcessPostUI and
    ''' DeviceListFiltered create an empty list when needed, and the other members treat Nothing as
    ''' empty.
    ''' </summary>
    Dim Devices As List(Of Integer)

    Private mvar_aMisc As UInt32

    Private mvarActionAdvanced As Boolean
    Private mvarEnabled As Boolean
    'API 2.4.2.5 added
    Private mvarMessage As String = ""

    Public work_device As Integer

    Public Property selected_devices As List(Of Integer)
        Get
            ' Returns the live list, so a caller that changes it changes this action's selection.
            Return Devices
        End Get
        Set(value As List(Of Integer))
            Devices = value
        End Set
    End Property

    <JsonIgnore>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' Never returns Nothing, even if the backing field was left unset.
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then mvarMessage = "" Else mvarMessage = value
        End Set
    End Property


    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            ActionName = "Cancel a Delayed Device Action"
        End Get
    End Property

#Region "MISC functions"
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True when any bit of CheckMisc is set, not only when all are: with Misc = 5 (0101) and
        ' CheckMisc = 6 (0110) the result is True.
        If (mvar_aMisc And CheckMisc) <> 0 Then MiscCheck = True Else MiscCheck = False
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Clears only the bits in Misc and leaves every other flag as it was.
        mvar_aMisc = mvar_aMisc And Not (Misc)
    End Sub

    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Misc = mvar_aMisc
        End Get
        Set(ByVal value As UInt32)
            mvar_aMisc = value
        End Set
    End Property
#End Region

    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            evRef = mvarevref
        End Get
        Set(ByVal value As Integer)
            mvarevref = value
        End Set
    End Property

    'ActionNumber is important in that it provides the execution ORDER of the actions
    'within an event. 
    <System.ComponentModel.DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            ' With DefaultValue(0) and IgnoreAndPopulate, an order of 0 is left out of the JSON
            ' and read back as 0 when missing.
            Action_Order = mvaraction_order
        End Get
        Set(ByVal value As Integer)
            mvaraction_order = value
        End Set
    End Property

    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Action_Type = ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
        End Get
    End Property


    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always True. The setter drops any value written.
            ActionAdvancedMode = True
        End Get
        Set(ByVal value As Boolean)
            'do nothing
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
    Public Function ReferencesDevice(ByVal dvRef As Integer) As Boolean
        ' Nothing or an empty list never references a device.
        If Devices Is Nothing Then Return False
        If Devices.Count < 1 Then Return False
        For Each d In Devices
            If d = dvRef Then Return True
        Next
        Return False
    End Function
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' Entries below 1 and refs of removed devices still count, so this only checks that
            ' the list is not empty.
            Dim Configured As Boolean = False
            If Not Devices Is Nothing Then
                If Devices.Count > 0 Then
                    Configured = True
                End If
            End If
            ' Reading this property also sets or clears the ACTION_CONFIGURED bit, keeping Misc in
            ' step with the list.
            If Configured = True Then Misc_Set(evActMISC.ACTION_CONFIGURED) Else Misc_Clear(evActMISC.ACTION_CONFIGURED)
            ActionConfigured = Configured
        End Get
    End Property
    ''' <summary>
    ''' Builds one dropdown for each selected device that still exists. Each is named with its ref
    ''' so ProcessPostUI can drop it when blanked. One more dropdown without a ref holds the devices
    ''' not yet chosen. Returns the HTML, or the error text if building fails.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        'Note: sUnique is already encoded
        'action builds it's own  control ID for it's various controls
        'these values should not show up in the UI output!
        Dim stb As New StringBuilder
        Dim dev As Classes.DeviceClass = Nothing
        Dim sl As New SortedList
        Dim st As String = ""
        Dim exclude As New List(Of Integer)
        Try
            Dim te As clsJQuery.jqDropList = Nothing
            Dim ctr As Integer = 0

            If Devices Is Nothing Then Devices = New List(Of Integer)
            'Build the dropdowns for the currently selected devices
            '-------------------------------------------------------------------------------
            If Devices.Count > 0 Then
                For Each d In Devices
                    ' Refs below 1 are not devices and get no dropdown.
                    If d < 1 Then Continue For
                    'Get device info
                    Try
                        dev = Nothing 'reset
                        ' A key that is not in DeviceListSL ends up as dev = Nothing rather than
                        ' stopping the build.
                        dev = DeviceListSL.Item("K" & d.ToString)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    'If the device is not in the system any longer, no object will be returned
                    If dev Is Nothing Then
                        ' This entry holds Nothing and is skipped below, so a removed device gets
                        ' no dropdown.
                        st = "______________" & d.ToString
                    Else
                        st = DeviceName(dev, , , ) & " _" & d.ToString
                    End If
                    ' SortedList.Add throws on a duplicate key, so the same ref twice in Devices
                    ' sends the whole build to the Catch. The " _" & ref suffix keeps two devices
                    ' with the same name apart while the order stays by name.
                    sl.Add(st, dev)
                Next
            End If
            'It arranges the added items in a sort order

            'Populate the dropdowns with selected devices and add these dvrefs
            'to the exclude list
            '---------------------------------------------------------------------------
            If (Not sl Is Nothing) AndAlso sl.Count > 0 Then
                For i As Integer = 0 To (sl.Count - 1)
                    dev = DirectCast(sl.GetByIndex(index:=i), Classes.DeviceClass)
                    If dev Is Nothing Then Continue For
                    ' Dropdowns are numbered from 1 so every control name differs. 0 is used for
                    ' the trailing add box.
                    ctr += 1
                    ' The current ref is added to exclude only after this call, so its own list
                    ' still holds it. With dvRef_Required True the call returns Nothing if that
                    ' device is missing from the enumeration, and only the line break is written.
                    ' The Count > 1 test skips a list that holds nothing but the blank item.
                    te = DeviceListFiltered(sUnique, ctr, dev.HSRef, True, exclude)
                    exclude.Add(dev.HSRef)
                    'Stick in a blank row between-----------------------vv
                    If Not te Is Nothing AndAlso Not te.items Is Nothing AndAlso te.items.Count > 1 Then stb.Append(te.Build)
                    stb.Append("<br>" & vbCrLf)
                Next
                'Add a single box and filter out all the selected items
                'or a single empty list if exclude is empty
                te = DeviceListFiltered(sUnique, 0, 0, False, exclude)
                ' More than one item means the blank plus at least one device not yet selected.
                ' When every device is selected, no add box is shown.
                If Not te Is Nothing AndAlso Not te.items Is Nothing AndAlso te.items.Count > 1 Then stb.Append(te.Build)
            Else
                'pass an empty list in (exclude) to get all devices
                te = DeviceListFiltered(sUnique, 0, 0, False, exclude)
                ' A list without devices has no items at all, so any item here means the blank
                ' plus at least one device.
                If Not te Is Nothing AndAlso Not te.items Is Nothing AndAlso te.items.Count > 0 Then stb.Append(te.Build)
            End If
        Catch ex As Exception
            ' The error text is both logged and returned as the page content.
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' Reads the posted form. A positive value from an ActionDeviceList control of this ActionID
    ''' adds that ref once. A blank value (-1 or 0) on a control whose name ends in _dvRef plus a
    ''' ref removes that ref. Returns an empty string, or the error text if parsing fails.
    ''' </summary>
    Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim ret As New StringBuilder
        Dim nvc As NameValueCollection
        Dim sKey As String
        Dim sValue As String
        Dim ctrl As EventWebControlInfo

        Dim v As Integer = -1
        Dim processedItemsRev As New SortedList
        Try
            'we store the DVRef of the selected device in the selected device's control name
            'if the dvref declined in the list, but is not present on the page, we eliminate it
            'this also has the effect of eliminating all devices from the list as no controls are present on the form
            nvc = System.Web.HttpUtility.ParseQueryString(Data)
            If Not nvc Is Nothing Then
                If nvc.Count > 0 Then
                    For iPostKey As Integer = 0 To nvc.Count - 1
                        sKey = nvc.GetKey(iPostKey)
                        sValue = nvc.Item(sKey).Trim

                        If StringIsNullOrEmpty(sKey) Then Continue For
                        ' The "id" key carries no control and is skipped.
                        If sKey.Trim = "id" Then Continue For
                        ctrl = Util_Get_Control_Info(sKey.Trim)

                        If ctrl.Decoded = False Then
                            Continue For
                        End If

                        ' Controls of other actions on the same page are posted too and must be
                        ' ignored here.
                        If ctrl.TriggerORActionID <> ActionID Then
                            Continue For
                        End If

                        'these are our action controls for this function
                        Select Case ctrl.Name_or_ID
                            Case "ActionDeviceList"
                                'set the value to the selected value IF this trigger is selected and this control has a selected value
                                Try
                                    ' Val reads the leading number and gives 0 for text, so
                                    ' neither the blank item "-1" nor a non-numeric value passes
                                    ' the test below.
                                    v = CInt(Val(sValue.Trim))
                                Catch
                                    v = -1
                                End Try

                                If v > 0 Then
                                    If Devices Is Nothing Then Devices = New List(Of Integer)
                                    ' The Contains check keeps Devices free of duplicates, which
                                    ' BuildUI needs for its sorted keys.
                                    If Devices.Contains(v) = False Then Devices.Add(v)
                                    'a row that held another device now holds v, so drop the device it held before
                                    If sKey.Contains("_dvRef") Then
                                        Dim sOld As String = sKey.Substring(sKey.IndexOf("_dvRef") + 6).Trim
                                        If IsNumeric(sOld) AndAlso CInt(Val(sOld)) <> v Then Devices.Remove(CInt(Val(sOld)))
                                    End If
                                Else
                                    'check to see if we have a dvref in the control name so we can remove the dvref if it's been "un-selected"
                                    'on the page
                                    If sKey.Contains("_dvRef") Then
                                        Dim sTemp As String = ""
                                        ' 6 is the length of "_dvRef", so a key ending in
                                        ' "_xxx2_dvRef345" yields "345".
                                        sTemp = sKey.Substring(sKey.IndexOf("_dvRef") + 6)
                                        If IsNumeric(sTemp.Trim) Then
                                            'try to get the dvref so we can remove this
                                            Try
                                                v = CInt(Val(sTemp.Trim))
                                            Catch
                                                v = -1
                                            End Try
                                            If v > 0 Then
                                                'the control gets added to the new "processed" list so we don't inadvertently get rid
                                                'of it in the removal block afterwards...
                                                Try
                                                    processedItemsRev.Add("K" & v.ToString, v)
                                                Catch
                                                End Try

                                                'and it must remove the dvref from the Devicess list if it is there
                                                If Devices.Contains(v) Then Devices.Remove(v)
                                            End If
                                        End If
                                    End If
                                End If
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed Device Actions/Process Post UI: " & ex.Message)
            ret.Append("Exception in Remove Delayed Device Actions/Process Post UI: " & ex.Message)
        End Try
        Return ret.ToString
    End Function

    Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        'returns a display string for the Action
        Dim ret As New StringBuilder("")
        Dim sep As Boolean = False
        Dim z As Integer = 0
        Dim dev As Classes.DeviceClass = Nothing

        Try
            ret.Append("Remove Delayed Device Actions for: ")

            If Not Devices Is Nothing AndAlso Devices.Count > 0 Then
                For Each d In Devices
                    If d < 1 Then Continue For
                    dev = Nothing
                    'Get device info
                    Try
                        dev = DeviceListSL.Item("K" & d.ToString)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    'If the device is not in the system any longer, no object will be returned
                    If sep = True Then ret.Append("<br>" & vbCrLf & AddNBSP(60)) Else sep = True
                    If dev Is Nothing Then
                        ret.Append(HTML_Font(, , "event_Txt_Error") & "-- Device " & d.ToString & " no longer exists in the system. --</font>")
                    Else
                        z += 1
                        ret.Append(HTML_Font(, , "event_Txt_Selection") & DeviceName(dev, , , ) & "</font>")
                    End If
                Next
                ' Nothing has been shown only when every entry was below 1, so this fills the
                ' otherwise empty summary.
                If z = 0 And Not sep Then ret.Append(HTML_Font(, , "event_Txt_Error") & "(No Devices Selected)</font>")
            Else
                ret.Append(HTML_Font(, , "event_Txt_Error") & "(No Devices Selected)</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed Device Actions/Format UI: " & ex.Message)
            ret.Append("Exception in Remove Delayed Device Actions/Format UI: " & ex.Message)
        End Try
        Return ret.ToString
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        Return ReferencesDevice(dvRef)
    End Function
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Return Handle()
    End Function
    ''' <summary>
    ''' Stops the delayed device actions (mdlActions' DelayedDevice threads) still waiting to set the listed devices.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        If Devices Is Nothing OrElse Devices.Count = 0 Then Return False
        Return CancelEventThreads("DelayedDevice", Devices.Select(Function(d) d.ToString))
    End Function

    ''' <summary>
    ''' Builds a device dropdown named "ActionDeviceList" &amp; sUnique &amp; "_xxx" &amp; Count,
    ''' with "_dvRef" &amp; dvRef appended when dvRef &gt; 0. Returns Nothing for an empty sUnique,
    ''' or when dvRef_Required is True and dvRef is not among the listed devices. Returns a list
    ''' with no items when no devices can be read.
    ''' </summary>
    Function DeviceListFiltered(ByVal sUnique As String, ByVal Count As Integer, ByVal dvRef As Integer,
                      ByVal dvRef_Required As Boolean, ByVal Exclude As List(Of Integer)) As clsJQuery.jqDropList
        'creates a device list, leaving out the devices in the Exclude list
        'Creates a SortedList of the final set of values, then fills the control's dropdown from the SL

        '09/16/2010  Added dvRef_Required to determine if the list is built with a check for dvref in it or not
        '           If .dvRef = 0 then a box will be created with no selected items or the all devices excluding
        '           the "Exclude" list.
        '           We can now use this in several places where a drop list is required with our without a selection

        'sUnique must be encoded
        If StringIsNullOrEmpty(sUnique) Then Return Nothing
        Dim te As clsJQuery.jqDropList = Nothing
        If dvRef > 0 Then
            'to get to this part of the code the ctrl.name_or_ID must match the original ActionText value and the
            'specific order value present in the control name
            te = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)
        Else
            'to get to this part of the code the ctrl.name_or_ID must match the original ActionText value and the
            'specific order value present in the control name
            te = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString, "Events", True)
        End If


        Dim dev As Classes.DeviceClass = Nothing
        Dim sl As New SortedList
        Dim en As Classes.clsDeviceEnumeration = Nothing
        If Devices Is Nothing Then Devices = New List(Of Integer)
        Try
            en = DV_Request(DeviceList_Request.Get_Enumerator)
            ' Without an enumerator the control comes back with no items, which callers treat as
            ' nothing to show.
            If en Is Nothing Then Return te
            Do While Not en.Finished
                dev = en.GetNext
                If dev Is Nothing Then Continue Do
                'filter out devices in the exclude list
                If Exclude.Contains(dev.HSRef) Then Continue Do
                ' Name plus ref as the key sorts the list by name while keeping same-named devices
                ' apart.
                sl.Add(DeviceName(dev, , , ) & " " & dev.HSRef.ToString, dev)
            Loop
            If sl Is Nothing Then Return te
            If sl.Count < 1 Then Return te

            ' The blank item posts -1 and is preselected only when no device is preselected.
            te.AddItem(" ", "-1", IIf(dvRef > 0, False, True))
            Dim SelectedFound As Boolean = False
            For i As Integer = 0 To (sl.Count - 1)
                dev = DirectCast(sl.GetByIndex(index:=i), Classes.DeviceClass)
                If dev Is Nothing Then Continue For
                ' The preselected device is listed even though it is in Devices.
                If dev.HSRef = dvRef Then
                    SelectedFound = True
                    te.AddItem(DeviceName(dev, , , ), dev.HSRef.ToString, True)
                Else
                    ' Any other device already in Devices is left out, so one device cannot be
                    ' chosen in two rows.
                    If (Not Devices Is Nothing) AndAlso Not Devices.Contains(dev.HSRef) Then
                        te.AddItem(DeviceName(dev, , , ), dev.HSRef.ToString, False)
                    End If
                End If

            Next

            ' SelectedFound stays False when dvRef was excluded or is not in the enumeration.
            If SelectedFound = False And dvRef_Required = True Then Return Nothing
            Return te
        Catch ex As Exception
            WriteMon("Error", "Exception generating a list of devices for the event action remove delayed device action page: " & ex.Message)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action remove delayed device action page: " & ex.Message)
            ' On an exception the partly filled list is returned, and the dvRef_Required check is
            ' not applied.
            Return te
        End Try
    End Function


End Class
End Namespace
