Imports Newtonsoft.Json
Imports System.Reflection
Imports HomeSeerAPI
Imports System.ComponentModel
Imports HSCF.Communication.ScsServices.Service
''' <summary>
''' Holds Email Entry Information
''' </summary>
Public Class eMailEntry
#Region "Public Class Property Declarations"

    ''' <summary>
    ''' My Handled
    ''' </summary>
    Public handled As Boolean

    ''' <summary>
    ''' My Body
    ''' </summary>
    Public mBody As String = ""

    ''' <summary>
    ''' My Body HTML
    ''' </summary>
    Public mBodyHTML As String = ""

    ''' <summary>
    ''' My Date
    ''' </summary>
    Public mDate As String = ""

    ''' <summary>
    ''' My Index
    ''' </summary>
    Public mIndex As Integer

    ''' <summary>
    ''' My Subject
    ''' </summary>
    Public mSubject As String = ""

    ''' <summary>
    ''' My From
    ''' </summary>
    Public mFrom As String = ""

    ''' <summary>
    ''' My To
    ''' </summary>
    Public mTo As String = ""

    ''' <summary>
    ''' My Id
    ''' </summary>
    Public id As String = ""

    ''' <summary>
    ''' My UID
    ''' </summary>
    Public UID As String = ""

    ''' <summary>
    ''' My Server Index
    ''' </summary>
    Public server_index As Integer

#End Region
End Class

