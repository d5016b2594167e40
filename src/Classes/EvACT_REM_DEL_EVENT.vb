' An event action that, when run, cancels delayed runs of one chosen event that are still waiting.
' The chosen event's reference lives in evRef_Remove. BuildUI and event_list list every event,
' sorted by group and name, with that event preselected. ProcessPostUI writes a posted choice back
' into evRef_Remove only if EventManager still returns that event, and ActionConfigured and
' FormatUI look the reference up again each time. Handle passes the event's name to
' CancelEventThreads under the "DelayedEvent" kind.
Imports HomeSeerAPI
Imports System.Text

Imports Scheduler.eventsPageBuilder

Imports System.Web.HttpUtility
Imports System.Collections.Specialized
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Binary serialization stores the private fields as well as the public one, so renaming or
''' retyping any field changes what stored actions deserialize into.
''' </summary>
<Serializable()> _
Public Class EvACT_REM_DEL_EVENT
    Implements EvAct_BASE


    ''' <summary>
    ''' Backing field for evRef, the reference exposed through EvAct_BASE; it is separate from
    ''' evRef_Remove, the event this action cancels.
    ''' </summary>
    Private mvarevref As Integer 'local copy
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short

    ''' <summary>
    ''' Bit flags behind Misc; MiscCheck, Misc_Set and Misc_Clear work on it with bitwise And/Or,
    ''' and ActionConfigured keeps the ACTION_CONFIGURED bit in step.
    ''' </summary>
    Private mvar_aMisc As UInt32

    ''' <summary>
    ''' OptionalField lets data serialized without this field still load, leaving it 0, which every
    ''' check here reads as "no event selected" because they require a value of at least 1.
    ''' </summary>
    <Runtime.Serialization.OptionalField(VersionAdded:=2)>
    Public evRef_Remove As Integer

    Private mvarActionAdvanced As Boolean
    Private mvarEnabled As Boolean
    'API 2.4.2.5 added
    Private mvarMessage As String = ""
    ''' <summary>
    ''' JsonIgnore keeps the UI message out of the JSON form of the action.
    ''' </summary>
    <JsonIgnore>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' Binary deserialization does not run field initializers, so the field can be Nothing
            ' here; the getter swaps in "" so callers never receive Nothing.
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then mvarMessage = "" Else mvarMessage = value
        End Set
    End Property


    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            ActionName = "Cancel a Delayed Event"
        End Get
    End Property

#Region "MISC functions"
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True if any requested bit is set: with mvar_aMisc = 5 and CheckMisc = 4, 5 And 4 = 4,
        ' which is non-zero, so the result is True.
        If (mvar_aMisc And CheckMisc) <> 0 Then MiscCheck = True Else MiscCheck = False
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bits: 5 And Not 4 leaves 1, and the other flags stay as
        ' they were.
        mvar_aMisc = mvar_aMisc And Not (Misc)
    End Sub

    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Misc = mvar_aMisc
        End Get
        Set(ByVal value As UInt32)
            ' Replaces the whole mask, including the ACTION_CONFIGURED bit, until the next read of
            ' ActionConfigured sets that bit again.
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
            ' With the DefaultValue(0) and IgnoreAndPopulate attributes above, an order of 0 is
            ' left out of the JSON and a missing value reads back as 0.
            Action_Order = mvaraction_order
        End Get
        Set(ByVal value As Integer)
            mvaraction_order = value
        End Set
    End Property

    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Action_Type = ACTION_TYPE.ACTION_REMOVE_DELAYED_EV
        End Get
    End Property


    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always reports advanced mode; the setter throws away any value assigned.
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
            ' CBool accepts Booleans and convertible values such as "True" or 1; a value it cannot
            ' convert throws InvalidCastException to the caller.
            mvarEnabled = CBool(value)
        End Set
    End Property
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim Configured As Boolean = False
            ' Counts as configured only when the reference is positive and EventManager still
            ' returns that event; an exception during the lookup counts as a missing event.
            If evRef_Remove < 1 Then
                Configured = False
            Else
                Dim e As Classes.EventClass = Nothing
                Try
                    e = EventManager.GetEvent(evRef_Remove)
                Catch ex As Exception
                    e = Nothing
                End Try
                If Not e Is Nothing Then
                    Configured = True
                Else
                    Configured = False
                End If
            End If
            ' Reading this property updates the ACTION_CONFIGURED bit in Misc, so that flag is
            ' only current after a read.
            If Configured Then Misc_Set(evActMISC.ACTION_CONFIGURED) Else Misc_Clear(evActMISC.ACTION_CONFIGURED)
            Return Configured
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the list from EventManager on every read; the setter ignores what it is given, so
    ''' assigned lists are never kept.
    ''' </summary>
    Public Property event_list As List(Of Classes.DVSPair)
        Get
            Dim pairs As New List(Of Classes.DVSPair)
            Try
                Dim el As List(Of Classes.EventClass)
                Dim esl As SortedList
                Dim est As String
                Dim evt As Classes.EventClass
                esl = New SortedList
                est = ""
                el = EventManager.GetEvents("All Groups", "All Types")

                If Not el Is Nothing AndAlso el.Count > 0 Then
                    ' Blank first entry with value -1, marked selected; a real event's entry is
                    ' also marked selected when it matches evRef_Remove.
                    pairs.Add(New Classes.DVSPair(" ", -1, True)) 'add one at the top as a blank starter

                    For Each evt In el
                        If evt Is Nothing Then Continue For
                        est = ""
                        If Not evt.EvGroup Is Nothing Then
                            If evt.EvGroup.Group Is Nothing Then evt.EvGroup.Group = ""
                            If String.IsNullOrEmpty(evt.EvGroup.Group.Trim) Then
                                est = "(No Group Name) "
                            Else
                                est = evt.EvGroup.Group & " "
                            End If
                        Else
                            est = "(No Group Name) "
                        End If
                        ' Fills in a missing name on the event object returned by GetEvents,
                        ' appending its reference so that nameless events get different sort keys.
                        If evt.Name Is Nothing Then evt.Name = "Unnamed Event " & evt.evRef.ToString
                        est &= evt.Name

                        ' Makes the sort key unique. Two events named "Home Lights" with refs 12
                        ' and 30 give the keys "Home Lights" and "Home Lights__30"; if that second
                        ' key is also taken, "__30" is added again.
                        If esl.ContainsKey(est) Then
                            Do
                                est = est & "__" & evt.evRef.ToString
                            Loop While esl.ContainsKey(est)
                        End If
                        ' An exception from Add is swallowed, so an event that fails here is left
                        ' out of the list.
                        Try
                            esl.Add(est, evt)
                        Catch ex As Exception

                        End Try
                    Next

                    ' Walks the events in key order. The display text is rebuilt without the
                    ' "__ref" suffix, so duplicate names show the same text but carry different
                    ' values.
                    For i = 0 To (esl.Count - 1)
                        evt = DirectCast(esl.GetByIndex(i), Classes.EventClass)
                        If evt Is Nothing Then Continue For
                        est = ""
                        If Not evt.EvGroup Is Nothing Then
                            If evt.EvGroup.Group Is Nothing Then evt.EvGroup.Group = ""
                            If String.IsNullOrEmpty(evt.EvGroup.Group.Trim) Then
                                est = "(No Group Name) "
                            Else
                                est = evt.EvGroup.Group & " "
                            End If
                        Else
                            est = "(No Group Name) "
                        End If
                        If evt.Name Is Nothing Then evt.Name = "Unnamed Event"
                        est &= evt.Name
                        ' Value is the event's reference as a string; only the entry equal to
                        ' evRef_Remove is flagged selected.
                        pairs.Add(New Classes.DVSPair(est, evt.evRef.ToString, IIf(evt.evRef = evRef_Remove, True, False)))
                    Next

                Else
                    'just don't add any items...
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message)
                'just don't add any items if there is an exception
            End Try
            Return pairs
        End Get
        Set(value As List(Of Classes.DVSPair))
            'do nothing
        End Set
    End Property
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        'Note: sUnique is already encoded
        'action builds it's own  control ID for it's various controls
        'these values should not show up in the UI output!
        Dim stb As New StringBuilder
        Try
            Dim el As List(Of Classes.EventClass)
            Dim esl As SortedList
            Dim est As String
            Dim evt As Classes.EventClass
            esl = New SortedList
            est = ""
            el = EventManager.GetEvents("All Groups", "All Types")

            If Not el Is Nothing AndAlso el.Count > 0 Then
                ' The control name starts with "EventChoice", which ProcessPostUI compares against
                ' the decoded Name_or_ID; sUnique carries the encoded action id that
                ' Util_Get_Control_Info later decodes.
                Dim dl As New clsJQuery.jqDropList("EventChoice" & sUnique, "Events", True)
                dl.AddItem(" ", CStr(-1), True) 'add one at the top as a blank starter

                For Each evt In el
                    If evt Is Nothing Then Continue For
                    est = ""
                    If Not evt.EvGroup Is Nothing Then
                        If evt.EvGroup.Group Is Nothing Then evt.EvGroup.Group = ""
                        If String.IsNullOrEmpty(evt.EvGroup.Group.Trim) Then
                            est = "(No Group Name) "
                        Else
                            est = evt.EvGroup.Group & " "
                        End If
                    Else
                        est = "(No Group Name) "
                    End If
                    If evt.Name Is Nothing Then evt.Name = "Unnamed Event " & evt.evRef.ToString
                    est &= evt.Name

                    ' Same de-duplication as in event_list, so both lists come out in the same
                    ' order.
                    If esl.ContainsKey(est) Then
                        Do
                            est = est & "__" & evt.evRef.ToString
                        Loop While esl.ContainsKey(est)
                    End If
                    Try
                        esl.Add(est, evt)
                    Catch ex As Exception

                    End Try
                Next

                For i = 0 To (esl.Count - 1)
                    evt = DirectCast(esl.GetByIndex(i), Classes.EventClass)
                    If evt Is Nothing Then Continue For
                    est = ""
                    If Not evt.EvGroup Is Nothing Then
                        If evt.EvGroup.Group Is Nothing Then evt.EvGroup.Group = ""
                        If String.IsNullOrEmpty(evt.EvGroup.Group.Trim) Then
                            est = "(No Group Name) "
                        Else
                            est = evt.EvGroup.Group & " "
                        End If
                    Else
                        est = "(No Group Name) "
                    End If
                    If evt.Name Is Nothing Then evt.Name = "Unnamed Event"
                    est &= evt.Name
                    dl.AddItem(est, evt.evRef.ToString, IIf(evt.evRef = evRef_Remove, True, False))
                Next

                stb.Append("Select Event: " & dl.Build)
            Else
                ' With no events, no dropdown is written, so a later post holds no EventChoice and
                ' evRef_Remove stays as it was.
                stb.Append(HTML_Font(, , "event_Txt_Error") & "(There are no events configured in the system.)</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message)
            stb.Append("Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim stb As New StringBuilder
        Dim nvc As NameValueCollection
        Dim sKey As String
        Dim sValue As String
        Dim ctrl As EventWebControlInfo

        Dim evt As Classes.EventClass = Nothing

        Try
            ' Data is the posted form as a query string; each key is a control name and each value
            ' the chosen item.
            nvc = System.Web.HttpUtility.ParseQueryString(Data)
            If Not nvc Is Nothing Then
                If nvc.Count > 0 Then
                    For iPostKey As Integer = 0 To nvc.Count - 1
                        sKey = nvc.GetKey(iPostKey)
                        sValue = nvc.Item(sKey).Trim

                        If StringIsNullOrEmpty(sKey) Then Continue For
                        ' The "id" key is skipped and is not treated as one of this action's
                        ' controls.
                        If sKey.Trim = "id" Then Continue For
                        ' Only control names that decode and carry this ActionID are handled, so
                        ' fields of other triggers or actions posted on the same page are ignored.
                        ctrl = Util_Get_Control_Info(sKey.Trim)

                        If ctrl.Decoded = False Then
                            Continue For
                        End If

                        If ctrl.TriggerORActionID <> ActionID Then
                            Continue For
                        End If

                        'these are our action controls for this function
                        Select Case ctrl.Name_or_ID
                            Case "EventChoice"
                                Dim i As Integer = -1
                                'set the value to the selected value IF this trigger is selected and this control has a selected value
                                Try
                                    ' Val reads the leading number: "57" gives 57, and the blank
                                    ' entry's "-1" gives -1. A blank choice therefore fails the i
                                    ' > 0 test and keeps the previous selection rather than
                                    ' clearing it.
                                    i = CInt(Val(sValue.Trim))
                                Catch
                                    i = -1
                                End Try
                                If i > 0 Then
                                    evt = Nothing
                                    Try
                                        evt = EventManager.GetEvent(i)
                                    Catch ex As Exception
                                        evt = Nothing
                                    End Try
                                    ' A reference is stored only if EventManager still returns
                                    ' that event; any other value leaves evRef_Remove unchanged.
                                    If evt IsNot Nothing Then
                                        evRef_Remove = i
                                    End If
                                End If
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed EVENT Action/Process Post UI: " & ex.Message)
            stb.Append("Exception in Remove Delayed EVENT Action/Process Post UI: " & ex.Message)
        End Try
        ' Empty on success; when an exception occurs, it holds the same error text that is written
        ' to the log.
        Return stb.ToString
    End Function


    Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        'returns a display string for the Action
        Dim ret As New StringBuilder("")
        Dim evt As Classes.EventClass = Nothing

        Try
            ' Shows one of three texts: no selection, the selected event's name, or an error when
            ' the stored reference no longer resolves to an event.
            If evRef_Remove < 1 Then
                ret.Append(HTML_Font(, , "event_Txt_Error") & "(No Event Has Been Selected)</font>")
            Else
                evt = Nothing
                Try
                    evt = EventManager.GetEvent(evRef_Remove)
                Catch ex As Exception
                    evt = Nothing
                End Try
                If evt IsNot Nothing Then
                    ret.Append("Remove Delayed Execution of Event " & HTML_Font(, , "event_Txt_Selection") & EventName(evt) & "</font>")
                Else
                    ret.Append(HTML_Font(, , "event_Txt_Error") & "(No Event Has Been Selected or the Selected Event Is No Longer in the System)</font>")
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed EVENT Action/Format UI: " & ex.Message)
            ret.Append("Exception in Remove Delayed EVENT Action/Format UI: " & ex.Message)
        End Try
        Return ret.ToString
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        ' This action stores no device, so it never reports a device reference.
        Return False
    End Function
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        ' The voice command and phone line are not used; both overloads behave the same.
        Return Handle()
    End Function
    ''' <summary>
    ''' Stops the delayed runs (mdlActions' DelayedEvent threads) of the event evRef_Remove that are still waiting.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        ' With no event selected, nothing is cancelled and the result is False.
        If evRef_Remove < 1 Then Return False
        ' Passes a one-element array holding the event's name, and the result of
        ' CancelEventThreads becomes the result of Handle.
        Return CancelEventThreads("DelayedEvent", {EventName(evRef_Remove)})
    End Function

End Class
End Namespace
