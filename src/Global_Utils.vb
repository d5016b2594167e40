Imports System.Web.HttpUtility
Imports System.Collections.Concurrent
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Threading
Imports Scheduler.Classes
Imports System.Text.RegularExpressions
Imports System.Reflection

Public Module Global_Utils

    ''' <summary>
    ''' Holds every reference number GenDevRef has handed out, so a number returned to a caller but
    ''' not yet added to DeviceListSync is not handed out a second time. Nothing in this module
    ''' removes entries, so a generated number stays reserved for the life of the process, even
    ''' after its device is deleted.
    ''' </summary>
    Private dvRefReserved As New ConcurrentDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Lock object used only by GenDevRef. It stops two threads from reading the same
    ''' GenDevRef_LastUsed and claiming the same number.
    ''' </summary>
    Private GenRefLock As New Object
    ''' <summary>
    ''' Last reference number produced by GenDevRef. Zero means no number has been produced yet, and
    ''' GenDevRef then starts at 2; a value of 9999 makes the next call wrap back to 2.
    ''' </summary>
    Public GenDevRef_LastUsed As Integer

    Public Sub CreateVoiceCommands()
        'not used
    End Sub
#Region "Generic functions and classes which are easier to move to the new structure"
    Public Sub fDEBUG_DATABASE(msg As String)
        'debug not used
    End Sub

    Public Sub fDEBUG_EVENTS(msg As String)
        'debug not used
    End Sub

    Public Sub fDEBUG_EMAIL(msg As String)
        'debug not used
    End Sub
    ''' <summary>
    ''' Overload for callers holding a logging enum. The enum member's name becomes the message type
    ''' text and source becomes sFrom, while colour, priority, error code and the set-event flag
    ''' take their defaults.
    ''' </summary>
    Friend Sub WriteMon(mType As HomeSeer.PluginSdk.Logging.ELogType, source As String, msg As String)
        WriteMon(System.Enum.GetName(GetType(HomeSeer.PluginSdk.Logging.ELogType), mType), msg, sFrom:=source)
    End Sub
    ''' <summary>
    ''' Every log line written by this module ends up here. The arguments go unchanged to
    ''' HSCoreEvents.WriteMon, so the meaning of color, Pri, ErrorCode and DoSetEvent is decided
    ''' there.
    ''' </summary>
    Friend Sub WriteMon(ByVal mtype As String, ByVal msg As String, Optional ByVal color As String = "",
                                             Optional Pri As Integer = 0, Optional sFrom As String = "HomeSeer",
                                             Optional ErrorCode As Integer = 0, Optional DoSetEvent As Boolean = True)
        HSCoreEvents.WriteMon(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent)
    End Sub

    ''' <summary>
    ''' Returns a suffix naming the calling thread, ready to append to a log message. An unnamed
    ''' thread has Name Nothing, which VB compares as equal to an empty string, so the result is
    ''' then empty rather than ' Source: '.
    ''' </summary>
    Friend Function GetSource() As String
        Dim sOut As String = ""
        sOut = System.Threading.Thread.CurrentThread.Name
        If sOut <> "" Then sOut = " Source: " & sOut
        Return sOut
    End Function

    ''' <summary>
    ''' Builds a comma separated list of 'name|rights' pairs from UserList, e.g. two users give
    ''' 'admin|5,guest|1', with rights shown as their integer value. The order is whatever the
    ''' dictionary enumerator yields. When gUserListScriptAccess is off, a warning naming the
    ''' calling thread is logged and an empty string is returned, so callers cannot tell a refusal
    ''' from an empty user list.
    ''' </summary>
    Friend Function GetUsers() As String
        Dim du As Users
        Dim sOut As String = ""
        If gUserListScriptAccess = False Then
            WriteMon("Warning", "Script or plugin is attempting to get user access list, access is disabled, call failed." & GetSource(), "", DoSetEvent:=True)
            Return ""
        End If

        For Each kvp As DictionaryEntry In UserList
            du = kvp.Value
            If sOut <> "" Then sOut &= ","
            sOut &= du.username & "|" & du.Rights.ToString
        Next
        Return sOut
    End Function

    ''' <summary>
    ''' Device list keys are the reference number with a 'K' in front, e.g. ref 42 is stored under
    ''' 'K42'. Any exception from the lookup is turned into Nothing, so callers get Nothing both for
    ''' a missing device and for a failed lookup.
    ''' </summary>
    Public Function GetDeviceByRef(ref As Integer) As DeviceClass
        Dim dv As DeviceClass
        Try
            dv = DeviceListSync.Item("K" & ref.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        Return dv
    End Function

    ''' <summary>
    ''' TechAddress maps a key to either one Integer reference or an Integer array of references.
    ''' This finds the first entry holding iRef and then either removes the entry (single value) or
    ''' rewrites it without iRef (array). The result is True whether or not iRef was found; False
    ''' means an exception, for instance a value that is an array of some type other than Integer.
    ''' </summary>
    Friend Function TechAddress_Remove(iRef As Integer) As Boolean
        Try
            Dim iVal As Integer
            Dim iArr() As Integer
            Dim oKey As Object = Nothing
            Dim de As IDictionaryEnumerator = Nothing
            Dim bFound As Boolean = False
            ' An explicit enumerator is used so the scan can stop at the first match with Exit Do.
            ' Only that first key is cleaned, so a reference stored under two keys keeps its
            ' second entry.
            de = TechAddress.GetEnumerator
            Do While de.MoveNext
                If de.Value IsNot Nothing Then
                    If TypeOf de.Value Is Integer Then
                        ' The boxed Integer is turned back into a number through its text; for an
                        ' Integer value this round trip gives the same number.
                        iVal = Convert.ToInt32(Val(de.Value.ToString))
                        If iVal = iRef Then
                            oKey = de.Key
                            bFound = True
                            Exit Do
                        End If
                    ElseIf TypeOf de.Value Is Array Then
                        iArr = CType(de.Value, Integer())
                        For Each iVal In iArr
                            If iVal = iRef Then
                                oKey = de.Key
                                bFound = True
                                Exit Do
                            End If
                        Next
                    End If
                End If
            Loop
            ' The entry is changed only after the scan has finished, because altering the
            ' dictionary while its enumerator is live would make the next MoveNext fail.
            If bFound And oKey IsNot Nothing Then
                Dim oVal As Object = Nothing
                oVal = TechAddress.Item(oKey)
                If TypeOf oVal Is Integer Then
                    TechAddress.Remove(oKey)
                ElseIf TypeOf oVal Is Array Then
                    iArr = CType(oVal, Integer())
                    ' Example: an entry {5, 7, 9} with iRef 7 becomes {5, 9} under the same key,
                    ' while {7} leaves an empty list and the whole entry is dropped.
                    Dim lst As New List(Of Integer)
                    For Each iVal In iArr
                        If iVal <> iRef Then lst.Add(iVal)
                    Next
                    If lst.Count > 0 Then
                        ' Remove followed by Add replaces the stored array, because Add alone
                        ' would throw on the existing key.
                        TechAddress.Remove(oKey)
                        TechAddress.Add(oKey, lst.ToArray)
                    Else
                        TechAddress.Remove(oKey)
                    End If
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Integer overload. Delete_Device removes the device whose reference is Param, and
    ''' z_Clear_Device_List empties the device list and TechAddress. True is returned only when a
    ''' delete ran to its end; a missing device, any exception inside the delete, the clear request
    ''' and any other request type all give False. A delete can therefore report False after the
    ''' device has already left the list, for example when a later step throws.
    ''' </summary>
    Public Function DV_Request(RQType As DeviceList_Request, Param As Integer) As Boolean
        Try
            Dim dv As DeviceClass = Nothing
            Select Case RQType
                Case DeviceList_Request.Delete_Device
                    Dim sTMP As String = ""
                    Dim wasRoot As Boolean
                    Dim RelatedDeviceRef As Integer
                    Dim dvRelated As DeviceClass = Nothing

                    Dim dvRef As Integer
                    dv = Nothing
                    Try
                        dv = DeviceListSync.Item("K" & Param.ToString)
                        If dv IsNot Nothing Then
                            ' For a ControlPoint device, the first associated reference is taken
                            ' as its root. It is fetched now, before the device leaves the list,
                            ' so the root can be unlinked afterwards. If that array entry cannot
                            ' be read, RelatedDeviceRef falls back to 0 and the reordering below
                            ' is skipped.
                            If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.ControlPoint Then
                                wasRoot = True
                                Try
                                    RelatedDeviceRef = dv.HSAssociatedDevices(0)
                                    dvRelated = GetDeviceByRef(RelatedDeviceRef)
                                Catch ex As Exception
                                    RelatedDeviceRef = 0
                                End Try
                            End If
                            ' The display name and the associated list are captured before the
                            ' device is removed and dv is cleared, because the removal event and
                            ' the child cascade both need them.
                            sTMP = DeviceName(dv, False)
                            TechAddress_Remove(Param)
                            Dim dvChildren As Integer() = dv.HSAssociatedDevices
                            SyncLock DeviceListSync.SyncRoot
                                DeviceListSync.Remove("K" & Param.ToString)
                            End SyncLock
                            ' The root keeps a list of its children. Dropping Param from that list
                            ' stops later lookups through the root from reaching a reference that
                            ' no longer exists.
                            If wasRoot And dvRelated IsNot Nothing Then
                                dvRelated.HSAssociatedDevice_Remove(Param)
                            End If
                            ' Stamps the removal time in the shared gTimeLastDeviceRemoved.
                            gTimeLastDeviceRemoved = System.DateTime.Now
                            dv = Nothing
                            ' The Removed notification carries the reference and the name captured
                            ' earlier, because the device object itself is gone by now.
                            HSCoreEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, Param,
                                           HomeSeer.PluginSdk.Systems.EConfigChangeAction.Removed, sTMP)

                            ' if the device had relationships to other devices, remove those too
                            If dvChildren Is Nothing Then Return True
                            If dvChildren.Count < 1 Then Return True

                            Dim dvchild As DeviceClass = Nothing
                            ' Only a device that is not a ControlPoint cascades. Its associated
                            ' references are its children, and each one found is removed with its
                            ' own TechAddress cleanup and Removed event. A ControlPoint's
                            ' associated reference is its root, which must survive, so nothing
                            ' cascades for it. The cascade goes one level deep; the children's own
                            ' associations are not followed.
                            If Not wasRoot Then
                                For Each chref As Integer In dvChildren ' this should be a list of device references...
                                    ' Zero or negative entries are skipped rather than looked up.
                                    If chref < 1 Then Continue For
                                    dvchild = Nothing
                                    Try
                                        dvchild = DeviceListSync.Item("K" & chref.ToString)
                                    Catch ex As Exception
                                        dvchild = Nothing
                                    End Try
                                    ' Children missing from the list are passed over silently, and
                                    ' the cascade goes on with the rest.
                                    If dvchild IsNot Nothing Then
                                        TechAddress_Remove(chref)
                                        SyncLock DeviceListSync.SyncRoot
                                            DeviceListSync.Remove("K" & chref.ToString)
                                        End SyncLock
                                        HSCoreEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, chref,
                                                       HomeSeer.PluginSdk.Systems.EConfigChangeAction.Removed, DeviceName(dvchild, False))
                                    End If
                                Next
                            End If
                            'done deleting children of deleted device

                            'Now reorder children if root wasn't deleted and the device was deleted from a controlpoint
                            If RelatedDeviceRef = 0 Then Return True
                            ' The reordering applies only when a child was removed from a root
                            ' that is still in the list.
                            If dvRelated Is Nothing Then Return True
                            Dim inOrder As Boolean = True
                            Dim iLastDisplayIndex As Integer = 1
                            Dim iIndex As Integer = 1
                            Dim dvTemp As DeviceClass
                            ' The Do loop walks the root's children looking for DisplayIndex 1,
                            ' then 2, and so on; after each hit, Continue Do jumps to the loop
                            ' test. It stops when a pass finds no child with the next index, or
                            ' when iIndex reaches the child count. iLastDisplayIndex ends as the
                            ' last index of the unbroken run that starts at 1. Example: remaining
                            ' children at 1, 2, 4, 5 (count 4) give hits for 1 and 2, a miss for
                            ' 3, and iLastDisplayIndex 2.
                            Do
                                For Each dvRef In dvRelated.HSAssociatedDevices
                                    dvTemp = GetDeviceByRef(dvRef)
                                    If dvTemp IsNot Nothing Then
                                        If dvTemp.DisplayIndex = iIndex Then
                                            iLastDisplayIndex = iIndex
                                            iIndex += 1
                                            Continue Do
                                        End If
                                    End If
                                Next
                                inOrder = False
                            Loop While inOrder And iIndex < dvRelated.HSAssociatedDevices.Count
                            'if 1,2,4... is found reorder 3+ after to keep the list compact
                            For Each dvRef In dvRelated.HSAssociatedDevices
                                dvTemp = GetDeviceByRef(dvRef)
                                ' Every child past the gap moves down by one. Continuing the
                                ' example, 4 and 5 become 3 and 4, so the list reads 1, 2, 3, 4. A
                                ' gap of exactly one place is closed.
                                If dvTemp.DisplayIndex > iLastDisplayIndex + 1 Then
                                    dvTemp.DisplayIndex -= 1
                                End If
                            Next

                            Return True
                        End If
                    Catch ex As Exception
                        Return False
                    End Try

                ' Clearing empties the device list and TechAddress together, so no address entry
                ' outlives its device. The request still returns False.
                Case DeviceList_Request.z_Clear_Device_List
                    SyncLock DeviceListSync.SyncRoot
                        DeviceListSync.Clear()
                    End SyncLock
                    TechAddress.Clear()
                    Return False
                Case Else
            End Select
        Catch ex As Exception
            ' Exceptions that reach this outer handler are only written to the console, not to the
            ' log, and the function falls through to False.
            Console.WriteLine("DV_Request general error: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' DeviceClass overload. Add_Device stores Param under 'K' plus its reference, generating a
    ''' reference first when HSRef is below 1, and refuses a reference that is already present. On
    ''' success gTimeLastDeviceAdded is stamped and True is returned; duplicates and add failures
    ''' are logged and give False.
    ''' </summary>
    Public Function DV_Request(RQType As DeviceList_Request, Param As DeviceClass) As Boolean
        Try
            Dim bAdded As Boolean
            Select Case RQType
                Case DeviceList_Request.Add_Device
                    bAdded = False
                    Try
                        ' Param is already typed DeviceClass, so this test fails only for Nothing.
                        ' The Param.GetType call in the message then throws, and a Nothing Param
                        ' finally ends in the general handler with a console message and False.
                        If Not TypeOf Param Is DeviceClass Then
                            WriteMon("Error", "Could not add device - invalid object passed to DV_Request: " & Param.GetType.Name)
                            Return False
                        End If

                        ' A reference of 0 or less means 'assign one': GenDevRef picks the next
                        ' free number and reserves it at the same time.
                        If Param.HSRef < 1 Then Param.HSRef = GenDevRef()

                        ' The duplicate check runs before the locked Add, so an existing device is
                        ' never replaced; an Add on an existing key would also throw and be caught
                        ' just below.
                        If DeviceListSync.ContainsKey("K" & Param.HSRef.ToString) Then
                            WriteMon("Error", "Device could not be added - duplicate device reference ID: " & Param.HSRef.ToString)
                            Return False
                        End If
                        Try
                            bAdded = True
                            SyncLock DeviceListSync.SyncRoot
                                DeviceListSync.Add("K" & Param.HSRef.ToString, Param)
                            End SyncLock
                            gTimeLastDeviceAdded = System.DateTime.Now
                        Catch ex As Exception
                            WriteMon("Error", "Exception adding device " & DeviceName(Param, False) & " to HomeSeer: " & ex.Message)
                            Return False
                        End Try
                        Return True
                    Catch ex As Exception
                        Param.HSRef = GenDevRef()
                        Try
                            Try
                                bAdded = True
                                SyncLock DeviceListSync.SyncRoot
                                    DeviceListSync.Add("K" & Param.HSRef.ToString, Param)
                                End SyncLock
                                gTimeLastDeviceAdded = System.DateTime.Now
                            Catch exx As Exception
                                WriteMon("Error", "Exception(3) adding device " & DeviceName(Param, False) & " to HomeSeer: " & exx.Message)
                                Return False
                            End Try
                            Return True
                        Catch exAdd As Exception
                            WriteMon("Error", "DV_Request on Add: " & exAdd.Message)
                            Return False
                        End Try
                    End Try

                Case DeviceList_Request.z_Clear_Device_List
                    SyncLock DeviceListSync.SyncRoot
                        DeviceListSync.Clear()
                    End SyncLock
                    TechAddress.Clear()
                    Return False
                Case Else
            End Select
        Catch ex As Exception
            Console.WriteLine("DV_Request general error: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Enumeration overload. It returns a loaded clsDeviceEnumeration for Get_Enumerator, or one
    ''' limited to a user for Get_Enumerator_User; the user and filter fields are set before LoadIt
    ''' is called. The clear request, any other request type and any exception return Nothing.
    ''' </summary>
    Public Function DV_Request(RQType As DeviceList_Request, Optional user As String = "") As clsDeviceEnumeration
        Try
            Select Case RQType
                Case DeviceList_Request.Get_Enumerator
                    Dim enum1 As clsDeviceEnumeration
                    enum1 = New clsDeviceEnumeration
                    enum1.LoadIt()
                    Return enum1
                Case DeviceList_Request.Get_Enumerator_User
                    Dim enum1 As clsDeviceEnumeration
                    enum1 = New clsDeviceEnumeration
                    enum1.user = user
                    enum1.filterByUser = True
                    enum1.LoadIt()
                    Return enum1
                ' Clearing here works as in the other overloads, but the caller gets Nothing, the
                ' same as for an unknown request.
                Case DeviceList_Request.z_Clear_Device_List
                    SyncLock DeviceListSync.SyncRoot
                        DeviceListSync.Clear()
                    End SyncLock
                    TechAddress.Clear()
                Case Else
            End Select
        Catch ex As Exception
            Console.WriteLine("DV_Request general error: " & ex.Message)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' True for Nothing, an empty string, or whitespace only such as '  '. The argument is ByRef
    ''' but is never changed.
    ''' </summary>
    Public Function StringIsNullOrEmpty(ByRef s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return True
        If String.IsNullOrEmpty(s.Trim) Then Return True
        Return False
    End Function
    Public Sub CheckSmallDeviceImage(ByRef dv As DeviceClass)

    End Sub

    ''' <summary>
    ''' Returns the index-th field, counting from 1, of st split on sep. Example with sep '|':
    ''' 'a|b|c' gives 'b' for 2, 'c' for 3 (the text after the last separator) and '' for 4. The
    ''' result is the function name itself, assigned just before each Exit Do.
    ''' </summary>
    Public Function MidString(st As String, index As Integer, sep As String) As String
        Dim i As Integer
        Dim sLastPiece As String = ""
        Dim iCurrent As Integer
        Dim iIndex As Integer
        ' Runtime errors skip the failing statement instead of throwing. If nothing has been
        ' assigned yet, the caller receives Nothing.
        On Error Resume Next
        iCurrent = 1
        iIndex = 1
        Do
            ' Each pass looks for the next separator from iCurrent, the 1-based start of the
            ' current field.
            i = InStr(iCurrent, st, sep)
            If i <> 0 Then
                If iIndex = index Then
                    MidString = Mid(st, iCurrent, i - iCurrent)
                    Exit Do
                Else
                    iIndex += 1
                    ' Moving past the full separator length lets multi-character separators work:
                    ' 'a::b' with '::' gives 'b' for index 2.
                    iCurrent = i + Len(sep)
                End If

            Else
                ' No separator is left, so the rest of the string is the last field, returned only
                ' if it is the one asked for.
                If iIndex = index Then
                    sLastPiece = Mid(st, iCurrent)
                Else
                    sLastPiece = ""
                End If
                MidString = sLastPiece
                Exit Do
            End If
        Loop

    End Function

    ''' <summary>
    ''' Returns the shared SpeakerClientsConnected list itself when it exists, so any change a
    ''' caller makes to it is seen by everyone. Otherwise it returns a new empty list that is not
    ''' stored anywhere.
    ''' </summary>
    Public Function GetSpeakerClientList() As List(Of clsSpeakerClientInfo)
        If SpeakerClientsConnected Is Nothing Then
            Return New List(Of clsSpeakerClientInfo)
        Else
            Return SpeakerClientsConnected
        End If
    End Function

    ''' <summary>
    ''' Parses sHex as base 16, e.g. '1F' gives 31 and 'FFFFFFFF' gives -1, because the 32 bits are
    ''' read as a signed Integer. Text that is not valid hexadecimal, or too long for 32 bits,
    ''' returns 0, which cannot be told apart from '0'.
    ''' </summary>
    Public Function HexToDec(ByRef sHex As String) As Integer
        Try
            Return Convert.ToInt32(sHex, 16)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Stages str as the device's new string without committing it; SetDevValueAndString later
    ''' copies NewDevString into HSdevString. When the device has status pairs and str matches one
    ''' of them, the pair's value is staged too, through UpdateValueMarkChange. HSLast_Change moves
    ''' only when change is True and the text differs.
    ''' </summary>
    Public Sub SetDevString(ByRef dv As DeviceClass, str As String, change As Boolean)
        If dv Is Nothing Then Exit Sub
        If StringIsNullOrEmpty(str) Then str = ""
        Dim OldDevSTR As String = ""
        Dim ChangeValue As Boolean

        ' From here on, runtime errors skip the failing statement instead of ending the call, so
        ' later statements still run when an earlier one fails.
        On Error Resume Next
        OldDevSTR = dv.HSdevString
        If StringIsNullOrEmpty(OldDevSTR) Then OldDevSTR = ""

        If change And OldDevSTR <> str Then
            dv.HSLast_Change = Now
        End If

        ChangeValue = False
        Dim dblVal As Double
        If dv.VSPairs.CountStatus > 0 Then
            ' When str matches a pair, MatchString fills dblVal with that pair's value. A non-zero
            ' value is staged with MarkChanged True; a zero value is passed with MarkChanged
            ' False, which writes HSdevValue directly. Example: a pair 'On'=100 stages 100 and
            ' flags the change, while 'Off'=0 sets the value to 0 at once.
            If dv.VSPairs.MatchString(str, dblVal, dv.HSScaleText, dv.HSAdditionalDisplayData) Then
                UpdateValueMarkChange(dv, dblVal, Not (dblVal = 0))
                ChangeValue = True
            End If
        End If

        dv.NewDevString = str
        ' The changed flag is raised whenever the text differs, and also when no pair matched,
        ' even if the text is the same. Only a matching pair with unchanged text leaves the flag
        ' as UpdateValueMarkChange set it.
        If ChangeValue = False Or OldDevSTR <> str Then dv.ChangedValueORString = True
    End Sub
    ''' <summary>
    ''' Looks the device up by reference and commits the value with an empty string, so the device's
    ''' string is cleared unless a status pair matches ''. An unknown reference gives Nothing, and
    ''' the call then does nothing.
    ''' </summary>
    Public Sub SetDevValue(dvRef As Integer, Value As Double, trigger As Boolean)
        SetDevValueAndString(GetDeviceByRef(dvRef), Value, "", trigger)
    End Sub

    ''' <summary>
    ''' Stages the value and string as DeviceClass keeps a pending change (UpdateValueMarkChange,
    ''' SetDevString), moves them into the device, logs the change with its status text, saves the
    ''' device and, when trigger is True, asks the value triggers. A plug-in's device is left alone:
    ''' its plug-in sets its value.
    ''' </summary>
    Friend Sub SetDevValueAndString(dv As DeviceClass, Value As Double, str As String, trigger As Boolean, Optional LogIt As Boolean = True, Optional source As String = "Scheduler")
        ' The old value and validity are captured before any staging, so the triggers get the true
        ' before and after pair. SetDevString runs after the value is staged, so a string that
        ' matches a status pair overrides Value: Value 50 with str 'On', where 'On'=100, commits
        ' 100.
        If dv Is Nothing OrElse DeviceIsIO(dv) Then Exit Sub
        Dim OldValue As Double = dv.HSdevValue
        Dim OldInvalid As Boolean = dv.InvalidValue
        UpdateValueMarkChange(dv, Value)
        SetDevString(dv, str, True)
        ' Commit step: the staged value, string and validity become the live ones and the pending
        ' flag is cleared, so nothing is left half applied.
        dv.HSdevValue = dv.NewDevValue
        dv.HSdevString = dv.NewDevString
        dv.InvalidValue = dv.NEW_InvalidValue
        dv.ChangedValueORString = False
        ' Only a numeric change stamps HSLast_Change here. A text change was already stamped by
        ' SetDevString, which was called with change True.
        If dv.HSdevValue <> OldValue Then dv.HSLast_Change = Now
        ' The status text is read after the commit, so the log line shows the new status next to
        ' the new value.
        If LogIt Then WriteMon("Device Control", "Device: " & DeviceName(dv) & " to " & Util.Devices.Status.GetCapiStatus(dv).Status & " (" & dv.HSdevValue.ToString & ")", sFrom:=source)
        HSCoreEvents.QueueDeviceSave(DBDoWhat.SaveDevice, dv)
        ' Triggers receive the value and the validity flag from both before and after this call.
        If trigger Then DeviceValueChanged(dv.HSRef, OldValue, dv.HSdevValue, OldInvalid, dv.InvalidValue)
    End Sub
    ''' <summary>
    ''' Stages Value for a device that no interface owns. With MarkChanged True, the value waits in
    ''' NewDevValue and ChangedValueORString is raised for a later commit. With False, the value is
    ''' also written straight to HSdevValue and no change is flagged. Nothing and interface-owned
    ''' devices are left untouched.
    ''' </summary>
    Public Sub UpdateValueMarkChange(ByRef dvIN As DeviceClass, Value As Double, Optional MarkChanged As Boolean = True)
        If dvIN Is Nothing Then Exit Sub
        If DeviceIsIO(dvIN) Then Exit Sub
        If StringIsNullOrEmpty(dvIN.HSInterface) = False Then Exit Sub
        dvIN.NewDevValue = Value
        If MarkChanged Then
            dvIN.ChangedValueORString = True
        Else
            dvIN.HSdevValue = Value
        End If
    End Sub
    ''' <summary>
    ''' True when HSInterface holds any non-blank text, meaning the device belongs to an interface.
    ''' As a side effect, a Nothing HSInterface is replaced by '' on the device. A Nothing device
    ''' counts as not owned.
    ''' </summary>
    Public Function DeviceIsIO(ByRef dv As DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If String.IsNullOrEmpty(dv.HSInterface.Trim) = True Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Forwards a control request, its logging flag and its source text to
    ''' HSCoreEvents.ControlDevice.
    ''' </summary>
    Friend Sub ControlDevice(inCC As Object, LogIt As Boolean, Optional source As String = "")
        Call HSCoreEvents.ControlDevice(inCC, LogIt, source)
    End Sub

    ''' <summary>
    ''' Decides whether user may use an item whose allowed users are listed in userlist, separated
    ''' by '|'. The user name is compared without regard to case, but an entry 'Any', which admits
    ''' everybody, must be written exactly so. User 'any' is always admitted, and anyone with the
    ''' admin right passes whatever the list says. Example: the list 'Bob|Carol' admits 'carol'.
    ''' user must not be Nothing, because ToLower is called on it.
    ''' </summary>
    Function CheckUserHasAccess(user As String, userlist As String) As Boolean
        If userlist Is Nothing Then userlist = ""
        user = user.ToLower()
        If user = "any" Then Return True
        Dim uAr() As String
        Dim sTmp As String
        If userlist.Contains("|") Then
            uAr = userlist.Split("|"c)
            For Each sTmp In uAr
                If sTmp.ToLower = user Then Return True
                If sTmp = "Any" Then Return True
            Next
        Else
            ' For a single-entry list, 'Any' is compared after trimming, but the name is compared
            ' without trimming, so ' bob' does not admit 'bob'.
            If userlist.Trim = "Any" Then Return True
            If userlist.ToLower = user Then Return True
        End If

        ' Admin fallback: the user is looked up by name in UserList through CheckUserAccess.
        If CheckUserAccess(HSPI_HSTOUCH.UserRight.User_Admin, user) Then Return True
        Return False


    End Function

    ''' <summary>
    ''' Finds the first UserList entry whose name matches without regard to case, then tests its
    ''' rights bit mask against user_right. Any shared bit is enough: rights 5 (bits 4 and 1) pass
    ''' for right 4 or 6 and fail for 2. An unknown user, or any exception, gives False. user_right
    ''' is ByRef but is never changed.
    ''' </summary>
    Public Function CheckUserAccess(ByRef user_right As Integer, user As String) As Boolean
        Try
            For Each kvp As DictionaryEntry In UserList
                Dim u As Users = kvp.Value
                If u.username.ToUpper = user.ToUpper Then
                    If (u.Rights And user_right) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same bit test as CheckUserAccess, but the user is found by id, and the first entry with that
    ''' id decides.
    ''' </summary>
    Public Function CheckUserAccessById(ByRef user_right As Integer, id As Integer) As Boolean
        Try
            For Each dico As DictionaryEntry In UserList
                Dim u As Users = dico.Value
                If u.id = id Then
                    If (u.Rights And user_right) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests the rights of the current user object. If gCurrentUserObj is Nothing, the exception is
    ''' caught and the answer is False.
    ''' </summary>
    Public Function CheckUserAccess(ByRef user_right As Integer) As Boolean
        Try
            If (gCurrentUserObj.Rights And user_right) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the processes listed under /proc through LinuxProcess and compares names without
    ''' regard to case. A program hosted by mono is listed under its assembly file name, such as
    ''' 'Scheduler.exe'; any other program is listed under its command name. Where /proc is absent
    ''' or a read fails, the error goes to the console and the result is False.
    ''' </summary>
    Public Function IsEXERunning(exename As String) As Boolean
        Dim myProcess() As Global_Utils.LinuxProcess
        Dim I As Integer
        Try
            myProcess = Global_Utils.LinuxProcess.GetProcesses()
            If myProcess Is Nothing = False Then
                For I = 0 To myProcess.Count - 1
                    If myProcess(I).ProcessName.ToUpper = exename.ToUpper Then
                        Return True
                    End If
                Next I
            End If
        Catch ex As Exception
            System.Console.WriteLine("Error in IsEXERunning: " & ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Linear search through a fresh device enumerator for the first device whose trimmed code
    ''' equals Code, ignoring case, e.g. ' A1 ' finds a device coded 'a1'. Nothing is returned for
    ''' an empty list, a blank Code, no match, or an enumerator failure, which is logged. The
    ''' case-insensitive match matters to ReplacementVariables, which passes codes upper-cased.
    ''' </summary>
    Public Function GetDeviceByCode(Code As String) As DeviceClass
        ' function to locate a device by code

        If DeviceListSync Is Nothing Then Return Nothing
        If DeviceListSync.Count < 1 Then Return Nothing

        If Code Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Code.Trim) Then Return Nothing
        Dim sCode As String = Code.Trim.ToLower
        Dim dv As DeviceClass = Nothing
        Dim deviRE As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
        If deviRE Is Nothing Then
            WriteMon("Error", "GetDeviceByCode failed to get a device enumerator.", "#FF0000", 0, "Global/GetDeviceByCode")
            Return Nothing
        End If
        Try
            ' Devices with a Nothing or blank code are skipped and never match.
            Do While Not deviRE.Finished
                dv = deviRE.GetNext
                If dv Is Nothing Then Continue Do
                If dv.HSCode Is Nothing Then Continue Do
                If String.IsNullOrEmpty(dv.HSCode.Trim) Then Continue Do
                If dv.HSCode.Trim.ToLower = sCode Then
                    Return dv
                End If
            Loop
            Return Nothing
        Catch ex As Exception
            WriteMon("Error", "GetDeviceByCode exception: " & ex.Message, "#FF0000", 0, "Global/GetDeviceByCode")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same search as GetDeviceByCode, but on HSAddress: trimmed, case-insensitive, first match
    ''' wins, and Nothing for blank input or no match. ReplacementVariables relies on the
    ''' case-insensitive compare because it passes addresses upper-cased.
    ''' </summary>
    Public Function GetDeviceByAddress(Addr As String) As DeviceClass
        ' function to locate a device by address

        If DeviceListSync Is Nothing Then Return Nothing
        If DeviceListSync.Count < 1 Then Return Nothing

        If Addr Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Addr.Trim) Then Return Nothing
        Dim sAddr As String = Addr.Trim.ToLower
        Dim dv As DeviceClass = Nothing
        Dim deviRE As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
        If deviRE Is Nothing Then
            WriteMon("Error", "GetDeviceByAddress failed to get a device enumerator.", "#FF0000", 0, "Global/GetDeviceByAddress")
            Return Nothing
        End If
        Try
            Do While Not deviRE.Finished
                dv = deviRE.GetNext
                If dv Is Nothing Then Continue Do
                If dv.HSAddress Is Nothing Then Continue Do
                If String.IsNullOrEmpty(dv.HSAddress.Trim) Then Continue Do
                If dv.HSAddress.Trim.ToLower = sAddr Then
                    Return dv
                End If
            Loop
            Return Nothing
        Catch ex As Exception
            WriteMon("Error", "GetDeviceByAddress exception: " & ex.Message, "#FF0000", 0, "Global/GetDeviceByAddress")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads a global variable by name. Names are stored trimmed and lower-cased, so ' Foo' and
    ''' 'foo' are the same variable. Each failure case (Nothing or blank name, no variables defined,
    ''' unknown name, lookup error) is logged and returns Nothing, so a defined variable holding
    ''' Nothing cannot be told from a missing one.
    ''' </summary>
    Public Function GetVar_Real(Name As String) As Object
        If Name Is Nothing Then
            WriteMon("Error", "A call was made to get a global variable, but the name provided was NOTHING.")
            Return Nothing
        End If
        If String.IsNullOrEmpty(Name.Trim) Then
            WriteMon("Error", "A call was made to get a global variable, but the name provided was EMPTY.")
            Return Nothing
        End If

        If GlobalSysVariables IsNot Nothing AndAlso GlobalSysVariables.Count > 0 Then
            If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
                Try
                    Return GlobalSysVariables.Item(Name.Trim.ToLower)
                Catch ex As Exception
                    WriteMon("Error", "A call was made to retrieve a global variable (" & Name & ") that generated an exception: " & ex.Message)
                    Return Nothing
                End Try

            Else
                WriteMon("Warning", "A call was made to retrieve a global variable (" & Name & ") but that global variable has not been defined.")
                Return Nothing
            End If
        Else
            WriteMon("Warning", "A call was made to retrieve a global variable (" & Name & ") but there are none defined in the system.")
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Overwrites an existing global variable; it never creates one, so an unknown name is an
    ''' error. The result is '' on success and a message otherwise. Only some of the messages start
    ''' with 'Error, ', so callers should test for '' rather than for that prefix.
    ''' </summary>
    Public Function SaveVar_Real(Name As String, obj As Object) As String
        If Name Is Nothing Then
            WriteMon("Error", "A call was made to save a global variable, but the name provided was NOTHING.")
            Return "A call was made to save a global variable, but the name provided was NOTHING."
        End If
        If String.IsNullOrEmpty(Name.Trim) Then
            WriteMon("Error", "A call was made to save a global variable, but the name provided was EMPTY.")
            Return "A call was made to save a global variable, but the name provided was EMPTY."
        End If
        Dim o As Object = Nothing
        If GlobalSysVariables IsNot Nothing AndAlso GlobalSysVariables.Count > 0 Then
            If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then

                Try
                    GlobalSysVariables.Item(Name.Trim.ToLower) = obj
                    Return ""
                Catch ex As Exception
                    WriteMon("Error", "A call was made to save a global variable (" & Name & ") that generated an exception: " & ex.Message)
                    Return "Error, A call was made to save a global variable (" & Name & ") that generated an exception: " & ex.Message
                End Try

            Else
                WriteMon("Error", "A call was made to save a global variable (" & Name & ") but that global variable has not been defined.")
                Return "Error, A call was made to save a global variable (" & Name & ") but that global variable has not been defined."
            End If
        Else
            WriteMon("Error", "A call was made to save a global variable (" & Name & ") but there are none defined in the system.")
            Return "Error, A call was made to save a global variable (" & Name & ") but there are none defined in the system."
        End If
    End Function
    ''' <summary>
    ''' Expands $ tokens in sIn and returns the new text; sIn itself is not changed. Token kinds are
    ''' handled in a fixed order: global variables, counters, timers, $$TIME and $$DATE, $TIME and
    ''' $DATE, $FROM, then device value, status and string by address (A), code (C) or reference
    ''' (R). Each kind has its own Try, so an error stops only that kind. Each loop runs at most 50
    ''' times, so any further tokens of that kind stay in place. Nothing or blank input gives '',
    ''' and text without '$' is returned as is.
    ''' </summary>
    Public Function ReplacementVariables(ByRef sIn As String, Optional UseHTML As Boolean = False) As String
        If sIn Is Nothing Then Return ""
        If sIn.Trim = "" Then Return ""
        If Not sIn.Contains("$") Then Return sIn
        Dim sStart As String = sIn
        Dim c As Integer
        Dim s As Integer

        Dim myDevice As DeviceClass
        Dim dblval As Double

        Try
            'replace global system variables
            c = 0
            Do While (sStart.ToUpper.Contains("$$GLOBALVAR:") And c < 50)
                c += 1
                Dim nStart As Integer
                nStart = sStart.IndexOf("$$GLOBALVAR:")
                Dim sVar As String
                ' Example: in 'x $$GLOBALVAR:foo: y' the token starts at index 2, and the closing
                ' ':' searched from index 14 is at 17. So sVar is the 16 characters
                ' '$$GLOBALVAR:foo:', and sVarName, which skips the 12-character prefix and drops
                ' the trailing colon, is 'foo'.
                sVar = sStart.Substring(nStart, sStart.IndexOf(":", nStart + 12) - nStart + 1)
                Dim sVarName As String
                sVarName = sVar.Substring(12, sVar.Length - 13)

                ' String.Replace swaps every copy of the same token at once. GetVar_Real returns
                ' Nothing for an unknown name; the ToString call on it then throws, and the catch
                ' below ends global variable expansion.
                sStart = sStart.Replace(sVar, GetVar_Real(sVarName).ToString)
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of counter variable: " & ex.Message)
        End Try

        Try
            'replace counter variables
            c = 0
            Do While (sStart.ToUpper.Contains("$$COUNTER:") And c < 50)
                c += 1
                Dim nStart As Integer
                nStart = sStart.IndexOf("$$COUNTER:")
                Dim sVar As String
                ' Same parsing as for global variables, with the 10-character '$$COUNTER:' prefix:
                ' '$$COUNTER:c1:' names the counter 'c1', and every copy is replaced by the
                ' counter's current value.
                sVar = sStart.Substring(nStart, sStart.IndexOf(":", nStart + 10) - nStart + 1)
                Dim sVarName As String
                sVarName = sVar.Substring(10, sVar.Length - 11)

                sStart = sStart.Replace(sVar, EventManager.CounterGet(sVarName).Value.ToString)
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of counter variable: " & ex.Message)
        End Try

        Try
            'replace timer variables
            c = 0
            Do While (sStart.ToUpper.Contains("$$TIMER:") And c < 50)
                c += 1
                Dim nStart As Integer
                nStart = sStart.IndexOf("$$TIMER:")
                Dim sVar As String
                sVar = sStart.Substring(nStart, sStart.IndexOf(":", nStart + 8) - nStart + 1)
                Dim sVarName As String
                sVarName = sVar.Substring(8, sVar.Length - 9)

                ' Timers use the 8-character '$$TIMER:' prefix, and the value for the current
                ' moment is formatted with the custom pattern dd\.hh\:mm\:ss. Timers are handled
                ' before $$TIME, so a timer token is not mistaken for a time token.
                sStart = sStart.Replace(sVar, EventManager.TimerGet(sVarName)(Now).ToString("dd\.hh\:mm\:ss"))
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of timer variable: " & ex.Message)
        End Try

        Try
            'replace time
            c = 0
            ' Double-dollar forms go first, because replacing '$time' inside '$$time' would leave
            ' a stray '$' in front of the inserted time. FindReplace ignores case and replaces one
            ' occurrence per call, hence the loop.
            Do While (sStart.ToUpper.Contains("$$TIME") And c < 50)
                c = c + 1
                ' gTimeVarUS_EN selects a fixed 12-hour format such as '3:05 PM'; otherwise the
                ' current culture's short time is used.
                If gTimeVarUS_EN Then
                    sStart = FindReplace(sStart, "$$time", Format(TimeOfDay(), "h:mm tt"))
                Else
                    sStart = FindReplace(sStart, "$$time", Now.ToShortTimeString)
                End If
            Loop

            'replace date
            c = 0
            Do While (sStart.ToUpper.Contains("$$DATE") And c < 50)
                c = c + 1
                ' gDateVarUS_EN selects a fixed layout of weekday, month name, day and four-digit
                ' year; otherwise the current culture's long date is used.
                If gDateVarUS_EN Then
                    sStart = FindReplace(sStart, "$$date", Format(Today(), "dddd, MMMM d yyyy"))
                Else
                    sStart = FindReplace(sStart, "$$date", Now.ToLongDateString)
                End If
            Loop

            'replace single $ for these variables
            c = 0
            Do While (sStart.ToUpper.Contains("$TIME") And c < 50)
                c = c + 1
                If gTimeVarUS_EN Then
                    sStart = FindReplace(sStart, "$time", Format(TimeOfDay(), "h:mm tt"))
                Else
                    sStart = FindReplace(sStart, "$time", Now.ToShortTimeString)
                End If
            Loop

            'replace date
            c = 0
            Do While (sStart.ToUpper.Contains("$DATE") And c < 50)
                c = c + 1
                If gDateVarUS_EN Then
                    sStart = FindReplace(sStart, "$date", Format(Today(), "dddd, MMMM d yyyy"))
                Else
                    sStart = FindReplace(sStart, "$date", Now.ToLongDateString)
                End If
            Loop

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of date/time variables(" & Erl.ToString() & "): " & ex.Message)
        End Try

        Try
            'replace email from
            If gLastEmailReceived = "" Then gLastEmailReceived = "Unknown"
            Dim sFROM As String = ""
            ' An empty sender was just written back into gLastEmailReceived as 'Unknown', so later
            ' readers of the global see 'Unknown' too.
            sFROM = gLastEmailReceived
            ' Angle brackets are stripped, so a sender given in bracketed form is inserted as
            ' plain text.
            sFROM = Replace(sFROM, "<", "")
            sFROM = Replace(sFROM, ">", "")
            c = 0
            Do While (sStart.ToUpper.Contains("$FROM") And c < 50)
                c = c + 1
                sStart = FindReplace(sStart, "$from", sFROM)

            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of email from variable(" & Erl.ToString() & "): " & ex.Message)
        End Try

        Try
            'replace device value by address
            c = 0
            Dim e As Integer
            ' Device tokens have the form '$$DVA:address:'. s is the 1-based start of the prefix,
            ' and e is the 1-based position of the closing colon, searched from just after the
            ' six-character prefix. An e of 0 means there is no closing colon, and the loop ends.
            Do While (sStart.ToUpper.Contains("$$DVA:") And c < 50)
                c = c + 1
                Dim devAddress As String
                s = InStr(sStart.ToUpper, "$$DVA:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    ' Substring is 0-based, so s+5 is the first character after the prefix and
                    ' e-(s+6) is the length up to the closing colon. Example: '$$DVA:A1:' at s=1
                    ' has e=9, giving Substring(6, 2) = 'A1'. The address is taken from the
                    ' upper-cased text.
                    devAddress = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                Catch
                    'no $ found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByAddress(devAddress)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    ' A device that cannot be found yields -1 in place of its value. The number is
                    ' written with the current culture's decimal separator.
                    If myDevice Is Nothing Then
                        dblval = -1
                    Else
                        dblval = myDevice.HSdevValue
                    End If
                    ' FindReplace ignores case, so the upper-cased address still finds the token
                    ' as it was written. It replaces one occurrence per pass, and repeated tokens
                    ' are resolved again on later passes.
                    sStart = FindReplace(sStart, "$$DVA:" & devAddress & ":", dblval.ToString)
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by Address: " & ex.Message)
        End Try

        Try
            'replace device value by CODE
            c = 0
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DVC:") And c < 50)
                c = c + 1
                Dim devCODE As String
                s = InStr(sStart.ToUpper, "$$DVC:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devCODE = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                Catch
                    'no $ found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        ' Codes are looked up the same way as addresses: upper-cased, then matched
                        ' without regard to case.
                        myDevice = GetDeviceByCode(devCODE)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice Is Nothing Then
                        dblval = -1
                    Else
                        dblval = myDevice.HSdevValue
                    End If
                    sStart = FindReplace(sStart, "$$DVC:" & devCODE & ":", dblval.ToString)
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by Code: " & ex.Message)
        End Try

        Try
            'replace device value by reference
            c = 0
            Dim devCode As String
            Dim RefNo As Integer
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DVR:") And c < 50)
                c = c + 1

                s = InStr(sStart.ToUpper, "$$DVR:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devCode = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                    ' Reference tokens must be numeric. A non-numeric one ends the whole $$DVR
                    ' pass, so any later $$DVR tokens stay in the text.
                    If IsNumeric(devCode) = False Then Exit Do
                    RefNo = Convert.ToInt32(devCode)
                Catch
                    'no $ or not numeric found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByRef(RefNo)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice Is Nothing Then
                        dblval = -1
                    Else
                        dblval = myDevice.HSdevValue
                    End If
                    sStart = FindReplace(sStart, "$$DVR:" & devCode & ":", dblval.ToString)
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by reference: " & ex.Message)
        End Try


        Try
            'replace device status(text) by address
            c = 0
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DSA:") And c < 50)
                c = c + 1
                Dim devAddress As String
                s = InStr(sStart.ToUpper, "$$DSA:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devAddress = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                Catch
                    'no $ found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByAddress(devAddress)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice IsNot Nothing Then
                        ' Status tokens insert the device's status text, or its HTML form when
                        ' UseHTML is set. A missing device inserts 'Device Not Found' rather than
                        ' -1.
                        Dim statusval As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(myDevice)
                        If UseHTML Then
                            sStart = FindReplace(sStart, "$$DSA:" & devAddress & ":", statusval.StatusHTML)
                        Else
                            sStart = FindReplace(sStart, "$$DSA:" & devAddress & ":", statusval.Status)
                        End If
                    Else
                        sStart = FindReplace(sStart, "$$DSA:" & devAddress & ":", "Device Not Found")
                    End If
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by Address: " & ex.Message)
        End Try

        Try
            'replace device status(text) by CODE
            c = 0
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DSC:") And c < 50)
                c = c + 1
                Dim devCODE As String
                s = InStr(sStart.ToUpper, "$$DSC:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devCODE = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                Catch
                    'no $ found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByCode(devCODE)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice IsNot Nothing Then
                        Dim statusval As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(myDevice)
                        If UseHTML Then
                            sStart = FindReplace(sStart, "$$DSC:" & devCODE & ":", statusval.StatusHTML)
                        Else
                            sStart = FindReplace(sStart, "$$DSC:" & devCODE & ":", statusval.Status)
                        End If
                    Else
                        sStart = FindReplace(sStart, "$$DSC:" & devCODE & ":", "Device Not Found")
                    End If
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by Code: " & ex.Message)
        End Try

        Try
            'replace device status(text) by reference
            c = 0
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DSR:") And c < 50)
                c = c + 1
                Dim devCode As String
                Dim RefNo As Integer
                s = InStr(sStart.ToUpper, "$$DSR:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devCode = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                    If IsNumeric(devCode) = False Then Exit Do
                    RefNo = 0
                    RefNo = Convert.ToInt32(devCode)
                Catch
                    'no $ or not numeric found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByRef(RefNo)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice IsNot Nothing Then
                        Dim statusval As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(myDevice)
                        If UseHTML Then
                            sStart = FindReplace(sStart, "$$DSR:" & devCode & ":", statusval.StatusHTML)
                        Else
                            sStart = FindReplace(sStart, "$$DSR:" & devCode & ":", statusval.Status)
                        End If
                    Else
                        sStart = FindReplace(sStart, "$$DSR:" & devCode & ":", "Device Not Found")
                    End If
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by reference: " & ex.Message)
        End Try

        Try
            'replace device string(text) by address
            c = 0
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DTA:") And c < 50)
                c = c + 1
                Dim devAddress As String
                s = InStr(sStart.ToUpper, "$$DTA:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devAddress = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                Catch
                    'no $ found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByAddress(devAddress)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice IsNot Nothing Then
                        ' String tokens fetch the status by reference and prefer the HTML form
                        ' whenever it is not empty, whatever UseHTML says; plain Status is used
                        ' only when there is no HTML.
                        Dim statusval As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(myDevice.HSRef)
                        Dim str As String = statusval.Status
                        If statusval.StatusHTML <> "" Then
                            str = statusval.StatusHTML
                        End If
                        sStart = FindReplace(sStart, "$$DTA:" & devAddress & ":", str)
                    Else
                        sStart = FindReplace(sStart, "$$DTA:" & devAddress & ":", "Device Not Found")
                    End If
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by Address: " & ex.Message)
        End Try

        Try
            'replace device string(text) by CODE
            c = 0
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DTC:") And c < 50)
                c = c + 1
                Dim devCODE As String
                s = InStr(sStart.ToUpper, "$$DTC:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devCODE = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                Catch
                    'no $ found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByCode(devCODE)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice IsNot Nothing Then
                        Dim statusval As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(myDevice.HSRef)
                        Dim str As String = statusval.Status
                        If statusval.StatusHTML <> "" Then
                            str = statusval.StatusHTML
                        End If
                        sStart = FindReplace(sStart, "$$DTC:" & devCODE & ":", str)
                    Else
                        sStart = FindReplace(sStart, "$$DTC:" & devCODE & ":", "Device Not Found")
                    End If
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by Code: " & ex.Message)
        End Try

        Try
            'replace device string(text) by reference
            c = 0
            Dim e As Integer
            Do While (sStart.ToUpper.Contains("$$DTR:") And c < 50)
                c = c + 1
                Dim devCode As String
                Dim RefNo As Integer
                s = InStr(sStart.ToUpper, "$$DTR:")
                If s <= 0 Then Exit Do
                e = InStr(s + 6, sStart.ToUpper, ":")
                If e <= s Then Exit Do
                Try
                    devCode = sStart.ToUpper.Substring(s + 5, e - (s + 6))
                    If IsNumeric(devCode) = False Then Exit Do
                    RefNo = 0
                    RefNo = Convert.ToInt32(devCode)
                Catch
                    'no $ or not numeric found
                    Exit Do
                End Try
                Try
                    myDevice = Nothing
                    Try
                        myDevice = GetDeviceByRef(RefNo)
                    Catch ex As Exception
                        myDevice = Nothing
                    End Try
                    If myDevice IsNot Nothing Then
                        Dim statusval As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(myDevice.HSRef)
                        Dim str As String = statusval.Status
                        If statusval.StatusHTML <> "" Then
                            str = statusval.StatusHTML
                        End If
                        sStart = FindReplace(sStart, "$$DTR:" & devCode & ":", str)
                    Else
                        sStart = FindReplace(sStart, "$$DTR:" & devCode & ":", "Device Not Found")
                    End If
                Catch
                    'not a device reference number
                    Exit Do
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by reference: " & ex.Message)
        End Try
        ' All kinds are applied to the working copy, and the ByRef argument is left as it came in.
        Return sStart

    End Function
    ''' <summary>
    ''' Reads a key from the main settings file. loc is not used, and an empty or missing value
    ''' gives defaultval.
    ''' </summary>
    Public Function GetConfigSetting(loc As String, section As String, key As String,
                                            Optional defaultval As String = "") As String
        Return GetSettingWithFile(loc, section, key, defaultval, "")
    End Function
    ''' <summary>
    ''' Reads section/key from an INI file in the Config folder under the application's base
    ''' directory. When strFileName is given, that file is read. Otherwise settings.ini is read,
    ''' through the shared gSettingsINI reader when it is loaded and through a temporary one when it
    ''' is not. An empty value counts as missing and yields strDefault, as does any exception, which
    ''' is logged with the section and key.
    ''' </summary>
    Public Function GetSettingWithFile(strLoc As String, strSection As String, strKey As String, strDefault As String, strFileName As String) As String
        Try

            Dim s As String = ""
            Dim sNAME As String = ""

            ' BaseDirectory ends in a separator, so GetDirectoryName on it gives the base
            ' directory itself, without the trailing separator.
            Dim di As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            If strFileName <> "" Then
                sNAME = di & "\Config\" & strFileName
                Dim i As New CiniFile
                i.INIFile = sNAME
                s = i.GetFile(strSection, strKey)
            Else
                sNAME = di & "\Config\settings.ini"
                If gSettingsINI Is Nothing Then
                    Dim ini As New CiniFile
                    ini.INIFile = sNAME
                    s = ini.GetFile(strSection, strKey)
                Else
                    s = gSettingsINI.GetFile(strSection, strKey)
                End If
            End If
            If s = "" Then s = strDefault
            Return s
        Catch ex As Exception
            If strSection Is Nothing Then strSection = "NOTHING"
            If strKey Is Nothing Then strKey = "NOTHING"
            WriteMon("Error", "In GetSettingsWithFile, section: " & strSection & " key: " & strKey & "->" & ex.Message)
        End Try
        Return strDefault
    End Function
    ''' <summary>
    ''' Writes a setting and, when notify is set, raises a setup change event with the value as text
    ''' after the write. The first parameter is ignored, an empty inifile means settings.ini, and
    ''' Value is converted to String on the way in.
    ''' </summary>
    Public Sub SaveConfigSetting(not_used As String, section As String, key As String, Value As Object,
                                        Optional notify As Boolean = False, Optional inifile As String = "")

        If inifile = "" Then
            SaveSettingWithFile(section, key, Value, "")
        Else
            SaveSettingWithFile(section, key, Value, inifile)
        End If
        If notify Then
            HSCoreEvents.SetSetupChangeEvent(section, key, CStr(Value))
        End If


    End Sub
    ''' <summary>
    ''' Overload for callers that pass a location first; the location is discarded.
    ''' </summary>
    Public Sub SaveSettingWithFile(loc_Renamed As String, section As String, key As String, Value As String, FileName As String)
        SaveSettingWithFile(section, key, Value, FileName)
    End Sub
    ''' <summary>
    ''' Writes section/key to the named INI file in the Config folder, or to settings.ini through
    ''' gSettingsINI when FileName is empty. Nothing is written when section is empty or
    ''' gPauseSystem is set, and a Nothing value is stored as ''. If gSettingsINI is not loaded, the
    ''' main-file write throws and is only logged; unlike GetSettingWithFile, this method creates no
    ''' temporary reader.
    ''' </summary>
    Public Sub SaveSettingWithFile(section As String, key As String, Value As String, FileName As String)
        Try
            If section = "" Or gPauseSystem Then Exit Sub

            If Value Is Nothing Then Value = ""

            Dim i As CiniFile
            Dim di As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            Dim s As String = ""

            If FileName <> "" Then
                s = di & "\Config\" & FileName
                i = New CiniFile
                i.INIFile = s
                i.WriteFile(section, key, Value)

            Else
                s = di & "\Config\settings.ini"
                gSettingsINI.WriteFile(section, key, Value)

            End If


        Catch ex As Exception
            WriteMon("Error", "In SaveSettingWithFile: " & ex.Message)


        End Try

    End Sub
    ''' <summary>
    ''' Deletes section/key from the named INI file or, through gSettingsINI, from settings.ini. The
    ''' same empty-section and pause rules apply as in SaveSettingWithFile, and exceptions are
    ''' logged.
    ''' </summary>
    Public Sub DeleteSettingWithFile(section As String, key As String, FileName As String)
        Try
            If section = "" Or gPauseSystem Then Exit Sub

            Dim i As CiniFile
            Dim di As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            Dim s As String = ""

            If FileName <> "" Then
                s = di & "\Config\" & FileName
                i = New CiniFile
                i.INIFile = s
                i.DeleteSetting(section, key)

            Else
                s = di & "\Config\settings.ini"
                gSettingsINI.DeleteSetting(section, key)

            End If


        Catch ex As Exception
            WriteMon("Error", "In SaveSettingWithFile: " & ex.Message)


        End Try

    End Sub
    ''' <summary>
    ''' Serializes ObjIn with BinaryFormatter into bteOut. On failure the error is logged, False is
    ''' returned, and bteOut is left as it was, since it is assigned only after Serialize succeeds.
    ''' A Nothing object returns False at once.
    ''' </summary>
    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False
        Dim serializedStream As New MemoryStream()
        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            formatter.Serialize(serializedStream, ObjIn)
            ReDim bteOut(CInt(serializedStream.Length - 1))
            bteOut = serializedStream.ToArray
            Return True
        Catch ex As Exception
            WriteMon("Error", " Serializing object " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same serialization, returned as text with two upper-case hex digits per byte, e.g. bytes 10
    ''' and 255 give '0AFF'. DeSerializeObject(String, Object) reads this form back.
    ''' </summary>
    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef HexOut As String) As Boolean
        If ObjIn Is Nothing Then Return False
        Dim serializedStream As New MemoryStream()
        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            formatter.Serialize(serializedStream, ObjIn)
            Dim byteout() As Byte
            ReDim byteout(CInt(serializedStream.Length - 1))
            byteout = serializedStream.ToArray
            HexOut = ""

            For i As Integer = 0 To byteout.Length - 1
                HexOut &= byteout(i).ToString("x2").ToUpper()
            Next
            Return True
        Catch ex As Exception
            WriteMon("Error", " Serializing (Hex) object " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds an object from BinaryFormatter bytes. ObjOut must come in holding an instance of
    ''' the expected type: only its runtime type is used, and the result must be of exactly that
    ''' type. Once decoding starts, ObjOut is set to Nothing, so after any later failure the
    ''' caller's variable holds Nothing. Nothing or empty input returns False and leaves ObjOut
    ''' unchanged.
    ''' </summary>
    Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False

        If ObjOut Is Nothing Then Return False
        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            Dim ptype As Type = ObjOut.GetType()
            ObjOut = Nothing
            Dim serializedStream As New MemoryStream(bteIn)
            Dim OBJ As Object = formatter.Deserialize(serializedStream)
            If OBJ Is Nothing Then
                Return False
            End If
            Dim ttype As Type = OBJ.GetType
            ' The types are compared for exact equality, not for assignability, so a subclass
            ' instance is rejected.
            If ttype.Equals(ptype) = False Then
                Return False
            End If
            ObjOut = OBJ
            If ObjOut Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As InvalidCastException
            Return False
        Catch ex As System.Exception
            If ObjOut IsNot Nothing Then
                WriteMon("Error", "DeSerializing object (byte) to " & ObjOut.GetType.ToString & ": " & ex.Message & " Source=" & ex.Source)
            Else
                WriteMon("Error", "DeSerializing object (byte): " & ex.Message & " Source=" & ex.Source)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Text form of DeSerializeObject. Each pair of characters is one hex byte, e.g. '0AFF' gives
    ''' 10 and 255, and the same exact-type check then applies. NUM is the last byte index, half the
    ''' length minus one.
    ''' </summary>
    Public Function DeSerializeObject(ByRef HexIn As String, ByRef ObjOut As Object) As Boolean
        If HexIn Is Nothing Then Return False
        If String.IsNullOrEmpty(HexIn.Trim) Then Return False
        If ObjOut Is Nothing Then Return False
        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try

            Dim NUM As Integer = CInt(HexIn.Length / 2 - 1)
            Dim bteIn(NUM) As Byte
            For i As Integer = 0 To NUM
                bteIn(i) = Byte.Parse(HexIn.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber)
            Next i

            Dim ptype As Type = ObjOut.GetType()
            ObjOut = Nothing
            Dim serializedStream As New MemoryStream(bteIn)
            Dim OBJ As Object = formatter.Deserialize(serializedStream)
            If OBJ Is Nothing Then
                Return False
            End If
            Dim ttype As Type = OBJ.GetType
            If ttype.Equals(ptype) = False Then
                Return False
            End If
            ObjOut = OBJ
            If ObjOut Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As InvalidCastException
            Return False
        Catch ex As System.Exception
            WriteMon("Error", " DeSerializing object (HEX) to " & ObjOut.GetType.ToString & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses 'host', 'host:instance' or 'host:instance:hst' into a speaker client record. Parts
    ''' are trimmed, a missing instance becomes '*', and HSTouch is set only when the third part is
    ''' 'hst' in any case. Example: 'den:2:HST' gives host 'den', instance '2' and HSTouch True.
    ''' Nothing or blank input, and text with more than two colons, give Nothing.
    ''' </summary>
    Friend Function SCStringDecode(sIN As String) As clsSpeakerClientInfo
        Dim SC As clsSpeakerClientInfo = Nothing
        If sIN Is Nothing Then Return SC
        If String.IsNullOrEmpty(sIN.Trim) Then Return SC

        SC = New clsSpeakerClientInfo

        If sIN.Contains(":") = False Then
            SC.Host = sIN.Trim
            SC.Instance = "*"
            SC.HSTouch = False
            Return SC
        End If
        ' VB Split on ':' keeps empty parts, so 'den:' yields two parts with an empty instance
        ' rather than '*'.
        Dim sPart() As String = Split(sIN, ":")

        If sPart Is Nothing Then Return Nothing
        If sPart.Length = 1 Then
            SC.Host = sPart(0).Trim
            SC.Instance = "*"
            SC.HSTouch = False
            Return SC
        End If
        If sPart.Length = 2 Then
            SC.Host = sPart(0).Trim
            SC.Instance = sPart(1).Trim
            SC.HSTouch = False
            Return SC
        End If
        If sPart.Length = 3 Then
            SC.Host = sPart(0).Trim
            SC.Instance = sPart(1).Trim
            If sPart(2) Is Nothing Then sPart(2) = ""
            SC.HSTouch = IIf(sPart(2).Trim.ToLower = "hst", True, False)
            Return SC
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' True when the event referenced by ei contains a Wait action longer than five seconds, or a
    ''' Speak action that waits for audio; exactly five seconds does not count. The event's global
    ''' actions are searched too, but only when the main list holds a global-actions action and
    ''' nothing was found there. An event that cannot be found, or any exception during the scan,
    ''' gives False.
    ''' </summary>
    Public Function EventContainsWaitAction(ByRef ei As Scheduler.Classes.EventItem) As Boolean
        'find out if the event has any wait commands in it

        Dim EA As EvAct_BASE
        Dim EV As EventClass = Nothing
        Dim ev_Name As String = ei.event_name

        Try
            EV = EventManager.GetEvent(ei.evref)
        Catch ex As Exception
            EV = Nothing
            WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted")
        End Try
        If EV Is Nothing Then Return False

        Dim fndwait As Boolean = False
        Dim foundGBL_ACTION As Boolean = False
        Try
            Dim e As EvAct_BASE() = EV.GetEventActions
            For Each EA In e
                If EA Is Nothing Then Continue For
                If EA.Action_Type = ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then
                    foundGBL_ACTION = True
                End If
                Dim evwait As EvACT_WAIT = Nothing
                If EA.Action_Type = ACTION_TYPE.ACTION_WAIT Then
                    Try
                        ' An action whose type says Wait but whose object is not an EvACT_WAIT
                        ' fails the cast and is skipped.
                        evwait = DirectCast(EA, EvACT_WAIT)
                    Catch ex As Exception
                        evwait = Nothing
                    End Try
                    If evwait Is Nothing Then Continue For
                    If evwait.WaitPeriod.TotalSeconds > 5 Then
                        fndwait = True
                        Exit For
                    End If
                End If
                If EA.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                    Dim evspeak As EvACT_SPEAK = Nothing
                    Try
                        evspeak = DirectCast(EA, EvACT_SPEAK)
                    Catch ex As Exception
                        evspeak = Nothing
                    End Try
                    If evspeak Is Nothing Then Continue For
                    If evspeak.audio_wait Then
                        fndwait = True
                        Exit For
                    End If
                End If
            Next
            ' Global actions are checked with the same two rules, and the first hit ends the
            ' search.
            If foundGBL_ACTION AndAlso Not fndwait Then
                Dim EAL() As EvAct_BASE = EV.GetEventGlobalActions
                For Each EA In EAL
                    If EA Is Nothing Then Continue For
                    Dim evwait As EvACT_WAIT = Nothing
                    If EA.Action_Type = ACTION_TYPE.ACTION_WAIT Then
                        Try
                            evwait = DirectCast(EA, EvACT_WAIT)
                        Catch ex As Exception
                            evwait = Nothing
                        End Try
                        If evwait Is Nothing Then Continue For
                        If evwait.WaitPeriod.TotalSeconds > 5 Then
                            fndwait = True
                            Exit For
                        End If
                    End If
                    If EA.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                        Dim evspeak As EvACT_SPEAK = Nothing
                        Try
                            evspeak = DirectCast(EA, EvACT_SPEAK)
                        Catch ex As Exception
                            evspeak = Nothing
                        End Try
                        If evspeak Is Nothing Then Continue For
                        If evspeak.audio_wait Then
                            fndwait = True
                            Exit For
                        End If
                    End If
                Next EA
            End If
            Return fndwait
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits a name of the form type_date_name on '_'. At least three parts are needed; otherwise
    ''' sType and sName are '' and dteDate is left as passed. A date part that cannot be read gives
    ''' a fixed fallback date. Everything from the third part on is the name, joined again with '_',
    ''' so 'Event_&lt;date&gt;_my_event' yields type 'Event' and name 'my_event'; the type and date
    ''' parts cannot themselves contain '_'.
    ''' </summary>
    Public Sub GetThreadName(sInput As String, ByRef sType As String, ByRef dteDate As DateTime, ByRef sName As String)
        Try
            sType = ""
            sName = ""
            If InStr(sInput, "_") = 0 Then Exit Sub

            Dim sPieces() As String
            Dim i As Integer
            Dim N As Integer

            sPieces = Split(sInput, "_")
            N = UBound(sPieces)

            If N < 2 Then Exit Sub
            sType = sPieces(0)
            If IsDate(sPieces(1)) Then
                dteDate = CDate(sPieces(1))
            Else
                dteDate = #1/1/1980#
            End If

            If N > 2 Then
                For i = 2 To N
                    sName = sName & sPieces(i)
                    If i < N Then sName = sName & "_"
                Next
            Else
                sName = sPieces(2)
            End If

        Catch ex As Exception
            WriteMon("Error", "Error in GetThreadName for " & sInput & ", " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' True when the event should be logged; only an event flagged EVNO_LOG returns False. A
    ''' Nothing event, or an exception while checking, leaves the function value at True, which is
    ''' set on entry.
    ''' </summary>
    Public Function EvLog(ByRef ev As EventClass) As Boolean
        Try
            EvLog = True
            If ev Is Nothing = False Then
                If ev.MiscCheck(evMISC.EVNO_LOG) Then
                    'don't log this event
                    Return False
                Else
                    Return True
                End If

            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns the whole text of a file after FixPath turns its separators into '/'; a missing file
    ''' gives ''. StreamReader picks the encoding from a byte order mark and otherwise reads UTF-8.
    ''' </summary>
    Public Function GetFile(ByVal fname As String) As String
        fname = FixPath(fname)
        If File.Exists(fname) = False Then Return ""
        Dim sr As New StreamReader(fname)
        Dim Result As String

        Result = sr.ReadToEnd
        sr.Close()
        Return Result

    End Function

    'Returns the original string if SearchFor is not found in SearchLine
    Public Function FindReplace(ByVal SearchLine As String, ByVal SearchFor As String, ByVal ReplaceWith As String, Optional ByVal StartAt As Integer = 1) As String
        ' Finds SearchFor from the 1-based StartAt, ignoring case, and replaces that one
        ' occurrence while keeping the original case of the text around it. Example: 'Time:
        ' $TIME!' with '$time' and '3:05' finds the match at 7; the left side is 'Time: ' and the
        ' right side is the one character '!', giving 'Time: 3:05!'. When the match ends the
        ' string, RightSide stays Nothing, which concatenates as ''.
        Dim X As Integer
        Dim LeftSide As String = ""
        Dim RightSide As String

        X = InStr(StartAt, SearchLine.ToUpper, SearchFor.ToUpper)
        FindReplace = SearchLine 'return original string if SearchFor not found
        If X = 0 Then Exit Function
        FindReplace = ""
        If X > 1 Then LeftSide = Left(SearchLine, X - 1)
        FindReplace = LeftSide & ReplaceWith
        If X + SearchFor.Length - 1 < SearchLine.Length Then RightSide = Right(SearchLine, SearchLine.Length - X - SearchFor.Length + 1)
        FindReplace = FindReplace & RightSide

    End Function
    ''' <summary>
    ''' Builds the values for a drop list running from StartValue to EndValue. The step is the
    ''' smallest power of two, 2^i, that brings range/2^i below 500, so the list stays near 500
    ''' entries at most. Example: 0 to 1000 tries steps 1 (1000) and 2 (500) and settles on 4,
    ''' giving 0, 4, 8 and so on up to 1000. Equal ends give a single value, and an infinite range
    ''' gives an empty list.
    ''' </summary>
    Public Function DropListRangeCalculator(ByVal StartValue As Double, ByVal EndValue As Double, ByVal Divisor As Double) As Double()
        Divisor = 0.0
        Dim num As Double = 0.0
        Dim i As Integer = 0
        Dim int_range As Double
        Dim range As Double
        Dim tempvalue As Double
        Dim tempday As Double
        Dim lst As New List(Of Double)()


        Dim rflag As Boolean = False 'Flags true backwards array
        Dim padding As Integer


        If StartValue = EndValue Then
            lst.Add(StartValue)
            Return lst.ToArray
        End If

        ' A start above the end turns the step negative, so the list counts down from StartValue;
        ' 10 to 0 gives 10, 9 and so on down to 0.
        If StartValue > EndValue Then
            rflag = True
            tempvalue = StartValue
            tempday = EndValue
        Else
            tempvalue = StartValue
            tempday = EndValue
        End If

        If rflag = True Then
            'reverse order           EndDay - StartDay
            range = tempvalue - tempday
        Else
            'normal order          EndDay - StartDay
            range = tempday - tempvalue
        End If
        If range = Double.PositiveInfinity Then
            Return lst.ToArray
        End If


        If Divisor = 0.0 Or range > 500 Then
            num = 0
            i = 0

            Do
                num = 2 ^ i 'calculates 1,2,4,8,16,32 etc..
                i += 1
                int_range = range / num
            Loop Until int_range < 500
        Else
            num = Divisor
        End If

        If rflag = True Then
            num *= -1
        End If

        ' padding caps the list at 4000 values. The first value is kept exactly. When counting up,
        ' a value whose next step would pass the end is also kept exactly, and the values in
        ' between are rounded to whole numbers through Convert.ToInt32.
        For value As Double = tempvalue To tempday Step num
            padding += 1
            If padding > 4000 Then
                Exit For
            End If
            If value = tempvalue Then
                lst.Add(value)
            Else
                If value + num > tempday Then
                    lst.Add(value)
                Else
                    lst.Add(Convert.ToDouble(Convert.ToInt32(value)))
                End If
            End If

        Next

        Return lst.ToArray

    End Function

    ''' <summary>
    ''' Finds the control of dv that matches Value. A range control matches when Value lies within
    ''' RangeStart..RangeEnd inclusive; that control object then gets Value as its ControlValue and
    ''' a label built from the range's prefix and suffix, e.g. 'Dim ' and '%' with 40 give 'Dim
    ''' 40%'. Any other control matches when its ControlValue reads as a number equal to Value. The
    ''' first match in list order wins, and no controls or no match gives Nothing.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatch(ByRef dv As DeviceClass, Value As Double) As HomeSeerAPI.CAPI.CAPIControl
        If dv Is Nothing Then Return Nothing
        Dim CAPIControls As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)
        If CAPIControls Is Nothing Then Return Nothing
        If CAPIControls.Count < 1 Then Return Nothing
        Dim CAPIC As HomeSeerAPI.CAPI.CAPIControl = Nothing
        Dim NMatch As HomeSeerAPI.CAPI.CAPIControl = Nothing
        Dim vv As Double
        For Each CAPIC In CAPIControls
            If CAPIC Is Nothing Then
                Continue For
            Else
                If CAPIC.Range IsNot Nothing Then
                    If Value >= CAPIC.Range.RangeStart And Value <= CAPIC.Range.RangeEnd Then
                        CAPIC.ControlValue = Value
                        CAPIC.Label = CAPIC.Range.RangeStatusPrefix & Value & CAPIC.Range.RangeStatusSuffix
                        NMatch = CAPIC
                        Exit For
                    End If
                Else
                    If IsNumeric(CAPIC.ControlValue) Then
                        Try
                            vv = Convert.ToDouble(CAPIC.ControlValue)
                            If vv = Value Then
                                NMatch = CAPIC
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        Next
        Return NMatch
    End Function

    ''' <summary>
    ''' Returns the DeviceClass itself, not a reference number. loc_name is compared, trimmed and
    ''' without regard to case, against several spellings: 'loc name' (loc not blank), 'loc2 name'
    ''' (loc2 not blank), 'loc loc2 name', 'loc\\loc2//name', 'loc2 loc name', or the bare name. The
    ''' first device in enumeration order that matches any spelling wins, so a bare name shared by
    ''' several devices returns whichever comes first.
    ''' </summary>
    Public Function GetDeviceRefUsingName(loc_name As String) As DeviceClass
        Dim dv As DeviceClass = Nothing
        ' loc_name must not be Nothing, because Trim is called on it before the Try.
        If DeviceListSL.Count = 0 Or loc_name.Trim = "" Then
            Return Nothing
        End If
        Try


            Dim deviRE As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)

            Do While Not deviRE.Finished
                dv = deviRE.GetNext
                If dv Is Nothing Then Continue Do
                ' Nothing locations are replaced by '' on the device itself, so the concatenations
                ' below cannot fail on them.
                If dv.HSLocation Is Nothing Then dv.HSLocation = ""
                If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
                If dv.HSName.Trim <> "" Then
                    ' In VB, And binds tighter than Or, so each 'location not blank' test applies
                    ' only to the spelling beside it. Devices with a blank name never reach this
                    ' test.
                    If (dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper And dv.HSLocation.Trim <> "" _
                        Or (dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper And dv.HSLocation2.Trim <> "" _
                    Or (dv.HSLocation & " " & dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper _
                        Or (dv.HSLocation & "\\" & dv.HSLocation2 & "//" & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper _
                        Or (dv.HSLocation2 & " " & dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper _
                        Or dv.HSName.Trim.ToUpper = loc_name.Trim.ToUpper Then

                        Return dv
                    End If
                End If
            Loop
        Catch ex As Exception
            WriteMon("Error", "GetDeviceRef error, " & ex.Message)
        End Try

        'didn't find a matching device
        Return Nothing
    End Function
    ''' <summary>
    ''' Encodes a speaker client as 'host:instance', the two-part form that SCStringDecode reads
    ''' back. A blank host or instance becomes '*' and is written back into SC, and HSTouch is not
    ''' encoded.
    ''' </summary>
    Friend Function SCString(SC As clsSpeakerClientInfo) As String
        If SC Is Nothing Then Return ""
        If SC.Host Is Nothing Then SC.Host = ""
        If String.IsNullOrEmpty(SC.Host.Trim) Then SC.Host = "*"
        If SC.Instance Is Nothing Then SC.Instance = ""
        If String.IsNullOrEmpty(SC.Instance.Trim) Then SC.Instance = "*"
        Return SC.Host.Trim & ":" & SC.Instance.Trim
    End Function

    Public Sub waitms(ms As Integer)
        'sleep the current thread for requested milliseconds
        'we don't use sleep timer object because we want to be synchronous and wait before exiting
        Dim s As DateTime = Now.AddMilliseconds(ms)
        ' Polls the wall clock with 1 ms sleeps until the deadline, so the wait lasts at least ms,
        ' plus the sleep granularity. A zero or negative ms still sleeps once, because the test
        ' comes after the first pass. The deadline is in local time, so a clock change moves it.
        Do
            Thread.Sleep(1)
        Loop While Now < s


    End Sub
    ''' <summary>
    ''' Checks an event's group-level conditions at timeval. No group, or a group with no
    ''' conditions, passes. Conditions sharing a TriggerGroupID are ANDed, the groups are ORed, and
    ''' the first group whose conditions all hold ends the loop with True. A timeval before a fixed
    ''' cutoff date, which includes Date.MinValue, fails at once.
    ''' </summary>
    Public Function CheckGlobalConditions(ByRef ev As EventClass, timeval As Date) As Boolean
        If ev Is Nothing Then Return False
        Dim EG As EvTrig_BASE
        If ev.EvGroup Is Nothing Then Return True
        Dim CurrTrigId As Short
        Dim TriggerGroupOK As Boolean
        Dim GCgroup As EventGroup
        Dim EGTrue As EvTrig_BASE()

        GCgroup = ev.EvGroup
        EGTrue = Nothing

        Try
            ' When the conditions container is missing, an empty one is created and stored on the
            ' group, so the Count below always has an object.
            If GCgroup.GlobalConditions Is Nothing Then GCgroup.GlobalConditions = New clsTriggersInEvent(-1, True)
            If GCgroup.GlobalConditions.Count = 0 Then
                Return True
            End If
            If timeval.Date < #1/1/2000# Then
                'this happens when the trigger does not have a value
                Return False
            End If
            If timeval = Date.MinValue Then
                Return False 'date value was missing
            End If


            EGTrue = GCgroup.GlobalConditions.GetAll

            If EGTrue Is Nothing Then
                Return True
            End If
            If EGTrue.Count < 1 Then
                Return True
            End If
            CurrTrigId = -1
            TriggerGroupOK = False

            ' GetAll must return the items of one group next to each other, because a group ends
            ' when the ID changes. Example with groups A (c1, c2) and B (c3): with c1 true and c2
            ' false, A fails and c3 decides; with c1 and c2 true, reaching c3 ends the loop with
            ' True. After the loop, the last group's state is the answer, and if every item is
            ' Nothing it stays False.
            For Each EG In EGTrue
                If EG Is Nothing Then Continue For
                If EG.TriggerGroupID <> CurrTrigId Then

                    If TriggerGroupOK Then Exit For
                    CurrTrigId = EG.TriggerGroupID
                    TriggerGroupOK = True
                Else
                    ' Once a condition in the current group has failed, the group's remaining
                    ' conditions are skipped.
                    If TriggerGroupOK = False Then Continue For
                End If

                'accumulate the conditional triggers
                'there are up to three types of triggers that
                'could be a conditional trigger
                'the event item contains the device ref number and the new value

                Try
                    ' An exception while testing one condition is swallowed, so that condition
                    ' does not fail its group.
                    Select Case EG.TriggerType
                        Case TRIGGER_TYPE.TYPE_COUNTER

                            Dim evtrig As EvTrig_COUNTER = CType(EG, EvTrig_COUNTER)
                            ' A trigger counts here only when it has conditions and is marked as a
                            ' condition; otherwise it leaves the group state alone. A counter
                            ' condition is tested without timeval.
                            If evtrig.HasConditions(0) Then
                                If evtrig.Condition Then
                                    'is this trigger done?
                                    If evtrig.TriggerTrue = False Then
                                        TriggerGroupOK = False
                                    End If

                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_DATE_DAY
                            Dim evtrig As EvTrig_DATE_DAY = CType(EG, EvTrig_DATE_DAY)
                            If evtrig.HasConditions(0) Then
                                If evtrig.Condition Then
                                    'is this trigger done?
                                    If evtrig.TriggerTrue(timeval) = False Then TriggerGroupOK = False
                                End If
                            End If

                        Case TRIGGER_TYPE.TYPE_MOON_PHASE
                            Dim evtrig As EvTrig_MOON_PHASE = CType(EG, EvTrig_MOON_PHASE)
                            If evtrig.HasConditions(0) Then
                                If evtrig.Condition Then
                                    'is this trigger done?
                                    If evtrig.TriggerTrue(timeval) = False Then TriggerGroupOK = False
                                End If
                            End If

                        ' Phone conditions are not evaluated here and never fail a group.
                        Case TRIGGER_TYPE.TYPE_PHONE
                            'this is too processor intensive to check here
                        Case TRIGGER_TYPE.TYPE_PLUGIN
                            ' A plug-in condition is tested when HasConditions is true for the
                            ' plug-in's own trigger type, without the Condition flag check used by
                            ' the other types. An unset evRef (-1) is filled from the event before
                            ' the test.
                            Dim evtrig As EvTrig_PLUGIN = CType(EG, EvTrig_PLUGIN)
                            'This is the condition but not the trigger routine
                            'it just checks that the condition is true rather than the regular trigger check
                            If evtrig.HasConditions(evtrig.PlugTriggerType) Then
                                If evtrig.evRef = -1 Then evtrig.evRef = ev.evRef
                                If evtrig.TriggerTrue(evtrig.mvarTI) = False Then TriggerGroupOK = False
                            End If
                        Case TRIGGER_TYPE.TYPE_TIME
                            Dim evtrig As EvTrig_TIME = CType(EG, EvTrig_TIME)
                            If evtrig.HasConditions(0) Then
                                If evtrig.Condition Then
                                    ' Time conditions get the event's reference before each test.
                                    evtrig.evRef = ev.evRef
                                    'is this trigger done?
                                    If evtrig.TriggerTrue(timeval) = False Then TriggerGroupOK = False
                                End If
                            End If


                        Case TRIGGER_TYPE.TYPE_TIMER
                            Dim evtrig As EvTrig_TIMER = CType(EG, EvTrig_TIMER)
                            If evtrig.HasConditions(0) Then
                                If evtrig.Condition Then
                                    'is this trigger done?
                                    If evtrig.TriggerTrue(timeval) = False Then TriggerGroupOK = False
                                End If
                            End If

                        Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                            Dim evtrig As EvTrig_DEVICE_VALUE = CType(EG, EvTrig_DEVICE_VALUE)
                            'This is the condition but not the trigger routine
                            'it just checks that the condition is true rather than the regular trigger check
                            If evtrig.HasConditions(0) Then
                                ' A condition on one device reads that device from DeviceListSL
                                ' and passes its committed and staged value and validity; a
                                ' missing device fails the group. The any-device form passes the
                                ' stored reference with zero values.
                                If evtrig.Condition Then
                                    If evtrig.AnyDevice = False Then
                                        Dim dv As DeviceClass = Nothing
                                        Try
                                            dv = DeviceListSL.Item("K" & evtrig.ev_trig_dvRef.ToString)
                                        Catch ex As Exception
                                            dv = Nothing
                                        End Try
                                        If dv Is Nothing Then
                                            TriggerGroupOK = False
                                        Else
                                            If evtrig.TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, timeval) = False Then
                                                TriggerGroupOK = False
                                            End If
                                        End If
                                    Else
                                        If evtrig.TriggerTrue(evtrig.ev_trig_dvRef, 0, 0, False, False, timeval) = False Then TriggerGroupOK = False
                                    End If
                                End If
                            End If
                        Case Else
                    End Select
                Catch Ex As Exception

                End Try
            Next
            If TriggerGroupOK Then
                Return True
            Else 'this global condition group failed so the main event can't run
                Return False
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception checking the group conditions for event " & EventName(ev) & ": " & ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Hands out the next free device reference in 2..9999, or -1 with a logged error when the list
    ''' already holds more than 9000 devices. Starting after GenDevRef_LastUsed, it skips numbers
    ''' used in DeviceListSync or already reserved, and the counter wraps from 9999 back to 2. The
    ''' chosen number is reserved and saved as LastDevRef in the Settings section, with no change
    ''' notification, before it is returned.
    ''' </summary>
    Public Function GenDevRef() As Integer

        If DeviceListSync.Count > 9000 Then
            WriteMon("Error", "Too many devices, cannot create more than 9000 devices")
            Return -1
        End If
        SyncLock GenRefLock
            Dim i As Integer
            Dim deviceRef As DeviceClass = Nothing
            Do
                If GenDevRef_LastUsed = 0 Then
                    i = 2
                    GenDevRef_LastUsed = i
                Else
                    i = GenDevRef_LastUsed
                    i += 1
                    GenDevRef_LastUsed = i
                    ' Example: with GenDevRef_LastUsed at 9999, the next candidate is 10000, which
                    ' wraps to 2; if 2 is taken, the loop goes on to 3.
                    If i > 9999 Then
                        i = 2
                        GenDevRef_LastUsed = i
                    End If
                End If
                ' A negative stored value is walked up one step at a time until it reaches 2.
                If i < 2 Then Continue Do
                If DeviceListSync.ContainsKey("K" & i.ToString) Then
                    Continue Do
                End If
                If dvRefReserved Is Nothing Then
                    dvRefReserved = New ConcurrentDictionary(Of Integer, Integer)
                End If
                If dvRefReserved.ContainsKey(i) Then
                    Continue Do
                End If
                Try
                    ' TryAdd returns False instead of throwing if the number is already reserved;
                    ' within this method, the lock already keeps two callers from reserving the
                    ' same number.
                    dvRefReserved.TryAdd(i, i)
                Catch ex As Exception
                End Try
                SaveConfigSetting("HomeSeer", "Settings", "LastDevRef", i.ToString, False)
                Return i
            Loop
        End SyncLock
    End Function

    ''' <summary>
    ''' Days from today to the last day of the current year, which is 0 on that day itself. Both
    ''' dates pass through text: today through its long date string, which drops the time, and the
    ''' year end through an English month name parsed by the current culture. A parse failure is
    ''' logged and gives -1.
    ''' </summary>
    Public Function DaysLeftInYear_Real() As Short
        Dim sEnd As String = "December 31, "
        Dim days As Short


        sEnd = sEnd & Year(Now).ToString
        Try
            days = DateDiff(DateInterval.Day, CType(Now.ToLongDateString, Date), CType(sEnd, Date), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Catch ex As Exception
            WriteMon("Error", "Exception in DaysLeftInYear: " & ex.Message)
            days = -1
        End Try
        Return days

    End Function

    ''' <summary>
    ''' Days in the current month minus today's day: day 10 of a 30-day month gives 20, and the last
    ''' day gives 0.
    ''' </summary>
    Public Function DaysLeftInMonth_Real() As Short

        Return CType(DateTime.DaysInMonth(Year(Now), Month(Now)) - Now.Day, Short)

    End Function


    ''' <summary>
    ''' Week number of the year's last day minus this week's number, under the chosen rule, with
    ''' weeks starting on Sunday. WeekMode 1 counts the week holding the year's first day as week 1,
    ''' 4 uses the first week with at least four days in the year, and any other value uses the
    ''' first full week. A year-end text the culture cannot parse is logged and gives -1.
    ''' </summary>
    Public Function WeeksLeftInYear_Real(Optional WeekMode As Integer = 0) As Short
        Dim sEnd As String = "December 31, "
        Dim weeks As Short, jweeks As Short
        Dim gc As Globalization.GregorianCalendar

        Try
            sEnd = sEnd & Year(Now).ToString

            gc = New Globalization.GregorianCalendar

            Select Case WeekMode

                Case 1
                    jweeks = CType(gc.GetWeekOfYear(CDate(sEnd), Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday), Short)
                    weeks = jweeks - CType(gc.GetWeekOfYear(Now, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday), Short)
                    Return weeks

                Case 4
                    jweeks = CType(gc.GetWeekOfYear(CDate(sEnd), Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday), Short)
                    weeks = jweeks - CType(gc.GetWeekOfYear(Now, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday), Short)
                    Return weeks

                Case Else
                    jweeks = CType(gc.GetWeekOfYear(CDate(sEnd), Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Sunday), Short)
                    weeks = jweeks - CType(gc.GetWeekOfYear(Now, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Sunday), Short)
                    Return weeks

            End Select

        Catch ex As Exception
            WriteMon("Error", "Error in WeeksLeftInYear: " & ex.Message)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Week number of inDate under the same three rules as WeeksLeftInYear_Real, with weeks
    ''' starting on Sunday. Under the full-week rule, days before the first full week belong to the
    ''' last week of the previous year, so early dates can return 52 or 53.
    ''' </summary>
    Public Function WeekNumber_Real(ByRef inDate As Date, Optional WeekMode As Integer = 0) As Short
        Dim gc As Globalization.GregorianCalendar

        gc = New Globalization.GregorianCalendar

        Try

            Select Case WeekMode

                Case 1
                    Return CType(gc.GetWeekOfYear(inDate, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday), Short)


                Case 4
                    Return CType(gc.GetWeekOfYear(inDate, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday), Short)


                Case Else
                    Return CType(gc.GetWeekOfYear(inDate, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Sunday), Short)

            End Select

        Catch ex As Exception
            WriteMon("Error", "Exception in WeekNumber: " & ex.Message)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Days in inDate's month from the Gregorian calendar, e.g. 29 for February in a leap year.
    ''' </summary>
    Public Function DaysInMonth_Real(ByRef inDate As Date) As Short
        Dim gc As Globalization.GregorianCalendar

        gc = New Globalization.GregorianCalendar

        Try
            Return CType(gc.GetDaysInMonth(inDate.Year, inDate.Month), Short)

        Catch ex As Exception
            WriteMon("Error", "Exception in DaysInMonth: " & ex.Message)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Parity of the day of the year, not of the month: the first day of the year is odd and day 32
    ''' is even.
    ''' </summary>
    Public Function EvenOddDay_Real(ByRef inDate As Date) As Scheduler.Classes.enumDAY_EvenOdd

        If inDate.DayOfYear Mod 2 = 0 Then
            Return enumDAY_EvenOdd.Even
        Else
            Return enumDAY_EvenOdd.Odd
        End If

    End Function

    ''' <summary>
    ''' Parity of the day of the month: the 2nd is even and the 31st is odd.
    ''' </summary>
    Public Function EvenOddMonth_Real(ByRef indate As Date) As Scheduler.Classes.enumDAY_EvenOdd

        If indate.Day Mod 2 = 0 Then
            Return enumDAY_EvenOdd.Even
        Else
            Return enumDAY_EvenOdd.Odd
        End If

    End Function

    ''' <summary>
    ''' True when inDate is the FIRST to FIFTH, or the LAST, occurrence of weekday DOW in the month
    ''' of ForMonth. A mismatch of weekday or month returns False at once. The count runs from the
    ''' 1st of the month up to inDate. Example: in a month whose Mondays fall on 3, 10, 17, 24 and
    ''' 31, the 31st is the FIFTH and also the LAST, while the 24th is only the FOURTH.
    ''' </summary>
    Public Function IsSpecialDay_Real(ByRef inDate As Date, ByRef DOW As DayOfWeek, ByRef inst As Scheduler.Classes.enumDAY_IS_TYPE, ByRef ForMonth As Date) As Boolean
        Dim sStart As String = ""
        Dim sEnd As String = ""
        Dim startDate As Date
        Dim endDate As Date
        Dim sMon As String = ""
        Dim i As Integer
        Dim currDate As Date
        Dim dayCount As Integer

        If inDate.DayOfWeek <> DOW Then Return False
        If inDate.Month = ForMonth.Month And inDate.Year = ForMonth.Year Then
        Else
            Return False
        End If

        Try
            sMon = MonthName(ForMonth.Month)


            sStart = sMon & " 1, "
            sStart = sStart & ForMonth.Year.ToString
            ' The month's first and last days are built as text from the culture's month name and
            ' parsed back with the same culture.
            startDate = CType(sStart, Date)

            sEnd = sMon & " " & DateTime.DaysInMonth(ForMonth.Year, ForMonth.Month).ToString & ", "
            sEnd = sEnd & ForMonth.Year.ToString
            endDate = CType(sEnd, Date)


            'find the week number
            dayCount = 0
            For i = 1 To DateTime.DaysInMonth(ForMonth.Year, ForMonth.Month)
                currDate = DateAdd(DateInterval.Day, i - 1, startDate)
                If currDate.DayOfWeek = DOW Then dayCount += 1
                If DateDiff(DateInterval.Day, currDate, inDate) = 0 Then Exit For
            Next

            Select Case inst
                Case enumDAY_IS_TYPE.FIRST
                    If dayCount = 1 Then Return True
                Case enumDAY_IS_TYPE.SECOND
                    If dayCount = 2 Then Return True
                Case enumDAY_IS_TYPE.THIRD
                    If dayCount = 3 Then Return True
                Case enumDAY_IS_TYPE.FOURTH
                    If dayCount = 4 Then Return True
                Case enumDAY_IS_TYPE.FIFTH
                    If dayCount = 5 Then Return True
                ' LAST needs at least three matches up to inDate and less than seven days to the
                ' month's end, which means no later same weekday exists in the month. In the
                ' example above, the 24th is seven days before the 31st and fails.
                Case enumDAY_IS_TYPE.LAST
                    Select Case dayCount
                        Case Is < 3
                            Return False
                        Case Else
                            If DateDiff(DateInterval.Day, inDate, endDate) < 7 Then
                                Return True
                            End If
                    End Select
            End Select


        Catch ex As Exception
            WriteMon("Error", "Exception in IsSpecialDay: " & ex.Message)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the date of the inst-th DOW in ForMonth. LAST uses 9 as its target, which is never
    ''' reached, so the loop ends holding the final match in inDate, and that date is returned when
    ''' GetNext is off. With GetNext set, a date already past (today counts as not past) moves the
    ''' search to the next month, with GetNext off. A FIFTH request in a month with only four such
    ''' days also moves on to the next month, and so on until a month has five. Errors are logged
    ''' and give Date.MinValue.
    ''' </summary>
    Public Function GetSpecialDay_Real(ByRef DOW As DayOfWeek, ByRef inst As Scheduler.Classes.enumDAY_IS_TYPE, ByRef ForMonth As Date, Optional GetNext As Boolean = False) As Date
        Dim sStart As String = ""
        Dim startDate As Date
        Dim sMon As String = ""
        Dim i As Integer
        Dim currDate As Date
        Dim dayCount As Integer
        Dim inDate As Date
        Dim monthMatchCount As Integer
        Dim maxnum As Integer

        Try
            sMon = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(ForMonth.Month)


            sStart = sMon & " 1, "
            sStart = sStart & ForMonth.Year.ToString
            startDate = CType(sStart, Date)

            'find the week number
            dayCount = 0


            Select Case inst
                Case enumDAY_IS_TYPE.FIRST
                    maxnum = 1
                Case enumDAY_IS_TYPE.SECOND
                    maxnum = 2
                Case enumDAY_IS_TYPE.THIRD
                    maxnum = 3
                Case enumDAY_IS_TYPE.FOURTH
                    maxnum = 4
                Case enumDAY_IS_TYPE.FIFTH
                    maxnum = 5
                Case enumDAY_IS_TYPE.LAST
                    maxnum = 9
            End Select

            monthMatchCount = 0
            For i = 1 To DateTime.DaysInMonth(ForMonth.Year, ForMonth.Month)
                currDate = DateAdd(DateInterval.Day, i - 1, startDate)
                If currDate.DayOfWeek = DOW Then
                    monthMatchCount += 1
                    inDate = currDate
                End If
                If monthMatchCount = maxnum Then
                    If GetNext = False Then
                        Return currDate
                    End If
                    ' A DayOfYear difference from today, with the time stripped, below zero means
                    ' the date found is earlier than today.
                    If DateDiff(DateInterval.DayOfYear, CType(Now.ToLongDateString, Date), currDate) < 0 Then
                        Return GetSpecialDay_Real(DOW, inst, DateAdd(DateInterval.Month, 1, ForMonth), False)
                    Else
                        Return currDate
                    End If
                End If
            Next
            If GetNext = False And inst = enumDAY_IS_TYPE.LAST Then
                Return inDate
            End If
            If DateDiff(DateInterval.DayOfYear, CType(Now.ToLongDateString, Date), inDate) < 0 Or maxnum > monthMatchCount Then
                Return GetSpecialDay_Real(DOW, inst, DateAdd(DateInterval.Month, 1, ForMonth), False)
            Else
                Return inDate
            End If


        Catch ex As Exception
            WriteMon("Error", "Exception in GetSpecialDay: " & ex.Message)
            Return Date.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Only Saturday and Sunday count as the weekend.
    ''' </summary>
    Public Function IsWeekend_Real(ByRef inDate As Date) As Boolean
        If inDate.DayOfWeek = DayOfWeek.Saturday Or inDate.DayOfWeek = DayOfWeek.Sunday Then
            Return True
        End If
        Return False
    End Function

    Public Function IsWeekday_Real(ByRef inDate As Date) As Boolean
        Return Not IsWeekend_Real(inDate) 'returns the opposite of weekend
    End Function

    ''' <summary>
    ''' Last day of ForMonth, stepped back over Saturday and Sunday, so a month ending on Sunday
    ''' gives the Friday two days before. The end date is built and parsed as text, as in
    ''' IsSpecialDay_Real, and a failure gives Date.MinValue.
    ''' </summary>
    Public Function GetLastWeekday_Real(ByRef ForMonth As Date) As Date
        Dim sEnd As String = ""
        Dim endDate As Date

        Try
            sEnd = MonthName(ForMonth.Month) & " " & DateTime.DaysInMonth(ForMonth.Year, ForMonth.Month).ToString & ", "
            sEnd = sEnd & ForMonth.Year.ToString
            endDate = CType(sEnd, Date)

            If IsWeekday_Real(endDate) Then
                Return endDate
            End If
            Do While Not IsWeekday_Real(endDate)
                endDate = DateAdd(DateInterval.Day, -1, endDate)
            Loop

            Return endDate

        Catch ex As Exception
            WriteMon("Error", "Exception in GetLastWeekday: " & ex.Message)
            Return Date.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Counts Saturdays and Sundays among the days after dtStart, up to and including dtEnd; the
    ''' start day itself is not counted. Times are dropped by passing both dates through their long
    ''' date text. From a Friday to the following Monday, 3 days are checked, 2 of them weekend
    ''' days; an end before the start gives 0.
    ''' </summary>
    Public Function WeekEndDays_Real(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
        Dim startDate As Date = dtStart.ToLongDateString
        Dim endDate As Date = dtEnd.ToLongDateString
        Dim days As Integer
        Dim i As Integer
        Dim gc As Globalization.GregorianCalendar

        gc = New Globalization.GregorianCalendar

        days = CType(DateDiff(DateInterval.DayOfYear, startDate, endDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), Integer)

        Dim ct As Integer = 0
        For i = 1 To days
            Select Case DateAdd(DateInterval.DayOfYear, i, startDate).DayOfWeek
                Case DayOfWeek.Saturday
                    ct += 1
                Case DayOfWeek.Sunday
                    ct += 1
                Case Else
            End Select
        Next

        Return ct

    End Function

    ''' <summary>
    ''' Same walk as WeekEndDays_Real, but counting Monday to Friday, so a Friday to the following
    ''' Monday gives 1.
    ''' </summary>
    Public Function WeekDays_Real(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
        Dim startDate As Date = dtStart.ToLongDateString
        Dim endDate As Date = dtEnd.ToLongDateString
        Dim days As Integer
        Dim i As Integer
        Dim gc As Globalization.GregorianCalendar

        gc = New Globalization.GregorianCalendar

        days = CType(DateDiff(DateInterval.DayOfYear, startDate, endDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), Integer)

        Dim ct As Integer = 0
        For i = 1 To days
            Select Case DateAdd(DateInterval.DayOfYear, i, startDate).DayOfWeek
                Case DayOfWeek.Monday
                    ct += 1
                Case DayOfWeek.Tuesday
                    ct += 1
                Case DayOfWeek.Wednesday
                    ct += 1
                Case DayOfWeek.Thursday
                    ct += 1
                Case DayOfWeek.Friday
                    ct += 1
                Case Else
            End Select
        Next

        Return ct

    End Function


    ''' <summary>
    ''' Shows a comma separated list of date strings, which may hold wildcards, as
    ''' 'earliest...latest', using the original text of those two entries; with FirstOnly, it
    ''' returns the earliest date in short form instead. A single entry is returned trimmed, or
    ''' parsed when FirstOnly is set. Example: entries A, B, C, where B is earliest and C latest,
    ''' give 'B...C'.
    ''' </summary>
    Public Function DateStringDisplayFormat(ByVal DS As String, Optional ByVal FirstOnly As Boolean = False) As String
        Dim dt1 As Date
        Dim dt2 As Date
        Dim dtS As Date
        Dim sDate1 As String = ""
        Dim sDate2 As String = ""
        Dim i As Integer
        Dim s As String()
        Dim iComp As Integer

        If DS Is Nothing Then Return ""
        If DS.Trim = "" Then Return ""
        ' Runtime errors, such as an entry that Date.Parse cannot read, skip the failing statement
        ' instead of ending the call.
        On Error Resume Next
        If DS.Contains(",") = False Then
            If FirstOnly Then
                DateStringDisplayFormat = Date.Parse(DateStringReplaceWildcards(DS.Trim)).ToShortDateString
            Else
                DateStringDisplayFormat = DS.Trim
            End If
            Exit Function
        End If

        s = Split(DS.Trim, ",")
        If UBound(s) = 0 Then
            DateStringDisplayFormat = s(0).Trim
            Exit Function
        End If

        sDate1 = ""
        sDate2 = ""
        dt1 = Date.MinValue
        dt2 = Date.MinValue
        For i = 0 To UBound(s)
            If s(i) Is Nothing Then s(i) = ""
            If s(i).Trim = "" Then Continue For
            ' dt1 keeps the earliest date seen: a new entry replaces it when the day difference
            ' from dt1 to the entry is negative.
            If dt1 = Date.MinValue Then
                dt1 = Date.Parse(DateStringReplaceWildcards(s(i).Trim))
                sDate1 = s(i).Trim
            Else
                dtS = Date.Parse(DateStringReplaceWildcards(s(i).Trim))
                iComp = DateDiff(DateInterval.Day, dt1, dtS, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                If iComp < 0 Then
                    dt1 = dtS
                    sDate1 = s(i).Trim
                End If
            End If
            ' dt2 keeps the latest date seen: a new entry replaces it when the difference from the
            ' entry to dt2 is negative.
            If dt2 = Date.MinValue Then
                dt2 = Date.Parse(DateStringReplaceWildcards(s(i).Trim))
                sDate2 = s(i).Trim
            Else
                dtS = Date.Parse(DateStringReplaceWildcards(s(i).Trim))
                iComp = DateDiff(DateInterval.Day, dtS, dt2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                If iComp < 0 Then
                    dt2 = dtS
                    sDate2 = s(i).Trim
                End If
            End If
        Next

        If FirstOnly = True Then
            DateStringDisplayFormat = dt1.ToShortDateString
        Else
            DateStringDisplayFormat = sDate1 & "..." & sDate2
        End If
    End Function

    ''' <summary>
    ''' Turns a date string holding wildcard letters into a concrete date for the current culture.
    ''' On the upper-cased text, 'M' or 'MM' becomes the current month (a number or a name,
    ''' depending on the culture's short date pattern), the first 'D' or 'DD' becomes today's day,
    ''' and the first 'Y' or 'YY' becomes the current year. Example with a numeric pattern:
    ''' 'm/15/yy' becomes '&lt;month&gt;/15/&lt;year&gt;'.
    ''' </summary>
    Public Function DateStringReplaceWildcards(ByVal DS As String) As String
        If DS Is Nothing Then Return ""
        If DS.Trim = "" Then Return ""
        Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Dim i As Integer
        Dim s As String = DS.ToUpper.Trim
        Dim sDay As String = ""
        Dim sPattern As String = ci.DateTimeFormat.ShortDatePattern
        Dim saMonths() As String = ci.DateTimeFormat.MonthNames
        Dim saMonthsAb() As String = ci.DateTimeFormat.AbbreviatedMonthNames
        Dim monindex As Integer = -1
        Dim sMonth As String = ""
        Dim saDayNames() As String = ci.DateTimeFormat.DayNames
        Dim saDayNamesAb() As String = ci.DateTimeFormat.AbbreviatedDayNames
        Dim dayNameIndex As Integer = -1
        Dim dayName As String = ""
        ' When the culture's short pattern uses day names, a day name already in the input is
        ' swapped for the placeholder AAAAA (or AAAA for an abbreviation), so its letters are not
        ' read as wildcards. The placeholders use letters that are not wildcards.
        If sPattern.Contains("ddd") Or sPattern.Contains("dddd") Then
            For i = 0 To UBound(saDayNames)
                If DS.Contains(saDayNames(i)) Then
                    dayNameIndex = i + 1
                    dayName = saDayNames(i)
                    DS = Replace(DS, saDayNames(i), "AAAAA")
                    s = DS.ToUpper.Trim
                    Exit For
                End If
            Next
            If dayNameIndex < 0 Then
                For i = 0 To UBound(saDayNamesAb)
                    If DS.Contains(saDayNamesAb(i)) Then
                        dayNameIndex = i + 1
                        dayName = saDayNamesAb(i)
                        DS = Replace(DS, saDayNamesAb(i), "AAAA")
                        s = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If
        End If
        ' Month names get the same protection with XXXXX, and sMonth remembers the name so it can
        ' be put back at the end.
        If sPattern.Contains("MMM") Or sPattern.Contains("MMMM") Then
            For i = 0 To 11
                If DS.Contains(saMonths(i)) Then
                    monindex = i + 1
                    sMonth = saMonths(i)
                    DS = Replace(DS, saMonths(i), "XXXXX")
                    s = DS.ToUpper.Trim
                    Exit For
                End If
            Next
            If monindex < 0 Then
                For i = 0 To 11
                    If DS.Contains(saMonthsAb(i)) Then
                        monindex = i + 1
                        sMonth = saMonthsAb(i)
                        DS = Replace(DS, saMonthsAb(i), "XXXXX")
                        s = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If
        End If
        If s.Contains("MM") Then
            If sPattern.Contains("MMMM") Then
                s = Replace(s, "MM", "XXXXX")
                sMonth = saMonths(Month(Now) - 1)
            ElseIf sPattern.Contains("MMM") Then
                s = Replace(s, "MM", "XXXXX")
                sMonth = saMonthsAb(Month(Now) - 1)
            Else
                s = Replace(s, "MM", "XXXXX")
                sMonth = Month(Now).ToString
            End If
        ElseIf s.Contains("M") Then
            If sPattern.Contains("MMMM") Then
                s = Replace(s, "M", "XXXXX")
                sMonth = saMonths(Month(Now) - 1)
            ElseIf sPattern.Contains("MMM") Then
                s = Replace(s, "M", "XXXXX")
                sMonth = saMonthsAb(Month(Now) - 1)
            Else
                s = Replace(s, "M", "XXXXX")
                sMonth = Month(Now).ToString
            End If
        End If

        'strip away the DAY name
        If s.Contains("DD") Then
            sDay = Now.Day.ToString
            s = Replace(s, "DD", "BBBBB", 1, 1)
            ' When a day wildcard is present, a protected day name is replaced by today's weekday
            ' name rather than restored.
            s = Replace(s, "AAAAA", saDayNames(Now.DayOfWeek))
            s = Replace(s, "AAAA", saDayNamesAb(Now.DayOfWeek))
        ElseIf s.Contains("D") Then
            sDay = Now.Day.ToString
            s = Replace(s, "D", "BBBBB", 1, 1)
            s = Replace(s, "AAAAA", saDayNames(Now.DayOfWeek))
            s = Replace(s, "AAAA", saDayNamesAb(Now.DayOfWeek))
        End If

        If s.Contains("YY") Then
            s = Replace(s, "YY", Year(Now).ToString, 1, 1)
        ElseIf s.Contains("Y") Then
            s = Replace(s, "Y", Year(Now).ToString, 1, 1)
        End If

        If s.Contains("BBBBB") Then s = Replace(s, "BBBBB", sDay)
        ' Placeholders are resolved last, after the year digits are in place, so no inserted text
        ' is ever scanned for wildcard letters.
        s = Replace(s, "XXXXX", sMonth)
        s = Replace(s, "AAAAA", dayName)
        s = Replace(s, "AAAA", dayName)
        Return s


    End Function


    ''' <summary>
    ''' Truncates or rounds TS to a whole day, hour, minute or second. Truncation uses Int, which
    ''' rounds down, so -1.5 hours becomes -2 hours. Rounding uses Math.Round, which sends halves to
    ''' the even count, so 2.5 minutes becomes 2 and 3.5 becomes 4. Normalize first adds a day to a
    ''' negative span, so -1 hour becomes 23 hours. Other intervals give TimeSpan.Zero, and an
    ''' exception ends with the default, which is also zero. Example: 1:23:45 to the minute gives
    ''' 1:23:00 truncated and 1:24:00 rounded.
    ''' </summary>
    Public Function TimeSpanRound(TS As TimeSpan, Interval As DateInterval, Optional ByVal Truncate As Boolean = True, Optional Normalize As Boolean = False) As TimeSpan
        Try
            If Normalize And TS < TimeSpan.Zero Then
                TS = TimeSpan.FromDays(1).Add(TS)
            End If
            Dim ticks As Long
            ticks = TS.Ticks
            If Truncate Then
                Select Case Interval
                    Case DateInterval.Day
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay)
                    Case DateInterval.Hour
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour)
                    Case DateInterval.Minute
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute)
                    Case DateInterval.Second
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond)
                    Case Else
                        Return TimeSpan.Zero
                End Select

            Else
                Select Case Interval
                    Case DateInterval.Day
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay)
                    Case DateInterval.Hour
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour)
                    Case DateInterval.Minute
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute)
                    Case DateInterval.Second
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond)
                    Case Else
                        Return TimeSpan.Zero
                End Select

            End If
            Return New TimeSpan(ticks)
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Formats TS starting from its first non-zero part; once one part is written, every smaller
    ''' part follows. Years are whole 365-day blocks of Days. With Scales, parts are joined by ', '
    ''' and carry short suffixes ('1d, 2h, 3m, 4s' for 1 day 2:03:04) or, with LongScales, singular
    ''' or plural words ('1 Day, 2 Hours, 3 Minutes, 4 Seconds'). Without Scales the same span gives
    ''' '1.2:03:04': hours are not padded, later parts are. A zero span without seconds gives ''.
    ''' </summary>
    Public Function FormatTimeSpan(TS As TimeSpan, IncludeSeconds As Boolean, Scales As Boolean, LongScales As Boolean) As String
        Dim ts_str As String = ""
        Dim nonzero As Boolean = False

        If TS.Days > 0 Then
            Dim Y As Integer = TS.Days \ 365
            Dim D As Integer

            If Y > 0 Then
                nonzero = True
                D = TS.Days Mod 365
                ts_str = Y.ToString
                If Scales Then
                    If LongScales Then
                        If Y = 1 Then
                            ts_str &= " " & "Year"
                        Else
                            ts_str &= " " & "Years"
                        End If
                    Else
                        ts_str &= "y"
                    End If
                Else
                    ' Without scales, a year count is followed by '-', so 400 days starts with
                    ' '1-35.'.
                    ts_str &= "-"
                End If
            Else
                D = TS.Days
            End If
            If nonzero Or (D > 0) Then
                If Scales Then
                    ts_str &= IIf(nonzero, ", ", "") & D.ToString & IIf(LongScales, IIf(D = 1, " Day", " Days"), "d")
                    nonzero = True
                Else
                    If nonzero Then
                        ts_str &= D.ToString("00") & "."
                    Else
                        nonzero = True
                        ts_str &= D.ToString & "."
                    End If
                End If
            End If
        End If

        If nonzero Or (TS.Hours > 0) Then
            If Scales Then
                ts_str &= IIf(nonzero, ", ", "") & TS.Hours.ToString & _
                IIf(LongScales, IIf(TS.Hours = 1, " Hour", " Hours"), "h")
                nonzero = True
            Else
                ts_str &= TS.Hours.ToString & ":"
                nonzero = True
            End If
        End If

        If nonzero Or (TS.Minutes > 0) Then
            If Scales Then
                ts_str &= IIf(nonzero, ", ", "") & TS.Minutes.ToString & _
                IIf(LongScales, IIf(TS.Minutes = 1, " Minute", " Minutes"), "m")
                nonzero = True
            Else
                If nonzero Then
                    ts_str &= TS.Minutes.ToString("00") & IIf(IncludeSeconds, ":", "")
                Else
                    nonzero = True
                    ts_str &= TS.Minutes.ToString() & IIf(IncludeSeconds, ":", "")
                End If
            End If
        End If

        If IncludeSeconds Then
            If Scales Then
                ts_str &= IIf(nonzero, ", ", "") & TS.Seconds.ToString & _
                IIf(LongScales, IIf(TS.Seconds = 1, " Second", " Seconds"), "s")
                nonzero = True
            Else
                If nonzero Then
                    ts_str &= TS.Seconds.ToString("00")
                Else
                    ts_str &= TS.Seconds.ToString()
                End If
            End If
        End If

        Return ts_str
    End Function

    ''' <summary>
    ''' Drops fractional seconds: 1 day 2:03:04.5 gives '1.02:03:04', and a span under a day starts
    ''' with '0.'.
    ''' </summary>
    Public Function FormatTimeSpanNoMS(TS As TimeSpan) As String
        'Shortens the timespan string by removing Milliseconds
        Try
            Return TS.ToString("d\.hh\:mm\:ss")
        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Truncates or rounds DT to the given unit on its tick count, as TimeSpanRound does.
    ''' Truncating to Day gives midnight; rounding to Day moves a time after noon to the next day,
    ''' and exactly noon goes to whichever neighbouring day has an even day count. Unsupported
    ''' intervals give Date.MinValue. The result is built from ticks alone, so its Kind is
    ''' Unspecified.
    ''' </summary>
    Public Function DateTimeRound(DT As DateTime, Interval As DateInterval, Optional ByVal truncate As Boolean = True) As DateTime
        Try
            Dim ticks As Long
            ticks = DT.Ticks
            If truncate Then
                Select Case Interval
                    Case DateInterval.Day
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay)
                    Case DateInterval.Hour
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour)
                    Case DateInterval.Minute
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute)
                    Case DateInterval.Second
                        ticks = CLng(Int(ticks / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond)
                    Case Else
                        Return Date.MinValue
                End Select

            Else
                Select Case Interval
                    Case DateInterval.Day
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay)
                    Case DateInterval.Hour
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour)
                    Case DateInterval.Minute
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute)
                    Case DateInterval.Second
                        ticks = CLng(Math.Round(ticks / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond)
                    Case Else
                        Return Date.MinValue
                End Select

            End If
            Return New DateTime(ticks)
        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Random whole number from -gSecurityOffset to +gSecurityOffset inclusive. Rnd gives a value
    ''' in [0, 1), which is scaled by 2n+1, floored to 0..2n and shifted down by n; n = 5 gives
    ''' -5..5 and n = 0 gives 0. Randomize reseeds from the system timer on every call.
    ''' </summary>
    Public Function GenerateSecurityOffset() As Integer
        Randomize()
        Return Math.Floor(((gSecurityOffset * 2) + 1) * Rnd()) - gSecurityOffset
    End Function

    ''' <summary>
    ''' A pattern counts as valid only when compiling it into a regex assembly succeeds; any
    ''' exception, whether from a bad pattern or from the compile step itself, gives False. Nothing,
    ''' empty and blank patterns are rejected first.
    ''' </summary>
    Friend Function RegExPatternValid(ByRef Pattern As String) As Boolean
        Dim an As AssemblyName = Nothing
        If Pattern Is Nothing Then Return False
        If String.IsNullOrEmpty(Pattern) Then Return False
        If String.IsNullOrEmpty(Pattern.Trim) Then Return False
        Try
            ' Compile and save the regular expression to an assembly.
            Dim rci As RegexCompilationInfo = New RegexCompilationInfo(Pattern, RegexOptions.Compiled _
               , "RegExTest", "HomeSeer.Scheduler.Events.RegExTest", False)
            Dim rcis As RegexCompilationInfo() = New RegexCompilationInfo(0) {}
            rcis(0) = rci
            If an Is Nothing Then an = New AssemblyName("HomeSeerRegexLib, Version=1.0.0.1001, Culture=neutral, PublicKeyToken=null")
            Regex.CompileToAssembly(rcis, an)

        Catch ex As ArgumentException
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Matches the whole string, with no trimming. The part before '@' must begin and end with a
    ''' letter or digit. After '@' come one or more labels, each ending in '.', followed by 2 to 9
    ''' letters, so a host with no dot after '@' fails.
    ''' </summary>
    Friend Function ValidEmailAddress(ByRef eAddress As String) As Boolean
        If eAddress Is Nothing Then Return False
        If String.IsNullOrEmpty(eAddress) Then Return False
        If String.IsNullOrEmpty(eAddress.Trim) Then Return False

        Dim pattern As String = "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$"
        If Regex.IsMatch(eAddress, pattern) Then
            Return True
        Else
            Return False
        End If
    End Function
    Friend Sub Moon_Real(dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Integer, ByRef Desc As String)
        ' given a date, returns the data and time of the next new moon and full moon
        ' and the current day of the lunar cycle
        Dim startDate As DateTime = CType(dtStart.ToLongDateString, Date)

        Dim sMoon As String = ""
        ' these numbers are the number of days past the full moon
        ' these first and last are about the same
        Dim MP(0 To 29) As Double
        MP(0) = 0.0
        MP(1) = 0.0125
        MP(2) = 0.0425
        MP(3) = 0.095
        MP(4) = 0.166666667
        MP(5) = 0.248333333
        MP(6) = 0.3425
        MP(7) = 0.440833333
        MP(8) = 0.544166667
        MP(9) = 0.644166667
        MP(10) = 0.739166667
        MP(11) = 0.825833333
        MP(12) = 0.8975
        MP(13) = 0.951666667
        MP(14) = 0.985833333
        MP(15) = 0.995833333
        MP(16) = 0.980833333
        MP(17) = 0.943333333
        MP(18) = 0.885
        MP(19) = 0.810833333
        MP(20) = 0.720833333
        MP(21) = 0.6225
        MP(22) = 0.519166667
        MP(23) = 0.415
        MP(24) = 0.315833333
        MP(25) = 0.225
        MP(26) = 0.145
        MP(27) = 0.078333333
        MP(28) = 0.0325
        MP(29) = 0.01
        Try
            ' take a known new moon and a known full moon
            Dim AnchorNewMoon As Date = CDate("January 13, 1956")
            Dim AnchorFullMoon As Date = CDate("January 27, 1956")
            ' get number of days from the present
            ' since the anchor dates
            Dim DaysPast As Double
            ' DaysPast starts as one cycle plus the days elapsed since the anchor new moon. The
            ' day difference from the start to the anchor is negative, so subtracting it adds the
            ' elapsed days.
            DaysPast = 29.5305556 - DateDiff(DateInterval.Day, startDate, AnchorNewMoon, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            ' get the number of cycles since the anchor dates
            Dim numCycles As Short
            numCycles = 0
            ' Each anchor is moved forward one cycle of 29.5305556 days at a time, through OLE
            ' automation date values, until it lies after the start day, and the new-moon steps
            ' are counted. The anchors that result are returned as NMoon and FMoon.
            Do While Not AnchorNewMoon > startDate 'AnchorNewMoon < startDate
                AnchorNewMoon = Date.FromOADate(AnchorNewMoon.ToOADate + Date.FromOADate(29.5305556).ToOADate)
                numCycles = CType(numCycles + 1, Short)
            Loop

            Do While Not AnchorFullMoon > startDate
                AnchorFullMoon = Date.FromOADate(AnchorFullMoon.ToOADate + Date.FromOADate(29.5305556).ToOADate)
            Loop

            'modulo the number of total days since new moon
            DaysPast = DaysPast - (numCycles * (29.5305556)) + 1

            'get the day of the lunar cycle that we're in (1 - 30)
            If DaysPast > 29.5305556 Then
                DaysPast = Int(DaysPast - 29.5305556)
            End If
            ' Once the counted cycles are taken away, DaysPast is the position within the current
            ' cycle plus one; these clamps keep it between 0 and 29.
            If DaysPast > 29.4 Then
                DaysPast = 29
            End If
            If DaysPast < 0 Then
                DaysPast = 0
            End If

            ' The thresholds are tested from largest to smallest, so the smallest one that
            ' DaysPast is below names the phase: 10 gives 'Waxing Gibbous', and anything from the
            ' top threshold upward keeps 'New Moon'.
            If DaysPast < 999 Then sMoon = "New Moon"
            If DaysPast < 27.68489588 Then sMoon = "Waning Crescent"
            If DaysPast < 23.99357643 Then sMoon = "Last Quarter"
            If DaysPast < 20.30225698 Then sMoon = "Waning Gibbous"
            If DaysPast < 16.61093753 Then sMoon = "Full Moon"
            If DaysPast < 12.91961808 Then sMoon = "Waxing Gibbous"
            If DaysPast < 9.228298625 Then sMoon = "First Quarter"
            If DaysPast < 5.536979175 Then sMoon = "Waxing Crescent"
            If DaysPast < 1.845659725 Then sMoon = "New Moon"

            Desc = sMoon
            ' Convert.ToInt32 rounds halves to even, so 10.5 reports day 10.
            CurCycle = Convert.ToInt32(DaysPast)
            NMoon = AnchorNewMoon
            FMoon = AnchorFullMoon


        Catch ex As Exception
            ' On failure the date outputs get Nothing, which for a Date means Date.MinValue, and
            ' CurCycle gets -1.
            WriteMon("Error", "Exception in Moon: " & ex.Message)
            Desc = "Exception: " & ex.Message
            CurCycle = -1
            NMoon = Nothing
            FMoon = Nothing
        End Try

    End Sub
#End Region
#Region "Device Classes & functions"


    ''' <summary>
    ''' Extension method. It removes every '&lt;...&gt;' run that has no angle bracket inside it and
    ''' deletes '&amp;nbsp;' outright, leaving no space, e.g. '&lt;b&gt;Hi&lt;/b&gt;&amp;nbsp;there'
    ''' gives 'Hithere'. Other entities stay as written. Blank input gives '', and a regex failure
    ''' is logged and returns the input unchanged.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function StripHTML(ByRef retbuf As String, Optional LeaveVBCrLF As Boolean = False) As String
        If StringIsNullOrEmpty(retbuf) Then Return ""
        Dim sOut As String = ""

        Try
            sOut = System.Text.RegularExpressions.Regex.Replace(retbuf, "<[^<>]+>", "")
            sOut = sOut.Replace("&nbsp;", "")
            Return sOut
        Catch ex As Exception
            WriteMon("Error", "Removing HTML from a string resulted in an exception: " & ex.Message)
            Return retbuf
        End Try

    End Function
    ''' <summary>
    ''' Builds a display name of the form 'location [location2] [root]-name'. Both locations appear
    ''' when bUseLocation2 is set, in the order bLocationFirst chooses. include_root adds the root's
    ''' name for a ControlPoint with exactly one associated device; root_only leaves out '-name';
    ''' exclude_location returns just the name, or '' with root_only. Example: location 'Kitchen'
    ''' and name 'Light' give 'Kitchen -Light', and with root 'Lamp', 'Kitchen Lamp-Light'. Nothing
    ''' location or name fields are set to '' on the device.
    ''' </summary>
    Public Function DeviceName(ByRef dv As DeviceClass, Optional include_root As Boolean = False, Optional root_only As Boolean = False, Optional exclude_location As Boolean = False) As String
        If dv Is Nothing Then Return ""
        Dim sTmp As String = ""
        Dim sLocation As String = ""
        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        If dv.HSName Is Nothing Then dv.HSName = ""
        If include_root Then
            If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.ControlPoint Then
                If dv.HSAssociatedDevices IsNot Nothing Then
                    If dv.HSAssociatedDevices.Count = 1 Then
                        Dim dv2 As DeviceClass = GetDeviceByRef(dv.HSAssociatedDevices(0))
                        If dv2 IsNot Nothing Then
                            sTmp = dv2.HSName
                        End If
                    End If
                End If
            End If
        End If
        Dim child_only As String

        If root_only = True Then
            child_only = ""
        Else
            If exclude_location Then
                child_only = dv.HSName
            Else
                child_only = "-" & dv.HSName
            End If
        End If
        If exclude_location Then
            sLocation = child_only
        Else
            If bUseLocation2 Or (bUseLocation2 And dv.HSLocation2 <> "") Then
                If bLocationFirst Then
                    sLocation = dv.HSLocation & " " & dv.HSLocation2 & " " & sTmp & child_only
                Else
                    sLocation = dv.HSLocation2 & " " & dv.HSLocation & " " & sTmp & child_only
                End If
            Else
                sLocation = dv.HSLocation & " " & sTmp & child_only
            End If
        End If
        ' Collapses the double spaces left by empty parts, in one pass over non-overlapping pairs.
        sLocation = Replace(sLocation, "  ", " ")
        Return sLocation
    End Function
    ''' <summary>
    ''' Reference form. The root's name is added for any ControlPoint, read from its first
    ''' associated device, and a failure there just leaves the name out. A reference below 1 gives
    ''' '', and an unknown one gives '(Not Found=ref)'.
    ''' </summary>
    Public Function DeviceName(ByRef dvRef As Integer) As String
        If dvRef < 1 Then Return ""

        Dim dv1 As DeviceClass = Nothing
        Dim dv2 As DeviceClass = Nothing
        Dim sTmp As String = ""
        Dim sName As String
        Try
            dv1 = DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv1 = Nothing
        End Try
        If dv1 Is Nothing Then Return "(Not Found=" & dvRef.ToString & ")"

        If dv1.HSRelationship = HomeSeerAPI.Enums.eRelationship.ControlPoint Then
            Try
                dv2 = GetDeviceByRef(dv1.HSAssociatedDevices(0))
                sTmp = dv2.HSName
            Catch ex As Exception

            End Try
        End If

        sName = ""
        If dv1.HSLocation Is Nothing Then dv1.HSLocation = ""
        If dv1.HSLocation2 Is Nothing Then dv1.HSLocation2 = ""
        If dv1.HSName Is Nothing Then dv1.HSName = ""
        If bUseLocation2 Then
            If bLocationFirst Then
                sName = dv1.HSLocation & " " & dv1.HSLocation2 & " " & sTmp & "-" & dv1.HSName
            Else
                sName = dv1.HSLocation2 & " " & dv1.HSLocation & " " & sTmp & "-" & dv1.HSName
            End If
        Else
            sName = dv1.HSLocation & " " & sTmp & "-" & dv1.HSName
        End If
        sName = Replace(sName, "  ", " ")
        Return sName
    End Function

    ''' <summary>
    ''' Joins the group and event names with a space and trims the result, e.g. 'Lights' and
    ''' 'Evening' give 'Lights Evening'; a missing group leaves just the event name.
    ''' </summary>
    Public Function EventName(ev As EventClass) As String
        If ev Is Nothing Then Return "(Event Not Found)"
        Return (ev.EvGroup?.Group & " " & ev.Name).Trim
    End Function
    ''' <summary>
    ''' Looks the event up through EventManager; a missing manager and a missing event give
    ''' different placeholder texts.
    ''' </summary>
    Public Function EventName(evRef As Integer) As String
        If EventManager Is Nothing Then Return "(Could not determine name)"
        Dim ev As EventClass = Nothing
        ev = EventManager.GetEvent(evRef)
        If ev Is Nothing Then Return "(Event Not Found)"
        Return (ev.EvGroup?.Group & " " & ev.Name).Trim
    End Function
    ''' <summary>
    ''' Under On Error Resume Next, a failed lookup is skipped and dv stays Nothing, so a missing
    ''' reference gives False instead of throwing. An empty list returns False before any lookup.
    ''' </summary>
    Public Function DeviceExists(ByVal ref As Integer) As Boolean
        ' function to see if the device exists in the main device list

        DeviceExists = False
        Dim dv As DeviceClass = Nothing
        Dim start As Short = 0
        On Error Resume Next

        If DeviceListSync.Count = 0 Then Exit Function

        dv = Nothing
        dv = DeviceListSync.Item("K" & ref.ToString)

        If dv Is Nothing Then Exit Function

        DeviceExists = True

    End Function

#End Region
#Region "File path handling"

    ''' <summary>
    ''' Turns every backslash into '/' and then collapses '//' pairs in one pass, e.g.
    ''' 'Config\\a.ini' becomes 'Config/a.ini', while three slashes become two.
    ''' </summary>
    Public Function FixPath(fpath As String) As String

        fpath = fpath.Replace("\", "/")
        fpath = fpath.Replace("//", "/")
        fpath = fpath.Replace("\/", "/")
        fpath = fpath.Replace("/\", "/")

        Return fpath

    End Function

    ''' <summary>
    ''' True only when filename.md5sum exists and its trimmed text equals the file's current hash
    ''' from MD5Gen; a missing file or any read error gives False. WriteAllTextWithChecksum writes
    ''' files in this form.
    ''' </summary>
    Public Function MD5CheckFile(filename As String) As Boolean
        Try
            Dim ExisitingMD5 As String = IO.File.ReadAllText(filename + ".md5sum")
            Dim LiveMd5 As String = MD5Gen(filename)
            If ExisitingMD5.Trim = LiveMd5.Trim Then Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' MD5 of the file's bytes as 32 upper-case hex characters; any error gives ''.
    ''' </summary>
    Public Function MD5Gen(filename As String) As String
        Try
            Dim hasher As MD5 = MD5.Create()
            Dim fp As FileStream = File.OpenRead(filename)
            Dim hash = hasher.ComputeHash(fp)
            fp.Close()
            Return ByteArrayToHex(hash)
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Two upper-case hex digits per byte, e.g. {10, 255} gives '0AFF'. An empty array gives '',
    ''' and so does Nothing, through the caught exception.
    ''' </summary>
    Public Function ByteArrayToHex(barray As Byte()) As String
        Dim HexOut As String
        Try
            HexOut = ""
            For i As Integer = 0 To barray.Length - 1
                HexOut &= barray(i).ToString("x2").ToUpper()
            Next
            Return HexOut
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Writes contents, then hashes the file as written and stores the hash next to it as
    ''' fpath.md5sum, so MD5CheckFile can later confirm the file is unchanged. The hash covers the
    ''' bytes on disk, including the encoding that File.WriteAllText applied. Errors are logged and
    ''' can leave the file without a matching checksum.
    ''' </summary>
    Public Sub WriteAllTextWithChecksum(fpath As String, contents As String)

        Try
            IO.File.WriteAllText(fpath, contents)
            Dim md5_hash As String = MD5Gen(fpath)
            IO.File.WriteAllText(fpath + ".md5sum", md5_hash)
        Catch e As Exception
            WriteMon(4, "Error writing file " & fpath & ":" & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes contents as UTF-8 without a byte order mark, replacing any existing file, with
    ''' FileOptions.WriteThrough so the operating system is asked to pass the writes through its
    ''' cache. Exceptions reach the caller.
    ''' </summary>
    Public Sub WriteAllTextWithWriteThrough(fpath As String, contents As String)
        Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(contents)
        Using fs As IO.FileStream = File.Create(fpath, 4096, FileOptions.WriteThrough)
            fs.Write(byteArray, 0, byteArray.Length)
            fs.Flush()
        End Using
    End Sub

#End Region

#Region "Group By Speaker/Client list"

    ''' <summary>
    ''' Process information read from /proc. Each instance wraps a System.Diagnostics.Process for
    ''' HasExited and Kill, and carries the id, name, state and, for mono-hosted programs, the
    ''' command line. The constructors are private, so instances come from the shared Start and
    ''' GetProcesses methods.
    ''' </summary>
    Public Class LinuxProcess
#Region "Fields"
        Private m_process As System.Diagnostics.Process
        Public command_line() As String
        Private m_Id As Integer
        Private m_ProcessName As String
        Private m_ProcessState As Global_Utils.ProcessState
#End Region

#Region "Ctor"

        Private Sub New(ByVal fileName As String, ByVal args As String)
            m_process = System.Diagnostics.Process.Start(fileName, args)
        End Sub

        ''' <summary>
        ''' Wraps an existing process by id; Id is set before the lookup.
        ''' </summary>
        Private Sub New(ByVal pid As Integer)
            Me.Id = pid
            m_process = System.Diagnostics.Process.GetProcessById(pid)
            If m_process Is Nothing Then
                Console.WriteLine("GetProcessById returned null")
            End If
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Starts fileName with args and wraps the new process.
        ''' </summary>
        Public Shared Function Start(ByVal fileName As String, ByVal args As String) As LinuxProcess
            Return New LinuxProcess(fileName, args)
        End Function

#End Region
        Public ReadOnly Property HasExited As Boolean
            Get
                Return m_process.HasExited
            End Get
        End Property
        Public Sub Kill()
            m_process.Kill()
        End Sub

#Region "Methods"
        ''' <summary>
        ''' Exact, case-sensitive name match over a full /proc scan, unlike the case-insensitive
        ''' test in IsEXERunning.
        ''' </summary>
        Public Shared Function GetProcessesByName(ByVal processName As String) As LinuxProcess()
            Return GetProcesses().Where(Function(p) p.ProcessName = processName).ToArray()
        End Function

        ''' <summary>
        ''' Each directory under /proc whose name is a number is a process id. Its stat file gives
        ''' the state and command name. When the command shows as '(mono)', the name comes from the
        ''' second command-line argument instead, e.g. '/opt/app/Scheduler.exe' gives
        ''' 'Scheduler.exe'. Any other name is the stat command with the surrounding parentheses
        ''' trimmed.
        ''' </summary>
        Public Shared Function GetProcesses() As LinuxProcess()
            Dim processes As New List(Of LinuxProcess)()
            For Each directory As String In System.IO.Directory.GetDirectories("/proc")
                Dim name As String = System.IO.Path.GetFileName(directory)

                Dim pid As Integer

                ' Entries such as 'self' or 'cpuinfo' are not numeric and are skipped.
                If Not Int32.TryParse(name, pid) Then
                    Continue For
                End If

                Dim stat = GetStat(pid)

                If stat Is Nothing Then
                    Continue For
                End If

                Dim process As New LinuxProcess(stat.PID)
                process.ProcessState = stat.State

                If stat.FileName = "(mono)" Then

                    'e.g. Scheduler.exe
                    Dim cmdline() As String = GetCommandLine(stat.PID)
                    process.command_line = cmdline
                    process.ProcessName = System.IO.Path.GetFileName(cmdline(1))
                Else
                    process.ProcessName = stat.FileName.Trim(New Char() {"("c, ")"c})
                End If
                processes.Add(process)
            Next
            Return processes.ToArray()
        End Function
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Reads /proc/&lt;pid&gt;/stat in one piece and parses it. A missing file or any error is
        ''' written to the console and gives Nothing, which GetProcesses skips.
        ''' </summary>
        Private Shared Function GetStat(ByVal pid As Integer) As Stat
            Try
                Dim statFile As String = String.Format("/proc/{0}/stat", pid)
                If Not IO.File.Exists(statFile) Then Return Nothing
                Dim p = New LinuxProcess(pid)
                Using sr = System.IO.File.OpenText(statFile)
                    Dim line As String = sr.ReadToEnd()
                    Return New Stat(line)
                End Using
            Catch ex As Exception
                Console.WriteLine("Stat Exception: " & ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' New Char(0) {} is a one-element array holding the NUL character, the separator between
        ''' arguments in cmdline. Empty entries, such as the one after the final NUL, are dropped.
        ''' </summary>
        Private Shared Function GetCommandLine(ByVal pid As Integer) As String()
            Using sr = System.IO.File.OpenText(String.Format("/proc/{0}/cmdline", pid))
                Dim cmd As String = sr.ReadToEnd
                Return cmd.Split(New Char(0) {}, StringSplitOptions.RemoveEmptyEntries)
            End Using
        End Function
#End Region
#Region "Properties"

        Public Property Id As Integer
            Get
                Return m_Id
            End Get
            Private Set(value As Integer)
                m_Id = value
            End Set
        End Property

        Public Property ProcessName As String
            Get
                Return m_ProcessName
            End Get
            Private Set(value As String)
                m_ProcessName = value
            End Set
        End Property

        Public Property ProcessState As Global_Utils.ProcessState
            Get
                Return m_ProcessState
            End Get
            Private Set(value As Global_Utils.ProcessState)
                m_ProcessState = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Fields parsed from one /proc/&lt;pid&gt;/stat line.
    ''' </summary>
    Friend Class Stat

#Region "Fields"
        Private m_PID As Integer
        Private m_FileName As String
        Private m_State As Global_Utils.ProcessState
#End Region

#Region "Ctor"

        ''' <summary>
        ''' Splits on single spaces and reads the first three fields: the pid, the command name in
        ''' parentheses, and the state letter. Letters other than R, S, D, Z, T and W leave State at
        ''' its default, Running, the enum's first member. A parse error is written to the console,
        ''' and the fields not yet set keep their defaults.
        ''' </summary>
        Friend Sub New(ByVal procLine As String)
            Try
                Dim pieces() As String = procLine.Split(New Char() {" "c}, StringSplitOptions.None)

                PID = Convert.ToInt32(pieces(0))
                FileName = pieces(1)
                Select Case pieces(2)(0)
                    Case CChar("R")
                        State = ProcessState.Running
                    Case CChar("S")
                        State = ProcessState.InterruptableWait
                    Case CChar("D")
                        State = ProcessState.UninterruptableDiskWait
                    Case CChar("Z")
                        State = ProcessState.Zombie
                    Case CChar("T")
                        State = ProcessState.Traced
                    Case CChar("W")
                        State = ProcessState.Paging
                    Case CChar("U")
                    Case CChar("V")
                    Case CChar("X")
                    Case CChar("Y")
                End Select
            Catch ex As Exception
                Console.WriteLine("Stat parse exception: " & ex.Message)
            End Try
        End Sub

#End Region

#Region "Properties"

        Public Property PID As Integer
            Get
                Return m_PID
            End Get
            Private Set(value As Integer)
                m_PID = value
            End Set
        End Property

        Public Property FileName As String
            Get
                Return m_FileName
            End Get
            Private Set(value As String)
                m_FileName = value
            End Set
        End Property

        Public Property State As Global_Utils.ProcessState
            Get
                Return m_State
            End Get
            Private Set(value As Global_Utils.ProcessState)
                m_State = value
            End Set
        End Property

#End Region

End Class


    Public Enum ProcessState
        Running
        InterruptableWait
        UninterruptableDiskWait
        Zombie
        Traced
        Paging
    End Enum

''' <summary>
''' Natural-order comparison for sorting. Nothing comes before everything, '' before any text, and
''' text starting with a symbol before text starting with a letter or digit. Characters are then
''' compared in step: letters ignoring case, other symbols by code, and runs of digits by numeric
''' value, so 'item2' sorts before 'item10'. Returns a negative, zero or positive number, as
''' comparers do.
''' </summary>
Public Class StringLogicalComparer

    Public Shared Function Compare(ByVal s1 As String, ByVal s2 As String) As Integer

        If s1 Is Nothing AndAlso s2 Is Nothing Then Return 0 'they are both nothing so are equal
        If s1 Is Nothing Then Return -1
        If s2 Is Nothing Then Return 1

        If s1.Equals(String.Empty) AndAlso s2.Equals(String.Empty) Then Return 0 'they are both empty strings so are equal
        If s1.Equals(String.Empty) Then Return -1
        If s2.Equals(String.Empty) Then Return 1

        'Determine whether the 1st character in s1 and s2 is a letter/digit or a symbol
        Dim s1_digit As Boolean = Char.IsLetterOrDigit(s1, 0)
        Dim s2_digit As Boolean = Char.IsLetterOrDigit(s2, 0)

        'A string starting with a letter/digit sorts after one starting with a symbol
        If s1_digit AndAlso Not s2_digit Then Return 1
        If Not s1_digit AndAlso s2_digit Then Return -1

        Dim i1 As Integer = 0
        Dim i2 As Integer = 0
        Dim result As Integer = 0
        Dim s1_num As Boolean
        Dim s2_num As Boolean

        Do

            'test if s1 and s2 are digits
            s1_num = Char.IsDigit(s1, i1)
            s2_num = Char.IsDigit(s2, i2)

            ' At the same position, a digit sorts before a letter or symbol, and a symbol sorts
            ' before a letter.
            If Not s1_num AndAlso Not s2_num Then
                'Both s1 and s2 are not digits (i.e. they are letters/symbols)
                Dim s1_let As Boolean = Char.IsLetter(s1, i1)
                Dim s2_let As Boolean = Char.IsLetter(s2, i2)

                If (s1_let AndAlso s2_let) OrElse (Not s1_let AndAlso Not s2_let) Then
                    'Both s1[i1] and s2[i2] are letters or both are not letters (both are symbols?)

                    If s1_let AndAlso s2_let Then
                        'Both s1[i1] and s2[i2] are letters so do an OrdinalIgnoreCase string comparison of s1[i1] and s2[i2]
                        result = Char.ToLower(s1(i1)).CompareTo(Char.ToLower(s2(i2)))
                    Else
                        'Neither s1[i1] nor s2[i] is a letter so do an Ordinal string comparison of s1[i1] and s2[i2]
                        result = s1(i1).CompareTo(s2(i2))
                    End If

                    'If the strings are not equal at this position return the result
                    If result <> 0 Then Return result
                Else
                    'One of either s1[i1] or s2[i2] is a letter and the other is not a letter (i.e. is a symbol)
                    If s1_let AndAlso Not s2_let Then
                        'If s1[i1] is a letter and s2[i2] is not a letter (i.e. is a symbol) then s1 > s2 so return 1
                        Return 1
                    ElseIf Not s1_let AndAlso s2_let Then
                        'If s1[i1] is not a letter (i.e. is a symbol) and s2[i2] is a then s1 < s2 so return -1
                        Return -1
                    End If
                End If
            ElseIf s1_num AndAlso s2_num Then
                'Both s1[i] and s2[i] are digits

                'Determine the length of the two numbers so they can be extracted, ignoring leading zeros
                result = CompareNum(s1, i1, s2, i2)

                'If the numbers are not equal at this position then return the result
                If result <> 0 Then Return result
            Else
                'One of either s1[i1] or s2[i2] is a digit and the other is not a digit (i.e. is letter/symbol)
                If s1_num Then
                    'If s1[i1] is a digit and s2[i2] is not a digit (i.e. is a letter/symbol) then s1 < s2 so return -1
                    Return -1
                Else
                    'If s1[i1] is not a digit (i.e. is a letter/symbol) and s2[i2] is then s1 > s2 so return 1
                    Return 1
                End If
            End If

            'Increment the index
            i1 += 1
            ' CompareNum has moved i1 and i2 to the last digit of each number, so this step lands
            ' just past both numbers, even when they differ in length.
            i2 += 1

            'When the index reaches the end of the string and all previous characters were equal, return the 0 that is returned when the strings are identical
            If i1 >= s1.Length AndAlso i2 >= s2.Length Then Return 0
            'When the index reaches the end of only one string and all previous characters were equal, then the shortest string is less than the longest
            If i1 >= s1.Length Then
                Return -1
            ElseIf i2 >= s2.Length Then
                Return 1
            End If

        Loop While True

    End Function

    ''' <summary>
    ''' Compares the digit runs starting at i1 and i2 by value, and leaves i1 and i2 on the last
    ''' digit of each run. Fewer significant digits means a smaller number, and equal lengths are
    ''' compared digit by digit. Equal values with more leading zeros count as smaller, so 'x007'
    ''' sorts before 'x7'. Example: '2' against '10' has 1 significant digit against 2 and returns
    ''' -1.
    ''' </summary>
    Private Shared Function CompareNum(s1 As String, ByRef i1 As Integer, s2 As String, ByRef i2 As Integer) As Integer

        Dim nzStart1 As Integer = i1, nzStart2 As Integer = i2 'Non-zero start
        Dim end1 As Integer = i1, end2 As Integer = i2

        ScanNumEnd(s1, i1, end1, nzStart1) 'Find the end of the integer and the first non-zero digit
        ScanNumEnd(s2, i2, end2, nzStart2) 'Find the end of the integer and the first non-zero digit

        Dim start1 As Integer = i1 'Save i1 
        i1 = end1 - 1 'Adjust i1 so it points to the last digit of the integer
        Dim start2 As Integer = i2 'Save i2
        i2 = end2 - 1 'Adjust i2 so it points to the last digit of the integer

        Dim nzLength1 As Integer = end1 - nzStart1 'Get the number of significant digits in number 1 (ignoring leading zeros)
        Dim nzLength2 As Integer = end2 - nzStart2 'Get the number of significant digits in number 2 (ignoring leading zeros)

        If nzLength1 < nzLength2 Then Return -1
        If nzLength1 > nzLength2 Then Return 1

        'Compare significant digits
        Dim j1 As Integer = nzStart1
        Dim j2 As Integer = nzStart2

        ' Both runs have the same significant length here, so j1 and j2 reach their ends together.
        While j1 <= i1 'j2 <= i2 is the same
            Dim r As Integer = s1(j1).CompareTo(s2(j2))
            If r <> 0 Then Return r
            j1 += 1
            j2 += 1
        End While

        'Significant digits are equal so the number with the longest length (i.e. the number with the most leading zeros) is the smallest
        Dim fullLen1 As Integer = end1 - start1
        Dim fullLen2 As Integer = end2 - start2
        If fullLen1 = fullLen2 Then
            Return 0 'They are the same length so must be equal
        Else
            Return If((fullLen1 > fullLen2), -1, 1)
        End If
    End Function

    ''' <summary>
    ''' Moves end to just past the digit run that begins at start, and nzStart to the run's first
    ''' non-zero digit. For '0042x' from 0 that gives end 4 and nzStart 2, and an all-zero run such
    ''' as '000' leaves nzStart equal to end. Stopping as soon as end reaches the string length
    ''' keeps Char.IsDigit from reading past the end.
    ''' </summary>
    Private Shared Sub ScanNumEnd(s As String, start As Integer, ByRef [end] As Integer, ByRef nzStart As Integer)

        nzStart = start 'Initially, the start of the sigificant digits = start of integer
        [end] = start 'Initially the end of the integer = start

        Dim countZeros As Boolean = True 'Count the number of zeros between the decimal and the 1st significant digit

        While Char.IsDigit(s, [end])
            If countZeros AndAlso s([end]).Equals("0"c) Then
                'If the current digit is zero and we are still counting zeros, increment digit to the right of leadings zeros

                nzStart += 1
            Else
                'If the current digit is not a zero we are no longer counting zeros
                countZeros = False
            End If

            'Increment the end of the number digit index
            [end] += 1

            'When the end of the string is reached, return
            If [end] >= s.Length Then Return
        End While
    End Sub
End Class

#End Region

End Module
