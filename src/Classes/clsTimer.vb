' Tracks named elapsed time like a stopwatch. mvarTS holds time already banked, mvarStart marks
' the current or last run, and mvarStop ends that run while stopped. Callers pass every timestamp
' in, so the class never reads the clock itself. The Event Manager must exist before construction,
' because naming uses its timer count and existing names.
Imports System

Namespace Classes

    <Serializable>
    Public Class clsTIMER
        Public mvarName As String = ""
        ''' <summary>
        ''' True only when a name went through TimerName; the unnamed constructor path and blank
        ''' names leave it False.
        ''' </summary>
        Private mvarNameSet As Boolean = False

        Public mvarStart As DateTime
        Public mvarStop As DateTime
        Public mvarRunning As Boolean
        ''' <summary>
        ''' Banked time from earlier runs; while stopped, mvarStop minus mvarStart is the last run
        ''' not yet added here.
        ''' </summary>
        Public mvarTS As TimeSpan

        Private mvarRef As Integer

        ReadOnly Property Version As Double
            Get
                Return 1.0
            End Get
        End Property

        ReadOnly Property Running As Boolean
            Get
                Return mvarRunning
            End Get
        End Property
        Sub New(ByVal TName As String)
            Dim bUnnamed As Boolean = False
            If (Global_Vars2.EventManager Is Nothing) Then Throw New Exception("A new TIMER trigger cannot be created until the Event Manager is initialized.")
            ' A null name leaves mvarName empty and skips the uniqueness check, while blank text
            ' throws instead.
            If (TName Is Nothing) Then Exit Sub
            If (String.IsNullOrEmpty(TName.Trim)) Then Throw New Exception("A new TIMER trigger requires a name to be provided to the initializer.")
            If (TName.Contains("___")) Then TName = Replace(TName, "___", "_")
            If (TName.Trim.ToLower = "unnamed") Then
                bUnnamed = True
                ' For example, "Unnamed" with three timers becomes "Unnamed 3" before the
                ' uniqueness check.
                TName = TName.Trim & " " & Global_Vars2.EventManager.TimerCount.ToString
            End If
            If Global_Vars2.EventManager.TimerExists(TName) Then
                Throw New Exception("A new TIMER trigger requires a unique name to be provided to the initializer - this timer name already exists.")
            End If
            If (bUnnamed) Then
                mvarName = TName.Trim
            Else
                TimerName = TName.Trim
            End If

        End Sub
        Property TimerName() As String
            Get
                Return mvarName
            End Get
            Set(value As String)
                If (value Is Nothing) Then
                    mvarNameSet = False
                    ' Uses 999 as the count when no Event Manager exists; this setter neither
                    ' trims nor checks uniqueness.
                    mvarName = "Unnamed " & IIf(Global_Vars2.EventManager IsNot Nothing, Global_Vars2.EventManager.TimerCount.ToString, "999")
                    Exit Property
                End If
                If String.IsNullOrEmpty(value.Trim) Then
                    mvarNameSet = False
                    mvarName = "Unnamed " & IIf(Global_Vars2.EventManager IsNot Nothing, Global_Vars2.EventManager.TimerCount.ToString, "999")
                Else
                    If (value.Contains("___")) Then value = Replace(value, "___", "_")
                    mvarName = value
                    mvarNameSet = True
                End If
            End Set
        End Property 'TimerName
        Public Property DeviceRef() As Integer
            Get
                Return mvarRef
            End Get
            Set(ByVal value As Integer)
                mvarRef = value
            End Set
        End Property
        Sub T_ResetTo(ByVal NewTime As TimeSpan, ByVal TimeVal As DateTime)
            mvarTS = NewTime
            ' Start equals stop, so a stopped timer then reports exactly NewTime and a later
            ' T_Resume banks nothing extra; Running is left as it was.
            mvarStart = TimeVal
            mvarStop = mvarStart
        End Sub

        Sub T_Start_Restart(ByVal TimeVal As DateTime)
            mvarStart = TimeVal
            mvarTS = New TimeSpan()
            mvarRunning = True
        End Sub
        Default Public ReadOnly Property T_Elapsed(ByVal TimeVal As DateTime) As TimeSpan
            Get
                If (mvarRunning = False) Then
                    ' For example, banked 2 minutes and a run from 10:00 stopped at 10:05 gives 7
                    ' minutes, whatever TimeVal is.
                    Return mvarTS.Add(mvarStop.Subtract(mvarStart))
                Else
                    Return mvarTS.Add(TimeVal.Subtract(mvarStart))
                End If
            End Get
        End Property

        Sub T_Stop(ByVal TimeVal As DateTime)
            If (mvarRunning = False) Then Exit Sub
            mvarStop = TimeVal
            mvarRunning = False
        End Sub

        Sub T_Resume(ByVal TimeVal As DateTime)
            If (mvarRunning = True) Then
            Else
                ' Banks the finished run: a run of 10:00 to 10:05 resumed at 10:20 adds 5 minutes,
                ' so at 10:21 the elapsed time is 6 minutes.
                mvarTS = mvarTS.Add(mvarStop.Subtract(mvarStart))
                mvarStart = TimeVal
            End If
            mvarRunning = True
        End Sub
        Sub TriggerReset(TimeVal As DateTime)
            ' A stopped timer keeps its elapsed time; only a running one is zeroed and restarted.
            If (mvarRunning = False) Then Exit Sub
            T_Start_Restart(TimeVal)
        End Sub

    End Class 'clsTimer

End Namespace
