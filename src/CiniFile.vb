Imports System.IO
Imports System.Threading

Public Class CiniFile
    ''' <summary>
    ''' Maps each lower-cased section name to the name as first written. Its order sets the order of
    ''' sections when SaveSettings writes the file, and it also keeps sections that have no keys.
    ''' </summary>
    Private AllSections As Collections.Specialized.OrderedDictionary
    ''' <summary>
    ''' Maps each lower-cased section name to an OrderedDictionary. That dictionary maps the
    ''' lower-cased, trimmed key to the original key text, then Chr(2), then the raw value.
    ''' </summary>
    Private AllSectionsKeyPairs As Collections.Specialized.OrderedDictionary
    Private strInI As String = ""
    ''' <summary>
    ''' One shared lock guards every instance. The cached dictionaries below are handed to every
    ''' instance that opens the same path, so edits made through one instance are seen by the
    ''' others.
    ''' </summary>
    Private Shared SettingsLock As New Object

    ''' <summary>
    ''' These three caches are keyed by path. They hold the key/value dictionaries, the section
    ''' dictionaries and the file's last write time as seen at the last read or save.
    ''' </summary>
    Private Shared INIFiles As New SortedList
    Private Shared INISections As New SortedList
    Private Shared INIFileDates As New SortedList

    Private iniFilePath As String

    ''' <summary>
    ''' Assigning a path passes it through FixPath and then loads it at once through ReadINI, so the
    ''' section and key data always match the path last assigned.
    ''' </summary>
    Public Property INIFile() As String
        Get
            Return strInI
        End Get
        Set(Value As String)
            strInI = FixPath(Value)
            ReadINI()
        End Set
    End Property

    Private Function FileIsEmptyOrMissing(fpath As String) As Boolean
        Try
            If Not File.Exists(fpath) Then Return True
            Dim filecontents As String = File.ReadAllText(fpath)
            If filecontents.Trim = "" Then Return True
            Return False
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reuses the cached dictionaries when the file's last write time still matches the cached one.
    ''' Otherwise it parses the file again and replaces the cache entries for this path.
    ''' </summary>
    Public Sub ReadINI()
        Dim D As String = Nothing
        Dim StartPos As String = Nothing
        Dim LL() As String = Nothing
        Dim LLK As String
        Dim CurSection As String = ""
        Dim NewFD As System.DateTime
        iniFilePath = strInI
        SyncLock SettingsLock
            If INIFileDates.ContainsKey(INIFile) Then
                If Not File.Exists(INIFile) Then
                    INIFileDates.Remove(INIFile)
                    INIFiles.Remove(INIFile)
                Else
                    NewFD = File.GetLastWriteTime(INIFile)
                    ' The empty Then branch means a changed timestamp falls through to the full
                    ' reparse below.
                    If NewFD <> INIFileDates.Item(INIFile) Then
                    Else
                        If INIFiles.ContainsKey(INIFile) Then
                            AllSectionsKeyPairs = DirectCast(INIFiles.Item(INIFile), Collections.Specialized.OrderedDictionary)
                            AllSections = DirectCast(INISections.Item(INIFile), Collections.Specialized.OrderedDictionary)
                            ' Exit Sub inside SyncLock releases the lock, so the cached-path
                            ' return needs no cleanup.
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' Fresh dictionaries are made here, so a file that has been deleted or has changed
            ' never shares state with its old cache entry.
            AllSectionsKeyPairs = New Collections.Specialized.OrderedDictionary
            AllSections = New Collections.Specialized.OrderedDictionary

            Dim dSpins As Integer
            Dim myBuf As String
            Dim lLines() As String
            If File.Exists(strInI) Then
                Try
                    ' Retries opening every 50 ms, for example while another process holds the
                    ' file. After 100 failed attempts (about 5 seconds) it gives up.
                    Do
                        Try
                            Dim atream As New FileStream(strInI, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim myReader As New StreamReader(atream)
                            myBuf = myReader.ReadToEnd
                            myReader.Close()
                            atream.Close()
                            Exit Do
                        Catch ex As Exception
                            Thread.Sleep(50)
                            dSpins += 1
                            If dSpins >= 100 Then
                                ' Both dictionaries are left as Nothing here. Later Get calls then
                                ' fail inside their own Try blocks and return empty results.
                                AllSectionsKeyPairs = Nothing
                                AllSections = Nothing
                                WriteMon("Error", "In ReadINI: could not open " & strInI & ":" & ex.Message, "", 0, "HomeSeer", 0, True)
                                Exit Sub
                            End If
                        End Try
                    Loop

                    If myBuf <> "" Then
                        ' Splitting on both CR and LF turns "a=1" CrLf "b=2" into "a=1", "",
                        ' "b=2". The empty entries have no "=" and are skipped below.
                        lLines = myBuf.Split(ControlChars.CrLf.ToCharArray)
                        For i = 0 To lLines.Count - 1
                            LLK = lLines(i)
                            ' Lines are not trimmed, so a section header or a comment marker with
                            ' leading spaces is not recognised as one.
                            If LLK.StartsWith("[") And LLK.EndsWith("]") Then
                                ' This is a section marker
                                CurSection = LLK.Substring(1, LLK.IndexOf("]") - 1).Trim
                                If Not AllSections.Contains(CurSection.ToLower) Then
                                    AllSections.Add(CurSection.ToLower, CurSection)
                                End If
                            Else
                                ' This is key=value
                                If LLK.StartsWith(";") Or LLK.StartsWith("'") Or LLK.StartsWith("#") Then
                                    ' Ignore
                                Else
                                    ' Key/value lines that come before the first section header
                                    ' are dropped.
                                    If CurSection <> "" Then
                                        Dim nPos As Integer = LLK.IndexOf("=")
                                        ' Requiring nPos > 0 skips lines with no "=" and lines
                                        ' that start with "=".
                                        If nPos > 0 Then
                                            Dim OD As Collections.Specialized.OrderedDictionary
                                            ' Add the key/value pair
                                            If AllSectionsKeyPairs.Contains(CurSection.ToLower) Then
                                                OD = DirectCast(AllSectionsKeyPairs.Item(CurSection.ToLower), Collections.Specialized.OrderedDictionary)
                                            Else
                                                OD = New Collections.Specialized.OrderedDictionary
                                                Try
                                                    AllSectionsKeyPairs.Add(CurSection.ToLower, OD)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            Try
                                                ' For the line "Port = 80" the key is "port" and the
                                                ' value stored is "Port " & Chr(2) & " 80". If a key
                                                ' repeats in a section, the first occurrence wins
                                                ' because Add throws on the duplicate.
                                                OD.Add(LLK.Substring(0, nPos).ToLower.Trim, LLK.Substring(0, nPos) & Chr(2) & LLK.Substring(nPos + 1))
                                            Catch ex As Exception
                                                ' Ignore the already exists error
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                    If INIFiles.ContainsKey(INIFile) Then
                        Try
                            INIFiles.Remove(INIFile)
                        Catch ex As Exception
                        End Try
                    End If
                    If INISections.ContainsKey(INIFile) Then
                        Try
                            INISections.Remove(INIFile)
                        Catch ex As Exception
                        End Try
                    End If
                    Try
                        ' If the add fails, both caches are reset to empty. The next read of any
                        ' path then parses its file again.
                        INIFiles.Add(INIFile, AllSectionsKeyPairs)
                        INISections.Add(INIFile, AllSections)
                    Catch ex As Exception
                        INIFiles = New SortedList
                        INISections = New SortedList
                    End Try
                    Try
                        ' Recording the write time here is what lets the next ReadINI of this path
                        ' skip parsing.
                        Dim NFD As System.DateTime = File.GetLastWriteTime(INIFile)
                        If INIFileDates.ContainsKey(INIFile) Then
                            Try
                                INIFileDates.Remove(INIFile)
                            Catch ex As Exception
                                INIFileDates = New SortedList
                            End Try
                        End If
                        INIFileDates.Add(INIFile, NFD)
                    Catch ex As Exception

                    End Try
                Catch ex As Exception
                    WriteMon("Error", "In ReadINI:" & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try
            ElseIf strInI.EndsWith("Config\settings.ini") Or strInI.EndsWith("Config/settings.ini") Then
                WriteFile("Settings", "gWebSvrPort", "80")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns "" for a missing section or key. The section name is lower-cased, and the key is
    ''' lower-cased and trimmed. The value after Chr(2) is trimmed and loses its surrounding quotes,
    ''' so the stored text ' "abc" ' comes back as abc.
    ''' </summary>
    Public Function GetFile(ByVal sectionName As String, ByVal settingName As String) As String
        ' Retrieve the key value pair
        GetFile = ""
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    Dim OD As Collections.Specialized.OrderedDictionary = DirectCast(AllSectionsKeyPairs.Item(sectionName.ToLower), Collections.Specialized.OrderedDictionary)
                    Try
                        ' OrderedDictionary returns Nothing for a missing key rather than
                        ' throwing, which the next check relies on.
                        Dim ss As String = OD.Item(settingName.ToLower.Trim)
                        If ss IsNot Nothing Then
                            Dim ssp() As String = ss.Split(Chr(2))
                            If ssp IsNot Nothing Then
                                GetFile = ssp(1).Trim
                                If GetFile.StartsWith(ControlChars.Quote) And GetFile.EndsWith(ControlChars.Quote) Then
                                    ' TrimStart and TrimEnd remove every leading and trailing
                                    ' quote, not just one pair.
                                    GetFile = GetFile.TrimStart(ControlChars.Quote)
                                    GetFile = GetFile.TrimEnd(ControlChars.Quote)
                                End If
                                Exit Function
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        GetFile = ""
    End Function

    ''' <summary>
    ''' Produces "Key=value" strings in file order, keeping the original key text and the untrimmed
    ''' value. A missing section gives an empty array.
    ''' </summary>
    Public Function GetSection(ByVal sectionName As String) As String()
        Dim SS As ArrayList = New ArrayList
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    Dim OD As Collections.Specialized.OrderedDictionary = DirectCast(AllSectionsKeyPairs.Item(sectionName.ToLower), Collections.Specialized.OrderedDictionary)
                    Try
                        For Each D As DictionaryEntry In OD
                            Dim DV As String = CStr(D.Value)
                            If DV IsNot Nothing Then
                                Dim SP() As String = DV.Split(Chr(2))
                                SS.Add(SP(0) & "=" & SP(1))
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        GetSection = SS.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' Keys are the original key text, not lower-cased. If an exception stops the loop, the entries
    ''' gathered so far are still returned.
    ''' </summary>
    Public Function GetSectionDict(ByVal sectionName As String) As Dictionary(Of String, String)
        Dim SS As New Dictionary(Of String, String)
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    Dim OD As Collections.Specialized.OrderedDictionary = DirectCast(AllSectionsKeyPairs.Item(sectionName.ToLower), Collections.Specialized.OrderedDictionary)
                    Try
                        For Each D As DictionaryEntry In OD
                            Dim DV As String = CStr(D.Value)
                            If DV IsNot Nothing Then
                                Dim SP() As String = DV.Split(Chr(2))
                                SS.Add(SP(0), SP(1))
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        GetSectionDict = SS
    End Function

    ''' <summary>
    ''' An empty value deletes an existing key. An empty value for a key that does not exist adds
    ''' nothing, but the file is still saved.
    ''' </summary>
    Public Sub WriteFile(ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)
        Try
            Dim S As String
            SyncLock SettingsLock
                ' Retrieve the key value pair
                Dim OD As Collections.Specialized.OrderedDictionary
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    OD = DirectCast(AllSectionsKeyPairs.Item(sectionName.ToLower), Collections.Specialized.OrderedDictionary)
                Else
                    OD = New Collections.Specialized.OrderedDictionary
                End If
                S = OD.Item(settingName.ToLower)
                If S IsNot Nothing Then
                    If settingValue = "" Then
                        OD.Remove(settingName.ToLower.Trim)
                    Else
                        ' Replacing a value also replaces the stored key text with the casing
                        ' given here, which is the casing SaveSettings writes.
                        OD.Item(settingName.ToLower.Trim) = settingName & Chr(2) & settingValue
                    End If
                Else
                    If settingValue <> "" Then
                        S = settingName & Chr(2) & settingValue
                        OD.Add(settingName.ToLower.Trim, S)
                        ' A new section dictionary is registered only when its first key is added,
                        ' so a write that adds nothing leaves no empty section behind.
                        If Not AllSections.Contains(sectionName.ToLower.Trim) Then
                            AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                            AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, OD)
                        Else
                            If Not AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then
                                AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, OD)
                            End If
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
        End Try
        ' SaveSettings runs outside this lock and takes the lock itself. It runs even when nothing
        ' changed.
        SaveSettings()
    End Sub

    ' An existing setting keeps its value; a missing one is added with an empty value, which
    ' WriteFile would drop.
    Public Sub AddSetting(ByVal sectionName As String, ByVal settingName As String)
        Try
            SyncLock SettingsLock
                If Not AllSections.Contains(sectionName.ToLower.Trim) Then AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                If Not AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, New Collections.Specialized.OrderedDictionary)
                Dim OD As Collections.Specialized.OrderedDictionary = DirectCast(AllSectionsKeyPairs.Item(sectionName.ToLower.Trim), Collections.Specialized.OrderedDictionary)
                ' Returning here also skips SaveSettings, so adding a setting that already exists
                ' does not write the file.
                If OD.Contains(settingName.ToLower.Trim) Then Exit Sub
                ' The value part after Chr(2) is empty. GetFile then returns "" and SaveSettings
                ' writes "name=".
                OD.Add(settingName.ToLower.Trim, settingName & Chr(2))
            End SyncLock
        Catch ex As Exception
        End Try
        SaveSettings()
    End Sub

    ''' <summary>
    ''' The file is saved only when a key was actually removed.
    ''' </summary>
    Public Sub DeleteSetting(ByVal sectionName As String, ByVal settingName As String)
        Dim DidSomething As Boolean
        SyncLock SettingsLock
            ' Retrieve the key value pair
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    Dim OD As Collections.Specialized.OrderedDictionary = DirectCast(AllSectionsKeyPairs.Item(sectionName.ToLower), Collections.Specialized.OrderedDictionary)
                    If OD.Contains(settingName.ToLower) Then
                        OD.Remove(settingName.Trim.ToLower)
                        DidSomething = True
                    End If
                End If

            Catch ex As Exception
            End Try
        End SyncLock
        If DidSomething Then SaveSettings()
    End Sub

    Public Sub ClearSection(ByRef sectionName As String)
        Try
            SyncLock SettingsLock
                ' A section that was read with a header but no keys has an AllSections entry and
                ' no key dictionary, so this check leaves it in place.
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    AllSectionsKeyPairs.Remove(sectionName.ToLower)
                    If AllSections.Contains(sectionName.ToLower) Then
                        AllSections.Remove(sectionName.ToLower)
                    End If
                End If
            End SyncLock
            ' The file is saved whether or not anything was removed.
            SaveSettings()
        Catch ex As Exception
            WriteMon("Error", "In ClearSection:" & ex.Message & " INI:" & INIFile, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ' Take the values currently in the 2 dictionary objects and put them to disk
    Private Sub SaveSettings()
        Dim OD As Collections.Specialized.OrderedDictionary
        Dim SS() As String
        Dim S As String = ""
        Dim R As String = ""
        Dim K As String = ""
        Dim SB As New System.Text.StringBuilder
        Try
            SyncLock SettingsLock
                ' The file is rebuilt completely from memory. Comment and blank lines from the
                ' original file are not kept, because ReadINI never stored them.
                For Each D As DictionaryEntry In AllSections
                    K = CStr(D.Value)
                    SB.Append("[" & K & "]" & ControlChars.CrLf)
                    K = K.ToLower
                    If AllSectionsKeyPairs.Contains(K) Then
                        OD = DirectCast(AllSectionsKeyPairs.Item(K), Collections.Specialized.OrderedDictionary)
                        For Each DS As DictionaryEntry In OD
                            Dim DSS As String = CStr(DS.Value)
                            ' Each stored value holds its Chr(2) separator, so "Port " & Chr(2) &
                            ' " 80" is written back as "Port = 80" with its original spacing.
                            If DSS IsNot Nothing AndAlso DSS <> "" Then
                                SS = DSS.Split(Chr(2))
                                SB.Append(SS(0) & "=" & SS(1) & ControlChars.CrLf)
                            End If
                        Next
                    End If
                Next
                Try
                    ' A failed write is only logged as a warning. The timestamp below is still
                    ' refreshed.
                    WriteAllTextWithWriteThrough(strInI, SB.ToString)
                Catch ex As Exception
                    WriteMon("Warning", "Could not write to INI file " & INIFile & ":" & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try
                Try
                    ' Storing the new write time stops the next ReadINI of this path from parsing
                    ' back the file just written and replacing the live dictionaries.
                    Dim NFD As System.DateTime = File.GetLastWriteTime(INIFile)
                    If INIFileDates.ContainsKey(INIFile) Then
                        Try
                            INIFileDates.Remove(INIFile)
                        Catch ex As Exception
                            INIFileDates = New SortedList
                        End Try
                    End If
                    INIFileDates.Add(INIFile, NFD)
                Catch ex As Exception
                End Try
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Saving INI file: " & ex.Message & " File:" & INIFile, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub
End Class
