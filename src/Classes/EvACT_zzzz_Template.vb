' Implements the EvAct_BASE action contract as a skeleton, showing the members that every action
' module fills in. State lives in private fields: an event reference, an order, a Misc bit mask,
' the advanced-mode and enabled flags, and a UI message string. The interface members BuildUI,
' ProcessPostUI and FormatUI are private wrappers that forward to Friend versions, so code in the
' same assembly can call the Friend methods directly. ProcessPostUI keeps only posted fields whose
' decoded control belongs to the given action ID. ActionConfigured always reports False and clears
' the configured bit in Misc, and Handle returns False.
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
Imports System.Collections.Specialized
Imports System.Diagnostics
Imports System.Reflection
Imports System.Text
Imports System.Timers
Imports System.Web
Imports Newtonsoft.Json

Namespace Classes
    <Serializable()> _
    Public Class EvACT_zzzz_Template
        Implements EvAct_BASE

        'STANDARDS FOR ADDING NEW ACTION MODULE
        'Enum is in evActType.vb
        'Set Flags to keep track of if it has been added (base class corresponds with array position on web page)
        'Don't forget to follow braking system in base for adding modules/base functionality
        '       Including Decode_Specifics and base Decode function

        Private mvarevref As Integer
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Short

        ''' <summary>
        ''' Bit mask of evActMISC flags: MiscCheck tests bits, Misc_Set ORs them in, Misc_Clear
        ''' masks them out, and the Misc property reads or replaces the whole mask at once.
        ''' </summary>
        Private mvar_aMisc As UInt32
        Private mvarActionAdvanced As Boolean
        Private mvarEnabled As Boolean


        Dim mvarMessage As String = ""   'varible to collect error text for UI

        ''' <summary>
        ''' JsonIgnore keeps the transient UI error text out of the serialized action. Both the
        ''' getter and the setter turn Nothing into "", so callers can concatenate the value without
        ''' a null check.
        ''' </summary>
        <JsonIgnore()> _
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
                Return "Goona Geeben Gobbin Gloten"
            End Get
        End Property

        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            ' A non-zero AND means at least one bit of CheckMisc is present, so a combined flag
            ' returns True if any one of its bits is set. For example, mask 0101 checked against
            ' 0110 gives 0100, which is True.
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
            ' Not Misc inverts every bit of the flag, so the AND clears exactly that flag's bits
            ' and leaves the others. For example, mask 0111 with flag 0010 becomes 0101.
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
        ''' With DefaultValue(0) and IgnoreAndPopulate, an order of 0 is left out of the JSON
        ''' output, and 0 is filled back in when the property is absent on read.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)> _
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> _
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
                ' The type reported for this module is ACTION_CANCEL_EVENT, whatever the settings
                ' are.
                Return ACTION_TYPE.ACTION_CANCEL_EVENT
            End Get
        End Property

        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                ' repl starts False and nothing changes it, so every read clears ACTION_CONFIGURED
                ' in the Misc mask and returns False. Reading the property therefore also writes
                ' to Misc.
                Dim repl As Boolean = False
                If repl = True Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return repl
            End Get
        End Property

        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return mvarActionAdvanced
            End Get
            Set(ByVal value As Boolean)
                mvarActionAdvanced = value
            End Set
        End Property
        ''' <summary>
        ''' The property is typed Object for the interface but stored as Boolean. The setter goes
        ''' through CBool, so values such as "True" or 1 convert, and a value CBool cannot convert
        ''' throws.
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
        ''' Returns the HTML for the action's edit controls. If an exception occurs, the method logs
        ''' it to the monitor and returns the error text instead of HTML, so the caller always gets
        ''' a string.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String

            ' sUnique, a unique string to form the element names.
            ' This is required if more than one Trigger/Action is on a page

            Dim stb As New StringBuilder

            Try
            Catch ex As Exception
                WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function

        ''' <summary>
        ''' Private, so this member is reached only through EvAct_BASE; it forwards to the Friend
        ''' BuildUI with the same unique string.
        ''' </summary>
        Private Function BuildUI1(Unique As String) As String Implements EvAct_BASE.BuildUI
            Return BuildUI(Unique)
        End Function

        ''' <param name="Data">The $_POST data</param>
        ''' <param name="ActionID">The ActionID of this object in the evActions collection of the event</param>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String
            ' return "" if this ok, Else return error message if error.

            If StringIsNullOrEmpty(Data) Then : Return "" : End If

            Dim Collection As NameValueCollection
            Dim stb As New StringBuilder
            Try
                Collection = HttpUtility.ParseQueryString(Data)
                ' Exit Try jumps to the return with an empty builder, so a post that parses to
                ' nothing, or to no keys, is reported as success.
                If Collection Is Nothing Then Exit Try
                If Collection.Count < 1 Then Exit Try

                Dim KeyName As String
                Dim KeyValue As String
                Dim UIData As EventsPageBuilder.EventWebControlInfo
                ' Util_Get_Control_Info decodes each key. Keys that fail to decode, or that belong
                ' to another action ID on the same page, are skipped, so one post can carry fields
                ' for several actions.
                For i As Integer = 0 To Collection.Count - 1
                    KeyName = Collection.GetKey(i)
                    KeyValue = Collection(KeyName).Trim
                    If StringIsNullOrEmpty(KeyName) Then Continue For
                    ' The posted id field is not a control of this action, so it is never decoded.
                    If KeyName.Trim = "id" Then Continue For

                    UIData = Util_Get_Control_Info(KeyName.Trim)
                    If UIData.Decoded = False Then Continue For
                    If UIData.TriggerORActionID <> ActionID Then Continue For
                    ' Name_or_ID is compared with the base control names. Each setting the action
                    ' stores needs its own Case here to copy KeyValue into a field.
                    Select Case UIData.Name_or_ID
                        Case ""

                        Case Else
                    End Select
                Next

            Catch ex As Exception
                ' The monitor gets the exception text, and the same text goes back to the caller
                ' as the error result.
                WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function

        Private Function ProcessPostUI1(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            Return ProcessPostUI(Data, ActionID)
        End Function

        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        ''' <summary>
        ''' Builds the summary text for the event page; an exception is logged and returned as the
        ''' text itself.
        ''' </summary>
        Friend Function FormatUI() As String

            Dim stb As New StringBuilder

            Try
            Catch ex As Exception
                WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function

        Private Function FormatUI1() As String Implements EvAct_BASE.FormatUI
            Return FormatUI()
        End Function
        ''' <summary>
        ''' Every device reference gets False, so this action never ties its event to a device.
        ''' </summary>
        Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
            Return False
        End Function
        ''' <summary>
        ''' The voice command and phone line are ignored, and both Handle overloads give the same
        ''' result.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
            Return Handle()
        End Function
        Public Function Handle() As Boolean Implements EvAct_BASE.Handle
            Return False
        End Function

    End Class
End Namespace
