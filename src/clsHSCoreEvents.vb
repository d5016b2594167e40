Imports System.IO
Imports HomeSeer.PluginSdk.Systems
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Scheduler.Classes

Public Class clsHSCoreEvents
    ''' <summary>
    ''' Serializes WriteMon, so that the console and log-file lines written by different threads do
    ''' not interleave.
    ''' </summary>
    Private mvarLogLock As New Object
    ''' <summary>
    ''' SaveDevices and SaveEvents share this lock, so only one of them writes a config file at a
    ''' time.
    ''' </summary>
    Private mvarSaveLock As New Object

    ''' <summary>
    ''' Each line is the timestamp, mtype, sFrom and msg joined by " | ". It is printed to the
    ''' console and then appended to Logs/Scheduler.log under gExePath. When the file write fails,
    ''' that failure is reported on the console and is not thrown.
    ''' </summary>
    Public Sub WriteMon(mtype As String, msg As String, color As String, Pri As Integer, sFrom As String, ErrorCode As Integer, DoSetEvent As Boolean)
        Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " | " & mtype & " | " & sFrom & " | " & msg
        SyncLock mvarLogLock
            Console.WriteLine(line)
            Try
                ' CreateDirectory does nothing when the folder already exists, so the folder is
                ' made on the first write and is left alone after that.
                Directory.CreateDirectory(Path.Combine(gExePath, "Logs"))
                File.AppendAllText(Path.Combine(gExePath, "Logs", "Scheduler.log"), line & vbCrLf)
            Catch ex As Exception
                Console.WriteLine("Error writing the log file: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies one CAPIControl or a list of them. A device of the server takes the control's value
    ''' (and, for a range control, the value written with the range's settings as its string); a
    ''' plug-in's device goes with the others of its plug-in to that plug-in's SetIOMulti.
    ''' </summary>
    Public Sub ControlDevice(inCC As Object, LogIt As Boolean, source As String)
        ' A single CAPIControl is wrapped in a one-element array and any other enumerable is used
        ' as it is. Anything else, Nothing included, gives Nothing, and the sub returns.
        Dim ccs As IEnumerable = If(TypeOf inCC Is HomeSeerAPI.CAPI.CAPIControl, {inCC}, TryCast(inCC, IEnumerable))
        If ccs Is Nothing Then Exit Sub
        ' Keys are "interface:instance". For example, HSInterface "X" with instance "2" gives
        ' "X:2". Each plug-in then gets one SetIOMulti call for all of its controls.
        Dim plugins As New Dictionary(Of String, List(Of HomeSeerAPI.CAPI.CAPIControl))
        For Each cc As HomeSeerAPI.CAPI.CAPIControl In ccs
            If cc Is Nothing Then Continue For
            Try
                Dim dv As DeviceClass = GetDeviceByRef(cc.Ref)
                ' A ref with no device is skipped without a log line.
                If dv Is Nothing Then Continue For
                If DeviceIsIO(dv) Then
                    Dim key As String = dv.HSInterface & ":" & dv.HSInterfaceInstance
                    If Not plugins.ContainsKey(key) Then plugins(key) = New List(Of HomeSeerAPI.CAPI.CAPIControl)
                    plugins(key).Add(cc)
                    Continue For
                End If
                ' When the control has no range, the status string passed on is empty.
                Dim str As String = ""
                If cc.Range IsNot Nothing Then
                    Dim rp As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control) With {
                        .PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range, .RangeStart = cc.Range.RangeStart, .RangeEnd = cc.Range.RangeEnd,
                        .RangeStatusDecimals = cc.Range.RangeStatusDecimals, .RangeStatusPrefix = cc.Range.RangeStatusPrefix,
                        .RangeStatusSuffix = cc.Range.RangeStatusSuffix, .ValueOffset = cc.Range.RangeStatusValueOffset,
                        .RangeStatusDivisor = cc.Range.RangeStatusDivisor, .HasScale = cc.Range.HasScale}
                    ' The range pair formats the control value with the device's scale text and
                    ' additional display data, and that gives the string stored with the value.
                    str = rp.GetRangePairString(cc.ControlValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                End If
                ' Each server device is set inside the try, so a failing device is logged and the
                ' remaining controls still run.
                SetDevValueAndString(dv, cc.ControlValue, str, True, LogIt, source)
            Catch ex As Exception
                WriteMon("Error", "Controlling device " & cc.Ref.ToString & ": " & ex.Message, "", 0, source, 0, True)
            End Try
        Next
        ' Runs only after every control has been sorted, so each plug-in gets its controls as one
        ' list, in their input order.
        For Each kv As KeyValuePair(Of String, List(Of HomeSeerAPI.CAPI.CAPIControl)) In plugins
            Dim holder As AbstractPluginHolder = PluginUtil.GetPlugin(kv.Key, "")
            ' When the plug-in is not running, its whole batch is dropped with one error line.
            If holder Is Nothing Then
                WriteMon("Error", "Plug-in " & kv.Key & " is not running, its devices were not controlled", "", 0, source, 0, True)
                Continue For
            End If
            If LogIt Then WriteMon("Device Control", kv.Value.Count.ToString & " control(s) sent to plug-in " & kv.Key, "", 0, source, 0, True)
            ' This call is outside any try, so an exception from the plug-in leaves the loop and
            ' the later plug-ins are not sent their controls.
            holder.SetIOMulti(kv.Value)
        Next
    End Sub

    Public Sub QueueDeviceSave(what As DBDoWhat, dv As DeviceClass)
        ' The whole device list is written on every call, so devices.json is rewritten in full.
        SaveDevices()
    End Sub

    Public Sub SetConfigChangeEvent(target As EConfigChangeTarget, subRef As Integer, ref As Integer, action As EConfigChangeAction, description As String)
        ' A device target rewrites devices.json; every other target rewrites events.json.
        If target = EConfigChangeTarget.Device Then SaveDevices() Else SaveEvents()
    End Sub

    Public Sub SetSetupChangeEvent(section As String, key As String, value As String)
    End Sub

    ''' <summary>
    ''' Drops the server's own link to the plug-in outside IOobjs: the touch-client plug-in.
    ''' </summary>
    Public Sub UnregisterPluginLinks(PluginName As String, InstanceName As String)
        ' Names are compared after ToLower, and the link is cleared only when both the plug-in
        ' name and the instance match.
        If gHSTouchPlug IsNot Nothing AndAlso gHSTouchPlug.PluginName.ToLower = PluginName.ToLower AndAlso gHSTouchPlug.InstanceName.ToLower = InstanceName.ToLower Then gHSTouchPlug = Nothing
    End Sub

    Friend Shared Function DeviceFile() As String
        Return Path.Combine(gExePath, "Config", "devices.json")
    End Function

    Friend Shared Function EventFile() As String
        Return Path.Combine(gExePath, "Config", "events.json")
    End Function

    ''' <summary>
    ''' Devices are stored by their fields, as their Serializable mark says; events by their public members and Json marks.
    ''' </summary>
    Friend Shared Function JsonSettings(byFields As Boolean) As JsonSerializerSettings
        ' TypeNameHandling.Auto writes $type wherever the runtime type differs from the declared
        ' one, so subclasses held as their base type come back as themselves. byFields True keeps
        ' the default of honouring Serializable, which serializes fields; False ignores that
        ' attribute.
        Return New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto, .Formatting = Formatting.Indented,
            .ContractResolver = New DefaultContractResolver With {.IgnoreSerializableAttribute = Not byFields},
            .Converters = {New QueueConverter}}
    End Function

    ''' <summary>
    ''' Json.NET cannot fill a non-generic Queue (DeviceClass keeps its pending change names in one); it is stored as an array.
    ''' </summary>
    Private Class QueueConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType Is GetType(Queue)
        End Function

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            ' The queue is written as an array of its items in dequeue order.
            serializer.Serialize(writer, CType(value, Queue).ToArray)
        End Sub

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            If reader.TokenType = JsonToken.Null Then Return Nothing
            ' Items come back untyped, as Json.NET gives them: strings as String and whole numbers
            ' as Int64.
            Return New Queue(serializer.Deserialize(Of Object())(reader))
        End Function
    End Class

    Public Sub SaveDevices()
        Try
            Dim devices As List(Of DeviceClass)
            ' The snapshot is taken under the device list's lock and serialized outside it, so the
            ' list is not held while the file is written.
            SyncLock DeviceListSync.SyncRoot
                devices = DeviceListSync.Values.Cast(Of DeviceClass).ToList
            End SyncLock
            SyncLock mvarSaveLock
                File.WriteAllText(DeviceFile, JsonConvert.SerializeObject(devices, JsonSettings(True)))
            End SyncLock
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Saving the devices: " & ex.Message)
        End Try
    End Sub

    Public Sub LoadDevices()
        If Not File.Exists(DeviceFile) Then Exit Sub
        Try
            ' Each device is stored under "K" plus its ref (ref 42 gives key "K42"), so a repeated
            ' ref replaces the earlier entry. A file that fails to parse adds nothing and is
            ' logged.
            For Each dv As DeviceClass In JsonConvert.DeserializeObject(Of List(Of DeviceClass))(File.ReadAllText(DeviceFile), JsonSettings(True))
                SyncLock DeviceListSync.SyncRoot
                    DeviceListSync("K" & dv.HSRef.ToString) = dv
                End SyncLock
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Loading the devices: " & ex.Message)
        End Try
    End Sub

    Public Sub SaveEvents()
        ' Nothing is saved before Start creates EventManager.
        If EventManager Is Nothing Then Exit Sub
        Try
            SyncLock mvarSaveLock
                File.WriteAllText(EventFile, JsonConvert.SerializeObject(EventManager, JsonSettings(False)))
            End SyncLock
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Saving the events: " & ex.Message)
        End Try
    End Sub

    Public Sub LoadEvents()
        If Not File.Exists(EventFile) Then Exit Sub
        Try
            ' PopulateObject fills the existing EventManager instead of replacing it, so any
            ' references to it that were already held stay valid.
            JsonConvert.PopulateObject(File.ReadAllText(EventFile), EventManager, JsonSettings(False))
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Loading the events: " & ex.Message)
        End Try
    End Sub

    Friend Shared Function UserFile() As String
        Return Path.Combine(gExePath, "Config", "users.json")
    End Function

    ''' <summary>
    ''' Fills UserList from Config/users.json. Without that file, one administrator "admin" with a
    ''' random password is written to it first.
    ''' </summary>
    Public Sub LoadUsers()
        Try
            If Not File.Exists(UserFile) Then
                ' The password is a GUID in N format, which is 32 hex digits. users.json is
                ' written with default settings, unlike devices and events.
                Dim admin As New Users With {.username = "admin", .password = Guid.NewGuid.ToString("N"), .Rights = HSPI_HSTOUCH.UserRight.User_Admin, .id = 1}
                File.WriteAllText(UserFile, JsonConvert.SerializeObject({admin}, Formatting.Indented))
                Global_Utils.WriteMon("Startup", "User admin created, its password is in " & UserFile)
            End If
            ' The list is cleared before parsing, so a parse failure leaves it empty. Users are
            ' keyed by name, so a repeated name keeps the last entry.
            UserList.Clear()
            For Each u As Users In JsonConvert.DeserializeObject(Of List(Of Users))(File.ReadAllText(UserFile))
                UserList(u.username) = u
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Loading the users: " & ex.Message)
        End Try
    End Sub
End Class
