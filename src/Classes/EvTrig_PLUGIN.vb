' Adapts a trigger that an external plug-in provides to the event engine's EvTrig_BASE contract.
' The plug-in is looked up on each call by Plug(), using the stored plug-in name and instance.
' Nearly every member forwards to that holder inside a Try that turns any failure into False, zero
' or empty text. The record mvarTI carries the event reference, the trigger number and sub-trigger
' number, the instance and the plug-in's own data. BuildUI, ProcessPostUI, FormatUI,
' TriggerConfigured and TriggerTrue hand mvarTI to the plug-in, and ProcessPostUI replaces it with
' what the plug-in returns.
Imports HomeSeerAPI
Imports System.ComponentModel
Namespace Classes
    <Serializable>
    Public Class EvTrig_PLUGIN
        Implements EvTrig_BASE

#Region "Private Class Variables"
        ''' <summary>
        ''' Backing value for TriggerGroupID, which ProcessPostUI compares against posted control
        ''' IDs to find the fields that belong to this trigger.
        ''' </summary>
        Private mvarTriggerGroupID As Short
        Private mvarLast_Trigger_Time As Date
        Private mvarlasttriggertimevalid As Boolean
        Private mvarRetrigger_Delay As Integer
        Private mvarTriggered As Boolean

        ''' <summary>
        ''' Bit flags of type evTrigMISC, tested by Misc and changed by Misc_Set and Misc_Clear.
        ''' Reading TriggerConfigured also rewrites the TRIGGER_CONFIGURED bit.
        ''' </summary>
        Private mvarTrigMISC As UInteger
        ''' <summary>
        ''' These are public, so a direct assignment can skip the Nothing guard in the setters
        ''' below. pi_Name and pi_Instance turn Nothing back into "" when they are read.
        ''' </summary>
        Public mvarPlugName As String = ""
        Public mvarInstance As String = ""
        ''' <summary>
        ''' Per-trigger record passed to every plug-in call. evRef, PlugTriggerType and
        ''' TriggerSubType read and write its fields directly, and ProcessPostUI replaces it as a
        ''' whole.
        ''' </summary>
        Public mvarTI As IPlugInAPI.strTrigActInfo
#End Region

        ''' <summary>
        ''' Message text for the event page, held only in memory because UIMessage is excluded from
        ''' JSON.
        ''' </summary>
        Private mvarMessage As String = ""
        ''' <summary>
        ''' Sets only the plug-in name. Unlike mvarPIInstance, it writes nothing into mvarTI.
        ''' </summary>
        Public WriteOnly Property mvarPIName As String
            Set(ByVal Value As String)
                If (Value Is Nothing) Then Value = ""
                mvarPlugName = Value
            End Set
        End Property

        Public WriteOnly Property mvarPIInstance As String
            Set(ByVal Value As String)
                If (Value Is Nothing) Then Value = ""
                mvarInstance = Value
                ' The instance is also copied into the record, so the plug-in receives it with
                ' every call that passes mvarTI.
                mvarTI.Instance = Value
            End Set
        End Property

        ''' <summary>
        ''' Not serialized, so a saved and reloaded trigger starts with an empty message.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If (mvarMessage Is Nothing) Then mvarMessage = ""
                UIMessage = mvarMessage
            End Get
            Set(ByVal value As String)
                If (value Is Nothing) Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Resolves the plug-in holder again on every call. A blank name gives Nothing at once.
        ''' Otherwise the name is first tried as a plug-in ID, then as a plug-in name combined with
        ''' the stored instance.
        ''' </summary>
        Private Function Plug() As AbstractPluginHolder
            If String.IsNullOrEmpty(pi_Name.Trim) Then Return Nothing
            Plug = Nothing
            Plug = PluginUtil.GetPluginHolderByID(pi_Name)
            If (Plug Is Nothing) Then Plug = PluginUtil.GetPlugin(pi_Name, pi_Instance)
        End Function

        ''' <summary>
        ''' True only when a holder is found and it reports a non-empty PluginId. Lookup errors are
        ''' swallowed and give False.
        ''' </summary>
        Public Function IsJUIPlugin() As Boolean
            Try
                Dim pi As AbstractPluginHolder = Plug()
                If pi IsNot Nothing Then
                    If pi.PluginId <> "" Then
                        Return True
                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Try
                    ' When no plug-in is found, calling a member on Nothing throws, and the Catch
                    ' turns that into False.
                    Return Plug.HasConditions(TriggerNumber)
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Try
                    Dim pi As AbstractPluginHolder = Plug()
                    If pi IsNot Nothing Then
                        Return pi.HasTriggers()
                    End If
                    Return False
                Catch ex As Exception
                    ' An exception here reports False, the same as a missing plug-in.
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Asks the plug-in about the trigger number stored in mvarTI.TANumber. It returns 0 when
        ''' the plug-in is absent or throws.
        ''' </summary>
        Private ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Try
                    Dim pi As AbstractPluginHolder = Plug()
                    If pi IsNot Nothing Then
                        Return Plug.SubTriggerCount(mvarTI.TANumber)
                    End If
                    Return 0
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Total number of triggers the plug-in offers, or 0 when it cannot be reached.
        ''' </summary>
        Public ReadOnly Property TriggerCount() As Integer
            Get
                Try
                    Dim pi As AbstractPluginHolder = Plug()
                    If pi IsNot Nothing Then
                        Return pi.TriggerCount
                    End If
                    Return 0
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The parameterless form of the interface member always gives empty text.
        ''' </summary>
        Private ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Names sub-trigger iSubTrig of the trigger stored in mvarTI.TANumber. Any failure,
        ''' including a missing plug-in, gives "".
        ''' </summary>
        Private ReadOnly Property iSubTrigName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Try
                    Return Plug.SubTriggerName(mvarTI.TANumber, iSubTrig)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Public form that takes the trigger number from the caller instead of mvarTI. It is
        ''' hidden from editor lists.
        ''' </summary>
        <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
        Public ReadOnly Property SubTriggerName(ByVal iTrigger As Integer, ByVal iSubTrig As Integer) As String
            Get
                Try
                    Return Plug.SubTriggerName(iTrigger, iSubTrig)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Reading this property has a side effect: the result is copied into the
        ''' TRIGGER_CONFIGURED bit of mvarTrigMISC. A missing plug-in, or an exception, counts as
        ''' not configured and clears the bit.
        ''' </summary>
        Public Overloads ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim ret As Boolean = False
                Try
                    Dim plg = Plug()
                    If plg Is Nothing Then Return False
                    ret = plg.TriggerConfigured(mvarTI)
                Catch ex As Exception
                    ret = False
                End Try
                If (ret) Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Asks the plug-in whether the stored trigger uses device dvRef. It gives False when the
        ''' plug-in is missing or throws.
        ''' </summary>
        Public Overloads Function TriggerReferencesDevice(ByVal dvRef As Integer) As Boolean
            Dim ret As Boolean = False
            Try
                Dim plg = Plug()
                If plg IsNot Nothing Then
                    ret = plg.TriggerReferencesDevice(mvarTI, dvRef)
                End If
            Catch ex As Exception
                ret = False
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' With DefaultValue 0 and IgnoreAndPopulate, a group ID of 0 is left out of the JSON and
        ''' restored as 0 when the trigger is loaded.
        ''' </summary>
        <DefaultValue(0)>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                TriggerGroupID = mvarTriggerGroupID
            End Get
            Set(ByVal Value As Short)
                mvarTriggerGroupID = Value
            End Set
        End Property

        ''' <summary>
        ''' The event reference lives inside mvarTI, so the plug-in sees the same value this
        ''' property returns.
        ''' </summary>
        Public Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                evRef = mvarTI.evRef
            End Get
            Set(ByVal Value As Integer)
                mvarTI.evRef = Value
            End Set
        End Property

        Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_PLUGIN
            End Get
        End Property

        ''' <summary>
        ''' With pi_Name "Foo" the text is "A Foo Event Occurs". A blank name, or an exception,
        ''' gives the generic wording.
        ''' </summary>
        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Try
                    If String.IsNullOrEmpty(pi_Name.Trim) Then
                        Return "A Plug-In Event Occurs"
                    Else
                        Return "A " & pi_Name.Trim & " Event Occurs"
                    End If
                Catch ex As Exception
                End Try
                Return "A Plug-In Event Occurs"
            End Get
        End Property
        ''' <summary>
        ''' Plug-in triggers have no counter, no value-set trigger, and report version 1.
        ''' </summary>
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
        ''' Name of plug-in trigger number iTrig, or "" when the plug-in cannot be reached.
        ''' </summary>
        Public ReadOnly Property PlugTriggerName(ByVal iTrig As Integer) As String
            Get
                Try
                    Dim pi As AbstractPluginHolder = Plug()
                    If pi IsNot Nothing Then
                        Return Plug.TriggerName(iTrig)
                    End If
                    Return ""
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Stored as mvarTI.TANumber, which SubTriggerCount and iSubTrigName use as the trigger
        ''' number.
        ''' </summary>
        Public Property PlugTriggerType() As Integer
            Get
                PlugTriggerType = mvarTI.TANumber
            End Get
            Set(ByVal Value As Integer)
                mvarTI.TANumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored as mvarTI.SubTANumber. Any exception while setting it is ignored.
        ''' </summary>
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                TriggerSubType = mvarTI.SubTANumber
            End Get
            Set(ByVal Value As Integer)
                Try
                    mvarTI.SubTANumber = Value
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' The flag word is excluded from JSON, so flags such as TRIGGER_CONFIGURED are rebuilt at
        ''' run time, for example by reading TriggerConfigured.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore>
        Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                iTrigMisc = mvarTrigMISC
            End Get
            Set(ByVal Value As UInteger)
                mvarTrigMISC = Value
            End Set
        End Property

        ''' <summary>
        ''' True when any bit of CheckMisc is set. If the flags hold bits A and C and CheckMisc has
        ''' A and B, the And keeps A, so the result is True.
        ''' </summary>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            Misc = (mvarTrigMISC And CheckMisc) <> 0
        End Function

        ''' <summary>
        ''' Or adds the given bits and leaves the others untouched.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub

        ''' <summary>
        ''' And Not removes only the given bits. Clearing A from a word holding A and C leaves C.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        ''' <summary>
        ''' Builds the HTML editor for this trigger. While no plug-in name is stored and none
        ''' resolves, it lists candidate plug-ins in a drop-list whose choice ProcessPostUI saves.
        ''' Otherwise it returns the plug-in's own TriggerBuildUI output for mvarTI. Errors come
        ''' back as red HTML text, not as exceptions.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String
            Dim stb As New System.Text.StringBuilder
            Dim sError As String = ""
            ' Prebuilt message, returned only when the plug-in table is Nothing or empty.
            sError &= "<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>"
            sError &= "No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer."
            sError &= "</b></font><br>" & vbCrLf
            Dim WebCtrl As eventsPageBuilder.EventWebControlInfo
            Try
                ' Decodes the control ID "Testing" plus sUnique. When decoding succeeds, the event
                ' reference it carries is copied into mvarTI before the plug-in is called.
                WebCtrl = eventsPageBuilder.Util_Get_Control_Info("Testing" & sUnique)
            Catch ex As Exception
                WebCtrl.Decoded = False
            End Try
            If WebCtrl.Decoded Then mvarTI.evRef = WebCtrl.EvRef
            Try
                ' The selection list is shown only when both the lookup fails and the name is
                ' blank. A set name whose plug-in is not running falls to the Else branch and gets
                ' an explanation instead.
                If (Plug() Is Nothing) AndAlso String.IsNullOrEmpty(pi_Name.Trim) Then
                    Dim dl As New clsJQuery.jqDropList("PlugSelect" & sUnique, "Events", True)
                    Dim objCount As Integer = 0

                    dl.toolTip = "Use this list of plug-ins which offer Triggers to choose the plug-in trigger that you want to use."

                    ' The blank first entry is selected, so no plug-in is chosen until the user
                    ' picks one. Because of it, a list with a single item means no candidates were
                    ' added.
                    dl.AddItem(" ", " ", True)

                    If PluginUtil.IOobjs Is Nothing Then Return sError
                    If PluginUtil.IOobjs.Count < 1 Then Return sError

                    Dim pIO As AbstractPluginHolder = Nothing
                    For pCount As Integer = 0 To PluginUtil.IOobjs.Count - 1
                        pIO = PluginUtil.IOobjs.Values(pCount)
                        If pIO Is Nothing Then Continue For
                        ' objCount counts only holders that have an interface, and it is used
                        ' later to choose which "none found" message to show.
                        If pIO.HasNoInterface Then Continue For
                        objCount += 1
                        Try
                            ' A plug-in is listed when it reports triggers, or when any trigger
                            ' number from 1 to TriggerCount has conditions. Exit For keeps it to
                            ' one entry per plug-in, and an exception from one plug-in only skips
                            ' that plug-in.
                            If pIO.HasTriggers Then
                                dl.AddItem(pIO.PluginName, pIO.PluginName, False)
                            Else
                                For i = 1 To pIO.TriggerCount
                                    If pIO.HasConditions(i) Then
                                        dl.AddItem(pIO.PluginName, pIO.PluginName, False)
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                    ' No plug-ins with an interface gives the "no plug-ins" text. Some present but
                    ' none qualifying gives the "none support triggers" text.
                    If dl.items.Count = 1 Then
                        stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                        If objCount < 1 Then
                            stb.Append("No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer.")
                        Else
                            stb.Append("No plug-ins that support triggers were found.  If you believe this is in error, please make sure your plugins are running and connected to HomeSeer.")
                        End If
                        stb.Append("</b></font><br>" & vbCrLf)
                    Else
                        stb.Append(dl.Build & "<br>" & vbCrLf)
                    End If
                Else
                    Try
                        ' A named plug-in that cannot be found is reported by name. This happens
                        ' before any call is made to it.
                        If (Plug() Is Nothing) Then
                            If Not String.IsNullOrEmpty(pi_Name.Trim) Then
                                Return "The plug-in " & pi_Name & " is not running or is not connected to HomeSeer."
                            Else
                                Return "Error, could not get a reference to the plug-in. Plug-In name is empty."
                            End If
                        End If
                        ' sUnique and mvarTI are passed through so the plug-in can build control
                        ' IDs that ProcessPostUI later decodes.
                        stb.Append(Plug.TriggerBuildUI(sUnique, mvarTI))
                    Catch ex As Exception
                        ' Partial output is discarded so only the error text is returned.
                        stb.Length = 0
                        stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                        stb.Append("Error calling the plug-in to get the trigger UI: " & ex.Message)
                        stb.Append("</b></font><br>" & vbCrLf)
                    End Try
                End If
            Catch ex As Exception

                ' Outer handler for failures outside the plug-in call, such as while building the
                ' plug-in list.
                stb.Length = 0
                stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                stb.Append("Error generating Trigger UI for Plug-In Trigger: " & ex.Message)
                stb.Append("</b></font><br>" & vbCrLf)
            End Try

            Return stb.ToString

        End Function

        ''' <summary>
        ''' Interface entry point that delegates to the Friend BuildUI.
        ''' </summary>
        Private Function IBuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return Me.BuildUI(sUnique)
        End Function

        ''' <summary>
        ''' Handles a post from the trigger editor. It keeps only the fields that belong to this
        ''' trigger, stores a newly picked plug-in name, and forwards the remaining fields to the
        ''' plug-in's TriggerProcessPostUI. It returns the plug-in's result text, an error text, or
        ''' "" when there is nothing to report. Empty Data returns "" without touching state.
        ''' </summary>
        Public Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim nvc As System.Collections.Specialized.NameValueCollection
            Dim jNvc As New System.Collections.Specialized.NameValueCollection

            Dim stb As New System.Text.StringBuilder

            Try
                ' Data is treated as a URL-encoded query string of name=value pairs.
                nvc = System.Web.HttpUtility.ParseQueryString(Data)
                If nvc IsNot Nothing AndAlso nvc.Count > 0 Then
                    Dim sKey As String
                    Dim sValue As String
                    Dim wc As eventsPageBuilder.EventWebControlInfo
                    Dim action = nvc("action")
                    ' For this action only the viewchange field is used. It is Base64 text that
                    ' decodes to UTF-16 JSON describing one changed control, and that single Id
                    ' and Value are forwarded.
                    If action = "update_jui_trig" Then
                        Dim viewChange = nvc("viewchange")
                        If viewChange IsNot Nothing Then
                            Dim bytes = Convert.FromBase64String(viewChange)
                            Dim data2 = System.Text.Encoding.Unicode.GetString(bytes)
                            Dim jv As Web_UI_Util.JuiViewChange = Newtonsoft.Json.JsonConvert.DeserializeObject(data2, GetType(Web_UI_Util.JuiViewChange))
                            jNvc.Add(jv.Id, jv.Value)
                        End If
                    Else
                        ' Each key is a control ID in the events-page format. Keys that do not
                        ' decode are dropped.
                        For nvCount As Integer = 0 To nvc.Count - 1
                            sKey = nvc.GetKey(nvCount)
                            sValue = nvc.Item(sKey).Trim
                            If StringIsNullOrEmpty(sKey) Then Continue For

                            ' The plain "id" field carries no trigger data and is skipped.
                            If sKey.Trim = "id" Then Continue For
                            wc = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)

                            If wc.Decoded Then
                                ' Controls from other trigger groups or other trigger numbers on
                                ' the same page are ignored, so only this trigger's fields are
                                ' handled.
                                If wc.EventTriggerGroupID = Me.TriggerGroupID And wc.TriggerORActionID = TriggerID Then
                                    Dim name = wc.Name_or_ID
                                    Select Case name
                                        Case "PlugSelect"
                                            ' Choosing a plug-in only stores its name. Because
                                            ' pi_Name is then set, the next BuildUI asks that
                                            ' plug-in for its UI instead of showing the list.
                                            mvarPIName = sValue.Trim
                                        ' These names belong to the events page itself and are
                                        ' consumed there, so they are not passed to the plug-in.
                                        Case "Trigger_Select"
                                        Case "AddTrigger"
                                        Case "Delete"
                                        Case "DivTrigDrag"
                                        Case "TrigIFANDIFORIF"
                                        Case "EditTrig"
                                        Case "SaveTrig"
                                        Case "Trig"
                                        Case "SubTrig"
                                        Case "NewGlobalCondition"
                                        Case "DivGCondDrag"
                                        Case "GlobalCondEditAll"
                                        Case "AddGlobalCondition"
                                        Case "GlobalCondTrigIFANDIFORIF"
                                        Case "EditGlobalCond"
                                        Case "SaveGlobalCond"
                                        Case "GlobalCond"
                                        Case "SubGlobalCond"
                                        Case "DeleteGlobalCond"
                                        ' Any other control of this trigger is assumed to belong
                                        ' to the plug-in's own UI and is forwarded with its
                                        ' trimmed value.
                                        Case Else
                                            jNvc.Add(sKey, sValue)
                                    End Select
                                End If
                            End If
                        Next
                    End If

                    ' Without a plug-in name there is no one to forward to, so collected fields
                    ' are dropped and "" is returned.
                    If Not String.IsNullOrEmpty(pi_Name.Trim) Then

                        If jNvc IsNot Nothing AndAlso jNvc.Count > 0 Then
                            Try
                                Dim sCurrent As IPlugInAPI.strTrigActInfo = mvarTI
                                Dim RetInfo As IPlugInAPI.strMultiReturn
                                ' The plug-in returns a new record. It replaces mvarTI, and the
                                ' returned DataOut becomes DataIn, so later calls such as FormatUI
                                ' and TriggerTrue see the updated settings.
                                RetInfo = Plug.TriggerProcessPostUI(jNvc, mvarTI)
                                mvarTI = RetInfo.TrigActInfo
                                mvarTI.DataIn = RetInfo.DataOut

                                ' Only non-blank result text from the plug-in is returned to the
                                ' page. Otherwise the builder stays empty.
                                If RetInfo.sResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(RetInfo.sResult.Trim) Then
                                    stb.Length = 0
                                    stb.Append(RetInfo.sResult)
                                End If
                            Catch ex As Exception
                                stb.Length = 0
                                stb.Append("Error, Exception calling Trigger Post UI in plug-in: " & pi_Name & ": " & ex.Message)
                            End Try
                        End If
                    End If
                End If
            Catch ex As Exception
                stb.Length = 0
                stb.Append("Error, Exception in Plug-In Trigger Post UI: " & ex.Message)
            End Try
            ' Empty text means the post was accepted with nothing to report.
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Gives the read-only summary of the trigger. When the plug-in is found this is its
        ''' TriggerFormatUI text for mvarTI. When it is missing, the text explains whether no name
        ''' is set or the named plug-in is not connected. Nothing or empty plug-in output gives "".
        ''' </summary>
        Friend Function FormatUI() As String

            Dim stb As New System.Text.StringBuilder
            Try
                If (Plug() Is Nothing) Then
                    If Not String.IsNullOrEmpty(pi_Name.Trim) Then
                        stb.Append("The trigger for " & pi_Name & " cannot be displayed as the plug-in is not running or is not connected to HomeSeer.")
                    Else
                        stb.Append("The trigger for the plug-in cannot be displayed because the plug-in has not been chosen or set for use with this trigger.")
                    End If
                Else
                    Dim sTrig As String = ""
                    sTrig = Plug.TriggerFormatUI(mvarTI)
                    If sTrig IsNot Nothing AndAlso Not String.IsNullOrEmpty(sTrig) Then
                        stb.Append(sTrig)
                    End If
                End If
            Catch ex As Exception
                ' An exception becomes part of the returned text and does not propagate, naming
                ' the plug-in when a name is stored.
                If Not String.IsNullOrEmpty(pi_Name.Trim) Then
                    stb.Append(" ERROR: The trigger for " & pi_Name.Trim & " cannot be displayed due to this exception: " & ex.Message)
                Else
                    stb.Append(" ERROR: The trigger for a plug-in cannot be displayed due to this exception: " & ex.Message)
                End If
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Interface entry point that delegates to the Friend FormatUI.
        ''' </summary>
        Private Function IFormatUI() As String Implements EvTrig_BASE.FormatUI
            Return Me.FormatUI()
        End Function

        ''' <summary>
        ''' Whether this trigger is used as a condition, as the plug-in reports it for mvarTI. Only
        ''' holders of type PluginHolder are asked, through their remote API interface; any other
        ''' holder, a missing one, or an exception reads as False. A False value is left out of the
        ''' JSON.
        ''' </summary>
        <DefaultValue(False)>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Condition = False
                Try
                    Dim Plg As AbstractPluginHolder = Me.Plug
                    If TypeOf (Plg) Is PluginHolder Then
                        Condition = DirectCast(Plg.GetInterface, HomeSeerAPI.IAllRemoteAPI).Condition(Me.mvarTI)
                    Else
                        Condition = False
                    End If
                Catch ex As Exception
                    Condition = False
                End Try
            End Get
            Set(ByVal value As Boolean)
                Try
                    Dim Plg As AbstractPluginHolder = Me.Plug
                    ' The setter reaches the plug-in only through a PluginHolder. Otherwise the
                    ' value is dropped, and exceptions are ignored.
                    If TypeOf (Plg) Is PluginHolder Then
                        DirectCast(Plg.GetInterface, HomeSeerAPI.IAllRemoteAPI).Condition(Me.mvarTI) = value
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Never returns Nothing: a null backing field is replaced with "", so callers can call
        ''' Trim on the result.
        ''' </summary>
        Public ReadOnly Property pi_Name() As String
            Get
                If (mvarPlugName Is Nothing) Then mvarPlugName = ""
                pi_Name = mvarPlugName
            End Get
        End Property

        ''' <summary>
        ''' Same rule as pi_Name, applied to the instance, which Plug uses in its name-and-instance
        ''' lookup.
        ''' </summary>
        Public ReadOnly Property pi_Instance() As String
            Get
                If (mvarInstance Is Nothing) Then mvarInstance = ""
                pi_Instance = mvarInstance
            End Get
        End Property

        ''' <summary>
        ''' Decides whether the trigger fires for the given record. It returns False when the event
        ''' cannot be found. It also returns False while the engine is catching up, unless the event
        ''' has INCLUDE_PF set. Next it returns False when the plug-in is not found, including when
        ''' that plug-in is still pending. Otherwise the decision is the plug-in's own TriggerTrue.
        ''' </summary>
        Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean

            Dim EV As EventClass = Nothing
            Try
                EV = EventManager.GetEvent(Me.evRef)
            Catch ex As Exception
                EV = Nothing
            End Try

            If EV Is Nothing Then
                TriggerTrue = False
                Exit Function
            End If

            ' During catch-up, only events flagged with INCLUDE_PF may fire.
            If gCatchingUp Then
                If Not EV.MiscCheck(evMISC.INCLUDE_PF) Then
                    TriggerTrue = False
                    Exit Function
                End If
            End If

            Dim Plug As AbstractPluginHolder = Me.Plug
            If Plug Is Nothing Then
                ' Checks the pending list with the same name and instance used by Plug.
                Dim PIIOPending As AbstractPluginHolder = PluginUtil.IOobjsPendingGet(pi_Name, pi_Instance)
                If PIIOPending IsNot Nothing Then
                    TriggerTrue = False
                    Exit Function
                End If
            End If
            Try
                If (Plug Is Nothing) Then
                    TriggerTrue = False
                Else
                    ' The record and True are passed to the plug-in, which makes the actual
                    ' decision.
                    TriggerTrue = Plug.TriggerTrue(TrigInfo, True)
                End If
            Catch ex As Exception
                ' A plug-in exception is logged as a warning naming the event, and it counts as
                ' not triggered.
                WriteMon("Warning", "Exception attempting to evaluate a plug-in trigger in event " & EventName(TrigInfo.evRef) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                TriggerTrue = False
            End Try

        End Function
        ''' <summary>
        ''' Interface form: the time value is ignored, and the stored mvarTI is evaluated instead.
        ''' </summary>
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            Return TriggerTrue(mvarTI)
        End Function

    End Class
End Namespace
