Imports System.Text
Imports System.Web
Imports Newtonsoft.Json

Namespace Classes
    ''' <summary>
    ''' Action that speaks a text (after its replacement variables) on the speaker client named by SpeakHost
    ''' ("host:instance"), or on all of them when it is blank; audio_wait holds up the event until it is spoken.
    ''' </summary>
    <Serializable()> Public Class EvACT_SPEAK
        Implements EvAct_BASE

        ''' <summary>
        ''' Event reference exposed through evRef; Handle passes it to EventName when it logs the
        ''' warning that no speaker client is connected.
        ''' </summary>
        Private mvarevref As Integer
        ''' <summary>
        ''' Backing field for Action_Order; nothing in this class reads it except that property.
        ''' </summary>
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Short

        Public SpeakText As String = ""
        ''' <summary>
        ''' Empty selects every speaker client; otherwise it holds the text that SCString produces
        ''' for one client, which Handle turns back into a client with SCStringDecode.
        ''' </summary>
        Public SpeakHost As String = ""
        ''' <summary>
        ''' Passed unchanged as the last argument of every SpeakerClient.Speak call that Handle
        ''' makes.
        ''' </summary>
        Public audio_wait As Boolean

        ''' <summary>
        ''' Bit set of evActMISC flags, read and written through MiscCheck, Misc_Set, Misc_Clear and
        ''' the Misc property; ActionConfigured also writes the ACTION_CONFIGURED bit here.
        ''' </summary>
        Private mvar_aMisc As UInt32
        Private mvarActionAdvanced As Boolean
        Private mvarEnabled As Boolean
        Dim mvarMessage As String = ""

        <JsonIgnore()>
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
            Get
                ' Repairs a null backing field on read, so callers of UIMessage never receive
                ' Nothing even if the field was left null.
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

        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                Return "Speak"
            End Get
        End Property

        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            ' True when any one of the bits in CheckMisc is set, not only when all are; a mask
            ' that combines two flags, with only one of them set, still returns True.
            If (mvar_aMisc And CheckMisc) <> 0 Then Return True Else Return False
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            ' OR-ing the flag in leaves every other bit as it was, and setting a flag that is
            ' already set changes nothing.
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            ' Masks out only the bits of Misc; clearing a flag that is not set leaves the value
            ' unchanged.
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInt32)
                mvar_aMisc = Value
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

        ''' <summary>
        ''' With Newtonsoft's IgnoreAndPopulate, an order of 0 is left out when writing JSON, and a
        ''' missing order is filled in as 0 when reading.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property

        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_SPEAK
            End Get
        End Property

        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                ' Always reports advanced mode; the setter below discards whatever is assigned.
                Return True
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Property Enabled As Object Implements EvAct_BASE.Enabled
            Get
                Return mvarEnabled
            End Get
            Set(value As Object)
                ' CBool turns Nothing into False and throws InvalidCastException for a value it
                ' cannot convert, such as a non-Boolean string.
                mvarEnabled = CBool(value)
            End Set
        End Property

        ''' <summary>
        ''' Configured once there is a text to speak; reading it sets or clears ACTION_CONFIGURED.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim ret As Boolean = Not StringIsNullOrEmpty(SpeakText)
                If ret Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return ret
            End Get
        End Property

        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New StringBuilder
            Try
                ' The control name is "SpeakText" followed by sUnique; ProcessPostUI matches the
                ' decoded Name_or_ID against the same literal, so the prefixes here and the Case
                ' labels there must change together.
                Dim tb As New clsJQuery.jqTextBox("SpeakText" & sUnique, "text", SpeakText, "Events", 60, True)
                stb.Append("Speak: " & tb.Build & "<br>" & vbCrLf)

                Dim dl As New clsJQuery.jqDropList("SpeakHost" & sUnique, "Events", True)
                ' The "all clients" entry posts the value "", and ProcessPostUI stores that as an
                ' empty SpeakHost; it is pre-selected only when SpeakHost is empty.
                dl.AddItem("(All Speaker Clients)", "", StringIsNullOrEmpty(SpeakHost))
                Dim bFound As Boolean = StringIsNullOrEmpty(SpeakHost)
                For Each sc As clsSpeakerClientInfo In GetSpeakerClientList()
                    If sc Is Nothing Then Continue For
                    ' Clients are matched to the stored host by comparing their SCString text, so
                    ' a stored value only matches a client whose SCString output is identical.
                    If SCString(sc) = SpeakHost Then bFound = True
                    ' Each listed client uses its SCString text as both its caption and its posted
                    ' value, so selecting it stores exactly that text in SpeakHost.
                    dl.AddItem(SCString(sc), SCString(sc), SCString(sc) = SpeakHost)
                Next
                ' A client that is not connected now stays selectable.
                If Not bFound Then dl.AddItem(SpeakHost, SpeakHost, True)
                ' AddNBSP(4) only adds spacing between the host list and the checkbox that
                ' follows.
                stb.Append("On: " & dl.Build & AddNBSP(4))

                ' Named "AudioWait" plus sUnique to match the "AudioWait" case in ProcessPostUI.
                Dim cb As New clsJQuery.jqCheckBox("AudioWait" & sUnique, "", "Events", True, True)
                cb.checked = audio_wait
                stb.Append(cb.Build & " Wait for the speaking to finish before continuing.")
            Catch ex As Exception
                ' On failure the error is logged and also returned inside the markup, after
                ' whatever controls were already appended.
                WriteMon("Error", "Exception in (Speak Action)/Build UI: " & ex.Message)
                stb.Append("Exception in (Speak Action)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            ' Empty post data changes nothing and reports no message.
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim collection As Specialized.NameValueCollection
            Dim stb As New StringBuilder
            Dim name As String
            Dim value As String
            Dim ctrl As EventWebControlInfo
            Try
                ' ParseQueryString URL-decodes the keys and values, so the stored text is the
                ' decoded form of what was posted.
                collection = HttpUtility.ParseQueryString(Data)
                If collection Is Nothing Then Exit Try
                If collection.Count < 1 Then Exit Try

                For IDX As Integer = 0 To collection.Count - 1
                    name = collection.GetKey(IDX)
                    value = collection.Item(name).Trim
                    If StringIsNullOrEmpty(name) Then Continue For
                    ' The "id" field belongs to the form itself, not to any control of this
                    ' action.
                    If name.Trim = "id" Then Continue For
                    ctrl = Util_Get_Control_Info(name.Trim)
                    If Not ctrl.Decoded Then Continue For
                    ' Only fields whose decoded control info names this ActionID are applied;
                    ' fields for other actions on the same page are skipped.
                    If ctrl.TriggerORActionID <> ActionID Then Continue For

                    Select Case ctrl.Name_or_ID
                        Case "SpeakText"
                            SpeakText = value
                        Case "SpeakHost"
                            SpeakHost = value
                        Case "AudioWait"
                            ' Only the literals "checked" and "unchecked", in any letter case,
                            ' change audio_wait; any other value leaves the stored setting as it
                            ' was.
                            If value.ToLower = "checked" Then
                                audio_wait = True
                            ElseIf value.ToLower = "unchecked" Then
                                audio_wait = False
                            End If
                    End Select
                Next
            Catch ex As Exception
                WriteMon("Error", "Exception in (Speak Action)/Process Post UI: " & ex.Message)
                stb.Append("Exception in (Speak Action)/Process Post UI: " & ex.Message)
            End Try
            ' Returns "" on success; otherwise it returns the exception text, which is also
            ' logged.
            Return stb.ToString
        End Function

        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            ' Returns the same text as FormatUI.
            Return FormatUI()
        End Function

        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder
            Try
                If StringIsNullOrEmpty(SpeakText) Then
                    ' Shown when SpeakText is empty, the same case in which ActionConfigured is
                    ' False.
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(Nothing to speak has been entered)</font>")
                Else
                    ' Text and host are HTML-encoded, so markup typed by the user is displayed
                    ' literally instead of being rendered.
                    stb.Append("Speak " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(SpeakText) & "</font>")
                    If StringIsNullOrEmpty(SpeakHost) Then
                        stb.Append(" on all speaker clients")
                    Else
                        stb.Append(" on " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(SpeakHost) & "</font>")
                    End If
                    ' This suffix is added only when a text exists, because the empty case above
                    ' returns the error message alone.
                    If audio_wait Then stb.Append(" and wait until it has been spoken")
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in (Speak Action)/Format UI: " & ex.Message)
                stb.Append("Exception in (Speak Action)/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            ' Returns False for every dvRef, since this action stores no device reference.
            Return False
        End Function
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            ' The voice command and phone line are ignored; both overloads run the same speak
            ' logic.
            Return Handle()
        End Function
        ''' <summary>
        ''' The text, after its replacement variables, goes to each speaker client that SpeakHost names.
        ''' </summary>
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle
            ' Replacement variables are expanded on every run, so each time the event fires it
            ' speaks the values current at that moment.
            Dim sText As String = ReplacementVariables(SpeakText)
            Dim targets As New List(Of clsSpeakerClientInfo)
            ' An empty SpeakHost passes an empty target list to SpeakerClientsFor, while a set
            ' host passes a one-element list with its decoded client.
            If Not StringIsNullOrEmpty(SpeakHost) Then targets.Add(SCStringDecode(SpeakHost))
            Dim clients As List(Of clsSpeakerClientInfo) = SpeakerClientsFor(targets)
            ' When no client matches, nothing is spoken, a warning naming the event and host is
            ' logged, and the action reports failure by returning False.
            If clients.Count = 0 Then
                WriteMon("Warning", "Event " & EventName(evRef) & " could not speak, no speaker client " & SpeakHost & " is connected.")
                Return False
            End If
            For Each sc As clsSpeakerClientInfo In clients
                WriteMon("Speaker", SCString(sc) & ": " & sText)
                ' Clients are sent the text one after another, in the order the list returns them.
                SpeakerClient.Speak(sc.Host, sc.Instance, sText, audio_wait)
            Next
            ' Returns True once Speak has been called for every client; results from Speak are not
            ' examined.
            Return True
        End Function

    End Class
End Namespace