''' <summary>
''' Extension helpers for enums, DateInterval and strings. Each enum and interval helper catches any
''' exception and then falls out of the function, returning the type's default value (Nothing or 0).
''' </summary>
Public Module Extensions

    ''' <summary>
    ''' Gets the description value of an Enumeration Field
    ''' </summary>
    ''' <param name="EnumConstant"></param>
    ''' <returns>String</returns>

    <System.Runtime.CompilerServices.Extension>
    Public Function Description(EnumConstant As [Enum]) As String
        Try
            ' Looks up the public field named after the value. Combined flag values or undefined
            ' numbers have no such field, so fi is Nothing, the next line throws, and the function
            ' returns Nothing.
            Dim fi = EnumConstant.GetType().GetField(EnumConstant.ToString())
            Dim attr = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
            ' A DescriptionAttribute takes precedence. Otherwise the member name is returned with
            ' underscores turned into spaces, so Parent_Root becomes "Parent Root".
            If attr.Length > 0 Then
                Return attr(0).Description
            Else
                Dim strOut As String = EnumConstant.ToString()
                strOut = strOut.Replace("_", " ")
                Return strOut
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Gets the Integer Value of an Enumeration Field
    ''' </summary>
    ''' <param name="EnumConstant"></param>
    ''' <returns>Integer</returns>

    <System.Runtime.CompilerServices.Extension>
    Public Function ToInt(EnumConstant As [Enum]) As Integer
        Try
            ' When the value names a declared member, its field value is read by reflection and
            ' converted with CInt. The instance argument is ignored because enum fields are
            ' static.
            Dim fi = EnumConstant.GetType().GetField(EnumConstant.ToString())
            ' Flag combinations and undefined values have no field, so they fall back to a direct
            ' numeric conversion. A value outside Integer range throws, and the function then
            ' returns 0.
            If fi Is Nothing Then Return Convert.ToInt32(EnumConstant)
            Return CInt(fi.GetValue(EnumConstant))
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Converts a pre-defined DateInterval Constant to Seconds
    ''' </summary>
    ''' <param name="EnumConstant"></param>
    ''' <returns>Integer</returns>

    <System.Runtime.CompilerServices.Extension> Public Function ToSeconds(EnumConstant As Microsoft.VisualBasic.DateInterval) As Integer
        Try
            Dim seconds = 0
            ' Only Day, Hour, Minute and Second are mapped. Every other interval, such as Month or
            ' Year, falls through and returns 0, so a caller multiplying by the result gets zero.
            Select Case EnumConstant
                Case Microsoft.VisualBasic.DateInterval.Day
                    seconds = 86400
                Case Microsoft.VisualBasic.DateInterval.Hour
                    seconds = 3600
                Case Microsoft.VisualBasic.DateInterval.Minute
                    seconds = 60
                Case Microsoft.VisualBasic.DateInterval.Second
                    seconds = 1
            End Select
            Return seconds
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Splits a string into parts of Blocksize; the last part holds what remains.
    ''' </summary>
    ''' <param name="aString"></param>
    ''' <param name="Blocksize"></param>
    ''' <returns>String Array</returns>


    <System.Runtime.CompilerServices.Extension> Public Function SizeSplit(ByVal aString As String, Blocksize As Integer) As String()
        Dim b As String = aString
        ' The array length is the ceiling of string length over block size. For example, "abcdefg"
        ' with 3 gives Ceiling(7 / 3) = 3 slots: "abc", "def", "g". An empty string gives an upper
        ' bound of -1, which is an empty array. A block size of 0 makes the quotient infinite or
        ' NaN, so CInt throws, and nothing is caught here.
        Dim arry(CInt(Math.Ceiling(b.Length / Blocksize)) - 1) As String
        For i As Integer = 0 To arry.Length - 1
            ' Math.Min trims the last piece to whatever is left, so Substring never reads past the
            ' end.
            arry(i) = b.Substring(i * Blocksize, Math.Min(Blocksize, b.Length - i * Blocksize))
        Next
        Return arry
    End Function

End Module

''' <summary>
''' Houses Plugin Information
''' </summary>
''' <remarks></remarks>
<Serializable>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public MustInherit Class AbstractPluginHolder

    ''' <summary>
    ''' Decides what a disconnect does: a remote holder is removed from PluginUtil.IOobjs, while a
    ''' local one stays registered and only has ClearInterface called.
    ''' </summary>
    Public IsRemotePlugin As Boolean

    Public IsWaitingToConnect As Boolean

    Public IsShuttingDown As Boolean

    ''' <summary>
    ''' PluginName and InstanceName together identify this holder's entry in PluginUtil.IOobjs. The
    ''' disconnect handler compares both without regard to case.
    ''' </summary>
    Public PluginName As String = ""

    Public PluginId As String = ""

    Public InstanceName As String = ""

    ''' <summary>
    ''' Concrete holders supply all the members below. Within this class, only ClearInterface is
    ''' called, and only from the disconnect handler.
    ''' </summary>
    Public MustOverride Function GetInterface() As Object

    Public MustOverride Function HasNoInterface() As Boolean

    Public MustOverride Function AccessLevel() As Integer

    Public MustOverride Function ActionCount() As Integer

    Public MustOverride Function ActionName(ByVal actionNumber As Integer) As String

    Public MustOverride Function ActionBuildUI(unique As String, actInfo As IPlugInAPI.strTrigActInfo) As String

    Public MustOverride Function ActionConfigured(actInfo As IPlugInAPI.strTrigActInfo) As Boolean

    Public MustOverride Function ActionFormatUI(actInfo As IPlugInAPI.strTrigActInfo) As String

    Public MustOverride Function ActionProcessPostUI(ByVal postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn

    Public MustOverride Function ActionReferencesDevice(actInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean

    Public MustOverride Function HandleAction(actInfo As IPlugInAPI.strTrigActInfo) As Boolean

    Public MustOverride Function HasTriggers() As Boolean

    Public MustOverride Function TriggerCount() As Integer

    Public MustOverride Function TriggerName(ByVal triggerNumber As Integer) As String

    Public MustOverride Function HasConditions(ByVal TriggerNumber As Integer) As Boolean

    Public MustOverride Function SubTriggerCount(ByVal triggerNumber As Integer) As Integer

    Public MustOverride Function SubTriggerName(ByVal triggerNumber As Integer, ByVal subTriggerNumber As Integer) As String

    Public MustOverride Function TriggerConfigured(trigInfo As IPlugInAPI.strTrigActInfo) As Boolean

    Public MustOverride Function TriggerBuildUI(unique As String, trigInfo As IPlugInAPI.strTrigActInfo) As String

    Public MustOverride Function TriggerProcessPostUI(ByVal postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn

    Public MustOverride Function TriggerFormatUI(trigInfo As IPlugInAPI.strTrigActInfo) As String

    Public MustOverride Function TriggerReferencesDevice(trigInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean

    Public MustOverride Function TriggerTrue(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean

    Public MustOverride Function LoadCapabilities() As Integer

    Public MustOverride Function RaisesGenericCallbacks() As Boolean

    Public MustOverride Function InitIO(PortNumber As String) As String

    Public MustOverride Sub ShutdownIO()

    Public MustOverride Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus

    Public MustOverride Function Name() As String

    Public MustOverride Function SupportsMultipleInstances() As Boolean

    Public MustOverride Function SupportsMultipleInstancesSingleEXE() As Boolean

    Public MustOverride Function PollDevice(ByVal deviceRef As Integer) As IPlugInAPI.PollResultInfo

    Public MustOverride Sub SetIOMulti(data As List(Of CAPI.CAPIControl))

    Public MustOverride Function SupportsConfigDeviceAll() As Boolean

    Public MustOverride Function SupportsConfigDevice() As Boolean

    Public MustOverride Function SupportsAddDevice() As Boolean

    Public MustOverride Function PluginFunction(ByVal func As String, ByVal [params]() As Object) As Object

    Public MustOverride Function PluginPropertyGet(ByVal propName As String, ByVal [params]() As Object) As Object

    Public MustOverride Sub PluginPropertySet(ByVal propName As String, ByVal value As Object)

    Public MustOverride Function ConfigDevice(ByVal deviceRef As Integer, ByVal user As String, ByVal rights As Integer, ByVal isNewDevice As Boolean) As String

    Public MustOverride Function ConfigDevicePost(ByVal deviceRef As Integer, ByVal data As String, ByVal user As String, ByVal rights As Integer) As Enums.ConfigDevicePostReturn

    Public MustOverride Sub HSEvent(ByVal eventType As Enums.HSEvent, ByVal [params]() As Object)

    Public MustOverride Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String)

    Public MustOverride Sub ClearInterface()

    Public MustOverride Function HasJuiDeviceConfigPage(ByVal deviceRef As Integer) As Boolean

    ''' <summary>
    ''' Declared WithEvents so that client_Disconnected is attached to whichever client is assigned
    ''' here and detached from the one it replaces.
    ''' </summary>
    Public WithEvents client As IScsServiceClient

    Public NoSetIO As Boolean

    Public NoSetIOCounter As Integer

    ''' <summary>
    ''' This is a constant of 5 shared by all holders, while NoSetIO and NoSetIOCounter beside it
    ''' are held per instance.
    ''' </summary>
    Public Const MAX_SETIO_ERRORS As Short = 5

    Public sPortNumber As String = "COM1"

    Public Capabilities As Integer

    Public ipaddress As String = ""

    ''' <summary>
    ''' Runs on the service client's Disconnected event. It is Overridable, so a derived holder can
    ''' replace this cleanup.
    ''' </summary>
    Protected Overridable Sub client_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles client.Disconnected
        ' Logged as Info before any cleanup, naming the plugin, its ID and its instance.
        Global_Utils.WriteMon("Info", $"Plugin {PluginName} with ID: {PluginId} and Instance: {InstanceName} has disconnected", "", 0, "HomeSeer", 0, True)
        Dim counter As Integer = 0

        ' Links registered under this name and instance are dropped before the holder entry itself
        ' is looked up.
        HSCoreEvents.UnregisterPluginLinks(PluginName, InstanceName)

        ' Count is re-read on every pass. Indexed access through Values(counter) is wrapped, so a
        ' failing read makes the slot count as empty instead of ending the handler.
        While counter < PluginUtil.IOobjs.Count
            Dim plugHolder As AbstractPluginHolder
            Try
                plugHolder = PluginUtil.IOobjs.Values(counter)
            Catch ex As Exception
                plugHolder = Nothing
            End Try

            If plugHolder IsNot Nothing Then
                ' And, not AndAlso, so both comparisons run. For example, a PluginName of
                ' "MyPlugin" matches an entry named "MYPLUGIN" that has the same instance name.
                If plugHolder.PluginName.ToLower = PluginName.ToLower And plugHolder.InstanceName.ToLower = InstanceName.ToLower Then
                    ' A remote match is removed and the handler returns, so at most one remote
                    ' entry goes per disconnect and no later index shift matters. A local match is
                    ' cleared and the scan continues, so every matching local entry is cleared.
                    If plugHolder.IsRemotePlugin Then
                        PluginUtil.IOobjs.RemoveAt(counter)
                        Return
                    Else
                        plugHolder.ClearInterface()
                    End If

                End If
            End If

            ' Reached only when nothing was removed, so incrementing here skips no entry.
            counter += 1
        End While
    End Sub
End Class
