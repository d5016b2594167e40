Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging

Imports HomeSeerUtil.Devices.Util
Namespace Util.Devices
Public Module Graphics

#Region "Legacy clsVGPair Check"

    ''' <summary>
    ''' Checks if legacy ClsVsPairs exist or if legacy ClsVgPairs exist
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns>True if legacy ClsVsPairs exist or if legacy ClsVgPairs exist - otherwise false</returns>
    Public Function HasLegacyGraphics(Dv As Classes.DeviceClass) As Boolean
        ' Status-type VSPairs count as graphics too, because they become StatusGraphics below.
        Return If(Dv.VSPairs?.CountStatus > 0, False) OrElse If(Dv.VGPairs?.Count > 0, False)
    End Function

#End Region

#Region "Public - Get helper functions for StatusGraphics"

    ''' <summary>
    ''' Determines whether a device has StatusGraphics
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function HasGraphics(Dv As Classes.DeviceClass) As Boolean
        Dim statusGraphics As List(Of StatusGraphic) = GetStatusGraphicCollection(Dv)
        Return statusGraphics.Count > 0
    End Function

    ''' <summary>
    ''' Returns a list of HomeSeer type StatusGraphics for the device, built from its legacy VSPairs and VGPairs.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
   Public Function GetStatusGraphicCollection(Dv As Classes.DeviceClass) As List(Of StatusGraphic)
        ' get the list of HS3 StatusGraphics
        Dim statusGraphicCollection As New List(Of StatusGraphic)
        'first get the status graphics
        Dim vgPairs As HomeSeerAPI.VSVGPairs.VGPair() = Dv?.VGPairs?.GetAllPairs()
        Dim vsPairs As HomeSeerAPI.VSVGPairs.VSPair() = Dv?.Vspairs?.GetAllPairs()
        ' then the status pairs
        Dim statusControlGraphics As New List(Of StatusGraphic)
        Dim statusOnlyGraphics As New List(Of StatusGraphic)
        If vsPairs IsNot Nothing Then
            For Each statusPair As HomeSeerAPI.VSVGPairs.VSPair In vsPairs
                ' Status-type and both-type pairs are used here; control-only pairs go through
                ' Controls.GetStatusControlCollection.
                If statusPair.ControlStatus = HomeSeerAPI.ePairStatusControl.Control Then Continue For
                statusControlGraphics.Add(statusPair.ToStatusGraphic())
            Next
        End If
        ' then the status-only graphics
        If vgPairs IsNot Nothing Then
            For Each graphicPair As HomeSeerAPI.VSVGPairs.VGPair In vgPairs
                ' An invalid VGPair is logged and dropped without aborting the rest.
                Try
                    statusOnlyGraphics.Add(graphicPair.ToStatusGraphic())
                Catch ex As Exception

                    WriteMon(ELogType.Warning, "HomeSeer", $"Device {Global_Utils.DeviceName(Dv.HSRef)} has an invalid graphics pair and it is being ignored: {ex.Message}")

                End Try
            Next
        End If

        ' prep lists for legacy conversion
        statusControlGraphics.Sort(Function(x, y) x.GetTargetValue().CompareTo(y.GetTargetValue()))
        ' Both lists must be sorted ascending for the merge below, which only ever looks at the
        ' first item of each list.
        statusOnlyGraphics.Sort(Function(x, y) x.GetTargetValue().CompareTo(y.GetTargetValue()))

        ' Every pass either removes a head item or moves a head's range start past the other
        ' head's value, so the loop always ends.
        While statusControlGraphics.Count > 0 OrElse statusOnlyGraphics.Count > 0
            'first, if either list is empty, finish processing the other list (continue progressing as with legacy version
            If statusControlGraphics.Count = 0 Then
                'process remainder of status only graphics
                statusGraphicCollection.AddRange(statusOnlyGraphics)
                statusOnlyGraphics.Clear()
                Exit While
            End If
            If statusOnlyGraphics.Count = 0 Then
                'process remainder of status graphic graphics
                statusGraphicCollection.AddRange(statusControlGraphics)
                statusControlGraphics.Clear()
                Exit While
            End If
            'proceed as with legacy: grab first items in each list, check for match, increment as appropriate
            Dim statusOnlyGraphic = statusOnlyGraphics(0)
            Dim statusControlGraphic = statusControlGraphics(0)
            ' Values within 0.001 count as equal. The same 0.001 step is used below to split
            ' ranges so that output entries do not overlap.
            If Math.Abs(statusControlGraphic.GetTargetValue() - statusOnlyGraphic.GetTargetValue()) < 0.001 Then
                'values match
                'case 1: both are single values (no range)
                If statusControlGraphic.IsRange = False AndAlso statusOnlyGraphic.IsRange = False Then
                    'use label from g/sCPair
                    statusOnlyGraphic.Label = statusControlGraphic.Label
                    'return sOGP
                    statusGraphicCollection.Add(statusOnlyGraphic)
                    'increment both values
                    statusOnlyGraphics.RemoveAt(0)
                    statusControlGraphics.RemoveAt(0)
                    Continue While
                End If
                'case 2: gSCPair is single value, sOGP is a range - need to increment sOGP min here
                If statusControlGraphic.IsRange = False AndAlso statusOnlyGraphic.IsRange = True Then
                    ' Example: control value 5 and status-only range 5 to 10. Emits 5 with the
                    ' range's image, and the range continues at 5.001.
                    statusControlGraphic.Graphic = statusOnlyGraphic.Graphic 'first element of range takes the graphic, second takes no graphic
                    statusGraphicCollection.Add(statusControlGraphic)
                    statusControlGraphics.RemoveAt(0)
                    statusOnlyGraphic.RangeMin += 0.001
                    Continue While
                End If
                'case 3: gSCPair is range, sOGP is single value - need to increment gSCPair min here
                If statusControlGraphic.IsRange = True AndAlso statusOnlyGraphic.IsRange = False Then
                    ' Example: control range 5 to 10 and status-only value 5. Emits 5 with the
                    ' control label, and the control continues at 5.001.
                    statusOnlyGraphic.Label = statusControlGraphic.Label
                    statusGraphicCollection.Add(statusOnlyGraphic)
                    statusOnlyGraphics.RemoveAt(0)
                    statusControlGraphic.RangeMin = statusControlGraphic.RangeMin + 0.001
                    Continue While
                End If
                'case 4: both  ranges - if the max are the same, increment both mins to next value and return sOGP, otherwise increment the graphic with the interior max
                If Math.Abs(statusControlGraphic.RangeMax - statusOnlyGraphic.RangeMax) < 0.001 Then
                    statusOnlyGraphic.Label = statusControlGraphic.Label
                    statusGraphicCollection.Add(statusOnlyGraphic)
                    'increment both values
                    statusOnlyGraphics.RemoveAt(0)
                    statusControlGraphics.RemoveAt(0)
                    Continue While
                Else
                    ' Example: both start at 0, control ends at 5, status-only ends at 10. Emits
                    ' the control with the status-only image, and the status-only range resumes at
                    ' 5.001.
                    If statusControlGraphic.RangeMax < statusOnlyGraphic.RangeMax Then
                        statusControlGraphic.Graphic = statusOnlyGraphic.Graphic
                        statusGraphicCollection.Add(statusControlGraphic)
                        statusControlGraphics.RemoveAt(0)
                        statusOnlyGraphic.RangeMin = statusControlGraphic.RangeMax + 0.001
                        Continue While
                    Else
                        statusOnlyGraphic.Label = statusControlGraphic.Label
                        statusGraphicCollection.Add(statusOnlyGraphic)
                        statusOnlyGraphics.RemoveAt(0)
                        statusControlGraphic.RangeMin = statusOnlyGraphic.RangeMax + 0.001
                        Continue While
                    End If
                End If
            End If
            'Note codesniffer will consider the following two blocks identical but they are not - values to the If condition differ but code represents opposite results
            If statusControlGraphic.GetTargetValue() < statusOnlyGraphic.GetTargetValue() Then
                If statusControlGraphic.IsRange = False Then
                    'in this case, if the value is single, add the status control graphic and increment its list
                    statusGraphicCollection.Add(statusControlGraphic)
                    statusControlGraphics.RemoveAt(0)
                    Continue While
                Else
                    ' The control range ends before the status-only value, so it is emitted whole.
                    If statusControlGraphic.RangeMax < statusOnlyGraphic.GetTargetValue() Then
                        statusGraphicCollection.Add(statusControlGraphic)
                        statusControlGraphics.RemoveAt(0)
                        Continue While
                    Else
                        'increment statuscontrol graphic max
                        Dim statusControlGraphicClone As StatusGraphic = statusControlGraphic.Clone()
                        statusControlGraphicClone.RangeMax = statusOnlyGraphic.GetTargetValue() - 0.001
                        statusGraphicCollection.Add(statusControlGraphicClone)
                        ' When only the status-only value itself remains, it becomes a single
                        ' value so the single-value cases handle it.
                        If Math.Abs(statusControlGraphic.RangeMax - statusOnlyGraphic.GetTargetValue()) < 0.001 Then
                            statusControlGraphic.IsRange = False
                            statusControlGraphic.Value = statusOnlyGraphic.GetTargetValue()
                            statusControlGraphic.TargetRange = New ValueRange(0, 0)
                        Else
                            statusControlGraphic.RangeMin = statusOnlyGraphic.GetTargetValue()
                        End If
                    End If
                End If
            Else
                ' This branch mirrors the one above, with the roles of the two lists swapped.
                If statusOnlyGraphic.IsRange = False Then
                    statusGraphicCollection.Add(statusOnlyGraphic)
                    statusOnlyGraphics.RemoveAt(0)
                Else
                    If statusOnlyGraphic.RangeMax < statusControlGraphic.GetTargetValue() Then
                        statusGraphicCollection.Add(statusOnlyGraphic)
                        statusOnlyGraphics.RemoveAt(0)
                    Else
                        'increment statusonlygraphic max
                        Dim clone As StatusGraphic = statusOnlyGraphic.Clone()
                        clone.RangeMax = statusControlGraphic.GetTargetValue( ) - 0.001
                        statusGraphicCollection.Add(clone)
                        If Math.Abs(statusOnlyGraphic.RangeMax - statusControlGraphic.GetTargetValue()) < 0.001 Then
                            statusOnlyGraphic.IsRange = False
                            statusOnlyGraphic.Value = statusControlGraphic.GetTargetValue()
                            statusOnlyGraphic.TargetRange = New ValueRange(0, 0)
                        Else
                            statusOnlyGraphic.RangeMin = statusControlGraphic.GetTargetValue( )
                        End If
                    End If
                End If
            End If
        End While
        Return statusGraphicCollection
    End Function

