' Implements the EvAct_BASE action that raises a notification with a category, a title and a
' message. BuildUI renders a category drop list and two text boxes whose names carry the page's
' unique suffix. ProcessPostUI reads those fields back into the public fields for the matching
' action ID. FormatUI and FormatUIBS describe the stored settings with HTML-encoded text, and
' Handle expands replacement variables and adds the notification. ActionConfigured requires only a
' non-empty title and, as a side effect, sets or clears ACTION_CONFIGURED in Misc; FormatUI reads
' it before choosing its output.
Imports HomeSeerAPI
Imports System.Text

Namespace Classes
    <Serializable()> _
    Public Class EvACT_NOTIFICATION
        Implements EvAct_BASE

        'STANDARDS FOR ADDING NEW ACTION MODULE
        'Enum is in evActType.vb
        'Set Flags to keep track of if it has been added (base class corresponds with array position on web page)
        'Don't forget to follow braking system in base for adding modules/base functionality
        '       Including Decode_Specifics and base Decode function

        Private mvarevref As Integer
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Short

#Region "Base Class Vars"
        ''' <summary>
        ''' Holds the integer value of a NotificationCategory member. ProcessPostUI stores only
        ''' values the enum defines, and FormatUI and Handle cast the value back to the enum.
        ''' </summary>
        Public mvarNotificationCategory As Integer
        Public mvarNotificationTitle As String = ""
        Public mvarNotificationMessage As String = ""

        Dim mvarMessage As String = ""   'varible to collect error text for UI

        Private mvar_aMisc As UInt32
        Private mvarActionAdvanced As Boolean
        Private mvarEnabled As Boolean
#End Region

#Region "Base Class Properties"

        ''' <summary>
        ''' The member names of NotificationCategory, taken from the enum on every read. JsonIgnore
        ''' keeps this computed list out of the serialized action.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnoreAttribute> _
        Public ReadOnly Property NotificationCategoryList() As String()
            Get
                Return [Enum].GetNames(GetType(HomeSeerUtil.NotificationManager.NotificationCategory))
            End Get
        End Property

        <Newtonsoft.Json.JsonIgnoreAttribute> _
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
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
        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                Return "Create Notification"
            End Get
        End Property

        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            ' True when any bit of CheckMisc is set in the mask, not only when all of its bits are
            ' set.
            If CBool(mvar_aMisc And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = (mvar_aMisc Or CUInt(Misc))
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            ' Inverting the flag before the AND clears only that flag's bits and leaves the other
            ' flags in place.
            mvar_aMisc = mvar_aMisc And Not Misc
        End Sub

        Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
            Get
                Misc = mvar_aMisc
            End Get
            Set(ByVal Val As UInt32)
                mvar_aMisc = Val
            End Set
        End Property


        Public Property evRef() As Integer Implements EvAct_BASE.evRef
            Get
                evRef = mvarevref
            End Get
            Set(ByVal Value As Integer)
                mvarevref = Value
            End Set
        End Property

        ''' <summary>
        ''' An order of 0 is omitted from the JSON and restored as 0 when the property is missing on
        ''' load.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)> _
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> _
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Action_Order = mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property


        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_NOTIFICATION
            End Get
        End Property

        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                ' Advanced mode is fixed off: the getter returns False and the setter discards its
                ' value.
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property
        Public Property Enabled As Object Implements EvAct_BASE.Enabled
            Get
                Return mvarEnabled
            End Get
            Set(value As Object)
                ' The Object value goes through CBool, so "False", 0 and similar values convert,
                ' and an unconvertible value throws.
                mvarEnabled = CBool(value)
            End Set
        End Property

        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim repl As Boolean = False
                repl = True
                ' Only the title is checked, so any message, including an empty one, still counts
                ' as configured.
                If mvarNotificationTitle = "" Then repl = False
                If repl = True Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return repl
            End Get
        End Property

