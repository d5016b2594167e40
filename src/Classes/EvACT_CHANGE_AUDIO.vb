' Configures and runs an event action that pauses, resumes, mutes or unmutes audio on speaker
' clients. The event editor calls BuildUI to render a drop list of the four CHANGE_AUDIO_EVENT
' values plus a speaker client picker. It then calls ProcessPostUI to read the posted form back
' into mvarAudioEvent and SCList, and FormatUI turns the same state into a summary sentence. At
' run time Handle sends the chosen event's name to each client resolved from SCList, where an
' empty or Nothing SCList stands for all clients. AddDestination fills SCList from code, either
' with a client object or with a comma-separated text list.
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

Namespace Classes
<Serializable>
Public Class EvACT_CHANGE_AUDIO
    Implements EvAct_BASE
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Target clients; empty means every speaker client. Data serialized without this field
    ''' deserializes with it as Nothing, so the methods here create the list on demand before adding
    ''' to it.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public SCList As List(Of clsSpeakerClientInfo)
    ''' <summary>
    ''' Bit set of evActMISC flags, read and changed through MiscCheck, Misc_Set and Misc_Clear or
    ''' replaced whole through Misc.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarEnabled As Boolean
    ''' <summary>
    ''' Values start at 1, so a freshly created action (0) has no event chosen; ActionConfigured and
    ''' the editor drop list rely on the 1 to 4 range, and the drop list posts these numbers as
    ''' text.
    ''' </summary>
    Public Enum CHANGE_AUDIO_EVENT
        PAUSE_AUDIO = 1
        RESUME_AUDIO = 2
        MUTE_AUDIO = 3
        UNMUTE_AUDIO = 4
    End Enum

    Private mvarAudioEvent As CHANGE_AUDIO_EVENT
    ''' <summary>
    ''' Records whether the last assignment through AudioEvent or ProcessPostUI was a defined enum
    ''' value; an undefined value clears it without changing mvarAudioEvent.
    ''' </summary>
    Private mvarAudioEventSet As Boolean = False
    Public Sub New()
    End Sub

    Private mvarMessage As String = ""
    <JsonIgnore()>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            ' Keeps the getter from ever returning Nothing, even after deserialization leaves the
            ' field unset.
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
    ''' <summary>
    ''' Emptying the list makes the action target all clients again; an existing list is cleared in
    ''' place rather than replaced.
    ''' </summary>
    Public Sub SCListReset()
        Try
            If SCList Is Nothing Then
                SCList = New List(Of clsSpeakerClientInfo)
            Else
                SCList.Clear()
            End If
        Catch ex As Exception

        End Try
    End Sub

