Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports HomeSeerAPI


Namespace HSPI_HSTOUCH
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Module Util
   ''' <summary>
   ''' Capability flags are distinct powers of two, so they combine with Or and test with And; for
   ''' example CA_IR Or CA_IO = 6.
   ''' </summary>
   Public Const CA_IR As Integer = 2
   Public Const CA_IO As Integer = 4
   Public Const CA_SEC As Integer = 8
   Public Const CA_THERM As Integer = 16
   Public Const CA_MUSIC As Integer = 32
   Public Const CA_V2API As Integer = 128
   ''' <summary>
   ''' Error codes are plain sequential values, not flags.
   ''' </summary>
   Public Const ERR_NONE As Integer = 0
   Public Const ERR_SEND As Integer = 1
   Public Const ERR_INIT As Integer = 2

   Public sWebPage As String
   Public instance As String = ""

#Region "HSTouch stuff"

   ''' <summary>
   ''' Local (4) is a bit added to a base right: Guest_Local = 1 + 4 = 5, Admin_Local = 2 + 4 = 6,
   ''' Normal_Local = 8 + 4 = 12.
   ''' </summary>
   Enum UserRight
      User_Guest = 1
      User_Admin = 2
      User_Local = 4
      User_Normal = 8
      User_Guest_Local = 5
      User_Admin_Local = 6
      User_Normal_Local = 12
      User_Invalid = -1
   End Enum

   Public Class HSUser
      Public UserName As String
      Public Rights As UserRight
   End Class
   ''' <summary>
   ''' Module-level map from upper-cased user name to HSUser; each GetUserRight call clears and
   ''' refills it.
   ''' </summary>
   Public HSUsers As New SortedList
   ''' <summary>
   ''' Parses GetUsers output as comma-separated "name|right" entries. For example, "bob|8,admin|6"
   ''' maps BOB to User_Normal and ADMIN to User_Admin_Local. sUser must not be Nothing and is
   ''' matched ignoring case and surrounding spaces.
   ''' </summary>
   Public Function GetUserRight(ByVal sUser As String) As UserRight
      Dim sUsers As String = ""
      Dim lUsers() As String = Nothing
      Dim usr As String = ""
      Dim lUsr() As String
      Dim i As Short
      Dim lUserStringUBound As Short
      Dim iRight As Short
      Dim oUser As New HSUser

      Try
         sUsers = Global_Utils.GetUsers
         lUsers = Split(sUsers, ",")
         lUserStringUBound = CShort(UBound(lUsers))
      Catch ex As Exception
         Global_Utils.WriteMon("HSTouch Server", "Error (1) processing HomeSeer users: " & ex.Message, "", 0, "HomeSeer", 0, True)
         ' If the user list cannot be read or split, the caller gets User_Invalid and HSUsers is
         ' left as it was.
         oUser.Rights = UserRight.User_Invalid
         Return oUser.Rights
      End Try

      Try

         HSUsers.Clear()
         For i = 0 To lUserStringUBound
            usr = lUsers(i)
            lUsr = Split(usr, "|")
            usr = lUsr(0).Trim.ToUpper
            ' An entry without "|" makes lUsr(1) throw, which ends the whole loop at the outer
            ' Catch; entries added before it stay. Val turns non-numeric text into 0, which is not
            ' a UserRight member.
            iRight = CShort(Val(lUsr(1).Trim))
            oUser = New HSUser
            oUser.UserName = usr
            oUser.Rights = CType(iRight, UserRight)
            Try
               ' A repeated name throws on Add and is skipped, so the first entry for that name
               ' wins.
               HSUsers.Add(usr, oUser)
            Catch ex As Exception
            End Try
         Next i
      Catch ex As Exception
         Global_Utils.WriteMon("HSTouch Server", "Error (2) processing HomeSeer users: " & ex.Message, "", 0, "HomeSeer", 0, True)
      End Try

      Dim de As DictionaryEntry

      For Each de In HSUsers
         oUser = CType(de.Value, HSUser)
         ' Linear scan comparing against the trimmed, upper-cased request, the same form used for
         ' the keys.
         If oUser.UserName = sUser.Trim.ToUpper Then
            Return oUser.Rights
         End If
      Next
      Return UserRight.User_Invalid

   End Function

   ''' <summary>
   ''' Decodes "+" to a space and "%XX" hex escapes. Because sEncoded is ByRef, the caller's string
   ''' changes too. For example, "a+b%41" becomes "a b%41" and then "a bA".
   ''' </summary>
   Public Function UrlDecode(ByRef sEncoded As String) As String
      ' With errors ignored, a bad escape leaves the "%" but still drops the two characters after
      ' it; "x%zzy" becomes "x%y".
      On Error Resume Next
      Dim iFirst As Integer = 1
      Dim i As Integer

      UrlDecode = sEncoded

      If sEncoded = "" Then Exit Function

      While True
         i = InStr(iFirst, sEncoded, "+")
         If i = 0 Then Exit While
         Mid$(sEncoded, i, 1) = " "
         iFirst = i + 1
      End While

      iFirst = 1

      While True
         i = InStr(iFirst, sEncoded, "%")
         If i = 0 Then Exit While
         ' Overwrites the "%" with the decoded character, and the next line then cuts out the two
         ' hex digits that follow it.
         Mid$(sEncoded, i, 1) = Chr(CInt("&H" & Mid$(sEncoded, i + 1, 2)))
         sEncoded = Left(sEncoded, i) & Mid(sEncoded, i + 3)
         ' Searching resumes after the decoded character, so "%2541" yields "%41" and is not
         ' decoded a second time.
         iFirst = i + 1
      End While

      UrlDecode = sEncoded

   End Function

   ''' <summary>
   ''' ObjOut only has to be non-Nothing on entry. On success it is replaced by whatever object the
   ''' bytes deserialize to, and that type is not checked against the one passed in.
   ''' </summary>
   Public Function DeSerializeObjectHST(ByRef bteIn() As Byte, ByRef ObjOut As Object, Optional ByVal source As String = "") As Boolean
      'from partial result from column/byte type, deserialize to appropriate object type
      If bteIn Is Nothing Then Return False
      If bteIn.Length < 1 Then Return False
      If ObjOut Is Nothing Then Return False

      Dim rds As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
      Try
         Dim retObj As Object = Nothing
         Dim ob_type As Type = ObjOut.GetType
         ' ObjOut is cleared before deserializing, so after any failure inside the Try, the
         ' caller's ByRef variable holds Nothing.
         ObjOut = Nothing
         Dim ms As New IO.MemoryStream(bteIn)
         'actually do the deserialization
         retObj = rds.Deserialize(ms)
         'return results
         If retObj Is Nothing Then Return False
         Dim ser_type As Type = retObj.GetType()
         ObjOut = retObj
         If ObjOut Is Nothing Then
            Return False
         End If
         Return True
      Catch ex2 As InvalidCastException
         Return False
      Catch exd As Exception
         If ObjOut IsNot Nothing Then
            Global_Utils.WriteMon("Error", "DeSerializing object (byte) to " & ObjOut.GetType().ToString & ": " & exd.Message & " Source=" & source, "", 0, "HomeSeer", 0, True)
         Else
            Global_Utils.WriteMon("Error", "DeSerializing object (byte): " & exd.Message & " Source=" & source, "", 0, "HomeSeer", 0, True)
         End If
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Adds nothing to hsCollection; its protected constructor passes serialization data down so the
   ''' class can be binary-deserialized.
   ''' </summary>
   <Serializable()> _
   Public Class action
      Inherits hsCollection

      Public Sub New()
      End Sub

      Protected Sub New(info As SerializationInfo, context As StreamingContext)
         MyBase.New(info, context)
      End Sub
   End Class

   ''' <summary>
   ''' A Dictionary that also keeps its keys in a VB Collection in insertion order, so entries can
   ''' be reached by position. Every add and remove has to update both stores to keep them in step.
   ''' </summary>
   <Serializable()> _
   Public Class hsCollection
      Inherits Dictionary(Of String, Object)

      Private KeyIndex As New Collection

