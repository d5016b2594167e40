Imports System.IO
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports Scheduler.Classes

Namespace Util.Devices
    ''' <summary>
    ''' Builds the status text, the status HTML, the CSS class and the image shown for a device.
    ''' </summary>
    Public Module Status
        ''' <summary>
        ''' Handles both displaying legacy and modern devices throughout most of the plugin. 
        ''' Hooray for most code reuse! Booo for "modern" devices!
        ''' </summary>
        ''' <param name="dv">The device to display</param>
        ''' <returns></returns>
        Public Function GetCapiStatus(ByVal dv As DeviceClass) As CAPIStatus

            ' Devices below version 4 take the legacy path. Version 4 and up use HSdevString, the
            ' value/status pairs and the converted modern feature.
            If dv.Version < 4 Then
                Return LegacyGetStatus(dv)
            Else
                Dim status As New CAPIStatus 'This is the device status class used by the web control. Now we check the device to populate it...

                Try
                    ' ClassName is never set on this path.
                    status.Value = dv.HSdevValue

                    If dv.InvalidValue Then
                        status.ClassName = "tablecellunknown"
                        status.Status = "Unknown/Invalid"
                        status.StatusHTML = "Unknown/Invalid"
                        status.ImageFile = "/images/HomeSeer/status/unknown.png"
                    Else

                        ' When this misc flag is set the status text stays empty, but the image is
                        ' still looked up below.
                        If Not dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_STATUS_DISPLAY) Then
                            Dim sStatus = dv.HSdevString

                            ' Precedence: a non-blank HSdevString is used as is. Otherwise the
                            ' pair string for the value is used, replaced by the feature's
                            ' DisplayedStatus when that is non-empty.
                            If String.IsNullOrWhiteSpace(sStatus) Then
                                If dv.VSPairs?.CountStatus > 0 Then
                                    sStatus = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                                    ' A leading "~" is stripped, so "~Open" shows as "Open".
                                    If sStatus.StartsWith("~") Then sStatus = sStatus.Substring(1)
                                End If

                                Dim feature As HsFeature = Nothing
                                ' A failed conversion is logged and the pair string is kept.
                                Try
                                    feature = Converters.ToModernFeature(dv)
                                Catch ex As Exception
                                    Global_Utils.WriteMon(ELogType.Error, "HomeSeer", "Error displaying device (1) " & Global_Utils.DeviceName(dv, False, False, False) & ":" & ex.Message & " Check with the owner of the plugin that created this device.")
                                End Try

                                If (feature IsNot Nothing _
            AndAlso feature.DisplayedStatus IsNot Nothing _
            AndAlso feature.DisplayedStatus <> "") Then
                                    sStatus = feature.DisplayedStatus

                                End If
                            End If

                            status.StatusHTML = sStatus
                            ' Status is the plain-text form: "<br>" becomes a line break before
                            ' the HTML is stripped.
                            status.Status = sStatus.Replace("<br>", ControlChars.NewLine).StripHTML(True)
                        Else
                            status.Status = ""
                            status.StatusHTML = ""
                        End If

                        Dim s As String = status.StatusHTML.Trim.ToLower
                        'If we have a browse image then we need to display it here on the main device page if a closer image was not found. If we do not have an image, use the one from the HSPI (they can also be specified on a page by page basis by using thedevice page display settings).

                        If s.StartsWith("<img") Then
                            ' Example for "<img src='a.png'>": "src=" is found at 6, and Start
                            ' becomes 11 after skipping "src=" and the quote. The closing quote is
                            ' at 16, so ImageFile is "a.png". The closing mark is looked for as ',
                            ' then ", then `. If none is found the image is "". Because s is
                            ' lowercased, the path comes back lowercase.
                            Dim Start As Integer = InStr(s.ToLower, "src=")
                            If Start >= 1 Then
                                Start = Start + 5
                                Dim eend = InStr(Start, s, "'")
                                If eend = 0 Then eend = InStr(Start, s, """")
                                If eend = 0 Then eend = InStr(Start, s, "`")
                                If eend = 0 Then
                                    status.ImageFile = ""
                                Else
                                    status.ImageFile = Mid(s, Start, eend - Start)
                                End If
                            Else
                                status.ImageFile = ""
                            End If
                        Else

                            ' Text statuses take their image from the value/graphic pairs.
                            status.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure is logged and the partly filled status is still returned.
                    Global_Utils.WriteMon(ELogType.Error, "HomeSeer", "Error displaying device (2) " & Global_Utils.DeviceName(dv, False, False, False) & ":" & ex.Message)
                End Try

                Return status

            End If
        End Function

        ''' <summary>
        ''' Returns the label of the status graphic for the feature's current value. Returns Nothing
        ''' when there is no graphic, no label, or the lookup throws.
        ''' </summary>
        Friend Function GetStatusForFeature(feature As HsFeature) As String
            If feature.HasGraphicForValue(feature.Value) Then
                Dim graphicsForValue = feature.StatusGraphics.Values
                If graphicsForValue.Count > 0 Then
                    Dim graphic As StatusGraphic = feature.StatusGraphics(feature.Value)
                    If graphic IsNot Nothing Then
                        Dim status_str As String = Nothing
                        Try
                            If graphic.TryGetLabelForValue(status_str, feature.Value, feature.AdditionalStatusData?.ToArray) Then Return status_str
                        Catch ex As Exception
                            'suppress error
                        End Try
                    End If
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets the current status of given device to be used primarily in the web control. DO NOT USE THIS FUNCTION ELSEWHERE IN THE PLUGIN
        ''' while rewriting all the displays to be modern device compatible, it must be replaced with modern access to values.
        ''' </summary>
        ''' <param name="dv"></param>
        ''' <returns></returns>
        Friend Function LegacyGetStatus(ByVal dv As DeviceClass) As CAPIStatus

            Dim st As New CAPIStatus
            ' This is the default class, and a Nothing device returns only this.
            st.ClassName = "tablecelldefault"

            If (dv Is Nothing) Then Return st
            Dim control_use As ePairControlUse = ePairControlUse.Not_Specified
            Dim sStatus As String = dv.HSdevString
            If sStatus Is Nothing Then
                sStatus = ""
            End If
            st.Value = dv.HSdevValue

            Try
                ' Invalid values return early with the unknown image, skipping the misc flag
                ' checks below.
                If dv.InvalidValue Then
                    st.ClassName = "tablecellunknown"
                    st.Status = "Unknown"
                    st.StatusHTML = "Unknown"
                    st.ImageFile = "/images/HomeSeer/status/unknown.png"
                    Return st
                End If
                control_use = dv.VSPairs.GetControlUse(dv.HSdevValue)
                ' Other control uses keep "tablecelldefault". A non-blank HSdevString later
                ' replaces the class with "tablecellcustom".
                Select Case control_use
                    Case ePairControlUse._On, ePairControlUse._On_Alternate
                        st.ClassName = "tablecellon"
                    Case ePairControlUse._Off
                        st.ClassName = "tablecelloff"
                    Case ePairControlUse._Dim
                        st.ClassName = "tablecelldim"
                End Select

                Dim s As String
                Dim status As String = sStatus
                If status Is Nothing Then
                    status = ""
                End If
                ' With this misc flag set no text is produced. StatusHTML becomes "" below, which
                ' sends the image lookup to the graphic pairs.
                If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_STATUS_DISPLAY) Then

                ElseIf Not String.IsNullOrEmpty(status.Trim) Then
                    st.ClassName = "tablecellcustom"
                    st.StatusHTML = status
                    st.Status = status.Replace("<br>", ControlChars.NewLine).StripHTML(True)
                Else
                    'check for a custom string pair
                    If dv.VSPairs.CountStatus > 0 Then
                        'are there literals for this value?
                        status = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        If status Is Nothing Then
                            status = ""
                        End If
                        If status.StartsWith("~") Then
                            status = status.Substring(1)
                        End If
                        st.StatusHTML = status
                        st.Status = status.Replace("<br>", ControlChars.NewLine).StripHTML(True)
                    Else
                        Dim dim_level As Double
                        ' Fallback when there are no status pairs. For example, 50 gives "Dim
                        ' 50&#37;", where &#37; is the HTML entity for "%". Values between 0 and
                        ' 1, between 98 and 99, from 101 to 254, or below 0 match no listed case
                        ' and show "Unknown".
                        Select Case dv.HSdevValue
                            Case 99, 100, 255
                                status = "On"
                            Case 1 To 98
                                dim_level = dv.HSdevValue
                                If dim_level > 100 Then dim_level = 100
                                status = "Dim " & dim_level.ToString() & "&#37;"
                            Case 0
                                status = "Off"
                            Case Else
                                status = "Unknown"
                        End Select
                        st.StatusHTML = status
                        st.Status = status.Replace("<br>", ControlChars.NewLine).StripHTML(True)
                    End If
                End If
                If st.StatusHTML Is Nothing Then st.StatusHTML = ""
                If st.Status Is Nothing Then st.Status = ""

                'If we have a browse image then we need to display it here on the main device page if a closer image was not found. If we do not have an image, use the one from the HSPI (they can also be specified on a page by page basis by using thedevice page display settings).

                status = st.StatusHTML
                If status Is Nothing Then status = ""
                If Not String.IsNullOrEmpty(status.Trim) Then 'we have a browse image
                    ' The image name candidate is the status with spaces removed, lowercased, plus
                    ' ".gif", so "Door Open" gives "dooropen.gif".
                    s = Replace(status.Trim, " ", "").ToLower & ".gif"
                    ' Pair graphics come first, and the file search runs only when they give
                    ' nothing.
                    If InStr(1, s, "<img") = 0 Then 'a CAPI type graphic

                        st.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                        If st.ImageFile Is Nothing Then st.ImageFile = ""

                        ' Names with path or wildcard characters, or longer than 250 chars, are
                        ' not searched. Otherwise the search checks the html root, html/images,
                        ' images/HomeSeer/status and images/HomeSeer/ui, trying .gif, then .png,
                        ' then .jpg. The first hit wins, and if none is found ImageFile stays "".
                        If String.IsNullOrEmpty(st.ImageFile.Trim) Then
                            'if image is empty
                            If s.Contains(":") Or s.Contains("\") Or s.Contains("*") Or s.Contains("?") Or s.Contains("<") Or s.Contains(">") Or s.Contains("|") Or s.Length > 250 Then
                                'nothing
                            Else
                                'first check the root html directory
                                If File.Exists(FixPath(gExePath & "\html\" & s)) Then
                                    st.ImageFile = s
                                ElseIf File.Exists(FixPath(gExePath & "/html/images/" & s)) Then
                                    st.ImageFile = "/images/" & s
                                ElseIf File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & s)) Then
                                    st.ImageFile = "/images/HomeSeer/status/" & s
                                ElseIf File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & s)) Then
                                    st.ImageFile = "/images/HomeSeer/ui/" & s
                                Else
                                    s = s.Replace(".gif", ".png")
                                    If File.Exists(FixPath(gExePath & "\html\" & s)) Then
                                        st.ImageFile = s
                                    ElseIf File.Exists(FixPath(gExePath & "/html/images/" & s)) Then
                                        st.ImageFile = "/images/" & s
                                    ElseIf File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & s)) Then
                                        st.ImageFile = "/images/HomeSeer/status/" & s
                                    ElseIf File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & s)) Then
                                        st.ImageFile = "/images/HomeSeer/ui/" & s
                                    Else
                                        s = s.Replace(".png", ".jpg")
                                        If File.Exists(FixPath(gExePath & "\html\" & s)) Then
                                            st.ImageFile = s
                                        ElseIf File.Exists(FixPath(gExePath & "/html/images/" & s)) Then
                                            st.ImageFile = "/images/" & s
                                        ElseIf File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & s)) Then
                                            st.ImageFile = "/images/HomeSeer/status/" & s
                                        ElseIf File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & s)) Then
                                            st.ImageFile = "/images/HomeSeer/ui/" & s
                                        Else
                                            'STILL CAN'T FIND THE FILE
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else

                        'we have a browse image
                        Dim Start As Integer = InStr(status.ToLower, "src=")
                        ' Same src extraction as in GetCapiStatus, but on the status text in its
                        ' original case.
                        If Start >= 1 Then
                            Start = Start + 5
                            Dim eend = InStr(Start, status, "'")
                            If eend = 0 Then eend = InStr(Start, status, """")
                            If eend = 0 Then eend = InStr(Start, status, "`")
                            If eend = 0 Then
                                st.ImageFile = ""
                            Else
                                st.ImageFile = Mid(status, Start, eend - Start)
                            End If
                        Else
                            st.ImageFile = ""
                        End If
                    End If

                Else
                    ' An empty status falls back to the graphic pair for the value.
                    st.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                    If st.ImageFile Is Nothing Then st.ImageFile = ""
                    If String.IsNullOrEmpty(st.ImageFile.Trim) Then
                        'no image to display or retrieved
                    End If
                End If

                ' Sets a missing interface name on the device object itself to "".
                If dv.HSInterface Is Nothing Then dv.HSInterface = ""
                ' This misc flag removes the image even when one was found.
                If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_GRAPHICS_DISPLAY) Then st.ImageFile = ""


            Catch ex As Exception
                WriteMon("Error", "Exception in GetStatus for " & Global_Utils.DeviceName(dv, False, False, False) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            ' Also runs after the Catch above.
            If st.ImageFile.Trim.ToLower = ".gif" Then st.ImageFile = ""

            Return st
        End Function

        ''' <summary>
        ''' Gets the current status image path for given device to be used primarily in the web control. DO NOT USE THIS FUNCTION ELSEWHERE IN THE PLUGIN
        ''' while rewriting all the displays to be modern device compatible, it must be replaced with modern access to values.
        ''' </summary>
        ''' <param name="dv"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetStatusImagePath(ByVal dv As DeviceClass) As String
            ' Uses the same invalid-value image as the status functions. Otherwise it returns the
            ' pair graphic for the value.
            If dv.InvalidValue Then
                Return "/images/HomeSeer/status/unknown.png"
            Else
                Return dv.VGPairs.GetGraphic(dv.HSdevValue)
            End If
        End Function

        ''' <summary>
        ''' Gets the status text of given device.
        ''' </summary>
        ''' <param name="dv"></param>
        ''' <returns></returns>
        Friend Function GetStatus(ByVal dv As DeviceClass) As String
            ' Text only. The checks run in order: invalid value, misc flag, HSdevString, pair
            ' string. For version 4 and up, a status graphic label replaces the pair string.
            ' Unlike GetCapiStatus, this path does not consult DisplayedStatus and does not catch
            ' conversion errors.
            If dv.InvalidValue Then
                Return "Unknown/Invalid"
            End If
            If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_STATUS_DISPLAY) Then
                Return ""
            End If
            Dim sStatus As String = dv.HSdevString
            If Not String.IsNullOrWhiteSpace(sStatus) Then
                Return sStatus
            End If
            If dv.VSPairs?.CountStatus > 0 Then
                sStatus = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                If sStatus.StartsWith("~") Then sStatus = sStatus.Substring(1)
            End If
            If dv.Version < 4 Then
                Return sStatus
            End If
            Dim feature As HsFeature = Converters.ToModernFeature(dv)
            If Not feature.HasGraphicForValue(feature.Value) Then
                Return sStatus
            End If
            ' The graphic collection must be non-empty before StatusGraphics is indexed by value.
            Dim statusGraphics As List(Of StatusGraphic) = Graphics.GetStatusGraphicCollection(dv)
            If Not statusGraphics.Count > 0 Then
                Return sStatus
            End If
            Dim graphic As StatusGraphic = feature.StatusGraphics(feature.Value)
            If graphic IsNot Nothing Then
                Dim label As String = Nothing
                If graphic.TryGetLabelForValue(label, feature.Value, feature.AdditionalStatusData?.ToArray) Then sStatus = label
            End If
            Return sStatus
        End Function

    End Module
End Namespace
