Imports Scheduler.Classes
Imports HomeSeerUtil.Devices.Util
Module CAPICode
#Region "Implementation Details"

    ''--------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' CAPIControlHandler is called by the CAPI class so that HomeSeer can control a device.  This 
    ''' routine handles parsing the request and makes calls to the other CAPI/API functions for any 
    ''' needed functionality more complex than simply changing a status.
    ''' </summary>
    ''' <param name="CCInfo">Structure containing details about the control requested</param>
    ''' <returns>CAPIControlResponse value.</returns>
    ''--------------------------------------------------------------------------------------------------
    ''' 
    Public Function CAPIControlHandler(ByVal CCInfo As HomeSeerAPI.CAPI.CAPIControl) As HomeSeerAPI.CAPI.CAPIControlResponse
        ' A null request reports All_Success without calling ControlDevice, the same result the
        ' array overload gives for a null or empty batch.
        If CCInfo Is Nothing Then Return HomeSeerAPI.CAPI.CAPIControlResponse.All_Success
        ' VB array bounds are upper bounds, so CCArray(0) holds exactly one element.
        Dim CCArray(0) As HomeSeerAPI.CAPI.CAPIControl
        CCArray(0) = CCInfo
        Return CAPIControlHandler(CCArray)
    End Function

    Public Function CAPIControlHandler(ByVal CCInfo() As HomeSeerAPI.CAPI.CAPIControl) As HomeSeerAPI.CAPI.CAPIControlResponse
        If CCInfo Is Nothing Then Return HomeSeerAPI.CAPI.CAPIControlResponse.All_Success
        ' An empty batch returns here without ControlDevice being called at all.
        If Linq.Enumerable.Count(CCInfo) < 1 Then Return HomeSeerAPI.CAPI.CAPIControlResponse.All_Success

        Dim ccCalls As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        ' Assigning Nothing to an Integer gives 0, so both counters start at zero.
        Dim sCounter As Integer = Nothing
        Dim uCounter As Object = Nothing
        Dim devNotFoundCount As Integer = Nothing
        Dim dv As DeviceClass = Nothing
        Dim validCCInfo As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        Dim tCCInfo As HomeSeerAPI.CAPI.CAPIControl = Nothing

        For Each tCCInfo In CCInfo
            If tCCInfo Is Nothing Then
                devNotFoundCount += 1
            Else
                validCCInfo.Add(tCCInfo)
            End If
        Next
        ' sCounter counts only the non-null entries; the null ones were already added to
        ' devNotFoundCount above.
        sCounter = validCCInfo.Count()

        For Each tCCInfo In validCCInfo
            'Do a device ref check
            If tCCInfo Is Nothing Then Continue For
            ' Refs below 1 can never match a device, so they count as not found without a lookup.
            If tCCInfo.Ref < 1 Then
                devNotFoundCount += 1
                Continue For
            End If


            dv = Nothing
            ' A lookup that throws is treated the same as a missing device, so one bad ref cannot
            ' abort the rest of the batch.
            Try
                dv = GetDeviceByRef(tCCInfo.Ref)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then
                devNotFoundCount += 1
                Continue For
            End If

            ' Only entries whose device exists are forwarded, in the order they arrived.
            ccCalls.Add(tCCInfo)
        Next

        'Go through the validated calls and send the batch to HSCoreEvents for handling.
        ControlDevice(ccCalls, True, "CAPI Control Handler")

        ' This check comes before the failure counts, so a batch with no non-null entries reports
        ' Indeterminate. By then the batch has already been sent to ControlDevice, possibly empty.
        If sCounter = 0 Then Return HomeSeerAPI.CAPI.CAPIControlResponse.Indeterminate

        'check to see if devices were not found
        If devNotFoundCount > 0 Then
            ' All_Failed only when no entry reached ControlDevice. Any other nonzero count
            ' reports Some_Failed.
            If ccCalls.Count = 0 Then
                Return HomeSeerAPI.CAPI.CAPIControlResponse.All_Failed
            Else
                Return HomeSeerAPI.CAPI.CAPIControlResponse.Some_Failed
            End If
        End If

        'all devices were found
        Return HomeSeerAPI.CAPI.CAPIControlResponse.All_Success

    End Function

    ''--------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' CAPIGetStatus returns a status structure for the HTML used by HS for eventual display on the
    ''' web client.  This spots checks to see if there is a graphic tag within the string returned and
    ''' parses out the name of the graphic for the image file entry so it can be searched within HS to
    ''' display an image.  For the verbose duplication only, otherwise do not use.
    ''' </summary>
    ''' <param name="dvRef">The device ref that is being asked for status</param>
    ''' <returns>A fully holstered HomeSeerAPI.CAPIStatus</returns>
    ''--------------------------------------------------------------------------------------------------
    ''' 
    <Obsolete("Use Util.Devices.Status.GetCapiStatus() instead")>
    Public Function CAPIGetStatus(ByVal dvRef As Integer) As HomeSeerAPI.CAPI.CAPIStatus
        ''Thread Access
        Dim dv As DeviceClass = Nothing

        ' Refs below 1 get an empty CAPIStatus without a list lookup.
        If dvRef < 1 Then Return New HomeSeerAPI.CAPI.CAPIStatus

        Try
            ' The device list is keyed by "K" plus the ref, so ref 42 is stored under "K42". A
            ' missing key or a value that is not a DeviceClass ends in the empty status below.
            dv = CType(DeviceListSL("K" & dvRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Return New HomeSeerAPI.CAPI.CAPIStatus

        Return Util.Devices.Status.GetCapiStatus(dv)
    End Function

    ''--------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' CAPIGetStatus returns a status structure for the HTML used by HS for eventual display on the
    ''' web client.  This spots checks to see if there is a graphic tag within the string returned and
    ''' parses out the name of the graphic for the image file entry so it can be searched within HS to
    ''' display an image.
    ''' </summary>
    ''' <param name="dv">The device reference that is being asked for status (thread access)</param>
    ''' <returns>A fully holstered HomeSeerAPI.CAPIStatus</returns>
    ''--------------------------------------------------------------------------------------------------
    '''
    <Obsolete("Use Util.Devices.Status.GetCapiStatus() instead")>
    Public Function CAPIGetStatus(ByRef dv As DeviceClass) As HomeSeerAPI.CAPI.CAPIStatus
        ''Thread access
        Dim tstring As String = ""
        Dim StringHTML As String = ""
        Dim StringFinal As String = ""
        Dim lStatus As New HomeSeerAPI.CAPI.CAPIStatus

        ' The default class is set before the null check, so even a null device returns
        ' "tablecelldefault".
        lStatus.ClassName = "tablecelldefault"
        If dv Is Nothing Then Return lStatus

        Dim pcu As HomeSeerAPI.ePairControlUse = HomeSeerAPI.ePairControlUse.Not_Specified
        StringHTML = dv.HSdevString 'set to device string (needed to process .gif and html in the value strings
        If StringHTML Is Nothing Then StringHTML = ""

        lStatus.Value = dv.HSdevValue
        Try
            ' An invalid value returns at once with the fixed unknown image. The control-use class
            ' and the NO_GRAPHICS_DISPLAY clearing further down are never applied to it.
            If dv.InvalidValue Then
                lStatus.ClassName = "tablecellunknown"
                lStatus.Status = "Unknown"
                lStatus.StatusHTML = "Unknown"
                lStatus.ImageFile = "/images/HomeSeer/status/unknown.png"
                Return lStatus
            End If

            ' use the Control Use value for the class name, this will allow clearer distinctions
            ' instead of trying to figure out the class based on the status string
            pcu = dv.VSPairs.GetControlUse(dv.HSdevValue)
            ' Control uses other than on, alternate on, off and dim keep "tablecelldefault".
            Select Case pcu
                Case HomeSeerAPI.ePairControlUse._On, HomeSeerAPI.ePairControlUse._On_Alternate
                    lStatus.ClassName = "tablecellon"
                Case HomeSeerAPI.ePairControlUse._Off
                    lStatus.ClassName = "tablecelloff"
                Case HomeSeerAPI.ePairControlUse._Dim
                    lStatus.ClassName = "tablecelldim"
            End Select

            'Start dv.MISC check, the status is only built if the device does not suppress its status display
            tstring = StringHTML
            If tstring Is Nothing Then tstring = ""
            ' With NO_STATUS_DISPLAY, Status and StatusHTML stay unset here and become empty
            ' strings below. The image then comes only from the VG graphic lookup.
            If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_STATUS_DISPLAY) Then
            Else
                ' A non-blank device string wins over any pair text and replaces the control-use
                ' class with "tablecellcustom".
                If Not String.IsNullOrWhiteSpace(tstring) Then
                    lStatus.ClassName = "tablecellcustom"
                    lStatus.StatusHTML = tstring
                    ' "<br>" is turned into a line break before the HTML is stripped, so the plain
                    ' text keeps its line breaks.
                    lStatus.Status = StripHTML(tstring.Replace("<br>", vbCrLf), True)
                Else
                    Dim vscount As Integer? = dv.VSPairs?.CountStatus
                    Dim vgcount As Integer? = dv.VGPairs?.Count
                    Dim processed = False

                    ' CountStatus counts only status pairs. Version 4 devices get a second pass
                    ' below using the full pair count.
                    If vscount.HasValue AndAlso vscount.Value > 0 Then
                        tstring = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        If tstring Is Nothing Then tstring = ""
                        ' A leading "~" is dropped from the pair string before it is stored.
                        If tstring.StartsWith("~") Then tstring = tstring.Substring(1)

                        lStatus.StatusHTML = tstring
                        lStatus.Status = StripHTML(tstring.Replace("<br>", vbCrLf), True)
                        processed = True
                    End If

                    ' On version 4 devices a VG graphic label, when one is found, overrides any
                    ' text already set from the VS pairs.
                    If dv.Version >= 4 Then
                        vscount = dv.VSPairs?.Count
                        If Not processed AndAlso vscount.HasValue AndAlso vscount.Value > 0 Then
                            tstring = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                            If tstring Is Nothing Then tstring = ""
                            If tstring.StartsWith("~") Then tstring = tstring.Substring(1)

                            lStatus.StatusHTML = tstring
                            lStatus.Status = StripHTML(tstring.Replace("<br>", vbCrLf), True)
                            processed = True
                        End If

                        If vgcount.HasValue AndAlso vgcount.Value > 0 Then
                            Dim vgPair As HomeSeerAPI.VSVGPairs.VGPair = dv.VGPairs.GetPairByValue(dv.HSdevValue)
                            Dim statGraphic = vgPair?.ToStatusGraphic()
                            If statGraphic IsNot Nothing Then
                                Dim strval As String = Nothing
                                If statGraphic.TryGetLabelForValue(strval, dv.HSdevValue, dv.HSAdditionalDisplayData) Then
                                    ' If the label comes back Nothing, the earlier text in tstring
                                    ' is reused.
                                    If strval IsNot Nothing Then tstring = strval

                                    lStatus.StatusHTML = tstring
                                    lStatus.Status = StripHTML(tstring.Replace("<br>", vbCrLf), True)
                                    processed = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            'End code to check dv.MISC

            If lStatus.StatusHTML Is Nothing Then lStatus.StatusHTML = ""
            If lStatus.Status Is Nothing Then lStatus.Status = ""

            tstring = lStatus.StatusHTML
            If tstring Is Nothing Then tstring = ""
            ' The image search runs only when there is some status text; blank text falls to the
            ' VG graphic branch.
            If Not String.IsNullOrEmpty(tstring.Trim) Then
                ' this will handle the cases when they build a complex status graphic themselves, it needs
                ' to be just the file name so it can be detected as a user defined status graphic in HS.GetImgFromStatus
                StringFinal = Replace(tstring.Trim, " ", "").ToLower & ".gif"
                ' StringFinal is already lowercased, so "<IMG" is also detected here.
                If InStr(1, StringFinal, "<img") = 0 Then
                    ' A VG graphic for the current value takes precedence over any file found on
                    ' disk.
                    lStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                    If lStatus.ImageFile Is Nothing Then lStatus.ImageFile = ""
                    If String.IsNullOrEmpty(lStatus.ImageFile.Trim()) Then
                        ' Folders are tried in order: html, html/images, status, then ui. The
                        ' first match wins. A match in the html root is returned as the bare file
                        ' name, with no leading slash.
                        If IO.File.Exists(FixPath(gExePath & "\html\" & StringFinal)) Then
                            lStatus.ImageFile = StringFinal
                        ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & StringFinal)) Then
                            lStatus.ImageFile = "/images/" & StringFinal
                        ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & StringFinal)) Then
                            lStatus.ImageFile = "/images/HomeSeer/status/" & StringFinal
                        ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & StringFinal)) Then
                            lStatus.ImageFile = "/images/HomeSeer/ui/" & StringFinal
                        Else
                            'This could be a png file let's check
                            StringFinal = StringFinal.Replace(".gif", ".png")
                            If IO.File.Exists(FixPath(gExePath & "\html\" & StringFinal)) Then
                                lStatus.ImageFile = StringFinal
                            ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & StringFinal)) Then
                                lStatus.ImageFile = "/images/" & StringFinal
                            ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & StringFinal)) Then
                                lStatus.ImageFile = "/images/HomeSeer/status/" & StringFinal
                            ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & StringFinal)) Then
                                lStatus.ImageFile = "/images/HomeSeer/ui/" & StringFinal
                            Else
                                StringFinal = StringFinal.Replace(".png", ".jpg")
                                If IO.File.Exists(FixPath(gExePath & "\html\" & StringFinal)) Then
                                    lStatus.ImageFile = StringFinal
                                ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & StringFinal)) Then
                                    lStatus.ImageFile = "/images/" & StringFinal
                                ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & StringFinal)) Then
                                    lStatus.ImageFile = "/images/HomeSeer/status/" & StringFinal
                                ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & StringFinal)) Then
                                    lStatus.ImageFile = "/images/HomeSeer/ui/" & StringFinal
                                End If
                            End If
                        End If
                    End If
                Else  'is an image in the string
                    ' The position is found in a lowercased copy but used on the original string.
                    ' ToLower keeps the length here, so the offsets still line up.
                    Dim i As Integer = InStr(tstring.ToLower, "src=")
                    If i > 0 Then
                        ' Skips "src=" and the opening quote. In "<img src='a.png'>" the "s" is at
                        ' 6, so i becomes 11, the "a".
                        i += 5
                        ' The closing quote is looked for as a single quote first, then a double
                        ' quote, then a backtick. In the example above x is 16, so Mid returns
                        ' "a.png".
                        Dim x As Integer = InStr(i, tstring, "'")
                        If x = 0 Then
                            x = InStr(i, tstring, """")
                            If x = 0 Then
                                x = InStr(i, tstring, "`")
                            End If
                        End If
                        If x = 0 Then
                            lStatus.ImageFile = ""
                        Else
                            lStatus.ImageFile = Mid(tstring, i, x - i)
                        End If
                    Else
                        lStatus.ImageFile = ""
                    End If
                End If
            Else    'check to see if we have a user defined image that show's graphic text, even if the string is null...which it does. Only applies to GRAPHIC values. Does not apply to ON, DIM, or OFF
                ' With no status text, the image can only come from a VG graphic.
                lStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                If lStatus.ImageFile Is Nothing Then lStatus.ImageFile = ""
                If String.IsNullOrEmpty(lStatus.ImageFile.Trim()) Then
                End If
            End If


            If dv.HSInterface Is Nothing Then dv.HSInterface = ""
            'the image file is cleared here if in the misc it's defined to NOT show graphics
            If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_GRAPHICS_DISPLAY) Then
                ' This is applied last, so NO_GRAPHICS_DISPLAY clears any image chosen above.
                lStatus.ImageFile = ""
            End If

        Catch ex As Exception
            ' Errors are logged, and whatever the status holds at that point is still returned.
            WriteMon("Error", "Exception in GetStatus for " & DeviceName(dv, False, False, False) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        ' A bare ".gif" with no name is dropped.
        If lStatus.ImageFile.Trim().ToLower() = ".gif" Then lStatus.ImageFile = ""

        Return lStatus
    End Function

    ''--------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieves the control at the given index, through CAPIGetAllControls().
    ''' </summary>
    ''' <param name="dvRef">The device ref to lookup the control in</param>
    ''' <param name="index">The index to retrieve.</param>
    ''' <returns>the CAPIControl at that index (if any) and null (VB Nothing) otherwise.</returns>
    ''--------------------------------------------------------------------------------------------------
    '''
    Public Function CAPIGetControlByRefAndIndex(ByVal dvRef As Integer, ByVal index As Integer) As HomeSeerAPI.CAPI.CAPIControl
        ''Thread Access (and returning a CAPIControl - which is, effectively, a value-type)
        Dim dv As DeviceClass = Nothing

        Try
            ' This lookup has no ref-below-1 check. CAPIGetAllControls does its own check and
            ' returns an empty list in that case.
            dv = CType(DeviceListSL("K" & dvRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Return Nothing

        ' The list is built with SingleRangeEntry True, so each range pair takes a single index.
        ' The index passed in must follow that numbering.
        Dim ctrls As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPIGetAllControls(dvRef, True)
        Dim ctrl As HomeSeerAPI.CAPI.CAPIControl = Nothing
        Try
            ' An out-of-range or negative index throws. It is swallowed here, so Nothing is
            ' returned.
            ctrl = ctrls(index)
        Catch

        End Try

        Return ctrl
    End Function

    ''--------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a list of CAPIControls for a given device that lists the control location, the type of
    ''' control, and the "menu" string for triggers, plus any other variables needed for whatever
    ''' further use.  Added in version 1.5.0.4 and greater.
    ''' </summary>
    ''' <param name="dvRef">The device reference to be interrogated (thread safe).</param>
    ''' <param name="SingleRangeEntry">TEMP - Makes a single menu item for a range rather than the range NOT WORKING AS ADVERTISED</param>
    ''' <returns>A list of holstered CAPIControl values</returns>
    ''--------------------------------------------------------------------------------------------------
    ''' 
    Public Function CAPIGetAllControls(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As List(Of HomeSeerAPI.CAPI.CAPIControl)
        ''Thread Access
        Dim dv As DeviceClass = Nothing
        Dim ctrls As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        If dvRef < 1 Then Return ctrls

        Try
            dv = CType(DeviceListSL("K" & dvRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Return ctrls

        Return CAPIGetAllControls(dv, SingleRangeEntry)
    End Function

    ''--------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a list of CAPIControls for a given device that lists the control location, the type of
    ''' control, and the "menu" string for triggers, plus any other variables needed for whatever
    ''' further use.  Added in version 1.5.0.4 and greater.
    ''' </summary>
    ''' <param name="dv">The device reference to be interrogated (thread access).</param>
    ''' <param name="SingleRangeEntry">TEMP - Makes a single menu item for a range rather than the range NOT WORKING AS ADVERTISED</param>
    ''' <returns>A list of holstered CAPIControl values</returns>
    ''--------------------------------------------------------------------------------------------------
    ''' 
    Public Function CAPIGetAllControls(ByRef dv As DeviceClass, ByVal SingleRangeEntry As Boolean) As List(Of HomeSeerAPI.CAPI.CAPIControl)
        Dim devValue As String = ""
        Dim devString As String = ""
        Dim ctrl As HomeSeerAPI.CAPI.CAPIControl
        Dim ctrlList As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        ' ccIndex is incremented only when a control is added, so every CCIndex equals that
        ' control's position in the returned list. CAPIGetControlByRefAndIndex relies on this.
        Dim ccIndex As Integer = 0

        If dv Is Nothing Then Return ctrlList
        ' Devices that do not show values, or that are status only, expose no controls.
        If Not dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.SHOW_VALUES) Then Return ctrlList
        If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.STATUS_ONLY) Then Return ctrlList
        If dv.VSPairs.CountControl < 1 AndAlso dv.ButtonScriptsCount < 1 Then Return ctrlList

        'Button Scripts
        Try
            ' Button scripts are listed first, so they take the lowest indexes and the VS pair
            ' controls follow.
            If dv.ButtonScriptsCount > 0 Then
                Dim ds As DeviceButtonScript = Nothing
                For Each kEntry As DictionaryEntry In dv.ButtonScripts
                    ' Null entries and entries that are not a DeviceButtonScript are skipped
                    ' without using up an index.
                    If kEntry.Value Is Nothing Then Continue For

                    Try
                        ds = CType(kEntry.Value, DeviceButtonScript)
                    Catch ex As Exception
                        ds = Nothing
                    End Try

                    If ds Is Nothing Then Continue For

                    ctrl = New HomeSeerAPI.CAPI.CAPIControl(dv.HSRef)
                    ctrl.ControlLocation = ds.ButtonLocation 'hAlign
                    ctrl.ControlType = HomeSeerAPI.Enums.CAPIControlType.Button_Script
                    ctrl.Label = ds.Label
                    ctrl.ControlValue = ds.Value 'vAlign
                    ctrl.CCIndex = ccIndex
                    ccIndex += 1
                    ctrlList.Add(ctrl)
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "CAPIGetAllControls exception on Script Buttons: " & ex.Message, "", 0, "HomeSeer", 0, True)
            ' A failure among the script buttons returns only the buttons gathered so far; no VS
            ' pair controls are listed.
            Return ctrlList
        End Try

        'VS Pairs
        If dv.VSPairs.CountControl < 1 Then Return ctrlList

        Try
            For Each kvPair In dv.VSPairs.GetControlPairs()
                If kvPair Is Nothing Then Continue For
                ctrl = New HomeSeerAPI.CAPI.CAPIControl(dv.HSRef)
                ctrl.ControlLocation = kvPair.Render_Location
                ctrl.ControlUse = kvPair.ControlUse
                ' Only SingleValue and Range pairs produce controls. Any other pair type is
                ' skipped.
                If kvPair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue Then
                    ctrl.ControlType = kvPair.Render
                    If kvPair.PairButtonImage Is Nothing Then
                        ctrl.ControlButtonCustom = ""
                    Else
                        ctrl.ControlButtonCustom = kvPair.PairButtonImage
                    End If
                    ctrl.ControlButtonType = kvPair.PairButtonImageType
                    ' A string list is attached only for the two list renders, and an empty list
                    ' is passed on as Nothing.
                    If kvPair.Render = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Or kvPair.Render = HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List Then
                        If Not kvPair.StringList Is Nothing AndAlso kvPair.StringList.Count > 0 Then
                            ctrl.ControlStringList = kvPair.StringList
                        Else
                            ctrl.ControlStringList = Nothing
                        End If
                    End If
                    ctrl.ControlValue = kvPair.Value
                    ctrl.Label = kvPair.GetPairString(kvPair.Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
                    ctrl.CCIndex = ccIndex
                    ctrl.SingleRangeEntry = SingleRangeEntry
                    ccIndex += 1
                    ctrlList.Add(ctrl)
                ElseIf kvPair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                    ctrl.ControlType = kvPair.Render
                    If kvPair.PairButtonImage Is Nothing Then
                        ctrl.ControlButtonCustom = ""
                    Else
                        ctrl.ControlButtonCustom = kvPair.PairButtonImage
                    End If
                    ctrl.ControlButtonType = kvPair.PairButtonImageType
                    ' In single-entry mode the whole range is one control. Its value is
                    ' RangeStart, and the bounds and formatting travel in ctrl.Range.
                    If SingleRangeEntry Then
                        ctrl.ControlValue = kvPair.RangeStart
                        ctrl.Label = kvPair.GetRangePairString(kvPair.RangeStart, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        Dim nvr As New HomeSeerAPI.CAPI.CAPIControl.clsValueRange
                        nvr.RangeStart = kvPair.RangeStart
                        nvr.RangeEnd = kvPair.RangeEnd
                        nvr.RangeStatusDecimals = kvPair.RangeStatusDecimals
                        nvr.RangeStatusPrefix = kvPair.RangeStatusPrefix
                        nvr.RangeStatusSuffix = kvPair.RangeStatusSuffix
                        nvr.RangeStatusValueOffset = kvPair.ValueOffset
                        nvr.RangeStatusDivisor = kvPair.RangeStatusDivisor
                        If kvPair.HasScale Then
                            ' The "@S@" placeholder and HasScale are set only when the pair has a
                            ' scale.
                            nvr.ScaleReplace = "@S@"
                            nvr.HasScale = kvPair.HasScale
                        End If
                        ctrl.Range = nvr
                        ctrl.CCIndex = ccIndex
                        ctrl.SingleRangeEntry = SingleRangeEntry
                        'Render is Drop or Spin with a list of values. kvPair.StringList hs a list of lookup strings for the value
                        If kvPair.Render = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Or kvPair.Render = HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List Then
                            If Not kvPair.StringList Is Nothing AndAlso kvPair.StringList.Count > 0 Then
                                ctrl.ControlStringList = kvPair.StringList
                            Else
                                ctrl.ControlStringList = Nothing
                            End If
                        End If
                        ccIndex += 1
                        ctrlList.Add(ctrl)
                    Else
                        ' Otherwise the range is expanded into one Values control per value from
                        ' DropListRangeCalculator, and each value takes its own index.
                        Dim values() As Double = DropListRangeCalculator(kvPair.RangeStart, kvPair.RangeEnd, kvPair.RangeStatusDivisor)
                        For ccv As Integer = 0 To values.Length - 1
                            ctrl = New HomeSeerAPI.CAPI.CAPIControl(dv.HSRef)
                            ctrl.ControlType = HomeSeerAPI.Enums.CAPIControlType.Values 'dropList
                            ctrl.ControlUse = kvPair.ControlUse
                            ctrl.ControlValue = values(ccv)
                            ctrl.Label = kvPair.GetPairString(values(ccv), dv.HSScaleText, dv.HSAdditionalDisplayData)
                            ctrl.CCIndex = ccIndex
                            ctrl.SingleRangeEntry = SingleRangeEntry
                            'Render is Drop or Spin with a list of values. kvPair.StringList hs a list of lookup strings for the value
                            If kvPair.Render = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Or kvPair.Render = HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List Then
                                If Not kvPair.StringList Is Nothing AndAlso kvPair.StringList.Count > 0 Then
                                    ctrl.ControlStringList = kvPair.StringList
                                Else
                                    ctrl.ControlStringList = Nothing
                                End If
                            End If
                            ccIndex += 1
                            ctrlList.Add(ctrl)
                        Next ccv
                    End If
                End If
            Next
        Catch ex As Exception
            ' A failure among the VS pairs returns the controls gathered so far.
            WriteMon("Error", "CAPIGetAllControls exception on VS Pairs with device: " & dv.HSName & " :" & ex.Message, "", 0, "HomeSeer", 0, True)
            Return ctrlList
        End Try

        Return ctrlList
    End Function

#End Region
End Module
