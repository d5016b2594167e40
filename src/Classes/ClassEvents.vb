' Implements two event actions behind the EvAct_BASE contract: one hands every step to a plug-in
' holder, and one pauses the running event. For the plug-in action, the shared state is the chosen
' plug-in name and the strTrigActInfo record in mvarAI. BuildUI either offers a list of plug-ins
' that have actions or asks the chosen plug-in for its own UI. ProcessPostUI records a PlugSelect
' choice, passes the other matching posted fields to the plug-in and stores the record it returns,
' which FormatUI, ActionConfigured and Handle later hand back to the plug-in. The wait action
' keeps only a TimeSpan that its UI edits and Handle sleeps for, and both actions mirror their
' configured state into a bit mask.
Imports System.Web
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports HomeSeerAPI
Namespace Classes

#Region "PLUGIN ACTION"

    ''' <summary>
    ''' Event action that hands UI building, post handling, display text, configuration checks and
    ''' execution to a plug-in holder, found by name and instance each time it is needed.
    ''' </summary>
    <Serializable>
    Public Class EvACT_PLUGIN
        Implements EvAct_BASE
        Dim mvaraction_order As Integer  'Persistent
        Dim mvarTriggerGroupID As Short  'Persistent
        ''' <summary>
        ''' OptionalField lets data serialized without these fields still load; they are then left
        ''' as Nothing, which is why the getters below turn Nothing into an empty string.
        ''' </summary>
        <OptionalField(VersionAdded:=2)>
        Public mvarAI As IPlugInAPI.strTrigActInfo
        <OptionalField(VersionAdded:=2)>
        Public mvarPlugName As String

        <OptionalField(VersionAdded:=2)>
        Public mvarInstanceReal As String

        ''' <summary>
        ''' The write-only setter keeps mvarInstanceReal and the instance inside mvarAI in step, so
        ''' the holder lookup in Plug and the record sent to the plug-in see the same instance
        ''' string.
        ''' </summary>
        Public WriteOnly Property mvarInstance As String
            Set(value As String)
                If value Is Nothing Then value = "" 'older version left null.
                mvarInstanceReal = value
                mvarAI.Instance = value
            End Set
        End Property

        Dim mvarMessage As String
        Dim mvar_aMisc As UInt32
        Dim mvarActionAdvanced As Boolean
        Dim mvarEnabled As Boolean
        Public Sub New()
            mvarPlugName = ""
            mvarInstanceReal = ""
            mvarMessage = ""
        End Sub

        ''' <summary>
        ''' Kept out of JSON, so UIMessage is not saved or loaded with the action.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                ' Repairs a Nothing field on read, for objects that were filled in without running
                ' the constructor.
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
        ''' Lookup order: a name equal to "HSTouch Server" after trimming returns gHSTouchPlug
        ''' directly. A blank or whitespace name returns Nothing. Any other name is first looked up
        ''' by ID with GetPluginHolderByID, then by name and instance with GetPlugin. Nothing is
        ''' cached, so each call repeats the lookup, and callers must allow for Nothing.
        ''' </summary>
        Private Function Plug() As AbstractPluginHolder
            If pi_Name.Trim = "HSTouch Server" Then
                Return gHSTouchPlug
            ElseIf System.String.IsNullOrEmpty(pi_Name.Trim) Then
                Return Nothing
            End If
            'attempt to fix 'Error: Could not get plug-in instance: “HSTouch Server”'
            Dim HolderPlug As AbstractPluginHolder = Nothing
            HolderPlug = GetPluginHolderByID(pi_Name)
            If HolderPlug Is Nothing Then
                HolderPlug = GetPlugin(pi_Name, pi_Instance)
            End If
            Return HolderPlug
        End Function

        ''' <summary>
        ''' True only when a holder is found and its PluginId is not empty; a missing holder raises
        ''' a null reference inside the Try, so it also ends in False.
        ''' </summary>
        Function IsJUIPlugin() As Boolean
            Try
                If Plug.PluginId = "" Then Return False Else Return True
            Catch ex As Exception

            End Try
            Return False
        End Function
        Public ReadOnly Property pi_Name As String
            Get
                If mvarPlugName Is Nothing Then mvarPlugName = ""
                Return mvarPlugName
            End Get
        End Property

        Public ReadOnly Property pi_Instance As String
            Get
                If mvarInstanceReal Is Nothing Then mvarInstanceReal = ""
                Return mvarInstanceReal
            End Get
        End Property

        ''' <summary>
        ''' Every failure path gives the generic label: no name, no holder, an exception from the
        ''' lookup or from the plug-in, or a blank description. Otherwise the plug-in names the
        ''' action from the action number in mvarAI.
        ''' </summary>
        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                If mvarPlugName Is Nothing Then Return "Carry out a Plug-In's Action"
                If System.String.IsNullOrEmpty(mvarPlugName.Trim()) = True Then Return "Carry out a Plug-In's Action"
                Try
                    If Plug() Is Nothing Then Return "Carry out a Plug-In's Action"
                Catch ex As Exception
                End Try
                Dim sDescription As String = ""
                Try
                    sDescription = Plug.ActionName(mvarAI.TANumber)
                Catch ex As Exception
                    sDescription = ""
                End Try
                If sDescription Is Nothing Then Return "Carry out a Plug-In's Action"
                If System.String.IsNullOrEmpty(sDescription.Trim()) = True Then Return "Carry out a Plug-In's Action"

                Return sDescription
            End Get
        End Property

        ''' <summary>
        ''' Any overlap between the mask and CheckMisc counts as True, so passing several flags at
        ''' once tests whether at least one is set; for example, mask 5 checked with 4 gives 4,
        ''' which is True.
        ''' </summary>
        Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If mvar_aMisc And CheckMisc Then Return True
            Return False
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            ' Or adds the given bits and keeps the others; for example, mask 1 with flag 4 becomes
            ' 5.
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub
        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            ' And Not removes only the given bits; for example, mask 5 with flag 4 becomes 1.
            mvar_aMisc = mvar_aMisc And Not Misc
        End Sub

        ''' <summary>
        ''' Replaces or reads the whole mask at once, unlike Misc_Set and Misc_Clear, which touch
        ''' single bits.
        ''' </summary>
        Public Property Misc As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInt32)
                mvar_aMisc = Value
            End Set
        End Property

        ''' <summary>
        ''' The event reference lives inside mvarAI rather than in its own field, so it travels to
        ''' the plug-in with the record; BuildUI can also overwrite it from the decoded control
        ''' info.
        ''' </summary>
        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarAI.evRef
            End Get
            Set(ByVal Value As Integer)
                mvarAI.evRef = Value
            End Set
        End Property

        ''' <summary>
        ''' With IgnoreAndPopulate, Json.NET leaves Action_Order out when it is 0 and fills in 0
        ''' when it is missing on load.
        ''' </summary>
        <DefaultValue(0)>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property

        Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_PLUGIN
            End Get
        End Property

        ''' <summary>
        ''' The getter reports True in every case. The setter asks the plug-in's interface, when it
        ''' is an IAllRemoteAPI, to switch advanced mode on, and any failure (including no holder)
        ''' is swallowed.
        ''' </summary>
        Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Try
                    Return True
                Catch ex As Exception

                End Try
                Return False
            End Get
            Set(value As Boolean)
                Try
                    Dim oPlugin As IAllRemoteAPI = TryCast(Plug.GetInterface(), IAllRemoteAPI)
                    If oPlugin IsNot Nothing Then oPlugin.ActionAdvancedMode = True
                Catch ex As Exception

                End Try
            End Set
        End Property
        ''' <summary>
        ''' Typed as Object for the interface; CBool turns strings such as "True" and numbers
        ''' (non-zero is True) into the stored Boolean and throws on values it cannot convert.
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
        ''' This getter has a side effect: it asks the plug-in and mirrors the answer into the
        ''' ACTION_CONFIGURED bit, so MiscCheck reflects the latest query. A missing holder or an
        ''' exception counts as not configured and clears the bit.
        ''' </summary>
        ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim ReturnVal As Boolean = False

                Try
                    Dim Plugin_Instance As AbstractPluginHolder = Plug()
                    If Plugin_Instance IsNot Nothing Then
                        ReturnVal = Plugin_Instance.ActionConfigured(mvarAI)
                    End If
                Catch ex As Exception
                    ReturnVal = False
                End Try
                If ReturnVal = True Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return ReturnVal
            End Get
        End Property

        ''' <summary>
        ''' Asks the plug-in whether its stored record uses the device; a missing holder or an
        ''' exception gives False.
        ''' </summary>
        Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            Dim ReturnVal As Boolean = False

            Try
                Dim PlugIn As AbstractPluginHolder = Plug()
                If PlugIn IsNot Nothing Then
                    ReturnVal = PlugIn.ActionReferencesDevice(mvarAI, dvRef)
                End If
            Catch ex As Exception
                ReturnVal = False
            End Try

            Return ReturnVal

        End Function

        ''' <summary>
        ''' Builds the editing HTML. A drop list of plug-ins is shown when no plug-in is chosen.
        ''' When one is chosen, the plug-in's own action UI is shown, or a message when it cannot be
        ''' reached. sLOC is the text returned when no plug-in holders exist at all.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New Text.StringBuilder
            Dim sLOC As String = ""
            sLOC &= "<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>"
            sLOC &= "No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer."
            sLOC &= "</b></font><br>" & vbCrLf

            Dim dci As EventWebControlInfo
            ' When the "Testing" control for this sUnique decodes, its event reference is copied
            ' into mvarAI before the plug-in builds its UI. If decoding throws, Decoded is forced
            ' False so the copy is skipped.
            Try
                dci = Util_Get_Control_Info("Testing" & sUnique)
            Catch ex As Exception
                dci.Decoded = False
            End Try

            If dci.Decoded = True Then
                mvarAI.evRef = dci.EvRef
            End If

            Try
                ' The list appears only when there is no holder and no stored name. A named
                ' plug-in that cannot be reached takes the other branch and gets a "not running"
                ' message. Or evaluates both sides here, which is harmless because IsNullOrEmpty
                ' accepts Nothing.
                If Plug() Is Nothing AndAlso (mvarPlugName Is Nothing Or System.String.IsNullOrEmpty(mvarPlugName) = True) Then
                    Dim dl1 As New clsJQuery.jqDropList("PlugSelect" & sUnique, "Events", True)
                    Dim AddCnt As Integer = 0
                    dl1.toolTip = "Use this list of plug-ins which offer actions to choose the plug-in action that you want to use."
                    ' A blank first entry, selected by default, means a list of exactly one item
                    ' has no plug-in in it.
                    dl1.AddItem(" ", " ", True)

                    If PluginUtil.IOobjs Is Nothing Then Return sLOC
                    If PluginUtil.IOobjs.Count < 1 Then Return sLOC
                    Dim ThisIO As AbstractPluginHolder = Nothing


                    ' AddCnt counts every holder with an interface, even when ActionCount is zero
                    ' or throws, so the message below can tell "no plug-ins" from "none with
                    ' actions"; for example, two holders with interfaces and no actions give
                    ' AddCnt 2 and one list item, so the second message appears.
                    For plugCnt = 0 To PluginUtil.IOobjs.Count - 1
                        ThisIO = PluginUtil.IOobjs.Values(plugCnt)
                        If ThisIO Is Nothing Then Continue For
                        If ThisIO.HasNoInterface Then Continue For


                        AddCnt += 1
                        Try

                            ' Only plug-ins that report at least one action are offered; an
                            ' exception from one plug-in skips it without stopping the loop.
                            If ThisIO.ActionCount() > 0 Then
                                dl1.AddItem(ThisIO.PluginName, ThisIO.PluginName, False)
                            End If
                        Catch
                        End Try

                    Next

                    If dl1.items.Count = 1 Then
                        stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                        If AddCnt < 1 Then
                            stb.Append("No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer.")
                        Else
                            stb.Append("No plug-ins that support actions were found.  If you believe this is in error, please make sure your plugins are running and connected to HomeSeer.")
                        End If

                        stb.Append("</b></font><br>" & vbCrLf)

                    Else
                        stb.Append(dl1.Build & "<br>" & vbCrLf)
                    End If
                Else

                    Try
                        ' A stored name with no reachable holder gets a message naming the
                        ' plug-in, HTML-encoded because it goes straight into the page.
                        If Plug() Is Nothing Then
                            If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName) = False Then
                                Return "The plug-in " & HttpUtility.HtmlEncode(mvarPlugName) & " is not running or is not connected to HomeSeer."
                            Else
                                Return "Error, could not get a reference to the plug-in. Plug-In name is empty."
                            End If
                        End If
                        ' The plug-in builds its own controls from sUnique and the current record.
                        stb.Append(Plug.ActionBuildUI(sUnique, mvarAI))

                    Catch ex As Exception
                        ' Clearing the builder drops any partial output, so only the error text is
                        ' returned.
                        stb.Length = 0
                        stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                        stb.Append("Error calling the plug-in to get the Action UI: " & ex.Message)
                        stb.Append("</b></font><br>" & vbCrLf)
                    End Try

                End If

            Catch ex As Exception
                stb.Length = 0
                stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                stb.Append("Error generating Action UI for Plug-In Action: " & ex.Message)
                stb.Append("</b></font><br>" & vbCrLf)
            End Try

            Return stb.ToString

        End Function

        ''' <summary>
        ''' Data is a URL-encoded form post. The returned string is shown to the user, and an empty
        ''' string means nothing to report. Matching fields are gathered into OutputOne and given to
        ''' the plug-in, whose returned record replaces mvarAI.
        ''' </summary>
        Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim one As Specialized.NameValueCollection
            Dim OutputOne As Specialized.NameValueCollection = New Specialized.NameValueCollection
            Dim stb As New Text.StringBuilder

            Try
                one = System.Web.HttpUtility.ParseQueryString(Data)

                If one IsNot Nothing Then
                    If (one.Count > 0) Then
                        Dim sKey As String
                        Dim sVal As String

                        Dim action As String = one("action")
                        ' For this request, viewchange holds Base64 of UTF-16 JSON describing one
                        ' control change. Only its Id and Value are forwarded, so the plug-in sees
                        ' a single field. Without viewchange, OutputOne stays empty and the
                        ' plug-in is not called.
                        If action = "update_jui_act" Then
                            Dim viewChange As String = one("viewchange")
                            If viewChange IsNot Nothing Then
                                Dim viewChangeBytes As Byte() = Convert.FromBase64String(viewChange)
                                Dim viewChangeJson As String = System.Text.Encoding.Unicode.GetString(viewChangeBytes)
                                Dim jViewChange As JuiViewChange = Newtonsoft.Json.JsonConvert.DeserializeObject(viewChangeJson, GetType(JuiViewChange))
                                OutputOne.Add(jViewChange.Id, jViewChange.Value)
                            End If
                        Else

                            ' Each posted key is decoded into control info, and the "id" field and
                            ' keys that do not decode are dropped.
                            For i = 0 To one.Count - 1
                                sKey = one.GetKey(i)
                                sVal = one.Item(sKey).Trim
                                If StringIsNullOrEmpty(sKey) = True Then Continue For

                                If sKey.Trim = "id" Then Continue For

                                Dim dci As EventWebControlInfo = Util_Get_Control_Info(sKey.Trim)

                                If dci.Decoded = True Then
                                    ' A field belongs to this action only when its action ID
                                    ' matches ActionID and its event reference matches either the
                                    ' event or the record's UID. And and Or both evaluate fully
                                    ' here, which has no side effects.
                                    If dci.TriggerORActionID = ActionID And (dci.EvRef = Me.evRef Or dci.EvRef = mvarAI.UID) Then

                                        ' PlugSelect sets the plug-in name and is not forwarded.
                                        ' The host's own control names listed below are dropped.
                                        ' Every other matching field reaches Case Else and is
                                        ' forwarded under its original key.
                                        Select Case dci.Name_or_ID
                                            Case "PlugSelect"
                                                mvarPlugName = sVal.Trim
                                                Continue For
                                            Case "DivEvActDrag"
                                                Continue For
                                            Case "ActTHENNEVER"
                                                Continue For
                                            Case "EditAct"
                                                Continue For
                                            Case "SaveAct"
                                                Continue For
                                            Case "Act"
                                                Continue For
                                            Case "DeleteAct"
                                                Continue For


                                            Case "AddAction"
                                                Continue For
                                            Case "AdvancedMode"
                                                Continue For
                                            Case "AddGlobalAction"
                                                Continue For
                                            Case "DeleteGlobalAct"
                                                Continue For
                                            Case "DivGActDrag"
                                                Continue For
                                            Case "GlobalActTHENNEVER"
                                                Continue For
                                            Case "EditGlobalAct"
                                                Continue For
                                            Case "SaveGlobalAct"
                                                Continue For
                                            Case "GlobalAct"
                                                Continue For
                                            Case Else
                                        End Select


                                        OutputOne.Add(sKey, sVal)

                                    End If

                                End If

                            Next
                        End If
                    End If

                End If

                'so now we should have all of our normal controls processed,next we must inform the PlugIn 
                'to process his own!!! 

                If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName.Trim) = False Then
                    ' The plug-in is called only when a name is set and at least one field was
                    ' forwarded; if the holder cannot be found, the null reference is caught below
                    ' and reported.
                    If OutputOne IsNot Nothing Then
                        If OutputOne.Count > 0 Then
                            Try
                                ' The plug-in returns an updated record and its data. DataOut is
                                ' copied into DataIn, so later calls such as FormatUI, Handle or
                                ' the next post pass the plug-in's saved state back to it.
                                Dim rtn As IPlugInAPI.strMultiReturn = Plug.ActionProcessPostUI(OutputOne, mvarAI)
                                mvarAI = rtn.TrigActInfo
                                mvarAI.DataIn = rtn.DataOut
                                ' A non-blank result from the plug-in becomes the text returned to
                                ' the page.
                                If rtn.sResult IsNot Nothing AndAlso String.IsNullOrEmpty(rtn.sResult.Trim) = False Then
                                    stb.Length = 0
                                    stb.Append(rtn.sResult)
                                End If

                            Catch ex As Exception
                                stb.Length = 0
                                stb.Append("Error, Exception calling Action Post UI in plug-in: " & mvarPlugName & ": " & ex.Message)
                            End Try

                        End If
                    End If
                End If
            Catch ex As Exception
                stb.Length = 0
                stb.Append("Error, Exception in Plug-In Action Post UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function


        ''' <summary>
        ''' The plug-in action uses the same text for both display forms.
        ''' </summary>
        Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function


        ''' <summary>
        ''' Returns the plug-in's description of the configured action. When the holder is missing,
        ''' the message tells a named but unreachable plug-in apart from one never chosen.
        ''' Exceptions are logged through WriteMon and also returned as text.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New Text.StringBuilder

            Try
                If Plug() Is Nothing Then
                    If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName) = False Then
                        stb.Append("The action for " & HttpUtility.HtmlEncode(mvarPlugName) & " cannot be displayed as the plug-in is not running or is not connected to HomeSeer.")
                    Else
                        stb.Append("The action for the plug-in cannot be displayed because the plug-in has not been chosen or set for use with this action.")
                    End If
                Else
                    Dim temp As String = ""
                    temp = Plug.ActionFormatUI(mvarAI)
                    ' A Nothing or empty description from the plug-in leaves the result empty.
                    If temp IsNot Nothing AndAlso String.IsNullOrEmpty(temp) = False Then
                        stb.Append(temp)
                    End If
                End If
            Catch ex As Exception
                If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName) = False Then
                    WriteMon("Error", "Exception in Plug-In(" & mvarPlugName & ")/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    stb.Append("Exception in Plug-In(" & HttpUtility.HtmlEncode(mvarPlugName) & ")/Format UI: " & ex.Message)
                Else
                    WriteMon("Error", "Exception in Plug-In/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    stb.Append("Exception in Plug-In/Format UI: " & ex.Message)
                End If
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Runs the action by handing the record to the plug-in. Voice_Command and Phone_Line are
        ''' not passed on. Returns False when no holder is found or the plug-in throws, and logs the
        ''' failure with the event's name.
        ''' </summary>
        Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            Try
                If Voice_Command Is Nothing Then Voice_Command = ""
                If Plug() Is Nothing Then
                    Return False
                End If
                Return Plug.HandleAction(mvarAI)

            Catch ex As Exception
                WriteMon("Error", "Event " & EventName(evRef) & " plugin action failed:" & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End Function
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle
            Return Handle("", 0)
        End Function

    End Class

#End Region

#Region "WAIT ACTION"

    ''' <summary>
    ''' Event action that pauses the running event for WaitPeriod; unlike the plug-in action, it
    ''' keeps its event reference in its own field.
    ''' </summary>
    <Serializable>
    Public Class EvACT_WAIT
        Implements EvAct_BASE
        Dim mvarevref As Integer
        Dim mvaraction_order As Integer  'Persistent
        Dim mvarTriggerGroupID As Short  'Persistent
        Dim mvarMessage As String = ""

        ''' <summary>
        ''' The only setting of this action; a public field, so it is saved with the object and
        ''' edited directly by ProcessPostUI.
        ''' </summary>
        Public WaitPeriod As TimeSpan
        Dim mvar_aMisc As UInt32
        Dim mvarActionAdvanced As Boolean
        Dim mvarEnabled As Boolean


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
                Return "Wait"
            End Get

        End Property

        Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If mvar_aMisc And CheckMisc Then Return True
            Return False
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub
        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And Not Misc
        End Sub

        Public Property Misc As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInt32)
                mvar_aMisc = Value
            End Set
        End Property

        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(ByVal Value As Integer)
                mvarevref = Value
            End Set
        End Property

        <DefaultValue(0)>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property

        Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_WAIT
            End Get
        End Property

        ''' <summary>
        ''' Always reports True, and assigning a value has no effect.
        ''' </summary>
        Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set(ByVal Value As Boolean)
                'Nothing to do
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
        ''' <summary>
        ''' Configured only when the period is strictly positive: 00:00:30 gives 30 seconds, so True
        ''' and the bit is set, while zero gives False and clears the bit. Like the plug-in version,
        ''' reading it updates the Misc mask.
        ''' </summary>
        ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim ReturnVal As Boolean = False

                If WaitPeriod.TotalSeconds > 0 Then ReturnVal = True
                If ReturnVal = True Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return ReturnVal
            End Get
        End Property

        ''' <summary>
        ''' Builds a time span picker, without days and with seconds, preset to the current period.
        ''' Its name starts with "WaitAction", which ProcessPostUI matches. submitForm makes a
        ''' change post the form.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New Text.StringBuilder

            Try
                Dim dd As New clsJQuery.jqTimeSpanPicker("WaitAction" & sUnique, "Wait:", "Events", False)

                dd.defaultTimeSpan = WaitPeriod
                dd.showDays = False
                dd.showSeconds = True
                dd.submitForm = True

                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append(dd.Build)
            Catch ex As Exception
                WriteMon("Error", "Exception in (WAIT)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (WAIT)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString

        End Function

        ''' <summary>
        ''' Updates WaitPeriod from the posted picker value. Only the action ID is checked here, not
        ''' the event reference. Returns error text only when an exception occurs, otherwise an
        ''' empty string.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim one As Specialized.NameValueCollection

            Dim stb As New Text.StringBuilder

            Try
                one = System.Web.HttpUtility.ParseQueryString(Data)

                If one IsNot Nothing Then
                    If (one.Count > 0) Then
                        Dim sKey As String
                        Dim sVal As String

                        For i = 0 To one.Count - 1
                            sKey = one.GetKey(i)
                            sVal = one.Item(sKey).Trim
                            If StringIsNullOrEmpty(sKey) = True Then Continue For

                            If sKey.Trim = "id" Then Continue For

                            Dim dci As EventWebControlInfo = Util_Get_Control_Info(sKey.Trim)

                            If dci.Decoded = True Then
                                If dci.TriggerORActionID = ActionID Then

                                    Select Case dci.Name_or_ID

                                        Case "WaitAction"
                                            ' TimeSpan.TryParse sets its result to zero on
                                            ' failure, so the earlier period is saved and
                                            ' restored; "00:01:30" gives 90 seconds, while "abc"
                                            ' leaves the period unchanged.
                                            Dim sngPreviousTime As TimeSpan = WaitPeriod
                                            If TimeSpan.TryParse(sVal.Trim, WaitPeriod) = False Then WaitPeriod = sngPreviousTime

                                        Case Else
                                    End Select
                                End If

                            End If

                        Next
                    End If

                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function

        ''' <summary>
        ''' Plain-text form used outside the HTML editor; any formatting exception gives an empty
        ''' string.
        ''' </summary>
        Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Try
                Return " Wait " & FormatTimeSpan(WaitPeriod, True, True, True)
            Catch ex As Exception
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' HTML form: the word "Wait" and the formatted period, each in its own styled font span,
        ''' followed by 20 padding spaces.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New Text.StringBuilder
            Try

                stb.Append(HTML_Font("", "", "event_Txt_Selection") & "Wait </font>" & vbCrLf)
                stb.Append(HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                stb.Append(FormatTimeSpan(WaitPeriod, True, True, True) & vbCrLf)
                stb.Append("</font>" & AddNBSP(20) & vbCrLf)
            Catch ex As Exception
                WriteMon("Error", "Exception in (WAIT)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (WAIT)/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' A wait touches no device.
        ''' </summary>
        Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            Return False
        End Function
        ''' <summary>
        ''' The command and line do not affect a wait.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            Return Handle()
        End Function
        ''' <summary>
        ''' Holds up the event's following actions for WaitPeriod.
        ''' </summary>
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle
            ' Blocks the calling thread for the whole period. Zero or negative periods skip the
            ' call, which also keeps negative values away from Thread.Sleep, since it rejects them
            ' (except -1 ms).
            If WaitPeriod.TotalMilliseconds > 0 Then System.Threading.Thread.Sleep(WaitPeriod)
            Return True
        End Function

    End Class

#End Region

End Namespace