#Region "New Members"
      Public Sub New()
      End Sub
      Protected Sub New(info As SerializationInfo, context As StreamingContext)
         MyBase.New(info, context)
      End Sub

      ''' <summary>
      ''' Rebuilds KeyIndex from the restored dictionary keys, following the dictionary's
      ''' enumeration order; the Contains check prevents the same key from being added twice.
      ''' </summary>
      Public Overrides Sub OnDeserialization(sender As Object)
         MyBase.OnDeserialization(sender)
         KeyIndex = New Collection
         For Each k As String In MyBase.Keys
            If Not KeyIndex.Contains(k) Then KeyIndex.Add(k, k)
         Next
      End Sub
#End Region

#Region "Adapted Members"
      'Implement add member
      Overloads Sub Add(ByVal value As Object, ByVal Key As String)
         ' Takes value before key, the reverse of Dictionary.Add; an existing key is overwritten
         ' in place and keeps its position in KeyIndex.
         If Not Me.ContainsKey(Key) Then
            MyBase.Add(Key, value)
            KeyIndex.Add(Key, Key)
         Else
            MyBase.Item(Key) = value
         End If
      End Sub

      'Implement Remove Member
      Overloads Sub Remove(ByVal Key As String)
         ' Errors are ignored, so removing a key that is absent does nothing instead of throwing.
         On Error Resume Next
         MyBase.Remove(Key)
         KeyIndex.Remove(Key)
      End Sub

      'Add Index as a Remove Option
      Overloads Sub Remove(ByVal Index As Integer)
         ' Index is 1-based, as Collection indexes are, so Remove(1) removes the key that was
         ' added first.
         MyBase.Remove(CType(KeyIndex(Index), String))
         KeyIndex.Remove(Index)
      End Sub

      'Allow retrieval value by index
      Default Overloads ReadOnly Property Keys(ByVal index As Integer) As Object
         Get
            ' Counts the dictionary's keys from 0, unlike the 1-based Item(index). An index past
            ' the end, or a negative one, returns the last key, and an empty dictionary returns
            ' Nothing.
            Dim idx As Integer
            Dim s As String = Nothing
            For Each s In MyBase.Keys
               If idx = index Then
                  Exit For
               End If
               idx += 1
            Next
            Return s
         End Get
      End Property

      'Allow setting value by index
      Overloads Property Item(ByVal index As Integer) As Object
         Get
            ' Resolves a 1-based position through KeyIndex; an index out of range makes the
            ' Collection throw.
            Return MyBase.Item(CType(KeyIndex(index), String))
         End Get
         Set(value As Object)
            MyBase.Item(CType(KeyIndex(index), String)) = value
         End Set
      End Property

      Overloads Property Item(ByVal Key As String) As Object
         Get
            ' A missing key returns Nothing instead of raising KeyNotFoundException, because
            ' errors are ignored.
            On Error Resume Next
            Return MyBase.Item(Key)
         End Get
         Set(value As Object)
            ' A new key goes through Add so that KeyIndex records it, while an existing key keeps
            ' its position.
            If Not Me.ContainsKey(Key) Then
               Me.Add(value, Key)
            Else
               MyBase.Item(Key) = value
            End If
         End Set
      End Property
#End Region

   End Class

#End Region

End Module
End Namespace
