Option Explicit On


Namespace Classes
<Serializable()> _
Public Class MySortedListWDupes

   ''' <summary>
   ''' Keys are wrapper objects rather than strings, so two devices with the same name can both be
   ''' stored.
   ''' </summary>
   Private mvarList As SortedList(Of MySortedKeysWDupes, DeviceClass)
   <Serializable()> _
   Private Class MySortedKeysWDupes
      Implements IComparable(Of MySortedKeysWDupes)

      Protected m_value As String = ""

      ''' <summary>
      ''' Gives case-insensitively equal names -1 instead of 0, so SortedList never sees a duplicate
      ''' key; other names use logical (number-aware) string order.
      ''' </summary>
      Public Function CompareTo(ByVal other As MySortedKeysWDupes) As Integer Implements IComparable(Of MySortedKeysWDupes).CompareTo
         Dim r As Integer
         ' A Nothing key sorts before this one.
         If other Is Nothing Then Return 1
         ' Example: comparing "Lamp" with "lamp" returns -1 where an ordinary comparer would
         ' return 0.
         If other.m_value.ToLower = m_value.ToLower Then Return -1
         Try
            ' If the comparer throws, r stays 0, which SortedList.Add treats as a duplicate key.
            r = Global_Utils.StringLogicalComparer.Compare(m_value, other.m_value)
         Catch ex As Exception
         End Try
         Return r
      End Function

      Public ReadOnly Property Key As String
         Get
            Key = m_value
         End Get
      End Property

      Sub New(ByVal Key As String)
         ' Nothing becomes "" so CompareTo can call ToLower without a null check.
         If Key Is Nothing Then Key = ""
         m_value = Key
      End Sub
   End Class
   ''' <summary>
   ''' Any exception from SortedList.Add, such as a key comparing as 0, is swallowed and that device
   ''' is not stored.
   ''' </summary>
   Public Sub Add(ByVal Key As String, ByRef Value As DeviceClass)
      Try
         mvarList.Add(New MySortedKeysWDupes(Key), Value)
      Catch ex As Exception
         Dim i As Integer = 0
      End Try
   End Sub
   Public Sub Clear()
      ' Replaces the list with a new instance rather than emptying the existing one.
      mvarList = New SortedList(Of MySortedKeysWDupes, DeviceClass)
   End Sub
   Public Function Count() As Integer
      If mvarList Is Nothing Then Return 0
      Return mvarList.Count
   End Function
   ''' <summary>
   ''' Gives the last valid index for loops: an empty list gives -1, and 0 comes back only when the
   ''' list is Nothing.
   ''' </summary>
   Public Function CountMinusOne() As Integer
      If mvarList Is Nothing Then Return 0
      Return mvarList.Count - 1
   End Function
   ''' <summary>
   ''' Values are in key order, so index 0 is the device whose name sorts first; an out-of-range
   ''' index returns Nothing instead of throwing.
   ''' </summary>
   Public Function GetByIndex(ByVal Index As Integer) As DeviceClass
      If Index < 0 Then Return Nothing
      If mvarList Is Nothing Then Return Nothing
      If Index > mvarList.Count - 1 Then Return Nothing
      Try
         Return mvarList.Values.Item(Index)
      Catch ex As Exception
         Return Nothing
      End Try
   End Function
   Public Sub New()
      mvarList = New SortedList(Of MySortedKeysWDupes, DeviceClass)
   End Sub
End Class
End Namespace
