Option Strict On
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Action with no settings of its own. It shows no controls, stores nothing from a post and always
''' reports itself configured; its description text is fixed.
''' </summary>
<Serializable()> Public Class EvACT_GLOBAL_ACTIONS
    Implements EvAct_BASE

    Dim mvarevref As Integer                                                'Event reference So the action can retrieve info from the parent event.
    Dim mvaraction_order As Integer

    ''' <summary>
    ''' Bit flags read and written through MiscCheck, Misc_Set and Misc_Clear.
    ''' </summary>
    Dim mvar_aMisc As UInt32                                                'REM this is the long version of the action's misc property.
    Dim mvarActionAdvanced As Boolean
    Dim mvarEnabled As Boolean
    Dim mvarMessage As String = ""

#Region "Common Methods Required for Action Plugin"

    <Newtonsoft.Json.JsonIgnore()> Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then mvarMessage = "" Else mvarMessage = value
        End Set
    End Property
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Run The Event Group Actions"
        End Get
    End Property
    ''' <summary>
    ''' True when any one of the bits in CheckMisc is set, not only when all of them are.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        'This function is provided by every new acction plugin.  Your EvActions will set it's own MISC properties.
        If ((mvar_aMisc And CheckMisc) > 0) Then Return True
        Return False
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        'This function is provided by every new acction plugin.  Your EvActions will set it's own MISC properties.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        'This function is provided by every new acction plugin.  Your EvActions will set it's own MISC properties.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef              'IMPORTANT * This is the Events Reference ID Number, the action creator must *Get and *Set this value using the value passed.  it is used to save and retrieve information belonging to the event.
        Get
            Return mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property

    ''' <summary>
    ''' With IgnoreAndPopulate a zero order is left out of the JSON, and a missing value reads back
    ''' as zero.
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type                     'This is a permanent number, previously issued to your action plugin.
        Get
            Return ACTION_TYPE.ACTION_GLOBAL_ACTIONS
        End Get
    End Property
    ''' <summary>
    ''' With nothing to choose, the action is always configured; each read also sets the
    ''' ACTION_CONFIGURED bit in Misc.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Misc_Set(evActMISC.ACTION_CONFIGURED)
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Always reports advanced mode; values written to it are discarded.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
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
            mvarEnabled = CBool(value)
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string, since there is nothing for the user to pick.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        'sUnique is passed in by the HSPI_SDKACTIONS.vb interface when it calls this function.  This string does't need to be used,
        '  but you should include this string in the HTML or JQuery controls to keep them unique within the HTML document.
        '  This string always starts with a _ (underscore).
        Dim stb As New System.Text.StringBuilder
        Try

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' Always returns an empty string; no posted value changes this action.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        'The ActionID is not used here, it is used internally and passed in only for your information.

        ' This function is called when the user presses a submit button (save or controls with AutoPostBack=True) on an action in the event UI.
        '  The Data string contains all the name value pairs from the html page and are URL Encoded.
        Return ""
    End Function
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function
    ''' <summary>
    ''' Fixed description, independent of any stored state.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        'FormatUI should return an HTML formatted string describing this action.  Example: "<b>IF</b> Device "Window Shades" = Open (100%)"
        'Please use Web_UI_Util.HTML_Font() to create fonts, sized and colored to match your plugins buttons.  Example: "IF Device" & HTML_Font("", "", "event_Txt_Selection") & "Dim 100%</font>"

        Dim stb As New System.Text.StringBuilder
        Try
            stb.Append("Run the Event Group Actions")
        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        Return False
    End Function
    ''' <summary>
    ''' Runs the actions of the event's group (EventGroup.GlobalActions) in their order.
    ''' </summary>
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(mvarevref)
        If ev Is Nothing OrElse ev.EvGroup Is Nothing Then Return False
        RunActions(ev.GetEventGlobalActions, Voice_Command, Phone_Line)
        Return True
    End Function
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        Return Handle("", 0)
    End Function
#End Region

End Class
End Namespace