#Disable Warning BC42107 ' Property doesn't return a value on all code paths
    ''' <summary>
    ''' Builds "host:instance" from both sides and compares them with case-sensitive ordinal
    ''' equality. With no match the getter falls off the end and returns the Boolean default, False;
    ''' a Nothing SCList makes the loop throw, and the empty Catch gives the same False.
    ''' </summary>
    Default Public Property IsSpeakerSelected(ByVal host As String, ByVal instance As String) As Boolean
        Get
            Try
                For Each sc As clsSpeakerClientInfo In SCList
                    If sc Is Nothing Then Continue For
                    If sc.Host & ":" & sc.Instance = host & ":" & instance Then
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
        End Get
        Set(value As Boolean)
        End Set
    End Property
#Enable Warning BC42107 ' Property doesn't return a value on all code paths
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Change the System's Audio Output"
        End Get
    End Property
    Public Overloads Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True when any bit of CheckMisc is set, not only when all of them are.
        If (mvar_aMisc And CheckMisc) <> 0 Then Return True Else Return False
    End Function
    Public Overloads Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Overloads Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Not Misc masks off only the given bits, e.g. flags 0b0110 cleared with 0b0010 leave
        ' 0b0100.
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
    ''' With IgnoreAndPopulate, Json.NET leaves the property out when it is 0 and fills in 0 when it
    ''' is missing from the JSON.
    ''' </summary>
    <ComponentModel.DefaultValue(0)>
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
            Return ACTION_TYPE.ACTION_CHANGE_AUDIO
        End Get
    End Property

    Public Overloads Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Reports True whatever was assigned, since the setter stores nothing.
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
            ' CBool accepts Booleans, numbers (non-zero is True) and strings such as "True";
            ' anything it cannot convert throws from this setter.
            mvarEnabled = CBool(value)
        End Set
    End Property
    Public Overloads ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim ret As Boolean = False

            ' Reads the field directly because audio_value can store numbers outside the enum,
            ' e.g. 7 gives False here.
            If mvarAudioEvent >= 1 And mvarAudioEvent <= 4 Then
                ret = True
            End If

            ' Each read of this property also brings the ACTION_CONFIGURED bit in Misc into line
            ' with the result.
            If ret = True Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return ret
        End Get

    End Property

    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New StringBuilder
        Try
            Dim dl As New clsJQuery.jqDropList("AudioEventSelect" & sUnique, "Events", True)
            ' A new action holds 0, which is not defined, so a preselected placeholder with value
            ' "0" is added; posting it back leaves the event unchanged in ProcessPostUI.
            If Not [Enum].IsDefined(GetType(CHANGE_AUDIO_EVENT), mvarAudioEvent) Then dl.AddItem("(Select Audio Action)", "0", True)
            dl.AddItem("Pause the audio output", CInt(CHANGE_AUDIO_EVENT.PAUSE_AUDIO).ToString, mvarAudioEvent = CHANGE_AUDIO_EVENT.PAUSE_AUDIO)
            dl.AddItem("Resume the audio output", CInt(CHANGE_AUDIO_EVENT.RESUME_AUDIO).ToString, mvarAudioEvent = CHANGE_AUDIO_EVENT.RESUME_AUDIO)
            dl.AddItem("Mute the audio", CInt(CHANGE_AUDIO_EVENT.MUTE_AUDIO).ToString, mvarAudioEvent = CHANGE_AUDIO_EVENT.MUTE_AUDIO)
            dl.AddItem("Unmute the audio", CInt(CHANGE_AUDIO_EVENT.UNMUTE_AUDIO).ToString, mvarAudioEvent = CHANGE_AUDIO_EVENT.UNMUTE_AUDIO)
            sb.Append(dl.Build)
            ' No client chosen means all speaker clients.
            sb.Append(" on " & SpeakerClientSelect("SpeakerClients" & sUnique, SCList))
        Catch ex As Exception
            WriteMon("Error", "Exception in (Change Audio Action)/Build UI: " & ex.Message)
            sb.Append("Exception in (Change Audio Action)/Build UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Takes in POST data from the HTML UI, processes it and returns: 
    '''   - An empty string if there were no errors
    '''   - An error message if an exception occurred
    ''' </summary>
    ''' <param name="Data">The query string (POST data) encoded in standard URL format</param>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' An empty post changes nothing and reports no error.
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim collection As Specialized.NameValueCollection
        Dim sb As New StringBuilder
        Dim pair As String()
        Dim name As String
        Dim value As String
        Dim ctrl As EventsPageBuilder.EventWebControlInfo
        Dim aTemp As New List(Of clsSpeakerClientInfo)
        Dim doSHortcut As Boolean = False
        Try

            ' ParseQueryString URL-decodes the post; each key is a control name that
            ' Util_Get_Control_Info splits into the control's name and the ID of the trigger or
            ' action it belongs to.
            collection = HttpUtility.ParseQueryString(Data)
            If collection Is Nothing Then Exit Try
            If collection.Count <= 0 Then Exit Try

            For IDX As Integer = 0 To collection.Count - 1
                name = collection.GetKey(IDX)
                value = collection.Item(name).Trim
                If StringIsNullOrEmpty(name) Then Continue For
                If name.Trim = "id" Then Continue For
                ctrl = Util_Get_Control_Info(name.Trim)
                If Not ctrl.Decoded Then
                    Continue For
                End If
                ' The page can carry controls for several actions, so only keys for this action's
                ' ID are applied.
                If ctrl.TriggerORActionID <> ActionID Then Continue For

                Select Case ctrl.Name_or_ID
                    Case "SpeakerClients"
                        If value IsNot Nothing AndAlso Not String.IsNullOrEmpty(value.Trim) Then

                            ' The picker posts a pipe-separated list; items SCStringDecode cannot
                            ' decode come back as Nothing and are dropped.
                            pair = Split(value, "|")
                            If pair IsNot Nothing AndAlso pair.Length > 0 Then
                                Dim tSC As clsSpeakerClientInfo
                                For Each item In pair
                                    tSC = SCStringDecode(item)
                                    If tSC Is Nothing Then Continue For
                                    If item.Contains(":") = False Then doSHortcut = True
                                    aTemp.Add(tSC)

                                Next
                            End If
                        End If
                        ' SCList is replaced whole, including when nothing was posted, which
                        ' clears it and so targets all clients.
                        If SCList Is Nothing Then
                            SCList = New List(Of clsSpeakerClientInfo)
                        Else
                            SCList.Clear()
                        End If
                        For Each item As clsSpeakerClientInfo In aTemp
                            If item Is Nothing Then Continue For
                            SCList.Add(item)
                        Next


                    Case "AudioEventSelect"
                        If Not StringIsNullOrEmpty(value) Then
                            ' Example: "3" converts to 3 and selects MUTE_AUDIO; the placeholder
                            ' "0" is not defined, so the flag is cleared and the previous event
                            ' stays.
                            If IsNumeric(value) Then
                                Dim avalue As Integer
                                Try
                                    ' Val reads leading digits only, and Convert.ToInt32 rounds
                                    ' the Double; a number too large for Int32 throws and becomes
                                    ' -1, which fails the IsDefined test below.
                                    avalue = Convert.ToInt32(Val(value.Trim))
                                Catch ex As Exception
                                    avalue = -1
                                End Try
                                If [Enum].IsDefined(GetType(CHANGE_AUDIO_EVENT), avalue) Then
                                    AudioEvent = CType(avalue, CHANGE_AUDIO_EVENT)
                                    mvarAudioEventSet = True
                                Else
                                    mvarAudioEventSet = False
                                End If
                            End If
                        End If

                End Select

            Next
        Catch ex As Exception
            WriteMon("Error", "Exception in (Change Audio Action)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in (Change Audio Action)/Process Post UI: " & ex.Message)
        End Try
        ' Empty unless an exception was caught, in which case it holds the error text shown to the
        ' user.
        Return sb.ToString
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sb As New StringBuilder
        Dim first As Boolean

        Try
            ' Named clients get the "on speaker clients:" wording followed by the list; an empty
            ' list gets the "all speaker clients" wording.
            If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                Select Case AudioEvent
                    Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                        sb.Append("Mute the audio on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                        sb.Append("Unmute the audio on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                        sb.Append("Pause the audio output on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                        sb.Append("Resume the audio output on speaker clients: ")
                    Case Else
                        ' With clients chosen but no defined event, an error note styled
                        ' event_Txt_Error stands in for the verb.
                        sb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Audio Control Action Selected)</font>")
                End Select

                ' first turns True once a client has been written; each later client starts on a
                ' new line after the indent from AddNBSP(57).
                first = False
                If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                    For Each item In SCList
                        If item Is Nothing Then Continue For
                        If Not first Then
                            sb.Append(HTML_Font("", "", "event_Txt_Selection"))
                            sb.Append(SCString(item))
                            sb.Append("</font>")
                            first = True
                        Else
                            sb.Append("<br>" & vbCrLf & AddNBSP(57))
                            sb.Append(HTML_Font("", "", "event_Txt_Selection"))
                            sb.Append(SCString(item))
                            sb.Append("</font>")
                        End If

                    Next
                End If

            Else
                ' There is no Case Else here, so with no clients and no defined event the summary
                ' is an empty string.
                Select Case AudioEvent
                    Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                        sb.Append("Mute the audio on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                        sb.Append("Unmute the audio on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                        sb.Append("Pause the audio output on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                        sb.Append("Resume the audio output on all speaker clients." & vbCrLf)
                End Select
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Change Audio Action)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in (Change Audio Action)/Format UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        ' The action refers to speaker clients only, never to devices, so no device reference
        ' matches.
        Return False
    End Function
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Return Handle()
    End Function
    ''' <summary>
    ''' Sends AudioEvent to each connected speaker client in SCList, or to all of them when the list is empty.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        ' Guards against 0 or a number stored through audio_value, so no undefined command is
        ' sent.
        If Not [Enum].IsDefined(GetType(CHANGE_AUDIO_EVENT), AudioEvent) Then Return False
        Dim clients As List(Of clsSpeakerClientInfo) = SpeakerClientsFor(SCList)
        For Each sc As clsSpeakerClientInfo In clients
            WriteMon("Speaker", SCString(sc) & ": " & AudioEvent.ToString)
            ' The command is the enum member's name, e.g. "PAUSE_AUDIO".
            SpeakerClient.Audio(sc.Host, sc.Instance, AudioEvent.ToString)
        Next
        ' False when SpeakerClientsFor resolves no clients, even though the event was valid.
        Return clients.Count > 0
    End Function
    ''' <summary>
    ''' Integer view of the event for callers outside the enum. The setter stores any number
    ''' unchecked and leaves mvarAudioEventSet alone; e.g. 7 is kept, ActionConfigured then reads
    ''' False and Handle returns False.
    ''' </summary>
    Public Property audio_value() As Integer
        Get
            Return CInt(mvarAudioEvent)
        End Get
        Set(Value As Integer)
            mvarAudioEvent = CType(Value, CHANGE_AUDIO_EVENT)

        End Set
    End Property
    Public Property AudioEvent() As CHANGE_AUDIO_EVENT
        Get
            Return mvarAudioEvent
        End Get
        Set(ByVal Value As CHANGE_AUDIO_EVENT)
            ' An undefined value keeps the previous event and only clears mvarAudioEventSet.
            If [Enum].IsDefined(GetType(CHANGE_AUDIO_EVENT), Value) Then
                mvarAudioEvent = Value
                mvarAudioEventSet = True
            Else
                mvarAudioEventSet = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates SCList when it is Nothing, then adds the client.
    ''' </summary>
    Public Overloads Sub AddDestination(sClient As clsSpeakerClientInfo)
        Try
            Try
                If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
                ' Appends without a duplicate check; a Nothing argument is stored as is, and the
                ' loops in IsSpeakerSelected and FormatUI skip Nothing items.
                SCList.Add(sClient)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Parses text entries into SCList, appending to what is already there. Example:
    ''' "pc1:Default:HST, pc2" adds pc1/Default with HSTouch True and pc2 with instance "*".
    ''' </summary>
    Public Overloads Sub AddDestination(sDest As String)
        Dim tSC As clsSpeakerClientInfo


        If String.IsNullOrEmpty(sDest) Then Exit Sub
        If String.IsNullOrEmpty(sDest.Trim) Then Exit Sub
        Dim aTemp As New List(Of String)
        ' Comma parts that are empty or whitespace are dropped before parsing.
        If sDest.Contains(",") Then
            Dim a As String() = Split(sDest, ",")
            If a Is Nothing Then Exit Sub
            For Each item In a
                If item Is Nothing Then Continue For
                If String.IsNullOrEmpty(item.Trim) Then Continue For
                aTemp.Add(item)
            Next
        Else
            aTemp.Add(sDest)
        End If
        If aTemp Is Nothing Then Exit Sub
        If aTemp.Count < 1 Then Exit Sub
        If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
        For Each item In aTemp
            If item Is Nothing Then Continue For
            If String.IsNullOrEmpty(item.Trim) Then Continue For
            ' Entry form is host:instance with an optional third part; "hst" in any case sets
            ' HSTouch, and parts after the third are ignored.
            If item.Contains(":") Then
                Dim tstr() As String = Split(item, ":")
                If tstr.Length < 2 Then Exit Sub
                tSC = New clsSpeakerClientInfo
                tSC.Host = tstr(0).Trim
                tSC.Instance = tstr(1).Trim
                If tstr.Length > 2 Then
                    If tstr(2).Trim.ToLower = "hst" Then tSC.HSTouch = True
                End If
                SCList.Add(tSC)
            Else
                tSC = New clsSpeakerClientInfo
                tSC.Host = item.Trim
                ' A host without an instance gets "*" as its instance.
                tSC.Instance = "*"
                SCList.Add(tSC)
            End If


        Next
    End Sub
End Class
End Namespace
