Namespace Classes
    ''' <summary>
    ''' The Serializable attribute lets serializers that honour it copy every field, private ones
    ''' included. Renaming or retyping a field changes the serialized shape.
    ''' </summary>
    <Serializable>
    Public Class clsEventTriggerEval_NOTIFICATION
        Implements clsEventTriggerEval_BASE

        ''' <summary>
        ''' Public fields are set with no normalization.
        ''' </summary>
        Public NotificationType As HomeSeerUtil.NotificationManager.NotificationCategory
        Private mvarTV As Date
        ''' <summary>
        ''' evRef is assigned directly with no validation, and it defaults to 0.
        ''' </summary>
        Public evRef As Integer
        ''' <summary>
        ''' It starts as "", so Host reads "" before any assignment. The setter then keeps it from
        ''' becoming Nothing.
        ''' </summary>
        Private mvarHost As String = ""
        Private mvarVoice_CMD As String = ""
        Private mvarPhone_Line As Integer

        Public ReadOnly Property EventTriggerEvalType As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
            Get
                ' A fixed constant that identifies this class as the notification trigger through
                ' the base interface.
                Return TRIGGER_TYPE.TYPE_NOTIFICATION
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

        Public Property Host As String Implements clsEventTriggerEval_BASE.Host
            Get
                ' The field is returned unchecked; Nothing becomes "" only in the setter.
                Return mvarHost
            End Get
            Set(value As String)
                ' Only Nothing is replaced. For example, setting Nothing stores "", while setting
                ' " " keeps the single space.
                mvarHost = value
                If mvarHost Is Nothing Then
                    mvarHost = ""
                End If
            End Set
        End Property

        Public Property Voice_CMD As String Implements clsEventTriggerEval_BASE.Voice_CMD
            Get
                Return mvarVoice_CMD
            End Get
            Set(value As String)
                ' The same rule as Host applies here: Nothing becomes "", and any other string,
                ' including "", is kept as given.
                mvarVoice_CMD = value
                If mvarVoice_CMD Is Nothing Then
                    mvarVoice_CMD = ""
                End If
            End Set
        End Property

        Public Property Phone_Line As Integer Implements clsEventTriggerEval_BASE.Phone_Line
            Get
                Return mvarPhone_Line
            End Get
            Set(value As Integer)
                ' No range check is made, so the value is kept exactly as assigned.
                mvarPhone_Line = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' DVSPair is a value type, so assigning it or reading it from a collection yields a copy.
    ''' Changing Selected on that copy leaves the original unchanged.
    ''' </summary>
    <Serializable>
    Public Structure DVSPair
        Public Name As String
        Public Value As String
        Public Selected As Boolean
        ''' <summary>
        ''' This sets all three fields. The implicit parameterless form leaves Name and Value as
        ''' Nothing and Selected as False.
        ''' </summary>
        Public Sub New(_name As String, _value As String, _selected As Boolean)
            Name = _name
            Value = _value
            Selected = _selected
        End Sub
    End Structure

End Namespace
