Option Explicit On
Option Strict On

Namespace Classes
<Serializable()> _
Public Class IR_Signal
   Public IR_Interface As String = ""
   Public IR_Location As Integer = -1
   Public IR_Device As String = ""
   Public IR_Button As String = ""
   Public IR_Default_Zone As Integer = -1
   ''' <summary>
   ''' Both DataString and DataBytes read and write this same array, so setting either property
   ''' replaces what the other returns.
   ''' </summary>
   Private mvarData() As Byte

   Public Property DataString() As String
      Get
         ' Nothing and a zero-length array both read back as an empty string.
         If mvarData Is Nothing Then Return ""
         If mvarData.Length < 1 Then Return ""
         ' Encoding.ASCII turns any byte above 127 into '?', so non-ASCII data does not round-trip
         ' through this property.
         Return System.Text.Encoding.ASCII.GetString(mvarData)
      End Get
      Set(ByVal value As String)
         If value Is Nothing Then
            mvarData = Nothing
         ElseIf String.IsNullOrEmpty(value.Trim) Then
            mvarData = Nothing
         Else

            mvarData = System.Text.Encoding.ASCII.GetBytes(value)
         End If
      End Set
   End Property

   Public Property DataBytes() As Byte()
      Get
         Return mvarData
      End Get
      Set(ByVal value As Byte())

         ' Stores the caller's array reference without copying it, so later changes to that array
         ' show through both properties.
         mvarData = value

      End Set
   End Property
End Class
End Namespace
