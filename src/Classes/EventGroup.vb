' Holds one event group: a display name, a numeric reference assigned by the event manager when
' the group is built, and the actions and conditions that apply across the whole group. The Group
' setter strips HTML and quote characters before storing the name. After deserialization, the
' conditions collection is marked as global again.
Imports System.Runtime.Serialization

Namespace Classes
    <Serializable()> Public Class EventGroup

        Private mvarGroup As String = ""
        Private mvarRef As Integer = -1
        Public GlobalActions As New clsActionsInEvent(-1)
        Public GlobalConditions As New clsTriggersInEvent(-1, True)
        Public EditAll As Boolean = False

        Public Sub New()
            Try
                ' If no event manager exists yet, or GetUniqueEvGroupID throws, Ref keeps its
                ' initial value of -1.
                If Not EventManager Is Nothing Then
                    mvarRef = EventManager.GetUniqueEvGroupID
                End If
            Catch
            End Try
        End Sub

        Public ReadOnly Property Version() As Double
            Get
                Version = 1.2
            End Get
        End Property

        Public Property Group() As String
            Get
                If mvarGroup Is Nothing Then mvarGroup = ""
                Return mvarGroup
            End Get
            Set(ByVal Value As String)
                If String.IsNullOrEmpty(Value) Then
                    mvarGroup = ""
                Else
                    ' Removing single and double quotes lets the name sit inside quoted HTML or
                    ' script strings.
                    mvarGroup = StripHTML(Value, False).Replace("'", "").Replace("""", "")
                End If
            End Set
        End Property

        Public Property Ref() As Integer
            Get
                Ref = mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property

        <OnDeserialized()> Private Sub OnDeserialized(sc As StreamingContext)
            ' This runs once the group has been rebuilt from stored data and sets the global flag
            ' on whatever conditions collection was loaded.
            If GlobalConditions IsNot Nothing Then GlobalConditions.IsGlobalConditions = True
        End Sub

    End Class
End Namespace