#End Region

        Friend Function BuildUI(ByVal sUnique As String) As String
            Dim stb As New StringBuilder
            Try
                Dim dl As New clsJQuery.jqDropList("NotificationCategory" & sUnique, "Events", True)
                For Each cat As String In NotificationCategoryList
                    ' Each item's value is the member's integer, which ProcessPostUI can parse
                    ' back with Val. The item whose value equals the stored category is
                    ' preselected; for example, a member worth 2 is selected when
                    ' mvarNotificationCategory is 2.
                    Dim value As Integer = CInt([Enum].Parse(GetType(HomeSeerUtil.NotificationManager.NotificationCategory), cat))
                    dl.AddItem(cat, value.ToString, value = mvarNotificationCategory)
                Next
                stb.Append("Category: " & dl.Build & "<br>" & vbCrLf)
                ' Each control name is the base name that ProcessPostUI matches plus sUnique,
                ' which keeps two notification actions on one page apart.
                Dim tb As New clsJQuery.jqTextBox("NotificationTitle" & sUnique, "text", mvarNotificationTitle, "Events", 40, True)
                stb.Append("Title: " & tb.Build & "<br>" & vbCrLf)
                tb = New clsJQuery.jqTextBox("NotificationMessage" & sUnique, "text", mvarNotificationMessage, "Events", 60, True)
                stb.Append("Message: " & tb.Build)
            Catch ex As Exception
                ' On an exception, the error is logged and returned as the UI text, so the partly
                ' built HTML is still returned with the message after it.
                WriteMon("Error", "Exception in (Notification Action)/Build UI: " & ex.Message)
                stb.Append("Exception in (Notification Action)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Private Function BuildUI1(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Return BuildUI(sUnique)
        End Function

        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String
            ' An empty post returns "", which callers take as success with nothing changed.
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim collection As Specialized.NameValueCollection
            Dim stb As New StringBuilder
            Dim name As String
            Dim value As String
            Dim ctrl As EventWebControlInfo
            Try
                collection = System.Web.HttpUtility.ParseQueryString(Data)
                If collection Is Nothing Then Exit Try
                If collection.Count < 1 Then Exit Try

                For IDX As Integer = 0 To collection.Count - 1
                    name = collection.GetKey(IDX)
                    value = collection.Item(name).Trim
                    If StringIsNullOrEmpty(name) Then Continue For
                    If name.Trim = "id" Then Continue For
                    ctrl = Util_Get_Control_Info(name.Trim)
                    If Not ctrl.Decoded Then Continue For
                    ' Fields for other actions on the same page decode with a different action ID
                    ' and are left for those actions.
                    If ctrl.TriggerORActionID <> ActionID Then Continue For

                    Select Case ctrl.Name_or_ID
                        Case "NotificationCategory"
                            ' The category is stored only if the value is numeric and is a defined
                            ' enum member; otherwise the previous category stays. For example, "3"
                            ' is kept only if 3 is a NotificationCategory value, and "abc" is
                            ' ignored.
                            If IsNumeric(value) AndAlso [Enum].IsDefined(GetType(HomeSeerUtil.NotificationManager.NotificationCategory), CInt(Val(value))) Then mvarNotificationCategory = CInt(Val(value))
                        Case "NotificationTitle"
                            ' Title and message are stored as posted after trimming, without
                            ' encoding; FormatUI and FormatUIBS encode them when they display
                            ' them.
                            mvarNotificationTitle = value
                        Case "NotificationMessage"
                            mvarNotificationMessage = value
                    End Select
                Next
            Catch ex As Exception
                WriteMon("Error", "Exception in (Notification Action)/Process Post UI: " & ex.Message)
                stb.Append("Exception in (Notification Action)/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Private Function ProcessPostUI1(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            Return ProcessPostUI(Data, ActionID)
        End Function

        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Try
                ' The action name is prefixed with a space, and title and message are
                ' HTML-encoded. If any step throws, the method falls through to the empty string
                ' below.
                Return " " & ActionName & "<br>Title: " & System.Web.HttpUtility.HtmlEncode(mvarNotificationTitle) & "<br>Message: " & System.Web.HttpUtility.HtmlEncode(mvarNotificationMessage)
            Catch ex As Exception

            End Try

            Return ""
        End Function

        Friend Function FormatUI() As String
            Dim stb As New StringBuilder
            Try
                ' Reading ActionConfigured here also refreshes the ACTION_CONFIGURED bit in Misc,
                ' so building the summary updates the mask.
                If Not ActionConfigured Then
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No notification title has been entered)</font>")
                Else
                    ' The category prints as its enum name. A stored number with no matching
                    ' member would print as its digits, because Enum.ToString behaves that way.
                    stb.Append("Create a " & HTML_Font("", "", "event_Txt_Selection") & CType(mvarNotificationCategory, HomeSeerUtil.NotificationManager.NotificationCategory).ToString & "</font> notification")
                    stb.Append(" titled " & HTML_Font("", "", "event_Txt_Selection") & System.Web.HttpUtility.HtmlEncode(mvarNotificationTitle) & "</font>")
                    stb.Append(" with the message " & HTML_Font("", "", "event_Txt_Selection") & System.Web.HttpUtility.HtmlEncode(mvarNotificationMessage) & "</font>")
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in (Notification Action)/Format UI: " & ex.Message)
                stb.Append("Exception in (Notification Action)/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Private Function FormatUI1() As String Implements EvAct_BASE.FormatUI
            Return FormatUI()
        End Function
        ''' <summary>
        ''' A notification uses no device, so every device reference gets False.
        ''' </summary>
        Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            Return False
        End Function
        ''' <summary>
        ''' The voice command and phone line are ignored; both overloads raise the same
        ''' notification.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            Return Handle()
        End Function
        ''' <summary>
        ''' Hands the notification, its title and message after their replacement variables, to the notification
        ''' service.
        ''' </summary>
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle
            ' Title and message pass through ReplacementVariables on each run, and only the local
            ' copies get the result, so the stored fields stay unchanged between runs.
            Dim sTitle As String = ReplacementVariables(mvarNotificationTitle)
            Dim sMessage As String = ReplacementVariables(mvarNotificationMessage)
            ' The stored integer is cast back to NotificationCategory. ProcessPostUI admits only
            ' defined values, so a posted category is always a valid member here.
            HomeSeerUtil.NotificationManager.NotificationService.AddNotification(CType(mvarNotificationCategory, HomeSeerUtil.NotificationManager.NotificationCategory), sTitle, sMessage)
            ' The monitor entry names the event, looked up from evRef, and shows the title and
            ' message as they were sent.
            WriteMon("Notification", "Event " & EventName(evRef) & " created a notification: " & sTitle & ": " & sMessage)
            ' True is returned once AddNotification returns; an exception from it or from
            ' ReplacementVariables goes to the caller, because the method has no Try.
            Return True
        End Function

    End Class
End Namespace
