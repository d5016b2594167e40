' Implements an event trigger that fires on speech recognition, in one of two modes: a specific
' phrase heard from a microphone (subtype 1, with raw 2 and 3 folded into it), or any phrase from
' a chosen set of speaker clients (subtype 4, with raw 5 folded into it). For editing, BuildUI
' renders the controls for the current mode, ProcessPostUI parses the posted form back into
' VoiceCommand, SCList and the confirm flag, and FormatUI renders a read-only HTML summary.
' Boolean options such as confirm and configured live as bits in one UInteger, read and written
' only through Misc, Misc_Set and Misc_Clear. Changing the subtype or the phrase asks Global_Utils
' to rebuild the voice command set. At recognition time, the phrase-based TriggerTrue overload
' decides whether an utterance matches this trigger.
Imports System.ComponentModel
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Text

Namespace Classes
<Serializable()>
Public Class EvTrig_VOICE_REC
    Implements EvTrig_BASE
    ''' <summary>
    ''' Backing for UIMessage; both the getter and the setter turn Nothing into an empty string, so
    ''' callers never receive Nothing.
    ''' </summary>
    Private mvarMessage As String = ""
    ''' <summary>
    ''' ProcessPostUI only accepts posted fields whose decoded group ID equals this value.
    ''' </summary>
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' When True, SubTriggerName returns an empty string whatever the subtype.
    ''' </summary>
    Private mvarCondition As Boolean
    Private mvarRef As Integer
    ''' <summary>
    ''' Holds the evTrigMISC flags as OR-ed bits, for example VOICE_CONFIRM and TRIGGER_CONFIGURED.
    ''' </summary>
    Private mvarTrigMISC As UInteger
    ''' <summary>
    ''' Can still hold a raw 2, 3 or 5 until the TriggerSubType getter rewrites it;
    ''' TriggerConfigured, FormatUI and TriggerTrue read this field directly, so they must handle
    ''' those raw values too.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    ''' <summary>
    ''' The phrase for subtype 1; TriggerTrue lowercases it before matching, and setting subtype 4
    ''' empties it.
    ''' </summary>
    Public VoiceCommand As String = ""
    Public VoiceCommandType As Enums.enumVCMDType
    ''' <summary>
    ''' Speaker clients for subtype 4; ProcessPostUI replaces the whole list on each post of the
    ''' SpeakerClients field.
    ''' </summary>
    Private SCList As New List(Of clsSpeakerClientInfo)

    Public Function VRConfirm() As Boolean
        ' True when the VOICE_CONFIRM bit is set; BuildUI uses it to pre-check the Confirm box.
        Return Me.Misc(evTrigMISC.VOICE_CONFIRM)
    End Function
    Public Sub SetVRConfirm(value As Boolean)
        If value Then
            Misc_Set(evTrigMISC.VOICE_CONFIRM)
        Else
            Misc_Clear(evTrigMISC.VOICE_CONFIRM)
        End If
    End Sub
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
    ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return False
        End Get
    End Property
    ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return True
        End Get
    End Property
    Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            ' Reading the property also writes the normalized value back into the field, so a
            ' stored 2 or 3 becomes 1 and a stored 5 becomes 4 on the first read.
            If mvarTriggerSubType = 2 Or mvarTriggerSubType = 3 Then mvarTriggerSubType = 1
            'shift this to more logical layout
            If mvarTriggerSubType = 5 Then mvarTriggerSubType = 4
            Return mvarTriggerSubType
        End Get
        Set(value As Integer)

            ' The incoming value is normalized before the comparison: setting 3 while the field
            ' already holds 1 gives bChanged False, so no rebuild happens.
            If value = 2 Or value = 3 Then value = 1
            If value = 5 Then value = 4
            ' The comparison is against the raw field, so setting 1 while the field still holds a
            ' raw 2 counts as a change.
            Dim bChanged As Boolean = Not value = mvarTriggerSubType
            mvarTriggerSubType = value
            Select Case value
                Case 1, 2, 3
                    VoiceCommandType = Enums.enumVCMDType.Text
                Case 4
                    VoiceCommandType = Enums.enumVCMDType.Text
                    ' Subtype 4 matches any phrase, so the stored phrase is dropped.
                    VoiceCommand = ""
                Case Else
                    'DO NOTHING

            End Select
            ' Voice commands are rebuilt only on a real change. Any failure is ignored.
            If bChanged Then
                Try
                    Global_Utils.CreateVoiceCommands()
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property
    ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            ' Only subtypes 1 and 4 have names; SubTriggerName returns an empty string for every
            ' other number.
            Return 4
        End Get
    End Property
    ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' -1 makes the indexed overload use the current raw subtype instead of an explicit
            ' index.
            Return SubTriggerName(-1)
        End Get
    End Property
    ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get

            If mvarCondition Then Return ""
            Dim Value As Integer
            If iSubTrig < 0 Then
                Value = mvarTriggerSubType
            Else
                Value = iSubTrig
            End If
            Select Case Value
                Case 1
                    Return "A Specific Phrase was Recognized"
                Case 4
                    Return "Any Phrase was Recognized Coming from a Specific Microphone"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            Dim bResult As Boolean = True
            If Not [Enum].IsDefined(GetType(Enums.enumVCMDType), VoiceCommandType) Then bResult = False
            ' Legacy 2 and 3 count as phrase mode here and need a non-empty VoiceCommand; 5 is
            ' never configured.
            Select Case mvarTriggerSubType
                Case 1, 2, 3
                    If Global_Utils.StringIsNullOrEmpty(VoiceCommand) Then
                        bResult = False
                    Else
                        bResult = True
                    End If

                Case 4
                    If Not SCList Is Nothing AndAlso SCList.Count > 0 Then
                        bResult = True
                    Else
                        bResult = False
                    End If

                Case 5
                    'not used anymore
                    bResult = False
                Case Else
                    'shouldnt happen
                    bResult = False
            End Select

            ' Reading this property has a side effect: it keeps the TRIGGER_CONFIGURED bit in step
            ' with the result on every read.
            If bResult Then Misc_Set(evTrigMISC.TRIGGER_CONFIGURED) Else Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)

            Return bResult

        End Get
    End Property
    ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
        Get
            Return "A Phrase Was Recognized"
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
    ''' <summary>
    ''' With default 0 and IgnoreAndPopulate, a zero group ID is left out of the JSON and set back
    ''' to 0 when it is missing on load.
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return mvarTriggerGroupID
        End Get
        Set(ByVal Value As Short)
            mvarTriggerGroupID = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvTrig_BASE.evRef
        Get
            Return mvarRef
        End Get
        Set(ByVal Value As Integer)
            mvarRef = Value
        End Set
    End Property
    ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_VOICE_REC
        End Get
    End Property
    <JsonIgnore()> Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(ByVal Value As UInteger)
            mvarTrigMISC = Value
        End Set
    End Property
    Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        ' The AND result converts to True when it is nonzero, so a mask with several bits tests
        ' for any of them; for example, flags 0101 checked against 0100 gives True.
        If (mvarTrigMISC And CheckMisc) Then Return True Else Return False
    End Function
    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' AND NOT removes only the given bits and leaves the others as they are.
        mvarTrigMISC = mvarTrigMISC And Not Misc
    End Sub
    ''' <summary>
    ''' Control IDs end with sUnique so that eventsPageBuilder can decode the group and trigger IDs
    ''' on post; subtypes other than 1 and 4 return empty, with no Confirm box.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New StringBuilder
        Try
            Select Case TriggerSubType
                Case 1
                    Dim tb As New clsJQuery.jqTextBox("Phrase" & sUnique, "text", Me.VoiceCommand, "Events", 40, True)
                    tb.dialogCaption = "Phrase"
                    sb.Append("Phrase: " & tb.Build)
                Case 4
                    sb.Append(Web_UI_Util.SpeakerClientSelect("SpeakerClients" & sUnique, Me.SCList))
                Case Else
                    Return ""
            End Select
            Dim cb As New clsJQuery.jqCheckBox("Confirm" & sUnique, "Confirm before the event runs", "Events", True, True)
            cb.checked = VRConfirm()
            sb.Append("<br>" & cb.Build)
        Catch ex As Exception
            ' Failures are returned inline as text in the markup instead of being thrown to the
            ' page builder.
            sb.Append("Exception building the voice recognition trigger UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function
    Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sErrors As New StringBuilder
        Const sEventError As String = "Exception in Voice Rec Trigger/Process Post UI: "
        Dim col As Collections.Specialized.NameValueCollection
        Dim FieldInfo As eventsPageBuilder.EventWebControlInfo
        Dim Key As String, Value As String
        Dim sClients() As String = Nothing
        Dim NewList As New List(Of clsSpeakerClientInfo)
        Dim SCInfo As clsSpeakerClientInfo
        Dim bOneChanged As Boolean = False
        Dim bRebuildNeeded As Boolean = False
        Try
            ' Data is a URL-encoded form body; each key is a control ID built by BuildUI.
            col = System.Web.HttpUtility.ParseQueryString(Data)
            If col Is Nothing Then Return ""
            If col.Count < 1 Then Return ""

            For i As Integer = 0 To col.Count - 1
                Key = col.GetKey(i)
                Value = col.Item(Key).Trim
                ' Empty keys and the page's own "id" field carry no trigger data and are skipped.
                If Global_Utils.StringIsNullOrEmpty(Key) Then Continue For Else If Key.Trim = "id" Then Continue For
                FieldInfo = eventsPageBuilder.Util_Get_Control_Info(Key.Trim)
                If Not FieldInfo.Decoded Then
                    Continue For
                End If
                ' The same post can hold fields for other triggers, so only those whose group and
                ' trigger IDs both match are processed.
                If Not (FieldInfo.EventTriggerGroupID = mvarTriggerGroupID And FieldInfo.TriggerORActionID = TriggerID) Then Continue For

                Select Case FieldInfo.Name_or_ID
                    Case "SpeakerClients"
                        If Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(Value.Trim) Then
                            ' Entries are pipe-separated; an entry with no ":" was still decoded
                            ' and accepted, and bOneChanged records it so that the user can be
                            ' told it was reformatted.
                            sClients = Split(Value, "|")
                            If Not sClients Is Nothing AndAlso sClients.Length > 0 Then
                                For Each s In sClients
                                    SCInfo = Global_Utils.SCStringDecode(s)
                                    If Not SCInfo Is Nothing Then
                                        If Not s.Contains(":") Then bOneChanged = True
                                        NewList.Add(SCInfo)
                                    End If
                                Next
                            End If
                        End If

                        ' The list is rebuilt even when the posted value is empty, so posting no
                        ' selection clears every client.
                        If Me.SCList Is Nothing Then Me.SCList = New List(Of clsSpeakerClientInfo) Else Me.SCList.Clear()
                        For Each sci In NewList
                            If sci Is Nothing Then Continue For
                            Me.SCList.Add(sci)
                        Next
                    Case "Phrase"
                        If Value Is Nothing Then Value = ""
                        If Me.VoiceCommand Is Nothing Then Me.VoiceCommand = ""
                        ' Only a real change to the phrase schedules the voice command rebuild
                        ' done after the loop.
                        If Not Me.VoiceCommand = Value Then bRebuildNeeded = True
                        Me.VoiceCommand = Value

                    Case "Confirm"
                        ' Values other than checked or unchecked leave the confirm bit as it was.
                        If Value.Trim.ToLower = "checked" Then
                            Misc_Set(evTrigMISC.VOICE_CONFIRM)
                        ElseIf Value.Trim.ToLower = "unchecked" Then
                            Misc_Clear(evTrigMISC.VOICE_CONFIRM)
                        End If
                End Select
            Next
        Catch ex As Exception
            ' Errors are logged to the monitor and also returned to the caller as the result
            ' string.
            Global_Utils.WriteMon("Error", sEventError & ex.Message, "", 0, "HomeSeer", 0, True)

            sErrors.Append(sEventError & ex.Message)
        End Try
        Try
            ' The rebuild runs once after all fields are processed, and it also runs when the loop
            ' failed partway through; its own failures are ignored.
            If bRebuildNeeded Then
                Global_Utils.CreateVoiceCommands()
            End If

        Catch ex As Exception

        End Try
        Dim sResult As String = sErrors.ToString
        If sResult Is Nothing Then sResult = ""
        ' The reformatting notice is returned only when there were no errors, because errors take
        ' priority in the single result string.
        If String.IsNullOrEmpty(sResult) And bOneChanged Then
            sResult = "One or more of your Speaker client entries was modified to be in Host:Instance format."
        End If
        Return sResult
    End Function
    Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sb As New StringBuilder
        Try
            Select Case Me.mvarTriggerSubType
                Case 1, 2, 3
                    sb.Append("The phrase ")
                    ' An empty phrase is shown in error style without quotes; otherwise it is
                    ' quoted and HTML-encoded, for example: The phrase 'Lights on' was recognized.
                    If String.IsNullOrEmpty(Me.VoiceCommand) Then
                        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error"))
                    Else
                        sb.Append("'")
                        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                    End If
                    sb.Append(IIf(String.IsNullOrEmpty(Me.VoiceCommand), "(No Phrase Configured)", System.Web.HttpUtility.HtmlEncode(Me.VoiceCommand)))
                    sb.Append("</font>")
                    If Not String.IsNullOrEmpty(Me.VoiceCommand) Then sb.Append("'")
                    sb.Append(" was recognized.")
                Case 4
                    sb.Append("Any phrase was recognized coming from speaker clients ")
                    If Not Me.SCList Is Nothing AndAlso Me.SCList.Count > 0 Then
                        Dim bAddedOne As Boolean = False
                        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                        ' A single null entry is reported as bad data, while in a longer list null
                        ' entries are skipped and the rest are joined with commas.
                        If Me.SCList.Count = 1 Then
                            If Not Me.SCList.Item(0) Is Nothing Then
                                sb.Append(Global_Utils.SCString(Me.SCList.Item(0)))
                            Else
                                sb.Append("</font>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Bad Speaker Client Data)")
                            End If
                        Else
                            For Each sci In Me.SCList
                                If sci Is Nothing Then Continue For
                                If Not bAddedOne Then
                                    bAddedOne = True
                                    sb.Append(Global_Utils.SCString(sci))
                                Else
                                    sb.Append(", " & Global_Utils.SCString(sci))
                                End If
                            Next
                        End If
                        sb.Append("</font>")
                    Else
                        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Speaker Clients Selected)</font>")
                    End If
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            sb.Append("Exception formatting display of voice recognition trigger: " & ex.Message)
        End Try
        Return sb.ToString
    End Function
    <DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
        Get
            Return mvarCondition
        End Get
        Set(ByVal Value As Boolean)
            mvarCondition = Value
        End Set
    End Property
    Public Sub ClearClientList()
        ' Recreates the list if it is Nothing so that later Add calls have a list to append to.
        If Me.SCList Is Nothing Then Me.SCList = New List(Of clsSpeakerClientInfo)
        Me.SCList.Clear()
    End Sub

    Public Sub AddClient(sc As clsSpeakerClientInfo)
        Try
            ' Appends without checking for duplicates; any exception is ignored.
            Me.SCList.Add(sc)
        Catch ex As Exception

        End Try
    End Sub
    Public Function IsSpeakerSelected(host As String, instance As String) As Boolean
        Try
            For Each sc In Me.SCList
                If sc Is Nothing Then Continue For
                ' Compares Host:Instance as exact, case-sensitive strings, with no "*" wildcard,
                ' unlike TriggerTrue.
                If sc.Host & ":" & sc.Instance = host & ":" & instance Then Return True
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Null string arguments are replaced with empty strings first, so the comparisons below do not
    ''' see Nothing.
    ''' </summary>
    Public Function TriggerTrue(Parsed_Phrase As String, Command_Phrase As String, VCID As Integer, FromHost As String, FromDevice As clsEventTriggerEval_VOICEREC.enumFrom, Phone_Line As Integer) As Boolean
        If Parsed_Phrase Is Nothing Then Parsed_Phrase = ""
        If Command_Phrase Is Nothing Then Command_Phrase = ""
        If FromHost Is Nothing Then FromHost = ""

        Select Case Me.mvarTriggerSubType
            Case 4
                'Any speaker from host
                If FromDevice = clsEventTriggerEval_VOICEREC.enumFrom.Phone Then Return True
                ' FromHost is decoded into a host and an instance so that each part can be
                ' compared separately.
                Dim sci As clsSpeakerClientInfo = Global_Utils.SCStringDecode(FromHost)
                If sci Is Nothing Then Return False
                If Me.SCList Is Nothing Then Return False
                If Me.SCList.Count < 1 Then Return False
                For Each sc In Me.SCList
                    If sc Is Nothing Then
                        Continue For
                    Else
                        ' A null host or instance in a stored entry is written back as "*", which
                        ' changes SCList; "*" matches anything, and other values are compared
                        ' trimmed and case-insensitively, so an entry *:kitchen matches
                        ' office:Kitchen.
                        If sc.Host Is Nothing Then sc.Host = "*"
                        If sc.Instance Is Nothing Then sc.Instance = "*"
                        If sc.Host.Trim = "*" Then
                            If sc.Instance.Trim = "*" Then Return True
                            If sc.Instance.Trim.ToLower = sci.Instance.Trim.ToLower Then Return True
                        Else
                            If sc.Host.Trim.ToLower = sci.Host.Trim.ToLower Then
                                If sc.Instance.Trim = "*" Then Return True
                                If sc.Instance.Trim.ToLower = sci.Instance.Trim.ToLower Then Return True
                            End If
                        End If
                    End If
                Next
                Return False
        End Select

        ' Every subtype except 4 reaches this point, and both sides are lowercased before
        ' matching.
        Dim compPhrase As String = Me.VoiceCommand.ToLower
        Dim compCommand As String = Command_Phrase.ToLower
        If VR_Utilities.MatchedVRPhrase(compPhrase, compCommand, 0) Then
            Select Case Me.mvarTriggerSubType
                Case 1, 2, 3
                    ' A phrase match counts only for phrase subtypes and only from a microphone; a
                    ' raw 5 and other sources return False.
                    If FromDevice = clsEventTriggerEval_VOICEREC.enumFrom.Microphone Then Return True
            End Select
        End If
        Return False
    End Function
    Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
        ' This trigger does not fire on time evaluation; only the phrase overload can return True.
        Return False
    End Function

End Class
End Namespace