#End Region

#Region "Legacy conversion helpers"

    ''' <summary>
    ''' Gets a clsVGPairs object from the CoreDevice.
    ''' </summary>
    ''' <returns></returns>
    ''' <exception cref="Exception"></exception>
    Public Function GetLegacyVgPairs(cdi As HomeSeerUtil.Devices.CoreDeviceItem) As Classes.clsVGPairs
        ' Attempt to get legacy object as a first step
        Try
            ' A stored blob wins over rebuilding. A decode failure is logged and falls through.
            If Not String.IsNullOrWhiteSpace(cdi.LegacyClsVgPairBlob) Then
                Return HomeSeerUtil.Util.DataEncoding.FromBase64String(Of Classes.clsVGPairs)(cdi.LegacyClsVgPairBlob)
            End If

        Catch ex As Exception
            WriteMon(ELogType.Warning, "HomeSeer", $"Error while converting StatusGraphics to clsVGPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
        End Try

        Dim statusGraphics = New Classes.clsVGPairs()
        Dim legacy = cdi.StatusGraphics?.ToLegacyVgPairs()
        If legacy Is Nothing OrElse legacy.Count <= 0 Then Return statusGraphics
        ' Any failure returns an empty clsVGPairs rather than a partial set.
        Try
            For Each g As HomeSeerAPI.VSVGPairs.VGPair In legacy
                statusGraphics.SetValue(g)
            Next
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting StatusGraphicCollection to clsVGPairs - {ex.Message}")
            Return New Classes.clsVGPairs()
        End Try
        Return statusGraphics
    End Function

#End Region

#Region "Get helper functions for Graphics and Graphics"

    ''' <summary>
    ''' Gets the number of VGPairs.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function GetVgPairCount(Dv As Classes.DeviceClass) As Integer
        Dim vgPairs = Dv.VGPairs
        ' A device with no VGPairs counts as 0.
        Return If(vgPairs Is Nothing, 0, vgPairs.Count)
    End Function

#End Region

End Module
End Namespace
