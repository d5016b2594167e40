Namespace Classes
    <Serializable>
    Public Class clsEventTriggerEval_VOICEREC
        Implements clsEventTriggerEval_BASE

        ''' <summary>
        ''' Backs TimeVal and holds the Date type's default value until TimeVal is set.
        ''' </summary>
        Private mvarTV As Date
        Private mvarPhrase As String = ""
        Private mvarHost As String = ""
        ''' <summary>
        ''' A public field with no checks, so any Integer, including 0 or a negative value, is
        ''' stored as given.
        ''' </summary>
        Public RecID As Integer
        ''' <summary>
        ''' A new instance holds 0 here, which matches neither enumFrom member until a value is
        ''' assigned.
        ''' </summary>
        Public VRFrom As enumFrom
        Private mvarVoice_CMD As String = ""
        Private mvarPhone_Line As Integer

        Public ReadOnly Property EventTriggerEvalType As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
            Get
                ' A fixed constant, so code that holds only the clsEventTriggerEval_BASE interface
                ' can tell this is a voice-recognition trigger without a type test.
                Return TRIGGER_TYPE.TYPE_VOICE_REC
            End Get
        End Property

        Public Property TimeVal As Date Implements clsEventTriggerEval_BASE.TimeVal
            Get
                Return mvarTV
            End Get
            Set(value As Date)
                mvarTV = value
            End Set
        End Property

        ''' <summary>
        ''' The getter and setter both turn Nothing or empty into "", so callers get "" even if the
        ''' field itself holds Nothing.
        ''' </summary>
        Public Property Phrase As String
            Get
                If Global_Utils.StringIsNullOrEmpty(mvarPhrase) Then
                    Return ""
                Else
                    Return mvarPhrase
                End If
            End Get
            Set(value As String)
                If Global_Utils.StringIsNullOrEmpty(value) Then
                    mvarPhrase = ""
                Else
                    mvarPhrase = value
                End If
            End Set
        End Property

        Public Property Host As String Implements clsEventTriggerEval_BASE.Host
            Get
                ' Host uses the same rule on both sides as Phrase, so it never returns Nothing.
                ' Voice_CMD in this class changes only Nothing, and only when it is set.
                If Global_Utils.StringIsNullOrEmpty(mvarHost) Then
                    Return ""
                Else
                    Return mvarHost
                End If
            End Get
            Set(value As String)
                If Global_Utils.StringIsNullOrEmpty(value) Then
                    mvarHost = ""
                Else
                    mvarHost = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' A stored "" comes back as "", and Nothing comes back as "" because the setter replaced
        ''' it.
        ''' </summary>
        Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
            Get
                Return mvarVoice_CMD
            End Get
            Set(value As String)
                ' Only Nothing is replaced here; the getter returns the field as it was stored.
                mvarVoice_CMD = value
                If mvarVoice_CMD Is Nothing Then
                    mvarVoice_CMD = ""
                End If
            End Set
        End Property

        ''' <summary>
        ''' Phone_Line is stored and returned unchanged, with no range check. It reads 0 until it is
        ''' assigned.
        ''' </summary>
        Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
            Get
                Return mvarPhone_Line
            End Get
            Set(value As Integer)
                mvarPhone_Line = value
            End Set
        End Property

        ''' <summary>
        ''' These explicit values, 1 and 2, are the integers that VRFrom holds. Renumbering them
        ''' would change what already-stored values mean.
        ''' </summary>
        Public Enum enumFrom
            Phone = 1
            Microphone = 2
        End Enum
    End Class
End Namespace
