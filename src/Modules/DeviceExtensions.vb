Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports System.Web
Imports Newtonsoft.Json
Imports System.Collections.ObjectModel

Namespace Modules
''' <summary>
''' Extension methods on DeviceClass that check a device's value against its pairs and repair the
''' display order of a root device's children.
''' </summary>
Public Module DeviceExtensions

    ''' <summary>
    ''' Returns True when either the device's current value or its pending new value is reported by
    ''' ContainsValue in its status pairs or its graphic pairs. For example, HSdevValue 5 with a
    ''' status pair at 5 is valid even with no graphic pair.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function IsValueValid(device As Classes.DeviceClass) As Boolean
        ' Or, not OrElse, so both lookups run on every call.
        Dim validV = device.VSPairs.ContainsValue(device.HSdevValue) Or device.VSPairs.ContainsValue(device.NewDevValue)
        Dim validG = device.VGPairs.ContainsValue(device.HSdevValue) Or device.VGPairs.ContainsValue(device.NewDevValue)
        Return validV Or validG
    End Function

    'Device Family EnforcementS
    Private Sub CheckVersion4DeviceValidity(device As Classes.DeviceClass)
        'Enforce versionRule
        If device.HSRelationship <> HomeSeerAPI.Enums.eRelationship.Child Then
            'Only child features may carry V/G pairs
            If device.VSPairs IsNot Nothing AndAlso device.VSPairs.Count > 0 Then Throw New Exception("A version 4 device cannot have any status or controls")
            ' Only non-child devices reach this check. Any entry in either collection rejects the
            ' device, while an absent collection passes.
            If device.VGPairs IsNot Nothing AndAlso device.VGPairs.Count > 0 Then Throw New Exception("A version 4 device cannot have any status or graphics")
        Else
            ' Child features may keep status pairs, but every pair must have ControlStatus equal
            ' to Control. Any other value aborts with an exception.
            If device.VSPairs IsNot Nothing Then
                Dim pairs = device.VSPairs.GetAllPairs()
                If Not pairs Is Nothing Then
                    For Each vp In pairs
                        If vp.ControlStatus <> HomeSeerAPI.ePairStatusControl.Control Then Throw New Exception("A version 4 feature cannot have a control that is also a status. Status need to be created as StatusGraphics")
                    Next
                End If
            End If
        End If
    End Sub

    'Ensures that display priority of a device is set properly
    <System.Runtime.CompilerServices.Extension()> Public Sub CheckInitDevicePriority(ByRef dvroot As Classes.DeviceClass)

        ' Either detection pass can set this flag, and the repair pass runs only when it is True.
        Dim badpriority As Boolean
        Try
            ' Only root devices own an ordered child list. Any other relationship leaves the
            ' device untouched.
            If dvroot.HSRelationship <> HomeSeerAPI.Enums.eRelationship.Parent_Root Then Return
            If dvroot.HSAssociatedDevices.Count > 0 Then

                'Scan for any illegal display priority of 0
                For Each child As Integer In dvroot.HSAssociatedDevices()
                    ' Child refs that do not resolve to a device are skipped here, but they still
                    ' affect the count check below.
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(child)
                    If dv IsNot Nothing Then
                        ' A DisplayIndex of 0 on any child forces a full renumber, so the
                        ' duplicate test is skipped.
                        If dv.DisplayIndex = 0 Then
                            badpriority = True
                            Exit For
                        End If
                    End If
                Next

                'Test for duplicate priority in collection

                If badpriority = False Then
                    Dim sequence As Integer = 1
                    ' The dictionary is keyed by DisplayIndex. Add throws on a repeated index and
                    ' the empty Catch swallows it, so duplicates just leave the dictionary
                    ' smaller.
                    Dim testdict As New Dictionary(Of Integer, Integer)
                    For Each child As Integer In dvroot.HSAssociatedDevices()
                        Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(child)
                        If dv IsNot Nothing Then
                            Try
                                testdict.Add(dv.DisplayIndex, sequence)
                            Catch ex As Exception

                            End Try
                            sequence += 1
                        End If
                    Next
                    ' For example, three children with indexes 1, 2, 2 give two keys against three
                    ' refs, so the set is renumbered. A child ref with no device also lowers the
                    ' key count and triggers the same repair.
                    If testdict.Count <> dvroot.HSAssociatedDevices.Count Then badpriority = True
                End If


                'Fix it if something is not right
                If badpriority = True Then
                    ' Renumbering starts at 1 and follows HSAssociatedDevices order, so the stored
                    ' ref order becomes the display order. Each resolved child is queued for
                    ' saving rather than written immediately.
                    Dim sequence As Integer = 1
                    For Each child As Integer In dvroot.HSAssociatedDevices()
                        Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(child)
                        If dv IsNot Nothing Then
                            dv.DisplayIndex = sequence
                            sequence += 1
                            HSCoreEvents.QueueDeviceSave(Scheduler.Classes.DBDoWhat.SaveDevice, dv)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Failures are only written to the console. The caller gets no exception, and any
            ' renumbering already done stays in place.
            Console.WriteLine("Error in CheckInitDevicePriority: " & ex.Message)
        End Try
    End Sub
End Module
End Namespace
