' Keeps each user's filter selections for device lists and event lists, tests devices and events
' against them, and holds per-view sort state that expires when unused. GetSelector is the entry
' point for selections: it returns the cached clsSelectorData for a trimmed lowercase user ID, or
' loads it from that user's .D.dat or .E.dat file, or builds one set to "All", and caches the
' result. Save and SaveAll write the cached objects back to disk. MatchesSelector applies one
' selector list to one value, and the two MatchesSelectors overloads combine several lists to
' decide whether a whole device or event passes. The SD methods store clsViewSortStateData objects
' under generated integer keys, and each SDGet marks its entry as used and triggers the periodic
' purge in WipeOutCheck.
Imports System.IO
Imports System.Web

''' <summary>
''' The selection caches and the view state table are instance fields, so each clsSelector instance
''' has its own copies.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class clsSelector
    ''' <summary>
    ''' Cached device-list selections, keyed by trimmed lowercase user ID, the same string
    ''' clsSelectorData.User holds. Code reaches the list only through the synchronized wrapper
    ''' UsersD, which locks each single call. Sequences such as check-then-add still lock SyncRoot.
    ''' </summary>
    Dim slUsersD As SortedList = New SortedList
    Dim UsersD As SortedList = Collections.SortedList.Synchronized(slUsersD)
    ''' <summary>
    ''' Event-list counterpart of slUsersD, reached through UsersE and saved to .E.dat files instead
    ''' of .D.dat.
    ''' </summary>
    Dim slUsersE As SortedList = New SortedList
    Dim UsersE As SortedList = Collections.SortedList.Synchronized(slUsersE)

    ''' <summary>
    ''' Picks which of a user's four lists MatchesSelector tests. Any value outside 1 to 4 makes
    ''' MatchesSelector return False.
    ''' </summary>
    Public Enum eSelector As Integer
        Selector1 = 1
        Selector2 = 2
        Selector3 = 3
        Selector4 = 4
    End Enum
    ''' <summary>
    ''' Chooses between the device and event caches, file names and match rules. Each public method
    ''' that takes it checks it with Enum.IsDefined and returns early, with Nothing or False, for
    ''' any other value.
    ''' </summary>
    Public Enum D_or_E As Integer
        _Device = 1
        _Event = 2
    End Enum
    ''' <summary>
    ''' One user's selections: four string lists whose meaning is set by MatchesSelector, with
    ''' "All", "Not Set" and "Null" as special entries. It is serializable because Save writes it to
    ''' disk and GetSelector reads it back.
    ''' </summary>
    <Serializable> Public Class clsSelectorData
        Private mvarUser As String = ""
        Public colSelect1 As List(Of String)
        Public colSelect2 As List(Of String)
        Public colSelect3 As List(Of String)
        Public colSelect4 As List(Of String)

        ''' <summary>
        ''' Rejects a null or blank ID with an exception. The stored ID is trimmed and lowercased,
        ''' so " Bob " and "bob" give the same User and the same file name.
        ''' </summary>
        Public Sub New(ByVal User As String)
            If User Is Nothing Then Throw New Exception("Error, you must provide a user ID string when creating an instance of this class.")
            If String.IsNullOrEmpty(User.Trim) Then Throw New Exception("Error, the user ID supplied when creating an instance of this class cannot be empty or null.")
            mvarUser = User.Trim.ToLower
            colSelect1 = New List(Of String)
            colSelect2 = New List(Of String)
            colSelect3 = New List(Of String)
            colSelect4 = New List(Of String)
        End Sub

        ''' <summary>
        ''' Resets lists 1, 2 and 4 to the single entry "All", which MatchesSelector treats as
        ''' matching any value. List 3 is left as it is. GetSelector uses this for every default it
        ''' builds.
        ''' </summary>
        Public Sub SetToAll()
            If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
            If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
            If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
            colSelect1.Clear()
            colSelect2.Clear()
            colSelect4.Clear()
            colSelect1.Add("All")
            colSelect2.Add("All")
            colSelect4.Add("All")
        End Sub

        ''' <summary>
        ''' Adds the text only if no existing entry equals it after trimming and lowercasing. With
        ''' "Kitchen" present, " kitchen " is not added. The text is stored as passed, not trimmed,
        ''' and a null argument is ignored.
        ''' </summary>
        Public Sub Select1AddIfMissing(ByVal sText As String)
            If sText Is Nothing Then Exit Sub
            If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
            Dim bFound As Boolean = False
            For Each s As String In colSelect1
                If s.Trim.ToLower = sText.Trim.ToLower Then bFound = True : Exit For
            Next
            If bFound = False Then colSelect1.Add(sText)
        End Sub
        ''' <summary>
        ''' Same rule as Select1AddIfMissing, applied to list 2.
        ''' </summary>
        Public Sub Select2AddIfMissing(ByVal sText As String)
            If sText Is Nothing Then Exit Sub
            If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
            Dim bFound As Boolean = False
            For Each s As String In colSelect2
                If s.Trim.ToLower = sText.Trim.ToLower Then bFound = True : Exit For
            Next
            If bFound = False Then colSelect2.Add(sText)
        End Sub
        ''' <summary>
        ''' Same rule as Select1AddIfMissing, applied to list 4.
        ''' </summary>
        Public Sub Select4AddIfMissing(ByVal sText As String)
            If sText Is Nothing Then Exit Sub
            If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
            Dim bFound As Boolean = False
            For Each s As String In colSelect4
                If s.Trim.ToLower = sText.Trim.ToLower Then bFound = True : Exit For
            Next
            If bFound = False Then colSelect4.Add(sText)
        End Sub
        Public ReadOnly Property User As String
            Get
                Return mvarUser
            End Get
        End Property
        ''' <summary>
        ''' The getter returns a new array, so changing that array does not change the list. The
        ''' setter replaces the whole list: a null or empty array leaves it empty, and null or blank
        ''' elements are dropped, so {"A", " ", Nothing, "B"} becomes {"A", "B"}.
        ''' </summary>
        Public Property Select1 As String()
            Get
                If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
                Return colSelect1.ToArray()
            End Get
            Set(value As String())
                If value Is Nothing Then colSelect1 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect1 = New List(Of String) : Exit Property
                If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
                colSelect1.Clear()
                For Each s As String In value
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    colSelect1.Add(s)
                Next
            End Set
        End Property
        ''' <summary>
        ''' Same get and set rules as Select1, applied to list 2.
        ''' </summary>
        Public Property Select2 As String()
            Get
                If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
                Return colSelect2.ToArray()
            End Get
            Set(value As String())
                If value Is Nothing Then colSelect2 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect2 = New List(Of String) : Exit Property
                If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
                colSelect2.Clear()
                For Each s As String In value
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    colSelect2.Add(s)
                Next
            End Set
        End Property
        ''' <summary>
        ''' Same get and set rules as Select1, applied to list 3. MatchesSelector reads list 3
        ''' through this property rather than through the field.
        ''' </summary>
        Public Property Select3 As String()
            Get
                If colSelect3 Is Nothing Then colSelect3 = New List(Of String)
                Return colSelect3.ToArray()
            End Get
            Set(value As String())
                If value Is Nothing Then colSelect3 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect3 = New List(Of String) : Exit Property
                If colSelect3 Is Nothing Then colSelect3 = New List(Of String)
                colSelect3.Clear()
                For Each s As String In value
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    colSelect3.Add(s)
                Next
            End Set
        End Property
        ''' <summary>
        ''' Same get and set rules as Select1, applied to list 4.
        ''' </summary>
        Public Property Select4 As String()
            Get
                If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
                Return colSelect4.ToArray()
            End Get
            Set(value As String())
                If value Is Nothing Then colSelect4 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect4 = New List(Of String) : Exit Property
                If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
                colSelect4.Clear()
                For Each s As String In value
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    colSelect4.Add(s)
                Next
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Per-view display state: sort column and direction, column count, and a table of device
    ''' snapshots keyed by device reference. DataKey is its key in the outer colSelectorData table,
    ''' and LastAccessed drives expiry in WipeOutCheck.
    ''' </summary>
    <Serializable> Public Class clsViewSortStateData
        ''' <summary>
        ''' Device snapshots stored under "K" followed by the reference number. SortedList compares
        ''' these keys as strings, so index order is "K1", "K10", "K2", not numeric order.
        ''' </summary>
        Private colViewDevs As SortedList

        ''' <summary>
        ''' Snapshot of one device. Its ref identifies it and must be at least 1 for VDDAdd to store
        ''' it.
        ''' </summary>
        <Serializable> Public Structure ViewDeviceStateData
            Public ref As Integer
            Public Value As Double
            Public sString As String
            Public Last As Date
            Public InvalidValue As Boolean
        End Structure

        <Serializable> Public Structure pair
            Public Name As String
            Public Value As String
        End Structure

        Public DeviceSort As pair

        Public SortNameDisplay As String = ""
        Public bSortASC As Boolean
        Public NumCols As Integer = 8

        ''' <summary>
        ''' -1 means no key has been assigned yet. SDAdd generates a key for any value below 1.
        ''' </summary>
        Public DataKey As Integer = -1
        Public LastAccessed As Date = System.DateTime.MinValue

        ''' <summary>
        ''' Starts with an empty snapshot table and a DeviceSort whose name and value are empty
        ''' strings rather than Nothing.
        ''' </summary>
        Public Sub New()
            colViewDevs = New SortedList
            DeviceSort = New pair
            DeviceSort.Name = ""
            DeviceSort.Value = ""
        End Sub
        ''' <summary>
        ''' Removes the snapshot under "K" &amp; ref if present; a missing key does nothing. When
        ''' the table is Nothing it is recreated empty and nothing else happens.
        ''' </summary>
        Public Sub VDDRemove(ByVal ref As Integer)
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Exit Sub
            If colViewDevs.ContainsKey("K" + ref.ToString()) Then
                Try
                    SyncLock colViewDevs.SyncRoot
                        Call colViewDevs.Remove("K" + ref.ToString())
                    End SyncLock
                Catch ex As Exception
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Stores a snapshot, first removing any earlier one with the same ref, since
        ''' SortedList.Add throws on a duplicate key. Refs below 1 are ignored. Exceptions are
        ''' swallowed, so a failed add leaves no snapshot for that ref.
        ''' </summary>
        Public Sub VDDAdd(ByVal VD As ViewDeviceStateData)
            If colViewDevs Is Nothing Then colViewDevs = New SortedList
            If VD.ref < 1 Then Exit Sub
            Try
                VDDRemove(VD.ref)
            Catch ex As Exception
            End Try
            Try
                SyncLock colViewDevs.SyncRoot
                    colViewDevs.Add("K" + VD.ref.ToString(), VD)
                End SyncLock
            Catch ex As Exception

            End Try
        End Sub
        Public Sub VDDClear()
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Exit Sub
            Try
                SyncLock colViewDevs.SyncRoot
                    colViewDevs.Clear()
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Creates the table if it is missing and reports 0 in that case.
        ''' </summary>
        Public Function VDDCount() As Integer
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Return 0
            Return colViewDevs.Count
        End Function
        ''' <summary>
        ''' Returns a default structure (ref 0, Value 0, sString Nothing) when no snapshot is
        ''' stored. Because VDDAdd only stores refs of 1 or more, a returned ref of 0 marks a miss.
        ''' The key check and the read happen inside one lock, so a concurrent removal cannot fall
        ''' between them.
        ''' </summary>
        Public Function VDDGet(ByVal ref As Integer) As ViewDeviceStateData
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Return New ViewDeviceStateData
            SyncLock colViewDevs.SyncRoot
                If colViewDevs.ContainsKey("K" + ref.ToString()) = False Then Return New ViewDeviceStateData
                Dim ob As Object = colViewDevs.Item("K" + ref.ToString())
                Dim VD As ViewDeviceStateData = CType(ob, ViewDeviceStateData)
                Return VD
            End SyncLock
        End Function
        ''' <summary>
        ''' Reads by position in key order (see colViewDevs), which suits walking from 0 to
        ''' VDDCount()-1. An out-of-range index throws inside GetByIndex, and that is turned into a
        ''' default structure with ref 0.
        ''' </summary>
        Public Function VDDGetByIndex(ByVal Index As Integer) As ViewDeviceStateData
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Return New ViewDeviceStateData
            Dim ob As Object = Nothing
            Dim VD As ViewDeviceStateData = Nothing
            Try
                SyncLock colViewDevs.SyncRoot
                    ob = colViewDevs.GetByIndex(Index)
                    VD = CType(ob, ViewDeviceStateData)
                End SyncLock
            Catch ex As Exception
                Return New ViewDeviceStateData
            End Try
            Return VD
        End Function
    End Class

    ''' <summary>
    ''' Time of the last purge pass. It stays MinValue until WipeOutCheck first runs with entries
    ''' present.
    ''' </summary>
    Private LastCheck As Date = System.DateTime.MinValue
    ''' <summary>
    ''' Purges view state at most once every 10 minutes. The first call that finds entries only
    ''' records the time, so no purge happens until a later call at least 10 minutes on. Entries
    ''' that are Nothing, or that were last read more than about 24 hours ago, are removed.
    ''' </summary>
    Private Sub WipeOutCheck()

        If colSelectorData Is Nothing Then Exit Sub
        If colSelectorData.Count < 1 Then Exit Sub

        If LastCheck = System.DateTime.MinValue Then LastCheck = Now : Exit Sub
        If Now.Subtract(LastCheck).TotalMinutes < 10 Then Exit Sub
        LastCheck = Now

        Dim VDD As clsViewSortStateData = Nothing

        ' Removing at index i shifts the later entries down, so after each removal the loop
        ' restarts from 0 instead of continuing. The whole pass runs under the table's lock.
        ' Example: with three entries where the first is stale, it is removed, the loop restarts,
        ' and the two that remain are checked.
        SyncLock colSelectorData.SyncRoot
ResetFor1:
            For i As Integer = 0 To colSelectorData.Count - 1
                VDD = CType(colSelectorData.GetByIndex(i), clsViewSortStateData)
                If VDD Is Nothing Then
                    colSelectorData.RemoveAt(i)
                    GoTo ResetFor1
                Else
                    Try
                        If Now.Subtract(VDD.LastAccessed).TotalHours > 23.99999 Then
                            colSelectorData.RemoveAt(i)
                            GoTo ResetFor1
                        End If
                    Catch ex As Exception
                        ' If the age test throws, the entry is kept and marked as just used.
                        VDD.LastAccessed = Now
                    End Try
                End If
            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' Builds the device file name from the ID, lowercased and trimmed, plus ".D.dat", with every
    ''' character that is invalid in a file name removed. For example, "A/b " becomes "a/b.D.dat"
    ''' and then "ab.D.dat". Any exception yields an empty string.
    ''' </summary>
    Private Function GetFND(ByVal User As String) As String
        Try
            Dim sString As String = User.ToLower.Trim() + ".D.dat"
            Dim invalidChars() As Char = Path.GetInvalidFileNameChars()
            For Each [cChar] As Char In invalidChars
                If sString.Contains([cChar]) Then
                    sString = Replace(sString, [cChar], "")
                End If
            Next
            Return sString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same steps as GetFND, but with the ".E.dat" suffix used for event selections.
    ''' </summary>
    Private Function GetFNE(ByVal User As String) As String
        Try
            Dim sString As String = User.ToLower.Trim() + ".E.dat"
            Dim invalidChars() As Char = Path.GetInvalidFileNameChars()
            For Each [cChar] As Char In invalidChars
                If sString.Contains([cChar]) Then
                    sString = Replace(sString, [cChar], "")
                End If
            Next
            Return sString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes a cached selector to its file. Nothing is written when the user has no cached entry,
    ''' so GetSelector must have loaded or created it first. The user is looked up by trimmed
    ''' lowercase ID, and the file name comes from GetFND or GetFNE. WriteAllBytes with append False
    ''' replaces any earlier file. Serialization and write errors are swallowed.
    ''' </summary>
    Friend Sub Save(ByVal User As String, ByVal Which As D_or_E)
        If User Is Nothing Then Return
        If String.IsNullOrEmpty(User.Trim()) Then Return
        If Not [Enum].IsDefined(GetType(D_or_E), Which) Then Return

        Dim SD As clsSelectorData = Nothing

        Dim sFilename As String = ""
        Dim sPath As String = ""
        Dim byData() As Byte = Nothing
        If Which = D_or_E._Device Then
            Try
                ' If the user has no cached entry, SD ends up Nothing and the call stops at the
                ' check below.
                SD = CType(UsersD.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                SD = Nothing
            End Try
            If SD Is Nothing Then Exit Sub
            sFilename = GetFND(User)
            sPath = Global_Utils.FixPath(gExePath + "\Config\Selectors\" + sFilename)
            byData = Nothing
            Try
                If Not SerializeObject(SD, byData) Then
                    Exit Sub
                End If
            Catch ex As Exception
            End Try
            Try
                My.Computer.FileSystem.WriteAllBytes(sPath, byData, False)
            Catch ex As Exception
            End Try
        Else
            ' Event branch: the same steps, using UsersE and GetFNE.
            SD = Nothing
            Try
                SD = CType(UsersE.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                SD = Nothing
            End Try
            If SD Is Nothing Then Exit Sub
            sFilename = GetFNE(User)
            sPath = Global_Utils.FixPath(gExePath + "\Config\Selectors\" + sFilename)
            byData = Nothing
            Try
                If Not SerializeObject(SD, byData) Then
                    Exit Sub
                End If
            Catch ex As Exception
            End Try
            Try
                My.Computer.FileSystem.WriteAllBytes(sPath, byData, False)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes the given object whether or not it is in a cache. The file name comes from SD.User,
    ''' which the constructor has already trimmed and lowercased. SaveAll uses this overload for
    ''' each cached entry.
    ''' </summary>
    Public Sub Save(ByRef SD As clsSelectorData, ByVal Which As D_or_E)
        If SD Is Nothing Then Exit Sub
        If Not [Enum].IsDefined(GetType(D_or_E), Which) Then Exit Sub

        Dim sFilename As String = ""
        If Which = D_or_E._Device Then
            sFilename = GetFND(SD.User)
        Else
            sFilename = GetFNE(SD.User)
        End If
        Dim sPath As String = Global_Utils.FixPath(gExePath + "\Config\Selectors\" + sFilename)
        Dim byData() As Byte = Nothing
        Try
            ' SerializeObject reports whether it succeeded and fills byData through its argument.
            ' On a False result nothing is written, so an existing file is kept.
            If Not SerializeObject(SD, byData) Then
                Exit Sub
            End If

        Catch ex As Exception
        End Try
        Try
            My.Computer.FileSystem.WriteAllBytes(sPath, byData, False)
        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Writes every cached device selection to its .D.dat file and every event selection to its
    ''' .E.dat file. Each table is locked for its whole loop, so entries cannot be added or removed
    ''' mid-pass. A failure for one user does not stop the others.
    ''' </summary>
    Friend Sub SaveAll()

        Dim SD As clsSelectorData = Nothing

        If UsersD IsNot Nothing AndAlso UsersD.Count > 0 Then
            SyncLock UsersD.SyncRoot
                For i As Integer = 0 To UsersD.Count - 1
                    SD = CType(UsersD.GetByIndex(i), clsSelectorData)
                    If SD Is Nothing Then Continue For
                    Try
                        Save(SD, D_or_E._Device)
                    Catch ex As Exception
                    End Try
                Next
            End SyncLock
        End If
        If UsersE IsNot Nothing AndAlso UsersE.Count > 0 Then
            SyncLock UsersE.SyncRoot
                For i As Integer = 0 To UsersE.Count - 1
                    SD = CType(UsersE.GetByIndex(i), clsSelectorData)
                    If SD Is Nothing Then Continue For
                    Try
                        Save(SD, D_or_E._Event)
                    Catch ex As Exception
                    End Try
                Next
            End SyncLock
        End If

    End Sub
    ''' <summary>
    ''' Returns the user's device or event selections. Both branches follow the same steps, each
    ''' with its own cache and file suffix. Nothing is returned for a null or blank user or an
    ''' undefined Which.
    ''' </summary>
    Public Function GetSelector(ByVal User As String, ByVal Which As D_or_E) As clsSelectorData

        If User Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(User.Trim()) Then Return Nothing
        If Not [Enum].IsDefined(GetType(D_or_E), Which) Then Return Nothing

        Dim SD As clsSelectorData = Nothing

        If Which = D_or_E._Device Then
            Try
                SD = CType(UsersD.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                SD = Nothing
            End Try
            ' When the user is not cached, a missing file, unreadable data or any exception all
            ' lead to a fresh selector set to "All". Unless an exception occurred, that result is
            ' then cached, so the file is not read again for this user.
            If SD Is Nothing Then 'try to load from disk
                ' A stored file is deserialized into a new object. If DeSerializeObject reports
                ' failure, a warning is logged and the object is rebuilt with every list set to
                ' "All".
                Dim byData() As Byte = Nothing
                Dim sFilename As String = GetFND(User)
                Dim sPath As String = Global_Utils.FixPath(gExePath + "\Config\Selectors\" + sFilename)
                Try
                    If File.Exists(sPath) Then
                        byData = My.Computer.FileSystem.ReadAllBytes(sPath)
                        SD = New clsSelectorData(User)
                        If Not DeSerializeObject(byData, SD) Then
                            WriteMon("Warning", "Unable to load device selectors(1).")
                            SD = New clsSelectorData(User)
                            SD.SetToAll()
                        End If
                    Else
                        SD = New clsSelectorData(User)
                        SD.SetToAll()
                    End If

                Catch ex As Exception
                    SD = New clsSelectorData(User)
                    SD.SetToAll()
                    Return SD
                End Try
                'add to collection
                If SD IsNot Nothing Then
                    Try
                        SyncLock UsersD.SyncRoot
                            ' If another caller has already added this user, the cached instance
                            ' is returned instead of this one.
                            If UsersD.ContainsKey(User.Trim.ToLower) Then
                                SD = CType(UsersD.Item(User.Trim.ToLower), clsSelectorData)
                            Else
                                UsersD.Add(User.Trim.ToLower, SD)
                            End If
                        End SyncLock
                    Catch ex As Exception
                    End Try
                End If
            End If
        Else
            ' Event branch: the same lookup, load-or-default and caching as the device branch,
            ' using UsersE, the .E.dat file and its own warning text.
            Try
                SD = CType(UsersE.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                SD = Nothing
            End Try
            If SD Is Nothing Then 'try to load from disk
                Dim byData() As Byte = Nothing
                Dim sFilename As String = GetFNE(User)
                Dim sPath As String = Global_Utils.FixPath(gExePath + "\Config\Selectors\" + sFilename)
                Try
                    If File.Exists(sPath) Then
                        byData = My.Computer.FileSystem.ReadAllBytes(sPath)
                        SD = New clsSelectorData(User)
                        If Not DeSerializeObject(byData, SD) Then
                            WriteMon("Warning", "Unable to load device selectors(2).")
                            SD = New clsSelectorData(User)
                            SD.SetToAll()
                        End If
                    Else
                        SD = New clsSelectorData(User)
                        SD.SetToAll()
                    End If
                Catch ex As Exception
                    SD = New clsSelectorData(User)
                    SD.SetToAll()
                    Return SD
                End Try
                'add to collection
                If SD IsNot Nothing Then
                    Try
                        ' As in the device branch, an instance that another caller added in the
                        ' meantime wins over the one just loaded.
                        SyncLock UsersE.SyncRoot
                            If UsersE.ContainsKey(User.Trim.ToLower) Then
                                SD = CType(UsersE.Item(User.Trim.ToLower), clsSelectorData)
                            Else
                                UsersE.Add(User.Trim.ToLower, SD)
                            End If
                        End SyncLock
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        Return SD

    End Function


#Region "ViewDevice collections management"
    ''' Users SD
    Private colSelectorData As SortedList = New SortedList
    ''' <summary>
    ''' Removes the view state stored under "K" &amp; Key; a missing key does nothing. When the
    ''' table is Nothing it is only recreated.
    ''' </summary>
    Public Sub SDRemove(ByVal Key As Integer)
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Exit Sub
        If colSelectorData.ContainsKey("K" + Key.ToString()) Then
            Try
                SyncLock colSelectorData.SyncRoot
                    Call colSelectorData.Remove("K" + Key.ToString())
                End SyncLock
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Registers view state under "K" &amp; DataKey, generating a key when DataKey is below 1, and
    ''' replaces any entry already stored under that key. LastAccessed is stamped so WipeOutCheck
    ''' does not purge the entry at once. The caller reads the assigned key back from VD.DataKey.
    ''' </summary>
    Public Sub SDAdd(ByVal VD As clsViewSortStateData)
        If colSelectorData Is Nothing Then colSelectorData = New SortedList
        If VD.DataKey < 1 Then
            Dim cnt As Integer = 0
            Do
                Try
                    ' Timer is the number of seconds since midnight, rounded to an integer. For
                    ' example, 13:00:05.6 gives 46805.6, which becomes 46806 and the key "K46806".
                    ' Each retry adds the number of earlier tries to that value. If all 50 tries hit
                    ' keys already in use, the entry under that key is removed below and replaced.
                    VD.DataKey = Convert.ToInt32(Timer) + cnt
                Catch ex As Exception
                End Try
                ' cnt is both the offset added to the time and the try counter. The lock is taken
                ' only for each check, so a key is claimed only when the Add below runs.
                cnt += 1
                SyncLock colSelectorData.SyncRoot
                    If colSelectorData.ContainsKey("K" + VD.DataKey.ToString()) = False Then
                        Exit Do
                    End If
                End SyncLock
            Loop While cnt < 50
        End If
        ' Clears any entry under the chosen key so the Add cannot fail on a duplicate. A caller
        ' passing an existing DataKey therefore replaces that entry.
        Try
            SDRemove(VD.DataKey)
        Catch ex As Exception
        End Try
        Try
            VD.LastAccessed = Now
            SyncLock colSelectorData.SyncRoot
                If Not colSelectorData.ContainsKey("K" + VD.DataKey.ToString()) Then
                    colSelectorData.Add("K" + VD.DataKey.ToString(), VD)
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Drops all view state. When the table is Nothing it is only recreated.
    ''' </summary>
    Public Sub SDClear()
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Exit Sub
        Try
            SyncLock colSelectorData.SyncRoot
                colSelectorData.Clear()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    Public Function SDCount() As Integer
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Return 0
        Return colSelectorData.Count
    End Function
    ''' <summary>
    ''' Returns Nothing for an unknown key or for a stored value that is not view state. Otherwise
    ''' it marks the entry as used, runs the periodic purge, and returns the entry. LastAccessed is
    ''' set before WipeOutCheck runs, so the entry just read is not purged by that pass.
    ''' </summary>
    Public Function SDGet(ByVal Key As Integer) As clsViewSortStateData
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Return Nothing
        Dim VD As clsViewSortStateData = Nothing
        SyncLock colSelectorData.SyncRoot
            If colSelectorData.ContainsKey("K" + Key.ToString()) = False Then Return Nothing
            Try
                VD = CType(colSelectorData.Item("K" + Key.ToString()), clsViewSortStateData)
            Catch ex As Exception
                VD = Nothing
            End Try
        End SyncLock
        If VD Is Nothing Then Return Nothing
        VD.LastAccessed = Now
        Try
            WipeOutCheck()
        Catch ex As Exception
        End Try
        Return VD
    End Function


#End Region

    ''' <summary>
    ''' Tests one value against one of the user's selector lists. In the device overload of
    ''' MatchesSelectors, the value is a location for lists 1 and 2 and a device type string for
    ''' list 4. Returns False for an undefined Which or Selector, a user with no selections, or an
    ''' exception while matching. A null Value is treated as empty.
    ''' </summary>
    Public Function MatchesSelector(ByVal User As String, ByVal Which As D_or_E, ByVal Selector As eSelector, ByVal Value As String, Optional ByVal IFace As String = "", Optional ByVal DType As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI = -1) As Boolean

        If Not [Enum].IsDefined(GetType(D_or_E), Which) Then Return False
        If Not [Enum].IsDefined(GetType(eSelector), Selector) Then Return False
        If Value Is Nothing Then Value = ""

        Dim SD As clsSelectorData = Nothing
        Try
            SD = GetSelector(User, Which)
        Catch ex As Exception
            SD = Nothing
        End Try
        If SD Is Nothing Then Return False

        ' Lists 1 and 2 share one rule set. An empty list matches nothing, and a list holding only
        ' "All" matches everything. Otherwise the value matches a trimmed, case-insensitive equal
        ' entry, and an empty value also matches a "Not Set" or "Null" entry. "All" mixed with
        ' other entries is not special here. Example: {"Kitchen", "Null"} matches " kitchen " and
        ' "" but not "Hall".
        If Selector = eSelector.Selector1 Then
            Try
                If SD.colSelect1 Is Nothing Then Return False
                If SD.colSelect1.Count < 1 Then Return False
                If SD.colSelect1.Count = 1 Then
                    If SD.colSelect1(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect1(0).Trim) Then Return False
                    If SD.colSelect1(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect1
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    If s.Trim.ToLower = "not set" And Value.Trim = "" Then Return True
                    If s.Trim.ToLower = Value.Trim.ToLower Then Return True
                    If s.Trim.ToLower = "null" Then
                        If String.IsNullOrEmpty(Value.Trim) Then Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                WriteMon("Error, MatchesSelector(1)", ex.Message)
            End Try
        ElseIf Selector = eSelector.Selector2 Then
            ' Selector 2 uses the same rules as selector 1, applied to list 2.
            Try
                If SD.colSelect2 Is Nothing Then Return False
                If SD.colSelect2.Count < 1 Then Return False
                If SD.colSelect2.Count = 1 Then
                    If SD.colSelect2(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect2(0).Trim) Then Return False
                    If SD.colSelect2(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect2
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    If s.Trim.ToLower = "not set" And Value.Trim = "" Then Return True
                    If s.Trim.ToLower = Value.Trim.ToLower Then Return True
                    If s.Trim.ToLower = "null" Then
                        If String.IsNullOrEmpty(Value.Trim) Then Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                WriteMon("Error, MatchesSelector(2)", ex.Message)
            End Try
        ElseIf Selector = eSelector.Selector3 AndAlso Which = D_or_E._Device Then
            ' Selector 3 is handled only for device selections; for event selections it falls
            ' through to the final Return False. An empty list accepts every value. An empty value
            ' matches only when the list has an entry exactly "Not Set", compared
            ' case-sensitively. Otherwise the value is split at tabs, and it matches when any part
            ' equals any entry ignoring case: "A" & vbTab & "B" matches a list holding "b".
            If Not SD.Select3 Is Nothing AndAlso SD.Select3.Count > 0 Then
                If Value = "" Then
                    If SD.Select3.Contains("Not Set") Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Dim a() = Value.Split(vbTab)
                    If a IsNot Nothing Then
                        If a.Count > 0 Then
                            For Each s In a
                                s = s.ToUpper
                                For Each ss In SD.Select3
                                    If ss.ToUpper = s Then Return True
                                Next
                            Next
                            Return False
                        Else
                            If SD.Select3.Contains("Not Set") Then
                                Return True
                            End If
                        End If
                    Else
                        Return True
                    End If
                End If

                Return True
            Else
                Return True
            End If

        ElseIf Selector = eSelector.Selector4 AndAlso Which = D_or_E._Device Then
            ' Device list 4: "All" anywhere in the list matches everything. Entries starting with
            ' "type:" test the device API type or the interface, and any other entry is compared
            ' to the value text as in lists 1 and 2.
            Try
                If SD.colSelect4 Is Nothing Then Return False
                If SD.colSelect4.Count < 1 Then Return False
                If SD.colSelect4.Count = 1 Then
                    If SD.colSelect4(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect4(0).Trim) Then Return False
                    If SD.colSelect4(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect4
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    If s.Trim.ToLower = "All".ToLower Then Return True

                    ' Each case below either returns True or falls through to the next entry. A
                    ' non-matching entry never returns False, so the list acts as an OR of its
                    ' entries.
                    Select Case s.Trim.ToLower
                        ' Matches a device whose type string is empty or is itself "type: not
                        ' set".
                        Case "type: not set"
                            If Value.Trim.ToLower = "type: not set" Or Value = "" Then
                                Return True
                            Else
                                Continue For
                            End If
                        Case "type: music api"
                            If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Media Then
                                Return True
                            Else
                                Continue For
                            End If
                        Case "type: security api"
                            If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Security Then
                                Return True
                            Else
                                Continue For
                            End If
                        Case "type: thermostat api"
                            If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then
                                Return True
                            Else
                                Continue For
                            End If
                        ' Matches a plug-in device only when no interface name is given. With an
                        ' interface name, this entry does not match and the loop moves on to
                        ' entries that name a specific interface.
                        Case "type: plug-in"
                            If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In Then
                                If IFace Is Nothing Then IFace = ""
                                If String.IsNullOrEmpty(IFace.Trim) Then
                                    Return True
                                End If
                            Else
                                Continue For
                            End If
                        Case Else
                            ' An entry "type: plug-in: <name>" matches when IFace equals the name,
                            ' ignoring case and surrounding spaces. The prefix is 15 characters
                            ' long, so Mid from 16 takes the name: "Type: Plug-in: Foo" gives
                            ' "Foo". The device API type is not checked here.
                            If s.Trim.ToLower.StartsWith("type: plug-in: ") Then
                                Dim stemp As String = ""
                                stemp = Mid(s.Trim, 16)
                                If Not String.IsNullOrEmpty(stemp.Trim) Then
                                    If IFace Is Nothing Then IFace = ""
                                    If Not String.IsNullOrEmpty(IFace.Trim) Then
                                        If IFace.Trim.ToLower = stemp.Trim.ToLower Then Return True
                                    End If
                                End If
                            ElseIf s.Trim.ToLower.StartsWith("type: unused type=") Then
                                ' For "type: unused type=<n>", the 18-character prefix is skipped
                                ' (Mid from 19) and Val reads the number, so "type: unused type=7"
                                ' matches when DType converts to 7. Text that is not a number
                                ' gives 0 from Val.
                                Dim iDType As Integer = -1
                                Try
                                    iDType = Convert.ToInt32(Val(Mid(s.Trim, 19).Trim()))
                                Catch ex As Exception
                                    iDType = -1
                                End Try
                                If Convert.ToInt32(DType) = iDType Then
                                    Return True
                                Else
                                    Continue For
                                End If
                            ElseIf s.Trim.ToLower.StartsWith("type: undefined type=") Then
                                ' Same rule as the unused case, with the 21-character "type:
                                ' undefined type=" prefix, so Mid starts at 22.
                                Dim iDType As Integer = -1
                                Try
                                    iDType = Convert.ToInt32(Val(Mid(s.Trim, 22).Trim()))
                                Catch ex As Exception
                                    iDType = -1
                                End Try
                                If Convert.ToInt32(DType) = iDType Then
                                    Return True
                                Else
                                    Continue For
                                End If
                            Else
                                ' Plain entries: "Null" matches an empty value. Otherwise the
                                ' entry must equal the type string, ignoring case and surrounding
                                ' spaces.
                                If Value Is Nothing Then Value = ""
                                If s.Trim.ToLower = "null" Then
                                    If String.IsNullOrEmpty(Value.Trim) Then Return True
                                End If
                                If s.Trim.ToLower = Value.Trim.ToLower Then Return True
                            End If
                    End Select
                Next
                Return False
            Catch ex As Exception
                WriteMon("Error, MatchesSelector(4-Device)", ex.Message)
            End Try
        ElseIf Selector = eSelector.Selector4 AndAlso Which = D_or_E._Event Then
            ' Event list 4 holds numbers, and "All" anywhere in it matches everything. A numeric
            ' entry matches a numeric Value with the same integer, so " 12 " matches "12". A null,
            ' blank or non-numeric Value makes the first numeric entry return False at once.
            ' Non-numeric entries other than "All" are skipped.
            Try
                If SD.colSelect4 Is Nothing Then Return False
                If SD.colSelect4.Count < 1 Then Return False
                If SD.colSelect4.Count = 1 Then
                    If SD.colSelect4(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect4(0).Trim) Then Return False
                    If SD.colSelect4(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect4
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    If s.Trim.ToLower = "All".ToLower Then Return True
                    If IsNumeric(s.Trim) Then
                        If Value Is Nothing Then Return False
                        If String.IsNullOrEmpty(Value.Trim) Then Return False
                        If Not IsNumeric(Value.Trim) Then Return False
                        Try
                            If Convert.ToInt32(s.Trim) = Convert.ToInt32(Value.Trim) Then Return True
                        Catch ex As Exception
                        End Try
                    End If
                Next
                Return False
            Catch ex As Exception
                WriteMon("Error, MatchesSelector(4-Event)", ex.Message)
            End Try
        End If

        Return False

    End Function

    ''' <summary>
    ''' Decides whether a device passes the user's device filters, and all three tests must match.
    ''' List 1 is checked against HSLocation, list 2 against HSLocation2, and list 4 against the
    ''' type string, the interface and the device API type. Null location, interface and type
    ''' strings are replaced by empty strings on the device object itself. List 3 is not checked
    ''' here.
    ''' </summary>
    Public Function MatchesSelectors(ByRef dv As Classes.DeviceClass, ByVal User As String) As Boolean
        If dv Is Nothing Then Return False

        Dim SD As clsSelectorData = Nothing
        Try
            SD = GetSelector(User, D_or_E._Device)
        Catch ex As Exception
            SD = Nothing
        End Try
        ' This GetSelector call only screens out an invalid user. Each MatchesSelector call below
        ' fetches the same cached object again.
        If SD Is Nothing Then Return False

        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        If dv.HSLocation Is Nothing Then dv.HSLocation = ""

        If Not MatchesSelector(User, D_or_E._Device, eSelector.Selector1, dv.HSLocation) Then Return False

        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        If Not MatchesSelector(User, D_or_E._Device, eSelector.Selector2, dv.HSLocation2) Then Return False

        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If dv.HSDevice_Type_String Is Nothing Then dv.HSDevice_Type_String = ""
        If Not MatchesSelector(User, D_or_E._Device, eSelector.Selector4, dv.HSDevice_Type_String, dv.HSInterface, dv.HSDeviceType.Device_Type) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Decides whether an event passes the user's event filters. List 1 is matched against the
    ''' event's group name, list 2 against its type string, and list 4 against the devices its
    ''' actions and triggers use. Lists 1 and 2 pass when empty or when they hold only "All" or
    ''' Nothing, but an empty list 4 rejects the event.
    ''' </summary>
    Public Function MatchesSelectors(ByRef ev As Classes.EventClass, ByVal User As String) As Boolean
        If ev Is Nothing Then Return False

        Dim SD As clsSelectorData = Nothing
        Try
            SD = GetSelector(User, D_or_E._Event)
        Catch ex As Exception
            SD = Nothing
        End Try
        If SD Is Nothing Then Return False

        ' An event with no group is given the group named "Ungrouped". That group is created here
        ' when EventManager returns none, then passed to AddGroup, and its Ref is assigned to the
        ' event.
        If ev.EvGroup Is Nothing Then
            Dim eg As Classes.EventGroup = Nothing
            Try
                eg = EventManager.GetEvGroup("Ungrouped")
            Catch ex As Exception
                eg = Nothing
            End Try
            If eg Is Nothing Then
                eg = New Classes.EventGroup : eg.Group = "Ungrouped"
            End If
            EventManager.AddGroup(eg)
            ev.SetEvGroup = eg.Ref
        End If

        ' A null type string is stored back as empty so the trimmed comparison below does not fail
        ' on Nothing.
        If ev.sType Is Nothing Then ev.sType = ""

        Dim sb As Text.StringBuilder = New Text.StringBuilder

        sb.Append("<div id='dyndialog'>" & vbCrLf)

        ' Group filter: a list that is Nothing, empty, or holds a single "All" or Nothing entry
        ' accepts any group. Otherwise some entry must equal the group name ignoring case, or be
        ' "Null" with an empty group name.
        If SD.colSelect1 Is Nothing Then
        Else
            If SD.colSelect1.Count < 1 Then
            ElseIf SD.colSelect1.Count = 1 AndAlso (SD.colSelect1(0) Is Nothing OrElse SD.colSelect1(0).Trim.ToLower = "All".ToLower) Then
            Else
                Dim bMatch As Boolean = False
                For Each s As String In SD.colSelect1
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    If s.Trim.ToLower = ev.EvGroup.Group.Trim.ToLower Then bMatch = True : Exit For
                    If s.Trim.ToLower = "null" Then
                        If String.IsNullOrEmpty(ev.EvGroup.Group.Trim) Then bMatch = True : Exit For
                    End If
                Next
                If Not bMatch Then Return False
            End If
        End If

        ' Type filter: the same rules as the group filter, compared with the event's type string.
        If SD.colSelect2 Is Nothing Then
        Else
            If SD.colSelect2.Count < 1 Then
            ElseIf SD.colSelect2.Count = 1 AndAlso (SD.colSelect2(0) Is Nothing OrElse SD.colSelect2(0).Trim.ToLower = "All".ToLower) Then
            Else
                Dim bMatch As Boolean = False
                For Each s As String In SD.colSelect2
                    If s Is Nothing Then Continue For
                    If String.IsNullOrEmpty(s.Trim) Then Continue For
                    If s.Trim.ToLower = ev.sType.Trim.ToLower Then bMatch = True : Exit For
                    If s.Trim.ToLower = "null" Then
                        If String.IsNullOrEmpty(ev.sType.Trim) Then bMatch = True : Exit For
                    End If
                Next
                If Not bMatch Then Return False
            End If
        End If

        ' Device filter: each numeric entry is a device reference. The event matches when any of
        ' its actions or triggers uses that device.
        Dim DeviceRef As Integer = -1
        Try
            If SD.colSelect4 Is Nothing Then Return False
            If SD.colSelect4.Count < 1 Then Return False
            If SD.colSelect4.Count = 1 Then
                If SD.colSelect4(0) Is Nothing Then Return False
                If String.IsNullOrEmpty(SD.colSelect4(0).Trim) Then Return False
                If SD.colSelect4(0).Trim.ToLower = "All".ToLower Then Return True
            End If
            For Each s As String In SD.colSelect4
                If s Is Nothing Then Continue For
                If String.IsNullOrEmpty(s.Trim) Then Continue For
                If s.Trim.ToLower = "All".ToLower Then Return True
                If IsNumeric(s.Trim) Then
                    Try
                        DeviceRef = Convert.ToInt32(s.Trim)
                    Catch ex As Exception
                        Continue For
                    End Try
                    ' Only the first global-actions action is checked, through the group-level
                    ' lookup on ev.EvGroup. Later global-actions actions and all other actions go
                    ' to CheckActionForDevice.
                    Dim allac() As Classes.EvAct_BASE = ev.GetEventActions()
                    If allac IsNot Nothing AndAlso allac.Count > 0 Then
                        Dim bFound As Boolean = False
                        For Each eva As Classes.EvAct_BASE In allac
                            If eva.Action_Type = Classes.ACTION_TYPE.ACTION_GLOBAL_ACTIONS And Not bFound Then
                                bFound = True
                                If EventManager.CheckGroupGlobalActionsForDevice(ev.EvGroup, DeviceRef) Then Return True
                            Else
                                If EventManager.CheckActionForDevice(eva, DeviceRef) Then Return True
                            End If
                        Next
                    End If
                    ' Triggers follow the same pattern. The first global-conditions trigger is
                    ' checked through the group's global conditions, and every other trigger
                    ' through CheckTriggerForDevice.
                    If ev.Triggers IsNot Nothing AndAlso ev.Triggers.Count > 0 Then
                        Dim bFound As Boolean = False
                        For Each evt As Classes.EvTrig_BASE In ev.Triggers.GetAll()
                            If evt.TriggerType = TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS And Not bFound Then
                                bFound = True
                                If EventManager.CheckGroupGlobalConditionsForDevice(ev.EvGroup, DeviceRef) Then Return True
                            Else
                                If EventManager.CheckTriggerForDevice(evt, DeviceRef) Then Return True
                            End If
                        Next
                    End If

                End If
            Next
            ' Reached when no numeric entry matched any action or trigger. This includes a list 4
            ' holding only non-numeric entries other than "All".
            Return False
        Catch ex As Exception
            WriteMon("Error, MatchesSelector(4-Event)", ex.Message)
        End Try

        Return False

    End Function


End Class
