Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization

Namespace Classes
''' <summary>
''' Event action that stores either a script file path (with an optional method name and parameter
''' string) or an inline command marked by a leading "&amp;". It builds its HTML edit form, applies
''' posted form values, describes itself, and on Handle compiles the Visual Basic source with Roslyn
''' and invokes it. Fields marked OptionalField may be absent from older serialized data; on
''' deserialization they come back as Nothing or False rather than their initializers, so code
''' reading them must allow for Nothing.
''' </summary>
<Serializable()> Public Class EvACT_SCRIPT
    Implements EvAct_BASE

    ''' <summary>
    ''' Event reference assigned through evRef; Handle uses it only to name the event in its error
    ''' messages via EventName.
    ''' </summary>
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Int16
    ''' <summary>
    ''' Bit set of evActMISC flags, read and changed by MiscCheck, Misc_Set and Misc_Clear, and kept
    ''' in step with the configured state on every read of ActionConfigured.
    ''' </summary>
    Private mvar_aMisc As UInt32
    ''' <summary>
    ''' Set to True by BuildUI whenever an advanced setting is in use and never set back to False in
    ''' this class, so once an instance shows the advanced layout it keeps it.
    ''' </summary>
    Private mvarActionAdvanced As Boolean
    Private mvarEnabled As Boolean

    ''' <summary>A script file on the system.</summary>
    <OptionalField(VersionAdded:=2)> Public mvarScript As String = ""
    ''' <summary>A method (sub or function) within the script that's to be called. Leave blank for Main.</summary>
    <OptionalField(VersionAdded:=2)> Public mvarMethod As String = ""
    ''' <summary>Parameter(s) to provide to the method (if any).</summary>
    <OptionalField(VersionAdded:=2)> Public mvarParams As String = ""
    ''' <summary>Whether to wait until this script call has completed before continuing.</summary>
    <OptionalField(VersionAdded:=2)> Public script_wait As Boolean

    ''' <summary>Whether only a single instance of the given script can be running at a time.</summary>
    ''' <remarks>By default a given script can be run multiple times simultaneously unless this flag is set.</remarks>
    <OptionalField(VersionAdded:=2)> Public script_single_instance As Boolean = True
    'display message
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Nothing is normalised to "" on both read and write, so callers can concatenate the message
    ''' without checking; it is left out of JSON output.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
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

    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Run a Script or Script Command"
        End Get
    End Property

    ''' <summary>
    ''' Ands the stored flags with the mask; the numeric result converts to True when it is
    ''' non-zero, so any shared bit counts. For example, flags 6 with mask 2 give 2, which is True,
    ''' and a mask of 0 always gives False.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If Me.mvar_aMisc And CheckMisc Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Ors the bits in, so setting a bit that is already set changes nothing.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        Me.mvar_aMisc = Me.mvar_aMisc Or Misc
    End Sub


    ''' <summary>
    ''' Clears only the given bits; for example, flags 7 with Misc 2 leave 5.
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        Me.mvar_aMisc = Me.mvar_aMisc And (Not Misc)
    End Sub


    ''' <summary>
    ''' Raw access that replaces every flag at once, unlike Misc_Set and Misc_Clear, which touch
    ''' only the bits passed in.
    ''' </summary>
    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Return Me.mvar_aMisc
        End Get
        Set(ByVal value As UInt32)
            mvar_aMisc = value
        End Set
    End Property

    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(ByVal value As Integer)
            mvarevref = value
        End Set
    End Property

    ''' <summary>
    ''' With IgnoreAndPopulate and a DefaultValue of 0, an order of 0 is left out when writing JSON,
    ''' and a missing value is filled in as 0 when reading.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    <DefaultValue(0)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(ByVal value As Integer)
            mvaraction_order = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed type; it is the same value BuildUI writes into the hidden "Act" field of the form.
    ''' </summary>
    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_SCRIPT
        End Get
    End Property

    ''' <summary>
    ''' Always reports True and stores nothing on assignment; BuildUI passes this value to
    ''' AddAdvancedButton, while the form layout itself follows mvarActionAdvanced.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' Typed Object by the interface; the setter converts with CBool, so values such as "True" or 1
    ''' are accepted, and a value CBool cannot convert throws InvalidCastException.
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
    ''' The action counts as configured when the composed Script text is non-blank; because Script
    ''' returns "" whenever mvarScript is empty, only the path or command decides. Each read also
    ''' sets or clears ACTION_CONFIGURED in Misc to match the answer.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim ret As Boolean = False
            If Me.Script Is Nothing Then
                ret = False
            ElseIf String.IsNullOrEmpty(Me.Script.Trim) Then
                ret = False
            Else
                ret = True
            End If

            If ret Then
                Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Set by ProcessPostUI when "ChooseImmediate" is posted as checked and reset at the start of
    ''' every post; the next BuildUI then shows the command text box even when mvarScript has no
    ''' leading "&amp;" yet.
    ''' </summary>
    Dim ForceImmediate As Boolean = False

    ''' <summary>
    ''' Builds the edit form for this action. Control names end in sUnique, and those are the keys
    ''' ProcessPostUI later receives and resolves with Util_Get_Control_Info. The layout is decided
    ''' first: a method name, a leading "&amp;", ForceImmediate or either checkbox flag switches on
    ''' the advanced rows, and "&amp;" or ForceImmediate replaces the file selector with a command
    ''' text box.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New System.Text.StringBuilder
        Dim ScriptCmd As clsJQuery.jqTextBox = Nothing
        Dim scriptFile As clsJQuery.jqLocalFileSelector
        Dim bIsImmediate As Boolean = False
        Dim CheckB As clsJQuery.jqCheckBox = Nothing

        Try
            'add the form and table
            'start the internal table for this trigger

            If Me.mvarMethod IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarMethod.Trim) Then Me.mvarActionAdvanced = True
            ' A leading "&" marks mvarScript as inline command text rather than a file path;
            ' Handle strips the "&" and wraps the rest in a Sub Main.
            If Me.mvarScript IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarScript.Trim) AndAlso Me.mvarScript.Trim.StartsWith("&") Then
                Me.mvarActionAdvanced = True
                bIsImmediate = True
            End If

            If ForceImmediate Then
                Me.mvarActionAdvanced = True
                bIsImmediate = True
            End If

            ' script_single_instance is initialised to True, so a newly constructed action always
            ' renders in the advanced layout.
            If Me.script_single_instance Then Me.mvarActionAdvanced = True
            If Me.script_wait Then Me.mvarActionAdvanced = True

            ' The form posts back, and the hidden "Act" field tells the receiver which action type
            ' the posted values belong to.
            stb.Append(PageBuilderAndMenu.clsPageBuilder.FormStart(sUnique, sUnique, "POST"))
            stb.Append(AddHidden("Act" & sUnique, ACTION_TYPE.ACTION_SCRIPT))
            stb.Append(HTML_StartTable)
            stb.Append(HTML_StartRow)
            ' The advanced first row holds the wait and single-instance checkboxes; only the wait
            ' caption changes between command and file mode.
            If Me.mvarActionAdvanced Then
                stb.Append(HTML_StartCell("", 20, HTML_Align.LEFT, True))

                CheckB = New clsJQuery.jqCheckBox("ScriptWait" & sUnique, "", "Events", True, True)
                CheckB.checked = Me.script_wait

                If bIsImmediate Then
                    stb.Append(CheckB.Build & " Wait for command to finish before continuing.")
                Else
                    stb.Append(CheckB.Build & " Wait for script to finish before continuing.")
                End If


                stb.Append(AddNBSP(4))

                CheckB = New clsJQuery.jqCheckBox("SingleInstance" & sUnique, "", "Events", True, True)
                CheckB.checked = Me.script_single_instance

                stb.Append(CheckB.Build & " Only allow a single instance to run at a time.")


                ' Closes the checkbox row and opens the row that will hold the mode switch and the
                ' file selector or command box.
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append(HTML_StartRow)
            End If

            stb.Append(HTML_StartCell("", 20, HTML_Align.LEFT, True))

            ' The ChooseImmediate checkbox posts "checked" or "unchecked"; ProcessPostUI uses it
            ' to force command mode or to strip an existing "&" prefix.
            If Me.mvarActionAdvanced Then
                'Give the option to switch between running a script immediately (text box entered)
                'versus selecting an existing script to run.
                CheckB = New clsJQuery.jqCheckBox("ChooseImmediate" & sUnique, "", "Events", True, True)

                If bIsImmediate Then
                    'immediate script command
                    CheckB.checked = True
                    stb.Append(CheckB.Build & " Execute immediate script command: ")
                    ' The text box shows mvarScript with its leading "&"; ProcessPostUI keeps the
                    ' prefix or adds it when the posted command lacks one.
                    ScriptCmd = New clsJQuery.jqTextBox("ScriptCommand" & sUnique, "text", Me.mvarScript, "Events", 40, True)
                    stb.Append(ScriptCmd.Build)

                Else
                    'script to run
                    CheckB.checked = False
                    ' In file mode the switch sits on its own row, and a new cell is opened so the
                    ' file selector starts on the next row.
                    stb.Append(CheckB.Build & " Immediate script command.")
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    stb.Append(HTML_StartRow)
                    stb.Append(HTML_StartCell("", 20, HTML_Align.LEFT, True))

                End If


            End If

            ' Only file mode gets a selector; in command mode the open row is closed by the Else
            ' branch further down.
            If Not bIsImmediate Then
                ' The current tick count is appended to the control id, so the id differs between
                ' renderings.
                scriptFile = New clsJQuery.jqLocalFileSelector("ScriptFile" & sUnique & "_Z" & Date.Now.Ticks.ToString, "Events", True)

                ' These extensions are offered for selection, but Handle runs only .vb and .txt
                ' files and refuses the others.
                scriptFile.AddExtension("*.vb")
                scriptFile.AddExtension("*.cs")
                scriptFile.AddExtension("*.vben")
                scriptFile.AddExtension("*.txt")
                scriptFile.AddExtension("*.vbs")
                scriptFile.AddExtension("*.vbh")
                scriptFile.AddExtension("*.js")
                scriptFile.AddExtension("*.jsh")
                scriptFile.dialogCaption = "Select a script file."

                ' For an existing file, the selector starts at the file's path cut just after the
                ' first case-sensitive "scripts". For example, "C:\App\scripts\sub\a.vb" has
                ' IndexOf 7, plus 7 gives 14, which leaves "C:\App\scripts". Otherwise the
                ' selector starts at the scripts folder under gExePath.
                If Me.mvarScript IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarScript.Trim) AndAlso System.IO.File.Exists(Me.mvarScript.Trim) Then
                    scriptFile.path = FixPath(Me.mvarScript.Trim)
                    If scriptFile.path.Contains("scripts") Then scriptFile.path = scriptFile.path.Substring(0, scriptFile.path.IndexOf("scripts") + 7)
                Else
                    scriptFile.path = FixPath(gExePath & "\scripts\")
                End If

                stb.Append("Choose or change the script file to run:")
                stb.Append(scriptFile.Build)
                stb.Append(AddNBSP(3))
                ' The current value is shown as plain text beside the selector, since the selector
                ' starts at a folder rather than at the file.
                If Me.mvarScript IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarScript.Trim) Then stb.Append(Me.mvarScript.Trim)

                ' Method and parameter boxes and the source editor appear only in the advanced
                ' layout; otherwise the Else branch emits a button to switch to it.
                If Me.mvarActionAdvanced Then
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    stb.Append(HTML_StartRow)
                    stb.Append(HTML_StartCell("", 20, HTML_Align.LEFT, True))

                    ' The id is set to the same string as the name, which lets ProcessPostUI
                    ' recognise this box in the posted "id" value.
                    ScriptCmd = New clsJQuery.jqTextBox("ScriptMethod" & sUnique, "text", Me.mvarMethod, "Events", 10, True)
                    ScriptCmd.id = "ScriptMethod" & sUnique
                    stb.Append("Sub or Function:")
                    stb.Append(New clsJQuery.jqToolTip("Leave blank to have the Sub Main called when the script runs, otherwise enter the name of a Sub or Function you wish to have executed specifically. (Do not surround it with quotes or double-quotes.)").build)
                    stb.Append(ScriptCmd.Build)

                    stb.Append(AddNBSP(4))
                    ScriptCmd = New clsJQuery.jqTextBox("ScriptParms" & sUnique, "text", Me.mvarParams, "Events", 30, True)
                    ScriptCmd.id = "ScriptParms" & sUnique

                    stb.Append("Parameters:")
                    stb.Append(New clsJQuery.jqToolTip("If you are calling a Sub or Function that requires arguments (parameters) enter them here. Do not put quotes around them. Multiple parameters can be separated with whatever character your script will parse them apart with, typically a comma.").build)

                    stb.Append(ScriptCmd.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)

                    'This will prove the text to the user letting them edit in the box if the script is pre-existing to allow edits.
                    If Me.mvarScript IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarScript.Trim) Then
                        ' The editor rows are built only when a script path is set; the text box
                        ' shows the file's current contents.
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("", 20, HTML_Align.LEFT, True))
                        stb.Append("Script:")
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("", 20, HTML_Align.LEFT, False))
                        Dim fileContent As String = ""
                        Dim isEncrypted As Boolean = False
                        Dim fileExt As String = ""

                        ' Files with .vben, .vbh or .jsh extensions are treated as encrypted and
                        ' not loaded; isEncrypted also suppresses the Save button further down.
                        If System.IO.File.Exists(Me.mvarScript.Trim) Then
                            fileExt = Path.GetExtension(Me.mvarScript.Trim)
                            Select Case fileExt.Trim.ToLower
                                Case ".vben", ".vbh", ".jsh"
                                    isEncrypted = True
                            End Select
                            If isEncrypted = False Then
                                fileContent = GetFile(Me.mvarScript)
                                'might need to escape & and ' chars in the file before putting into text area
                                fileContent = fileContent.Replace("&", "&amp")
                                ' The textarea is posted back as "ScriptEdit", and ProcessPostUI
                                ' writes it to the file only when a save was requested.
                                stb.Append(FormTextArea("", "ScriptEdit" & sUnique, fileContent, 20, 90, False))
                            ElseIf isEncrypted = True Then
                                stb.Append(HTML_Font("", "", "event_Txt_Error") & "Script file " & Me.mvarScript & " is encrypted and cannot be loaded for editing.</font>")
                            End If

                        Else
                            stb.Append(HTML_Font("", "", "event_Txt_Error") & "Script file " & Me.mvarScript & " could not be found or loaded for editing.</font>")
                            ' Set so that no Save button is offered for a file that could not be
                            ' found.
                            isEncrypted = True
                        End If


                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        ' The Save button posts "SaveScript", which sets bDoSave in ProcessPostUI.
                        If isEncrypted = False Then
                            stb.Append(HTML_StartRow)
                            stb.Append(HTML_StartCell("", 20, HTML_Align.RIGHT, True))
                            Dim btn As New clsJQuery.jqButton("SaveScript" & sUnique, "Save Script Edits", "Events", True)

                            stb.Append(btn.Build)
                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf)

                        End If
                    End If
                Else
                    stb.Append("<br>" & vbCrLf)
                    ' In the non-advanced layout this button, keyed by evRef, lets the user switch
                    ' to the advanced form.
                    stb.Append(AddAdvancedButton("AdvancedModeA_", Me.ActionAdvancedMode, Me.evRef.ToString, True))
                End If
            Else
                ' Command mode skipped the file section, so the row opened earlier is closed here.
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            'finish the internal table for this trigger
            stb.Append("</table>" & vbCrLf)
            stb.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())

        Catch ex As Exception
            ' Errors are logged and also appended, so the caller gets whatever form text was built
            ' plus the message instead of an exception.
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Applies one URL-encoded post to this action and returns error text, or "" on success and for
    ''' empty Data. Keys that do not decode, or that belong to another ActionID, are skipped; the
    ''' rest update fields by control name in posted order, so that order matters for the
    ''' ChooseImmediate and ScriptCommand pair.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        Dim bImmediateCleared As Boolean
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim collection As System.Collections.Specialized.NameValueCollection
        Dim stb As New System.Text.StringBuilder
        Dim sKey As String
        Dim sValue As String
        Dim evt As eventsPageBuilder.EventWebControlInfo
        Dim bDoSave As Boolean = False
        Dim sScriptText As String = ""

        ' Reset for each post so that ForceImmediate reflects only this post's ChooseImmediate
        ' value.
        ForceImmediate = False

        Try
            ' A key posted more than once comes back from NameValueCollection as its values joined
            ' with commas.
            collection = System.Web.HttpUtility.ParseQueryString(Data)

            If collection IsNot Nothing Then
                If collection.Count > 0 Then
                    For i As Integer = 0 To collection.Count - 1
                        sKey = collection.GetKey(i)
                        ' Values are trimmed here, so leading and trailing spaces in parameters
                        ' and commands are lost before any case below sees them.
                        sValue = collection.Item(sKey).Trim
                        If StringIsNullOrEmpty(sKey) Then Continue For
                        ' "id" names the control that caused the post; the ScriptMethod and
                        ' ScriptParms cases read it directly to decide whether to save.
                        If sKey.Trim = "id" Then Continue For
                        evt = Util_Get_Control_Info(sKey.Trim)

                        If evt.Decoded Then
                            If evt.TriggerORActionID = ActionID Then
                                Select Case evt.Name_or_ID
                                    Case "ScriptFile"
                                        ' A new path replaces the old one; if no file exists
                                        ' there, a skeleton with an empty Main is written for
                                        ' .txt, .vb, .cs or .js, any other extension creates
                                        ' nothing, and a write failure is only logged.
                                        mvarScript = sValue

                                        If Not System.IO.File.Exists(FixPath(mvarScript)) Then
                                            Try
                                                If mvarScript.EndsWith(".txt") Then
                                                    System.IO.File.WriteAllText(mvarScript, "sub main" & vbCrLf & "End Sub" & vbCrLf)
                                                ElseIf mvarScript.EndsWith(".vb") Then
                                                    System.IO.File.WriteAllText(mvarScript, "Sub Main(parm as object)" & vbCrLf & "End Sub" & vbCrLf)
                                                ElseIf mvarScript.EndsWith(".cs") Then
                                                    System.IO.File.WriteAllText(mvarScript, "public Object Main(Object[] parm) {" & vbCrLf & "return null;" & vbCrLf & "}" & vbCrLf)
                                                ElseIf mvarScript.EndsWith(".js") Then
                                                    System.IO.File.WriteAllText(mvarScript, "function Main(parm)" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf)
                                                End If
                                            Catch ex As Exception
                                                WriteMon("Error", "Creating new script file: " & ex.Message)
                                            End Try
                                        End If
                                    Case "ScriptMethod"
                                        ' A post raised by the method box also saves the edited
                                        ' source text, just as the Save button does.
                                        If collection("id") IsNot Nothing Then
                                            If collection("id").StartsWith("ScriptMethod") Then
                                                bDoSave = True
                                            End If
                                        End If

                                        mvarMethod = sValue.Trim
                                    Case "ScriptParms"
                                        If collection("id") IsNot Nothing Then
                                            If collection("id").StartsWith("ScriptParms") Then
                                                bDoSave = True
                                            End If
                                        End If

                                        mvarParams = sValue
                                    ' Unchecking strips a leading "&", so "&x = 1" becomes "x =
                                    ' 1". bImmediateCleared then stops a ScriptCommand that comes
                                    ' later in the same post from putting the command back, but a
                                    ' ScriptCommand posted earlier has already been applied.
                                    Case "ChooseImmediate"
                                        'an immediate script command is to be run immediately
                                        If sValue.Trim.ToLower = "checked" Then
                                            ForceImmediate = True
                                        ElseIf sValue.Trim.ToLower = "unchecked" Then
                                            If Me.mvarScript IsNot Nothing AndAlso String.IsNullOrEmpty(Me.mvarScript.Trim) = False AndAlso Me.mvarScript.Trim.StartsWith("&") Then
                                                Me.mvarScript = Mid(Me.mvarScript.Trim, 2)
                                                bImmediateCleared = True
                                            End If

                                            ForceImmediate = False
                                        End If
                                    Case "SingleInstance"
                                        If sValue.Trim.ToLower = "checked" Then
                                            script_single_instance = True
                                        ElseIf sValue.Trim.ToLower = "unchecked" Then
                                            script_single_instance = False
                                        End If
                                    Case "ScriptWait"
                                        If sValue.Trim.ToLower = "checked" Then
                                            script_wait = True
                                        ElseIf sValue.Trim.ToLower = "unchecked" Then
                                            script_wait = False
                                        End If
                                    ' A blank command clears the script; otherwise the stored
                                    ' value always starts with "&", so "x = 1" is stored as "&x =
                                    ' 1".
                                    Case "ScriptCommand"
                                        If Not bImmediateCleared Then
                                            If String.IsNullOrEmpty(sValue.Trim) Then
                                                Me.mvarScript = ""
                                            Else
                                                If sValue.Trim.StartsWith("&") Then
                                                    Me.mvarScript = sValue
                                                Else
                                                    Me.mvarScript = "&" & sValue.Trim
                                                End If
                                            End If
                                        End If
                                    Case "SaveScript"
                                        bDoSave = True
                                    ' Held until the loop ends, so the file is written to the
                                    ' final posted path rather than to a path that is still about
                                    ' to change.
                                    Case "ScriptEdit"
                                        'this doesn't save the source, that is done once we know all values have been successfully decoded.
                                        sScriptText = sValue
                                End Select
                            End If
                        End If
                    Next
                End If
            End If

            ' Handle wraps a command in Sub Main(parm As Object), so clearing the method makes
            ' RunScript call Main, and the parameter string goes with it.
            If ForceImmediate Then
                Me.mvarParams = ""
                Me.mvarMethod = ""
            End If

            ' Writes only when a save was requested, the path names an existing file and the
            ' edited text is longer than 10 characters; shorter text is ignored without a message.
            ' The file is overwritten, not appended to.
            If bDoSave AndAlso Me.mvarScript IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarScript.Trim) Then
                If System.IO.File.Exists(Me.mvarScript.Trim) Then
                    If sScriptText.Length > 10 Then
                        'write the script text to the file.
                        Try
                            My.Computer.FileSystem.WriteAllText(Me.mvarScript.Trim, sScriptText, False)
                        Catch ex As Exception
                            stb.Append("Exception writing the changed script code to the file (" & Me.mvarScript.Trim & "): " & ex.Message)
                        End Try
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and returned as text rather than thrown.
            WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try

        Return stb.ToString
    End Function


    ''' <summary>
    ''' Shares the description built by FormatUI.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    ''' <summary>
    ''' Builds the HTML summary of this action in one of three forms: a command, a valid file, or an
    ''' invalid file marked "(INVALID)". A file counts as valid when the stored path exists or when
    ''' its file name exists in the scripts folder under gExePath.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New System.Text.StringBuilder
        Dim bIsImmediate As Boolean = False
        Dim bIsValid As Boolean = False

        If Me.mvarScript IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarScript.Trim) AndAlso Me.mvarScript.Trim.StartsWith("&") Then
            bIsImmediate = True
            bIsValid = False
        ElseIf Me.mvarScript IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarScript.Trim) Then
            Dim sFileName As String = Me.mvarScript
            ' The file name is taken only when a separator is present, so both "a.vb" and
            ' "C:\x\a.vb" fall back to checking gExePath\scripts\a.vb.
            If Me.mvarScript.Contains("/") Or Me.mvarScript.Contains("\") Then sFileName = Path.GetFileName(Me.mvarScript)
            If System.IO.File.Exists(Me.mvarScript.Trim) Then
                bIsValid = True
            ElseIf System.IO.File.Exists(FixPath(gExePath & "\scripts\" & sFileName)) Then
                bIsValid = True
            End If

        End If

        If bIsImmediate Then
            stb.Append("Execute the command: " & HTML_Font("", "", "event_Txt_Selection") & Me.mvarScript.Trim & "</font>")
            ' The wording depends on the flags. Wait alone ends with a period; both flags give
            ' "wait ..., and also only allow ..."; single instance alone gives "only allow ...".
            ' Each branch closes the font tag it opened.
            If Me.script_wait Or Me.script_single_instance Then
                stb.Append("<br>" & vbCrLf & AddNBSP(21) & "and ")
                If Me.script_wait Then
                    stb.Append(HTML_Font("", "", "event_Txt_Selection") & "wait for the command to finish before continuing")
                    If Me.script_single_instance Then
                        stb.Append("</font>, and also " & HTML_Font("", "", "event_Txt_Selection"))
                    Else
                        stb.Append(".</font>")
                    End If
                End If
                If Me.script_single_instance Then
                    stb.Append("only allow one instance of the script to run at a time.")
                    stb.Append("</font>")
                End If
            End If
        Else
            If bIsValid Then
                stb.Append("Run the script: " & HTML_Font("", "", "event_Txt_Selection") & Me.mvarScript.Trim & "</font>")
                If Me.mvarMethod IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarMethod.Trim) Then
                    stb.Append("<br>" & vbCrLf & AddNBSP(16))
                    stb.Append("calling method " & HTML_Font("", "", "event_Txt_Selection") & Me.mvarMethod.Trim & "</font>")
                    If Me.mvarParams IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarParams) Then stb.Append(" with parameter(s) " & HTML_Font("", "", "event_Txt_Selection") & Me.mvarParams & "</font>")
                End If
            Else
                stb.Append("Run the script: " & HTML_Font("", "", "event_Txt_Error") & "(INVALID) " & If(Me.mvarScript, "").Trim & "</font>")
                If Me.mvarMethod IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarMethod.Trim) Then
                    stb.Append("<br>" & vbCrLf & AddNBSP(16))
                    ' For an invalid script the method and parameters use the event_Txt_String
                    ' style instead of the selection style.
                    stb.Append("calling method " & HTML_Font("", "", "event_Txt_String") & Me.mvarMethod.Trim & "</font>")
                    If Me.mvarParams IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.mvarParams) Then stb.Append(" with parameter(s) " & HTML_Font("", "", "event_Txt_String") & Me.mvarParams & "</font>")
                End If
            End If
            If Me.script_wait Or Me.script_single_instance Then
                stb.Append("<br>" & vbCrLf & AddNBSP(21) & "and ")
                If Me.script_wait Then
                    stb.Append(HTML_Font("", "", "event_Txt_Selection") & "wait for the command to finish before continuing")
                    If Me.script_single_instance Then
                        stb.Append("</font>, and also " & HTML_Font("", "", "event_Txt_Selection"))
                    Else
                        stb.Append(".</font>")
                    End If
                End If
                If Me.script_single_instance Then
                    stb.Append("only allow one instance of the script to run at a time.")
                    stb.Append("</font>")
                End If
            End If
        End If


        Try
        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' Scripts are not tied to devices, so this is always False.
    ''' </summary>
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        Return False
    End Function
    ''' <summary>
    ''' The voice command and phone line are ignored; the call runs the same way as the
    ''' parameterless Handle.
    ''' </summary>
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Return Handle()
    End Function
    ''' <summary>
    ''' Runs the Visual Basic script file (from the scripts folder unless a path is given) or the immediate command,
    ''' calling mvarMethod (Main when blank) with mvarParams; waits for it only when script_wait is set.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        ' A Nothing or blank script returns False without running anything.
        Dim sFile As String = If(Me.mvarScript, "").Trim
        Dim sSource As String
        If sFile = "" Then Return False
        If sFile.StartsWith("&") Then
            ' For example, "&x = 1" becomes "Sub Main(parm As Object)", "x = 1" and "End Sub" on
            ' three lines; RunScript then wraps these lines in a module.
            sSource = "Sub Main(parm As Object)" & vbLf & sFile.Substring(1) & vbLf & "End Sub"
        Else
            ' A value that is not an existing path is retried under gExePath\scripts; the second
            ' check tests that resolved path.
            If Not File.Exists(sFile) Then sFile = FixPath(gExePath & "\scripts\" & sFile)
            If Not File.Exists(sFile) Then
                WriteMon("Error", "Event " & EventName(mvarevref) & ": script file " & sFile & " was not found.")
                Return False
            End If
            ' The extension is compared in lower case, so ".VB" is accepted, while .cs, .js, .vbs
            ' and the encrypted types are refused.
            If Not {".vb", ".txt"}.Contains(Path.GetExtension(sFile).ToLower) Then
                WriteMon("Error", "Event " & EventName(mvarevref) & ": script " & sFile & " is not a Visual Basic script, the only kind run here.")
                Return False
            End If
            sSource = File.ReadAllText(sFile)
        End If
        ' With script_wait set, the script runs on the calling thread and its result is returned.
        ' Otherwise it runs on a background thread that will not keep the process alive, and True
        ' is returned at once whatever the script does.
        If script_wait Then Return RunScript(sFile, sSource)
        Dim t As New System.Threading.Thread(Sub() RunScript(sFile, sSource)) With {.IsBackground = True}
        t.Start()
        Return True
    End Function

    ''' <summary>
    ''' Shared by every instance and guarded by SyncLock. Entries are resolved file paths or trimmed
    ''' "&amp;" command text, so identical commands in different events count as the same script.
    ''' </summary>
    Private Shared mvarRunningScripts As New List(Of String)

    ''' <summary>
    ''' Compiles the script as the body of a module and calls its method.
    ''' </summary>
    Private Function RunScript(sName As String, sSource As String) As Boolean
        ' The check and the add happen under one lock, so two threads cannot both pass. Names are
        ' added even when single instance is off, so a later single-instance run of that name is
        ' refused while any run is still active.
        SyncLock mvarRunningScripts
            If script_single_instance AndAlso mvarRunningScripts.Contains(sName) Then
                WriteMon("Warning", "Script " & sName & " is already running and only a single instance is allowed.")
                Return False
            End If
            mvarRunningScripts.Add(sName)
        End SyncLock
        Try
            ' Lines starting with "Imports " are moved ahead of a Public Module Script, and all
            ' other lines become its body. Module members are implicitly Shared, which is why the
            ' lookup below asks for static methods.
            Dim lines As String() = sSource.Replace(vbCr, "").Split(CChar(vbLf))
            Dim isImports = Function(l As String) l.TrimStart.StartsWith("Imports ", StringComparison.OrdinalIgnoreCase)
            Dim code As String = String.Join(vbLf, lines.Where(isImports)) & vbLf & "Public Module Script" & vbLf &
                String.Join(vbLf, lines.Where(Function(l) Not isImports(l))) & vbLf & "End Module"
            ' References every loaded, non-dynamic assembly that has a file location, so scripts
            ' can use any type the host has already loaded; in-memory assemblies are skipped
            ' because CreateFromFile needs a path.
            Dim refs = AppDomain.CurrentDomain.GetAssemblies.Where(Function(a) Not a.IsDynamic AndAlso a.Location <> "").
                Select(Function(a) Microsoft.CodeAnalysis.MetadataReference.CreateFromFile(a.Location))
            ' These namespaces are imported for every script, so scripts need no Imports lines for
            ' them.
            Dim opts As New Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilationOptions(Microsoft.CodeAnalysis.OutputKind.DynamicallyLinkedLibrary,
                globalImports:=Microsoft.CodeAnalysis.VisualBasic.GlobalImport.Parse("System", "System.IO", "System.Collections.Generic", "System.Linq", "Microsoft.VisualBasic"))
            ' A GUID in "N" format gives each compilation a distinct assembly name.
            Dim comp = Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilation.Create("Script" & Guid.NewGuid.ToString("N"),
                {Microsoft.CodeAnalysis.VisualBasic.VisualBasicSyntaxTree.ParseText(code)}, refs, opts)
            Using ms As New MemoryStream
                ' The assembly is emitted to memory, and on failure only diagnostics of Error
                ' severity are logged, joined with "; ".
                Dim res = comp.Emit(ms)
                If Not res.Success Then
                    WriteMon("Error", "Compiling script " & sName & ": " & String.Join("; ", res.Diagnostics.Where(Function(d) d.Severity = Microsoft.CodeAnalysis.DiagnosticSeverity.Error)))
                    Return False
                End If
                ' A blank method means Main. The lookup ignores case and finds only public shared
                ' members; an overloaded name throws AmbiguousMatchException, which the general
                ' Catch logs.
                Dim sMethod As String = If(Me.mvarMethod.Trim = "", "Main", Me.mvarMethod.Trim)
                Dim m As Reflection.MethodInfo = Reflection.Assembly.Load(ms.ToArray).GetType("Script").GetMethod(sMethod, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase)
                If m Is Nothing Then
                    WriteMon("Error", "Script " & sName & " has no Sub or Function " & sMethod)
                    Return False
                End If
                ' A method with no parameters is called with no arguments; otherwise the parameter
                ' string is passed as the single argument, and a method with two or more
                ' parameters raises TargetParameterCountException, which the general Catch logs.
                m.Invoke(Nothing, If(m.GetParameters.Length = 0, Nothing, New Object() {Me.mvarParams}))
            End Using
            Return True
        Catch ex As Reflection.TargetInvocationException
            WriteMon("Error", "Running script " & sName & ": " & ex.InnerException.Message)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Running script " & sName & ": " & ex.Message)
            Return False
        Finally
            SyncLock mvarRunningScripts
                mvarRunningScripts.Remove(sName)
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Composes the configured call text and also turns Nothing fields into "". For example, "a.vb"
    ''' with method "Go" and parameters "1,2" gives a.vb("Go","1,2"), and with no parameters gives
    ''' a.vb("Go"). The method test does not trim, so a method of only spaces gives a.vb("").
    ''' </summary>
    Public ReadOnly Property Script As String
        Get
            If Me.mvarScript Is Nothing Then Me.mvarScript = ""
            If Me.mvarMethod Is Nothing Then Me.mvarMethod = ""
            If Me.mvarParams Is Nothing Then Me.mvarParams = ""

            If String.IsNullOrEmpty(Me.mvarScript) Then Return ""
            If String.IsNullOrEmpty(Me.mvarMethod) Then
                Return Me.mvarScript.Trim
            Else
                If String.IsNullOrEmpty(Me.mvarParams.Trim) Then
                    Return Me.mvarScript.Trim & "(" & Chr(34) & Me.mvarMethod.Trim & Chr(34) & ")"
                Else
                    Return Me.mvarScript.Trim & "(" & Chr(34) & Me.mvarMethod.Trim & Chr(34) & "," & Chr(34) & Me.mvarParams & Chr(34) & ")"
                End If
            End If
        End Get
    End Property


    ''' <summary>
    ''' Stores the path trimmed; the method and parameter parts are set separately below.
    ''' </summary>
    Public WriteOnly Property ScriptFileOnly As String
        Set(value As String)
            If value Is Nothing Then value = ""
            Me.mvarScript = value.Trim
        End Set
    End Property

    Public WriteOnly Property ScriptMethod As String
        Set(value As String)
            If value Is Nothing Then value = ""
            Me.mvarMethod = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Unlike the path and the method, parameters are stored untrimmed.
    ''' </summary>
    Public WriteOnly Property ScriptParms As String
        Set(value As String)
            If value Is Nothing Then value = ""
            Me.mvarParams = value
        End Set
    End Property


End Class
End Namespace
