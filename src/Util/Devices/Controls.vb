Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerUtil.Devices.Util

Namespace Util.Devices
Public Module Controls


#Region "Legacy clsVSPair Check"

    Public Function HasLegacyControlPairs(dv As Classes.DeviceClass) As Boolean
        ' With no VSPairs the comparison yields Nothing, and If(..., False) turns that into False.
        Return If(dv.VSPairs?.CountControl > 0, False)
    End Function

#End Region

#Region "Public - Get helper functions for StatusControls"

    ''' <summary>
    ''' Determines whether a device has StatusControls
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function HasControls(Dv As Classes.DeviceClass) As Boolean
        ' Status-only pairs are left out, so a device with only status pairs returns False.
        Dim statusControls As List(Of StatusControl) = GetStatusControlCollection(Dv)
        Return statusControls.Count > 0
    End Function

    ''' <summary>
    ''' Returns a list of HomeSeer type StatusControls for the device, built from its legacy VSPairs.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function GetStatusControlCollection(dv As Classes.DeviceClass) As List(Of StatusControl)
        ' grab legacy clsVSPair list from Core device
        Dim vsPairs As HomeSeerAPI.VSVGPairs.VSPair() = dv.VSPairs?.GetAllPairs()

        ' if the status controls are null, return a new list
        If vsPairs Is Nothing Then Return New List(Of StatusControl)
        ' grab list of HS3 type StatusControls for return
        Dim statusControlCollection = New List(Of StatusControl)
        For Each pair As HomeSeerAPI.VSVGPairs.VSPair In vsPairs
            ' Status-only pairs are not controls; Graphics.GetStatusGraphicCollection turns them
            ' into graphics instead.
            If pair.ControlStatus = HomeSeerAPI.ePairStatusControl.Status Then Continue For
            statusControlCollection.Add(pair.ToStatusControl())
        Next
        Return statusControlCollection
    End Function

#End Region

#Region "Legacy conversion helpers"

    ''' <summary>
    ''' Converts a StatusControlCollection to a clsVSPairs object.
    ''' </summary>
    ''' <returns></returns>
    ''' <exception cref="Exception"></exception>
    <Obsolete("This uses the CoreDeviceItem which has yet to be tested")>
    Friend Function GetLegacyVsPairs(cdi As HomeSeerUtil.Devices.CoreDeviceItem) As Classes.clsVSPairs
        ' Attempt to get legacy object as a first step
        Try
            ' A stored blob wins over rebuilding from StatusControls. A decode failure is logged
            ' and falls through to the rebuild below.
            If Not String.IsNullOrWhiteSpace(cdi.LegacyClsVsPairBlob) Then
                Return HomeSeerUtil.Util.DataEncoding.FromBase64String(Of Classes.clsVSPairs)(cdi.LegacyClsVsPairBlob)
            End If
        Catch ex As Exception
            WriteMon(ELogType.Warning, "HomeSeer", $"Error while converting StatusControls to clsVSPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
        End Try

        ' get the list of HS3 Status Controls
        Dim statusControls = If(cdi.StatusControls Is Nothing, Nothing, ToLegacyVsPairs(cdi.StatusControls))
        ' add the status only values to the legacy control pairs
        Dim statusOnlyVsPairs = cdi.StatusGraphics?.ToStatusOnlyVsPairs()
        If statusOnlyVsPairs Is Nothing OrElse statusOnlyVsPairs.Count <= 0 Then Return statusControls
        If statusControls Is Nothing Then statusControls = New Classes.clsVSPairs()
        ' Status-only pairs are added on top of the converted control pairs. Each failure is
        ' logged and skipped so the rest still get added.
        For Each statusOnlyVsPair In statusOnlyVsPairs
            Try
                statusControls.SetValue(statusOnlyVsPair)
            Catch ex As Exception
                WriteMon(ELogType.Warning, "HomeSeer",
                         $"Error while adding status only StatusControl - {statusOnlyVsPair.Status} ({statusOnlyVsPair.Value}) - to clsVSPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
            End Try
        Next
        Return statusControls
    End Function

    Friend Function ToLegacyVsPairs(controlCollection As StatusControlCollection) As Classes.clsVSPairs
        Dim statusControlCollection = New Classes.clsVSPairs()
        ' Any failure, including a null collection reaching the loop, returns an empty clsVSPairs
        ' rather than a partial one.
        If controlCollection?.Count <= 0 Then Return statusControlCollection
        Try
            For Each c As StatusControl In controlCollection.Values
                statusControlCollection.SetValue(c.ToLegacyVsPair())
            Next
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting StatusControlCollection to clsVSPair - {ex.Message}")
            Return New Classes.clsVSPairs()
        End Try
        Return statusControlCollection
    End Function

#End Region

#Region "Get helper functions for Controls and Graphics"

    ''' <summary>
    ''' Gets the number of VSPairs.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function GetVsPairCount(Dv As Classes.DeviceClass) As Integer
        Dim vsPairs = Dv.VSPairs
        ' A device with no VSPairs counts as 0.
        Return If(vsPairs Is Nothing, 0, vsPairs.Count)
    End Function

    ''' <summary>
    ''' Gets the number of status-only VSPairs. Examples include the old disabled Status Control which prevented the status from being triggered, TriStateSwitch etc.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function GetStatusOnlyVsPairCount(Dv As Classes.DeviceClass) As Integer
        Dim vsPairs = Dv.VSPairs
        ' Counts only status-only pairs, so this is 0 when VSPairs is missing.
        Return If(vsPairs Is Nothing, 0, vsPairs.CountStatusOnly)
    End Function

#End Region

End Module
End Namespace
