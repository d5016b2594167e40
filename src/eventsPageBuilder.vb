Friend Class eventsPageBuilder

    ''' <summary>
    ''' Result of Util_Get_Control_Info. Numeric fields hold -1 and string fields hold "" when the
    ''' matching code is absent from the identifier.
    ''' </summary>
    Public Structure EventWebControlInfo

        Public Additional As String

        Public Decoded As Boolean

        Public EventTriggerGroupID As Integer

        Public EvRef As Integer

        Public GroupID As Integer

        Public Name_or_ID As String

        Public TrigActGroup As enumTAG

        Public TriggerORActionID As Integer

    End Structure

    Public Enum enumTAG

        Unknown = 0

        Trigger = 1

        Action = 2

        Group = 3

        ActionCondition = 4

    End Enum

    ''' <summary>
    ''' Splits a control identifier on "_". The first part is the name, and each later part is read
    ''' by its first letter. For "btn_12_T3" this gives Name_or_ID "btn", EvRef 12,
    ''' TriggerORActionID 3 and TrigActGroup Trigger.
    ''' </summary>
    Friend Shared Function Util_Get_Control_Info(ByVal sIN As String) As EventWebControlInfo
        'Control codes

        'GROUP CHILD      : G
        'GROUP            : L

        'TRIGGER          : T
        'CONDITION        : C
        'ACTION           : A


        'ACTION EXECUTION : Z

        'PASSIVE          : P
        Dim stInfo = New EventWebControlInfo

        stInfo.EventTriggerGroupID = -1
        stInfo.GroupID = -1
        stInfo.EvRef = -1
        stInfo.Name_or_ID = ""
        stInfo.TriggerORActionID = -1

        stInfo.Decoded = False

        stInfo.Additional = ""

        stInfo.TrigActGroup = enumTAG.Unknown

        ' Null, empty or underscore-free input returns with Decoded False and every default still
        ' in place.
        If StringIsNullOrEmpty(sIN) Then Return stInfo
        If sIN.Contains("_") = False Then Return stInfo

        Dim parts() As String = sIN.Split("_"c)

        If parts Is Nothing Then Return stInfo
        If parts.Length < 1 Then Return stInfo

        If parts.Length = 1 Then
            stInfo.Name_or_ID = parts(0).Trim()
            stInfo.Decoded = True
            Return stInfo
        End If

        Dim sValue As String

        For i As Integer = 0 To parts.Length - 1
            ' Empty segments from doubled or trailing underscores are skipped.
            If StringIsNullOrEmpty(parts(i)) Then Continue For

            If i = 0 Then
                stInfo.Name_or_ID = parts(0).Trim()

            Else
                If parts(i).Trim = "ID" Then Continue For

                ' A later segment overwrites fields set by an earlier one, so TrigActGroup
                ' reflects the last code recognised. A G code sets EventTriggerGroupID but tags
                ' the result as Trigger.
                If parts(i).Trim.StartsWith("G") Then
                    'Must Be Group Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    ' A code letter followed by non-numeric text is dropped without setting
                    ' anything or reaching Additional. A number beyond Int32 range passes
                    ' IsNumeric but makes Convert.ToInt32 throw.
                    If IsNumeric(sValue) Then
                        stInfo.EventTriggerGroupID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Trigger
                    End If

                ElseIf parts(i).Trim.StartsWith("L") Then
                    'Must Be Group With Child
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.GroupID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Group
                    End If

                ElseIf parts(i).Trim.StartsWith("T") Then
                    'Must Be Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.TriggerORActionID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Trigger
                    End If

                ElseIf parts(i).Trim.StartsWith("C") Then
                    'Must Be Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.TriggerORActionID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.ActionCondition
                    End If

                ElseIf parts(i).Trim.StartsWith("A") Then
                    'Must Be A Child of An Event
                    sValue = parts(i).Substring(1).Trim

                    If IsNumeric(sValue) Then
                        stInfo.TriggerORActionID = Convert.ToInt32(Val(sValue))
                        stInfo.TrigActGroup = enumTAG.Action
                    End If

                Else
                    ' Z and P segments are ignored entirely.
                    If parts(i).Trim.StartsWith("Z") Then
                        Continue For

                    ElseIf parts(i).Trim.StartsWith("P") Then
                        Continue For

                    Else
                        'May Be An Event Reference
                        If IsNumeric(parts(i).Trim()) Then
                            stInfo.EvRef = Convert.ToInt32(Val(parts(i).Trim()))
                        Else
                            ' Unrecognised text segments are kept in their original order and
                            ' rejoined with "_".
                            If String.IsNullOrEmpty(stInfo.Additional) Then
                                stInfo.Additional = parts(i).Trim
                            Else
                                stInfo.Additional &= "_" & parts(i).Trim
                            End If

                        End If

                    End If

                End If

            End If
        Next
        ' Decoded is True once splitting succeeds, even when no segment was recognised.
        stInfo.Decoded = True
        Return stInfo

    End Function

    ''' <summary>
    ''' Returns the HTML of a jQuery button whose icon and tooltip show the editing mode.
    ''' </summary>
    Public Shared Function AddAdvancedButton(ByVal id As String,
                                    ByVal bAdvanced As Boolean,
                                    ByVal sGroupID As String,
                                    ByVal bFromActions As Boolean) As String

        Dim button As clsJQuery.jqButton = Nothing
        ' The id is built before bAdvanced may be inverted below, so it always carries the
        ' caller's value. For example, id "x", sGroupID "4" and False give "x4_False".
        button = New clsJQuery.jqButton(id & sGroupID & "_" & bAdvanced.ToString, "", "Events", False)
        ' From actions the meaning flips. Passing False shows the advanced icon with an offer to
        ' enable it, and passing True shows the standard icon.
        If bFromActions Then
            bAdvanced = Not bAdvanced
        End If

        If bAdvanced Then
            button.imagePathNormal = "\images\HomeSeer\ui\advanced.png"
            If bFromActions Then
                button.toolTip = "Advanced Options are Available, Click to Enable"
            Else
                button.toolTip = "Advanced Editing Mode is Enabled"
            End If

        Else
            button.imagePathNormal = "\images\HomeSeer\ui\basic.png"
            button.toolTip = "Standard Editing Mode is Enabled"
        End If

        Return button.Build

    End Function

End Class
