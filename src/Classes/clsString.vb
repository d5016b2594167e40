Option Explicit On
Option Strict On

Imports System.Text

Namespace Classes
''' <summary>
''' Builds a string by appending to one StringBuilder; Reset and Empty both set Length to 0, which
''' empties the buffer while reusing it.
''' </summary>
Public Class clsString
   ' clsString
   Private m_arrString As StringBuilder = New StringBuilder
   Public Sub Reset()
      m_arrString.Length = 0
   End Sub

   Public Sub Empty()
      m_arrString.Length = 0
   End Sub

   Public ReadOnly Property value() As String
      Get
         Return m_arrString.ToString()
      End Get
   End Property

   Public Sub Add(ByVal strValue As String)
      ' Appending Nothing leaves the text unchanged.
      m_arrString.Append(strValue)
   End Sub

End Class
End Namespace
