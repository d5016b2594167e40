' Implements the "End This Event" action, which has no settings of its own. Its editor renders
' nothing, posted form data is ignored, and it always reports itself configured. Handle only
' returns True; the remaining members carry the shared action bookkeeping of EvAct_BASE, such as
' the Misc flags, order and enabled state.
Imports System.Text
Imports Newtonsoft.Json

Namespace Classes
<Serializable>
Public Class EvACT_END_EVENT
    Implements EvAct_BASE
    Private mvarevref As Integer
    Private mvaraction_order As Integer

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Never handed out as Nothing; a Nothing assignment is stored as an empty string.
    ''' </summary>
    Private mvarMessage As String = ""
    <JsonIgnore()>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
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
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "End This Event"
        End Get
    End Property
    ''' <summary>
    ''' Bit set of evActMISC flags; MiscCheck is True when any requested bit is set.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarEnabled As Boolean
    Public Overloads Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) <> 0 Then Return True Else Return False
    End Function
    Public Overloads Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Overloads Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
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
    ''' Json.NET omits this when it is 0 and supplies 0 when the JSON lacks it.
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
            Return ACTION_TYPE.ACTION_END_EVENT
        End Get
    End Property
    Public Overloads ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' With nothing to set up, each read marks the action configured and returns True.
            Misc_Set(evActMISC.ACTION_CONFIGURED)
            Return True
        End Get

    End Property
    Public Overloads Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always True; assignments are not stored.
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
            ' CBool throws for values it cannot convert to Boolean.
            mvarEnabled = CBool(value)
        End Set
    End Property

    ''' <summary>
    ''' With no settings the editor area is an empty string.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New StringBuilder

        Return sb.ToString
    End Function
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' No controls exist, so any post is ignored and no error is reported.
        Return ""
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    Friend Overloads Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sb As New StringBuilder

        Try
            ' The summary is the fixed action name; the Catch only guards the builder.
            sb.Append("End This Event")

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        ' No device is involved, so this never matches.
        Return False
    End Function
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Return Handle()
    End Function
    ''' <summary>
    ''' The run of the event stops after this action (mdlActions.RunActions).
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        Return True
    End Function

End Class
End Namespace
