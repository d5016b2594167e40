' Holds one event occurrence: the event reference, its time, the originating host, the voice
' command and the phone line. These are all fixed at construction and exposed read-only. Public
' fields carry a message, the event name and a retrigger flag.
Imports Scheduler.clsSchedulerEvent
Imports System.Timers
Namespace Classes
    Public Class EventItem

        Public msg As String = ""
        Private mvarevref As Integer
        Private mvart_time As Date
        Private mvarhost As String = ""
        Private mvarvoice_command As String
        Private mvarPhone_Line As Integer
        Public force_retrigger As Boolean '= some external entity directed us to enqueue this event and retrigger again
        Public event_name As String = ""

        ''' <summary>
        ''' A null host or voice command is stored as an empty string, so those getters never return
        ''' Nothing.
        ''' </summary>
        Sub New(ByVal Ref As Integer, ByVal EvTime As Date, ByVal FromHost As String, ByVal VoiceCMD As String, ByVal PhoneLine As Integer)
            mvarevref = Ref
            mvart_time = EvTime
            mvarhost = FromHost
            If mvarhost Is Nothing Then mvarhost = ""
            mvarvoice_command = VoiceCMD
            If mvarvoice_command Is Nothing Then mvarvoice_command = ""
            mvarPhone_Line = PhoneLine
        End Sub

        Public ReadOnly Property evref() As Integer
            Get
                Return mvarevref
            End Get
        End Property
        Public ReadOnly Property t_time() As Date
            Get
                Return mvart_time
            End Get
        End Property
        Public ReadOnly Property host() As String
            Get
                Return mvarhost
            End Get
        End Property
        Public ReadOnly Property voice_command() As String
            Get
                Return mvarvoice_command
            End Get
        End Property
        Public ReadOnly Property Phone_Line() As Integer
            Get
                Return mvarPhone_Line
            End Get
        End Property
    End Class
End Namespace
