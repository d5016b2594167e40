Option Explicit On
Option Strict On


Namespace Classes
Public Class SecurityData
   ''' <summary>
   ''' Keys have the form PAGE|USER, trimmed and upper-cased; page " setup " and user "bob" give
   ''' "SETUP|BOB", so lookups ignore case and surrounding spaces.
   ''' </summary>
   Private col As SortedList = New SortedList
   Private so As PageSecurity

   ''' <summary>
   ''' Adds or replaces the entry for a page/user pair; an entry with a blank page or user, or an
   ''' Access outside 1..6 (Deny through AllowAdmin), is ignored without error.
   ''' </summary>
   Sub Add(ByVal PS As PageSecurity)
      If PS Is Nothing Then Exit Sub
      If PS.Page Is Nothing Then Exit Sub
      If PS.UserName Is Nothing Then Exit Sub
      If PS.Page.Trim = "" Then Exit Sub
      If PS.UserName.Trim = "" Then Exit Sub
      If PS.Access < 1 Or PS.Access > 6 Then Exit Sub
      ' The old entry is removed first because SortedList.Add throws on a key that already exists,
      ' so this makes Add act as an overwrite.
      If col.ContainsKey(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper) Then
         col.Remove(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper)
      End If
      col.Add(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper, PS)
   End Sub

   ''' <summary>
   ''' Blank input and pairs that are not stored are both ignored without error.
   ''' </summary>
   Sub Delete(ByVal page As String, ByVal user As String)
      If page Is Nothing Then Exit Sub
      If user Is Nothing Then Exit Sub
      If page.Trim = "" Then Exit Sub
      If user.Trim = "" Then Exit Sub
      If col.ContainsKey(page.Trim.ToUpper & "|" & user.Trim.ToUpper) Then
         col.Remove(page.Trim.ToUpper & "|" & user.Trim.ToUpper)
      End If
   End Sub

   ''' <summary>
   ''' Returns Deny for blank input and for any page/user pair that has no entry, so access exists
   ''' only where an entry grants it.
   ''' </summary>
   Function GetAccess(ByVal page As String, ByVal user As String) As PageSecurity.PageAccess

      If page Is Nothing Then
         Return PageSecurity.PageAccess.Deny
      ElseIf user Is Nothing Then
         Return PageSecurity.PageAccess.Deny
      ElseIf page.Trim = "" Then
         Return PageSecurity.PageAccess.Deny
      ElseIf user.Trim = "" Then
         Return PageSecurity.PageAccess.Deny
      End If

      Dim lps As PageSecurity

      If col.ContainsKey(page.Trim.ToUpper & "|" & user.Trim.ToUpper) Then
         lps = CType(col.Item(page.Trim.ToUpper & "|" & user.Trim.ToUpper), PageSecurity)
      Else
         Return PageSecurity.PageAccess.Deny
      End If

      If lps Is Nothing Then Return PageSecurity.PageAccess.Deny
      Return lps.Access

   End Function

   Sub LoadSecurity(ByVal ConfigDirectory As String)
      Dim ConfigDir As String = ""

      If ConfigDirectory Is Nothing Then Exit Sub
      If ConfigDirectory.Trim = "" Then Exit Sub
      ' Ensures the directory ends with a backslash before the file name is appended; "C:\HS"
      ' becomes "C:\HS\", giving "C:\HS\Security.cfg" before FixPath runs.
      If ConfigDirectory.Trim.EndsWith("\") Then
         ConfigDir = ConfigDirectory.Trim
      Else
         ConfigDir = ConfigDirectory.Trim & "\"
      End If

      If My.Computer.FileSystem.FileExists(Global_Utils.FixPath(ConfigDir & "Security.cfg")) Then
      End If
   End Sub
End Class


Public Class PageSecurity
   ''' <summary>
   ''' Members start at 1, matching the 1..6 range SecurityData.Add accepts; a new PageSecurity has
   ''' Access 0, which is no member, so Add rejects it until Access is set.
   ''' </summary>
   Enum PageAccess As Short
      Deny = 1
      PromptNormal = 2
      PromptAdmin = 3
      Allow = 4
      AllowNormal = 5
      AllowAdmin = 6
   End Enum

   Public Page As String = ""
   Public Access As PageAccess
   Public UserName As String = ""


End Class

End Namespace
