' Stands in for the maker's HomeSeerUtil library, which cannot be had here.
Imports System.Runtime.CompilerServices
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs

Namespace Global.HomeSeerUtil.Devices

    ''' <summary>
    ''' A device as the server stores it: its controls and graphics, and the legacy pair lists it
    ''' was made from, kept as base64 text.
    ''' </summary>
    Public Class CoreDeviceItem
        Public Property Ref As Integer
        Public Property Name As String = ""
        Public Property LegacyClsVsPairBlob As String
        Public Property LegacyClsVgPairBlob As String
        Public Property StatusControls As StatusControlCollection
        Public Property StatusGraphics As StatusGraphicCollection
    End Class

End Namespace

Namespace Global.HomeSeerUtil.Devices.Util

    ''' <summary>
    ''' Legacy value/status pairs to controls and back, and legacy controls to control events.
    ''' </summary>
    Public Module Controls

        Public Function ToControlEvent(control As CAPI.CAPIControl) As ControlEvent
            Return New ControlEvent With {
                .TargetRef = control.Ref,
                .CCIndex = control.CCIndex,
                .Label = control.Label,
                .ControlValue = control.ControlValue,
                .ControlType = control.ControlType,
                .ControlUse = CType(control.ControlUse, EControlUse),
                .ControlStrings = control.ControlStringList
            }
        End Function

        <Extension()>
        Public Function ToStatusControl(pair As VSPair) As StatusControl
            Dim c As New StatusControl With {
                .Label = pair.Status,
                .ControlType = pair.Render,
                .ControlUse = CType(pair.ControlUse, EControlUse),
                .TargetValue = pair.Value,
                .IsRange = pair.PairType = VSVGPairType.Range,
                .TargetRange = Graphics.RangeOf(pair),
                .Location = pair.Render_Location,
                .ButtonImage = pair.PairButtonImage,
                .ButtonImageType = pair.PairButtonImageType,
                .ControlStates = If(pair.StringList Is Nothing, Nothing, New List(Of String)(pair.StringList))
            }
            c.AlsoStatus = pair.ControlStatus = ePairStatusControl.Both
            Return c
        End Function

        <Extension()>
        Public Function ToLegacyVsPair(control As StatusControl) As VSPair
            Dim pair As New VSPair(If(control.AlsoStatus, ePairStatusControl.Both, ePairStatusControl.Control)) With {
                .Status = control.Label,
                .Render = control.ControlType,
                .ControlUse = CType(control.ControlUse, ePairControlUse),
                .Value = control.TargetValue,
                .PairType = If(control.IsRange, VSVGPairType.Range, VSVGPairType.SingleValue),
                .Render_Location = control.Location,
                .PairButtonImage = control.ButtonImage,
                .PairButtonImageType = control.ButtonImageType,
                .StringList = control.ControlStates?.ToArray()
            }
            Graphics.SetRange(pair, control.TargetRange)
            Return pair
        End Function

    End Module

    ''' <summary>
    ''' Legacy value/status and value/graphic pairs to status graphics and back.
    ''' </summary>
    Public Module Graphics

        <Extension()>
        Public Function ToStatusGraphic(pair As VSPair) As StatusGraphic
            Return New StatusGraphic With {
                .Label = pair.Status,
                .Value = pair.Value,
                .IsRange = pair.PairType = VSVGPairType.Range,
                .TargetRange = RangeOf(pair),
                .ControlUse = CType(pair.ControlUse, EControlUse)
            }
        End Function

        ''' <summary>
        ''' A graphic pair carries no text, so its range shows no value.
        ''' </summary>
        <Extension()>
        Public Function ToStatusGraphic(pair As VGPair) As StatusGraphic
            If pair.PairType = VSVGPairType.Range AndAlso pair.RangeStart > pair.RangeEnd Then
                Throw New ArgumentException($"range start {pair.RangeStart} is above range end {pair.RangeEnd}")
            End If
            Return New StatusGraphic With {
                .Graphic = pair.Graphic,
                .Value = pair.Value,
                .IsRange = pair.PairType = VSVGPairType.Range,
                .TargetRange = New ValueRange(pair.RangeStart, pair.RangeEnd) With {.ShowValue = False}
            }
        End Function

        ''' <summary>
        ''' A value/graphic pair for each status graphic that has a graphic.
        ''' </summary>
        <Extension()>
        Public Function ToLegacyVgPairs(graphics As StatusGraphicCollection) As List(Of VGPair)
            Dim pairs As New List(Of VGPair)
            For Each g As StatusGraphic In graphics.Values
                If String.IsNullOrEmpty(g.Graphic) Then Continue For
                pairs.Add(New VGPair With {
                    .PairType = If(g.IsRange, VSVGPairType.Range, VSVGPairType.SingleValue),
                    .Value = g.Value,
                    .RangeStart = g.RangeMin,
                    .RangeEnd = g.RangeMax,
                    .Graphic = g.Graphic
                })
            Next
            Return pairs
        End Function

        ''' <summary>
        ''' A status-only value/status pair for each status graphic that has text to show.
        ''' </summary>
        <Extension()>
        Public Function ToStatusOnlyVsPairs(graphics As StatusGraphicCollection) As List(Of VSPair)
            Dim pairs As New List(Of VSPair)
            For Each g As StatusGraphic In graphics.Values
                Dim r As ValueRange = g.TargetRange
                Dim hasText As Boolean = Not String.IsNullOrEmpty(g.Label) OrElse
                    (g.IsRange AndAlso (r.ShowValue OrElse Not String.IsNullOrEmpty(r.Prefix) OrElse Not String.IsNullOrEmpty(r.Suffix)))
                If Not hasText Then Continue For
                Dim pair As New VSPair(ePairStatusControl.Status) With {
                    .Status = g.Label,
                    .Value = g.Value,
                    .PairType = If(g.IsRange, VSVGPairType.Range, VSVGPairType.SingleValue),
                    .ControlUse = CType(g.ControlUse, ePairControlUse)
                }
                SetRange(pair, r)
                pairs.Add(pair)
            Next
            Return pairs
        End Function

        Friend Function RangeOf(pair As VSPair) As ValueRange
            Return New ValueRange(pair.RangeStart, pair.RangeEnd) With {
                .DecimalPlaces = pair.RangeStatusDecimals,
                .Prefix = pair.RangeStatusPrefix,
                .Suffix = pair.RangeStatusSuffix,
                .Divisor = pair.RangeStatusDivisor,
                .Offset = pair.ValueOffset,
                .ShowValue = pair.IncludeValues,
                .HasScale = pair.HasScale
            }
        End Function

        Friend Sub SetRange(pair As VSPair, range As ValueRange)
            If range Is Nothing Then Return
            pair.RangeStart = range.Min
            pair.RangeEnd = range.Max
            pair.RangeStatusDecimals = range.DecimalPlaces
            pair.RangeStatusPrefix = range.Prefix
            pair.RangeStatusSuffix = range.Suffix
            pair.RangeStatusDivisor = range.Divisor
            pair.ValueOffset = range.Offset
            pair.IncludeValues = range.ShowValue
            pair.HasScale = range.HasScale
        End Sub

    End Module

    Public Module PlugExtraDataUtil

        <Extension()>
        Public Function ToModernType(data As HomeSeerAPI.PlugExtraData.clsPlugExtraData) As HomeSeer.PluginSdk.Devices.PlugExtraData
            Dim m As New HomeSeer.PluginSdk.Devices.PlugExtraData
            If data Is Nothing Then Return m
            If data.NamedData IsNot Nothing Then m.NamedData = New Dictionary(Of String, Object)(data.NamedData)
            If data.UnNamedData IsNot Nothing Then m.UnNamedData = New List(Of Object)(data.UnNamedData)
            Return m
        End Function

    End Module

End Namespace
