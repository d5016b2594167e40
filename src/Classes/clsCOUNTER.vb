Imports System.ComponentModel
Imports Scheduler.Classes
Namespace Classes
''' <summary>
''' Named counter whose changes are staged in New_Value and sent to the linked device at once, then
''' committed to Value by Clear_New_Value_Set. Only one change is staged per cycle unless an Always
''' method is used.
''' </summary>
<Serializable()>
Public Class clsCOUNTER
    Private mvarNew_Value As Double
    Private mvarNew_Value_Set As Boolean
    Public mvarValue As Double
    Private mvarRef As Integer

    Public mvarName As String = "Not Named " & Now.ToLongTimeString
    Private mvarNameSet As Boolean = False

    ''' <summary>
    ''' Needs the Event Manager. A Nothing name keeps the time-based 'Not Named' default, and a
    ''' blank name throws. 'unnamed' in any case gets the counter count appended, for example
    ''' 'unnamed 7', and the name stays marked as not set by the user.
    ''' </summary>
    Public Sub New(ByVal CName As String)

        Dim bIsDefaultName As Boolean = False
        If EventManager Is Nothing Then _
            Throw New Exception("A new COUNTER trigger cannot be created until the Event Manager is initialized.")

        If Not CName Is Nothing Then
            If String.IsNullOrEmpty(CName.Trim) Then
                Throw New Exception("A new COUNTER trigger requires a name to be provided to the initializer.")
            Else
                If CName.Trim.ToLower = "unnamed" Then
                    bIsDefaultName = True
                    CName = CName.Trim & " " & EventManager.CounterCount.ToString
                End If
                ' This is a single pass of Replace, so 'a___b' becomes 'a_b'. Uniqueness is
                ' checked on the name after this change.
                If CName.Contains("___") Then CName = Replace(CName, "___", "_")

                If EventManager.CounterExists(CName) Then Throw New Exception("A new COUNTER trigger requires a unique name to be provided to the initializer - this counter name already exists.")

            End If
            If bIsDefaultName Then
                Me.mvarName = CName
            Else
                Me.CounterName = CName
            End If
        Else
            Exit Sub
        End If

    End Sub

    ReadOnly Property Version As Double
        Get
            Return 1
        End Get
    End Property
    ReadOnly Property Value() As Double
        Get
            Return mvarValue
        End Get
    End Property
    ReadOnly Property New_Value() As Double
        Get
            Return mvarNew_Value
        End Get
    End Property
    ReadOnly Property New_Value_Set() As Boolean
        Get
            Return mvarNew_Value_Set
        End Get
    End Property

    Public Property CounterName As String

        Get
            Return mvarName
        End Get
        Set(ByVal value As String)
            ' A blank name falls back to 'Unnamed ' plus the counter count, or 999 when no Event
            ' Manager exists.
            If value Is Nothing Then
                mvarNameSet = False
                mvarName = "Unnamed " & If(EventManager IsNot Nothing, EventManager.CounterCount.ToString, "999")
            Else
                If String.IsNullOrEmpty(value.Trim) Then
                    mvarNameSet = False
                    mvarName = "Unnamed " & If(EventManager IsNot Nothing, EventManager.CounterCount.ToString, "999")
                Else
                    If value.Contains("___") Then value = Replace(value, "___", "_")
                    mvarName = value
                    mvarNameSet = True
                End If

            End If
        End Set

    End Property

    Public Property DeviceRef() As Integer
        Get
            Return mvarRef
        End Get
        Set(ByVal Value As Integer)
            mvarRef = Value
        End Set
    End Property

    ''' <summary>
    ''' SetDevValue sends the staged value to the device right away, before it is committed.
    ''' </summary>
    Public Sub Increment()
        ' *** If value has already been PLANNED to be changed, then we don't 
        '     need to be planning the value further
        If New_Value_Set Then Exit Sub
        mvarNew_Value = mvarValue + 1
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub
    ''' <summary>
    ''' Always variants restage from the committed Value, not from New_Value. With Value 5,
    ''' Increment then IncrementAlways stages 6, not 7.
    ''' </summary>
    Public Sub IncrementAlways()
        mvarNew_Value = mvarValue + 1
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub
    Public Sub Increment(ByVal Amount As Double)
        ' *** If value has already been PLANNED to be changed, then we don't 
        '     need to be planning the value further
        If New_Value_Set Then Exit Sub
        mvarNew_Value = mvarValue + Amount
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub

    Public Sub Decrement()
        ' *** If value has already been PLANNED to be changed, then we don't 
        '     need to be planning the value further
        If New_Value_Set Then Exit Sub
        mvarNew_Value = mvarValue - 1
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub
    Public Sub DecrementAlways()

        mvarNew_Value = mvarValue - 1
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub
    Public Sub Decrement(ByVal Amount As Double)
        ' *** If value has already been PLANNED to be changed, then we don't 
        '     need to be planning the value further
        If New_Value_Set Then Exit Sub
        mvarNew_Value = mvarValue - Amount
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub

    Public Sub Reset()
        ' *** If value has already been PLANNED to be changed, then we don't 
        '     need to be planning the value further
        If New_Value_Set Then Exit Sub
        mvarNew_Value = 0
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub
    Public Sub ResetAlways()
        mvarNew_Value = 0
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub
    Public Sub Reset(ByVal ToValue As Double)
        ' *** If value has already been PLANNED to be changed, then we don't 
        '     need to be planning the value further
        If New_Value_Set Then Exit Sub
        mvarNew_Value = ToValue
        mvarNew_Value_Set = True
        SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub

    ''' <summary>
    ''' Commits the staged value and reopens staging. For example, with Value 3, Increment(2) stages
    ''' 5, a following Decrement is ignored, and this then gives Value 5.
    ''' </summary>
    Public Sub Clear_New_Value_Set()
        If mvarNew_Value_Set Then
            mvarValue = New_Value
            mvarNew_Value_Set = False

        End If
    End Sub
End Class
End Namespace
