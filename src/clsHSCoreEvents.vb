Imports System.IO
Imports HomeSeer.PluginSdk.Systems
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Scheduler.Classes

Public Class clsHSCoreEvents
    Private mvarLogLock As New Object
    Private mvarSaveLock As New Object

    Public Sub WriteMon(mtype As String, msg As String, color As String, Pri As Integer, sFrom As String, ErrorCode As Integer, DoSetEvent As Boolean)
        Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " | " & mtype & " | " & sFrom & " | " & msg
        SyncLock mvarLogLock
            Console.WriteLine(line)
            Try
                Directory.CreateDirectory(Path.Combine(gExePath, "Logs"))
                File.AppendAllText(Path.Combine(gExePath, "Logs", "Scheduler.log"), line & vbCrLf)
            Catch ex As Exception
                Console.WriteLine("Error writing the log file: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Public Sub ControlDevice(inCC As Object, LogIt As Boolean, source As String)
    End Sub

    Public Sub QueueDeviceSave(what As DBDoWhat, dv As DeviceClass)
        SaveDevices()
    End Sub

    Public Sub SetConfigChangeEvent(target As EConfigChangeTarget, subRef As Integer, ref As Integer, action As EConfigChangeAction, description As String)
        If target = EConfigChangeTarget.Device Then SaveDevices() Else SaveEvents()
    End Sub

    Public Sub SetSetupChangeEvent(section As String, key As String, value As String)
    End Sub

    Public Sub UnregisterPluginLinks(PluginName As String, InstanceName As String)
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
            serializer.Serialize(writer, CType(value, Queue).ToArray)
        End Sub

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            If reader.TokenType = JsonToken.Null Then Return Nothing
            Return New Queue(serializer.Deserialize(Of Object())(reader))
        End Function
    End Class

    Public Sub SaveDevices()
        Try
            Dim devices As List(Of DeviceClass)
            SyncLock DeviceListSync.SyncRoot
                devices = DeviceListSync.Values.Cast(Of DeviceClass).ToList
            End SyncLock
            SyncLock mvarSaveLock
                File.WriteAllText(DeviceFile, JsonConvert.SerializeObject(devices, JsonSettings(True)))
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Saving the devices: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    Public Sub LoadDevices()
        If Not File.Exists(DeviceFile) Then Exit Sub
        Try
            For Each dv As DeviceClass In JsonConvert.DeserializeObject(Of List(Of DeviceClass))(File.ReadAllText(DeviceFile), JsonSettings(True))
                SyncLock DeviceListSync.SyncRoot
                    DeviceListSync("K" & dv.HSRef.ToString) = dv
                End SyncLock
            Next
        Catch ex As Exception
            WriteMon("Error", "Loading the devices: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    Public Sub SaveEvents()
        If EventManager Is Nothing Then Exit Sub
        Try
            SyncLock mvarSaveLock
                File.WriteAllText(EventFile, JsonConvert.SerializeObject(EventManager, JsonSettings(False)))
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Saving the events: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    Public Sub LoadEvents()
        If Not File.Exists(EventFile) Then Exit Sub
        Try
            JsonConvert.PopulateObject(File.ReadAllText(EventFile), EventManager, JsonSettings(False))
        Catch ex As Exception
            WriteMon("Error", "Loading the events: " & ex.Message, "", 0, "HomeSeer", 0, True)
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
                Dim admin As New Users With {.username = "admin", .password = Guid.NewGuid.ToString("N"), .Rights = HSPI_HSTOUCH.UserRight.User_Admin, .id = 1}
                File.WriteAllText(UserFile, JsonConvert.SerializeObject({admin}, Formatting.Indented))
                WriteMon("Startup", "User admin created, its password is in " & UserFile, "", 0, "HomeSeer", 0, True)
            End If
            UserList.Clear()
            For Each u As Users In JsonConvert.DeserializeObject(Of List(Of Users))(File.ReadAllText(UserFile))
                UserList(u.username) = u
            Next
        Catch ex As Exception
            WriteMon("Error", "Loading the users: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub
End Class
