' Defines the event trigger that fires when a new notification is posted, either for one
' notification category or for any category. The trigger's sub-type is a 1-based number. Values 1
' through the number of category names pick the category whose enum value is one less, and the
' next value after them means any notification. SubTriggerName and FormatUI turn that number into
' display text, and TriggerConfigured checks that it is in range and mirrors the result into the
' misc flag bits. TriggerTrue(category) is the match test.
Imports System.Text
Imports Newtonsoft.Json

Namespace Classes
    <Serializable()>
    Public Class EvTrig_NOTIFICATION
        Implements EvTrig_BASE

        Private mvarMessage As String = ""

        ''' <summary>
        ''' Never returns Nothing: a null assignment is stored as an empty string, and the getter
        ''' repairs a null field. JsonIgnore keeps the text out of saved JSON.
        ''' </summary>
        <JsonIgnore> _
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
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
        '=====================================================================================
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


        ''' <summary>
        ''' Stores the selected sub-type, which is 1-based; 0 means nothing has been chosen, and
        ''' TriggerConfigured treats it as unconfigured.
        ''' </summary>
        Private mvarTriggerSubType As Integer
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal Value As Integer)
                mvarTriggerSubType = Value
            End Set
        End Property

        ''' <summary>
        ''' Worked example: if the category enum has 5 names, this returns 6. Sub-types 1 to 5 are
        ''' then the categories and 6 is "Any Notification".
        ''' </summary>
        ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                'One for each trigger type
                Return System.Enum.GetNames(GetType(HomeSeerUtil.NotificationManager.NotificationCategory)).Length + 1
            End Get

        End Property

        ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' Passes the stored sub-type itself, so it takes the iSubTrig >= 0 branch. The
                ' result is the same as the negative lookup path.
                Return SubTriggerName(mvarTriggerSubType)
            End Get
        End Property

        ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                'Conditions do not apply to this trigger so always return empty string
                If mvarCondition = True Then Return ""

                ' The value equal to SubTriggerCount is the catch-all choice, and it has no enum
                ' member of its own.
                If iSubTrig = SubTriggerCount Then Return "Any Notification"
                Dim lKey As Integer
                If iSubTrig < 0 Then
                    'Get name for assigned sub-trigger type
                    lKey = mvarTriggerSubType - 1
                Else
                    ' Converts the 1-based sub-type to the enum value it stands for.
                    lKey = iSubTrig - 1
                End If
                If lKey > SubTriggerCount Then Return ""
                ' GetName looks the member up by its numeric value. For example, sub-type 3 gives
                ' key 2, and the text is the name of the member whose value is 2 followed by "
                ' Notification".
                Dim sCategory As String = [Enum].GetName(GetType(HomeSeerUtil.NotificationManager.NotificationCategory), lKey)
                Return sCategory & " Notification"
            End Get
        End Property

        ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim Ret As Boolean = True
                ' The valid range is 1 to SubTriggerCount inclusive, with the top value meaning
                ' any notification.
                If mvarTriggerSubType = 0 Or mvarTriggerSubType > SubTriggerCount Then Ret = False
                If Ret Then
                    ' Reading this property has a side effect: it sets or clears the
                    ' TRIGGER_CONFIGURED bit, so that bit reflects the most recent check.
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return Ret
            End Get
        End Property

        ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A New Notification is Available"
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

        '=====================================================================================
        Private mvarTriggerGroupID As Short
        ''' <summary>
        ''' With IgnoreAndPopulate, Json.NET leaves out a value of 0 when writing and fills in 0
        ''' when the property is absent on reading.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal Value As Short)
                mvarTriggerGroupID = Value
            End Set
        End Property

        Private mvarRef As Integer
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property

        ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_NOTIFICATION
            End Get
        End Property

        ''' <summary>
        ''' Holds a bit set of evTrigMISC flags. Its public accessor is JsonIgnore'd, so the bits
        ''' are not written to JSON.
        ''' </summary>
        Private mvarTrigMISC As UInt32
        <JsonIgnore()> _
        Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInt32)
                mvarTrigMISC = value
            End Set
        End Property

        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            ' Returns True when any of the requested bits is set, so a mask holding several flags
            ' counts as set if even one of them is on.
            If (mvarTrigMISC And CheckMisc) Then Return True Else Return False
        End Function

        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            ' Or adds the given bits and leaves every other bit as it was.
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            ' And Not clears only the given bits.
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        '==============================================================================================

        Friend Function BuildUI(ByVal sUnique As String) As String

            ' This trigger offers no configuration controls, so the built markup is empty.
            Dim stb As New StringBuilder

            Return stb.ToString
        End Function


        ''' <summary>
        ''' The private interface member forwards to the Friend method, so interface callers and
        ''' callers inside the assembly share one body.
        ''' </summary>
        Private Function EvTrig_BASE_BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return BuildUI(sUnique)
        End Function

        ''' <summary>
        ''' Parses the posted form as a query string and visits only the keys that decode to a
        ''' control of this trigger. The result is empty unless an exception occurs.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String

            ' An empty post yields an empty result without parsing.
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim col As Collections.Specialized.NameValueCollection
            Dim sb As New StringBuilder
            Dim sKey As String
            Dim sValue As String
            Dim ControlInfo As eventsPageBuilder.EventWebControlInfo
            Dim SpeakerInfo As clsSpeakerClientInfo

            Dim msgList As String() = Nothing

            Dim bNoNotification As Boolean = False
            Dim bNoCategory As Boolean = False
            Dim sRet As String

            Try
                col = System.Web.HttpUtility.ParseQueryString(Data)
                If col IsNot Nothing Then
                    If col.Count > 0 Then
                        For i As Integer = 0 To col.Count - 1
                            sKey = col.GetKey(i)
                            sValue = col(sKey).Trim
                            If StringIsNullOrEmpty(sKey) Then Continue For
                            ' The "id" key is not a trigger control, so it is skipped.
                            If sKey.Trim = "id" Then Continue For

                            ControlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)

                            If ControlInfo.Decoded = True Then
                                ' Both the group ID and the trigger ID must match. This keeps
                                ' controls that belong to other triggers on the same page from
                                ' being applied here.
                                If ControlInfo.EventTriggerGroupID = mvarTriggerGroupID And ControlInfo.TriggerORActionID = TriggerID Then
                                    Select Case ControlInfo.Name_or_ID
                                        Case ""

                                        Case Else

                                    End Select
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' The exception is logged through WriteMon and also appended to the result, so the
                ' caller receives the same text.
                WriteMon("Error", "Exception in Notification Trigger/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                sb.Append("Exception in Notification Trigger/Process Post UI: " & ex.Message)
            End Try
            sRet = sb.ToString
            If sRet Is Nothing Then sRet = ""
            Return sRet
        End Function

        Private Function EvTrig_BASE_ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            Return ProcessPostUI(Data, TriggerID)
        End Function

        Friend Function FormatUI() As String
            ' The catch-all sub-type takes no article and reads "Any Notification is Available". A
            ' category reads "A <name> Notification is Available".
            If mvarTriggerSubType = SubTriggerCount Then
                Return SubTriggerName(mvarTriggerSubType) & " is Available"
            Else
                Return "A " & SubTriggerName(mvarTriggerSubType) & " is Available"
            End If
        End Function

        Private Function EvTrig_BASE_FormatUI() As String Implements EvTrig_BASE.FormatUI
            Return FormatUI()
        End Function

        ''' <summary>
        ''' When True, SubTriggerName returns an empty string for every sub-type.
        ''' </summary>
        Private mvarCondition As Boolean

        <System.ComponentModel.DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                mvarCondition = Value
            End Set
        End Property

        '= used to call a wait that matches this event.
        Public Function TriggerTrue(category As HomeSeerUtil.NotificationManager.NotificationCategory) As Boolean

            ' Converts the stored 1-based sub-type to the 0-based enum value. Example with 6
            ' sub-types: sub-type 6 gives index 5, which equals SubTriggerCount - 1 and matches
            ' any category; sub-type 2 gives index 1 and matches only the category whose value is
            ' 1.
            Dim index As Integer = mvarTriggerSubType - 1
            If index = SubTriggerCount - 1 Then
                '= we are looking for any notification
                Return True

            ElseIf index = category Then
                '= matching notification category
                Return True
            Else
                Return False

            End If

        End Function
        ''' <summary>
        ''' The time-based test never matches, so in this class only the category overload can
        ''' report a match.
        ''' </summary>
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean Implements EvTrig_BASE.TriggerTrue
            Return False
        End Function

    End Class

End Namespace
