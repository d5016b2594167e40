' Defines an event action that records video from one camera, chosen by its MAC address, for a set
' number of seconds. Camera names and the list of cameras are read from HST_Server.FoscamAccess on
' each access and are marked JsonIgnore, so only CameraMac and RecordDurationSeconds hold the
' setting. BuildUI renders a camera drop list and a seconds text box, and ProcessPostUI writes the
' posted values back into those two properties. FormatUIBS builds the summary that FormatUI
' returns, and Handle passes both values to FoscamAccess.RecordVideo.
Imports System.Text
Imports System.Web
Imports Scheduler.HSPI_HSTOUCH
Imports Newtonsoft.Json

Namespace Classes
<Serializable>
Public Class EvACT_RECORD_VIDEO
    Implements EvAct_BASE
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Ten seconds until the editor posts a positive number.
    ''' </summary>
    Public Property RecordDurationSeconds As Integer = 10
    ''' <summary>
    ''' Identifies the camera; empty or Nothing means none chosen, and Handle then returns False.
    ''' </summary>
    Public Property CameraMac As String
    <JsonIgnore()>
    Public ReadOnly Property CameraName As String
        Get
            ' The ?. operator yields Nothing when HST_Server is Nothing, so callers must allow for
            ' a missing name.
            Return HST_Server?.FoscamAccess.CameraName(CameraMac)
        End Get
    End Property
    <JsonIgnore()>
    Public ReadOnly Property CameraList As List(Of camlistitem)
        Get
            ' Nothing when HST_Server is Nothing; BuildUI then lists only the placeholder.
            Return HST_Server?.FoscamAccess.CamLisForRecording
        End Get
    End Property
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
            Return "Record From a Camera"
        End Get
    End Property

    ''' <summary>
    ''' Bit set of evActMISC flags handled by the Misc members below.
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
    ''' Json.NET omits this when it is 0 and supplies 0 when it is absent.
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
            Return ACTION_TYPE.ACTION_RECORD_VIDEO
        End Get
    End Property

    Public Overloads Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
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
            mvarEnabled = CBool(value)
        End Set
    End Property
    Public Overloads ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim ret As Boolean = False
            ' Reports configured even when no camera is chosen; that case shows only at run time,
            ' when Handle returns False.
            ret = True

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
            Dim dl As New clsJQuery.jqDropList("CameraMac" & sUnique, "Events", True)
            ' VB string equality treats Nothing as "", so the placeholder is also shown when
            ' HST_Server is Nothing or no name is found.
            If CameraName = "" Then dl.AddItem("(Select a Camera)", "", True)
            If CameraList IsNot Nothing Then
                For Each cam As camlistitem In CameraList
                    ' The camera whose MAC equals CameraMac is preselected.
                    dl.AddItem(cam.name, cam.mac, cam.mac = CameraMac)
                Next
            End If
            sb.Append("Record from camera: " & dl.Build & " for ")
            ' The text box shows the stored duration, which ProcessPostUI reads back under the
            ' "RecordSeconds" name.
            Dim tb As New clsJQuery.jqTextBox("RecordSeconds" & sUnique, "text", RecordDurationSeconds.ToString, "Events", 5, True)
            sb.Append(tb.Build & " seconds")
        Catch ex As Exception
            WriteMon("Error", "Exception in (Record From a Camera Action)/Build UI: " & ex.Message)
            sb.Append("Exception in (Record From a Camera Action)/Build UI: " & ex.Message)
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
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim collection As Specialized.NameValueCollection

        Dim sb As New StringBuilder
        Dim name As String
        Dim value As String
        Dim ctrl As EventsPageBuilder.EventWebControlInfo

        Try

            collection = System.Web.HttpUtility.ParseQueryString(Data)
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
                ' Keys belonging to other actions on the same page are skipped.
                If ctrl.TriggerORActionID <> ActionID Then Continue For

                Select Case ctrl.Name_or_ID
                    Case "CameraMac"
                        ' Taken as posted, so choosing the placeholder stores an empty MAC.
                        CameraMac = value
                    Case "RecordSeconds"
                        ' Only positive numbers are kept, and CInt rounds to even: "12.5" gives 12
                        ' and "12.7" gives 13, while "0" or "abc" keep the previous duration.
                        If IsNumeric(value) AndAlso Val(value) > 0 Then RecordDurationSeconds = CInt(Val(value))
                End Select
            Next

        Catch ex As Exception
            WriteMon("Error", "Exception in (Record From a Camera Action)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in (Record From a Camera Action)/Process Post UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Try
            Dim camname = CameraName
            ' A missing camera name is shown as "#####" so the summary still reads as a full
            ' sentence.
            If camname = "" Then camname = "#####"
            Return " Record from camera " & camname & " for " & RecordDurationSeconds.ToString & " seconds"
        Catch ex As Exception
        End Try

        ' Reached only when building the text throws.
        Return ""
    End Function
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Return FormatUIBS()
    End Function
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean Implements EvAct_BASE.ActionReferencesDevice
        Return False
    End Function
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean Implements EvAct_BASE.Handle
        Return Handle()
    End Function
    ''' <summary>
    ''' Asks the camera access to record from CameraMac for RecordDurationSeconds.
    ''' </summary>
    Public Function Handle() As Boolean Implements EvAct_BASE.Handle
        ' Without a server or a chosen camera there is nothing to ask, so the action reports
        ' False.
        If HST_Server Is Nothing OrElse StringIsNullOrEmpty(CameraMac) Then Return False
        ' The result is whatever RecordVideo reports for this camera and duration.
        Return HST_Server.FoscamAccess.RecordVideo(CameraMac, RecordDurationSeconds)
    End Function

End Class
End Namespace
