Imports System.IO
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.VSVGPairs

''' <summary>
''' Checks device control through CAPI, status text and images taken from value and graphic pairs,
''' the deletion of devices with their features, and the ref kept in settings. All tests except the
''' last add devices to the shared server list.
''' </summary>
Public Class DeviceTests
    Private Shared Function Pair(cs As ePairStatusControl, value As Double, status As String, Optional use As ePairControlUse = ePairControlUse.Not_Specified) As VSPair
        ' Builds a single-value pair. The control use defaults to Not_Specified.
        Return New VSPair(cs) With {.PairType = VSVGPairType.SingleValue, .Value = value, .Status = status, .ControlUse = use}
    End Function

    Private Shared Function AddDevice(name As String, ParamArray pairs() As VSPair) As DeviceClass
        Dim dv As New DeviceClass With {.HSName = name, .HSLocation = "Test"}
        dv.dvMISC_Set(Enums.dvMISC.SHOW_VALUES)
        For Each p As VSPair In pairs
            dv.VSPairs.SetValue(p)
        Next
        ' A failed add stops the test here, before any later assertion can give a misleading
        ' result.
        Assert.True(DV_Request(DeviceList_Request.Add_Device, dv))
        Return dv
    End Function

    Private Shared Function OnOffLight(name As String) As DeviceClass
        ' Off is added first and On second, so control index 0 is Off and index 1 is On, as the
        ' tests expect.
        Return AddDevice(name, Pair(ePairStatusControl.Both, 0, "Off", ePairControlUse._Off), Pair(ePairStatusControl.Both, 100, "On", ePairControlUse._On))
    End Function

    <Fact>
    Public Sub ControlHandlerSetsValueAndStatusFromPairsAndReportsUnknownRefs()
        TestServer.EnsureStarted()
        Dim dv As DeviceClass = OnOffLight("Hall Light")
        Dim onCtrl As CAPIControl = CAPICode.CAPIGetControlByRefAndIndex(dv.HSRef, 1)
        Assert.Equal("On", onCtrl.Label)

        ' A successful control must set the value to 100, the status to "On" and the class to
        ' "tablecellon", and it must write "Hall Light to On (100)" to Logs/Scheduler.log.
        Assert.Equal(CAPIControlResponse.All_Success, CAPICode.CAPIControlHandler(onCtrl))
        Assert.Equal(100, dv.HSdevValue)
        Dim st As CAPIStatus = CAPICode.CAPIGetStatus(dv.HSRef)
        Assert.Equal("On", st.Status)
        Assert.Equal("tablecellon", st.ClassName)
        Assert.Contains("Hall Light to On (100)", File.ReadAllText(Path.Combine(gExePath, "Logs", "Scheduler.log")))

        Dim offCtrl As CAPIControl = CAPICode.CAPIGetControlByRefAndIndex(dv.HSRef, 0)
        ' Ref 99999 stands for a device that does not exist. The known Off control must still be
        ' applied even though the batch as a whole reports Some_Failed, while a batch holding only
        ' the unknown ref reports All_Failed.
        Assert.Equal(CAPIControlResponse.Some_Failed, CAPICode.CAPIControlHandler({offCtrl, New CAPIControl(99999)}))
        Assert.Equal("Off", CAPICode.CAPIGetStatus(dv.HSRef).Status)
        Assert.Equal(CAPIControlResponse.All_Failed, CAPICode.CAPIControlHandler({New CAPIControl(99999)}))
    End Sub

    <Fact>
    Public Sub StatusOfLegacyDeviceAndVersion4Feature()
        TestServer.EnsureStarted()
        Dim door As DeviceClass = AddDevice("Door", Pair(ePairStatusControl.Status, 1, "Open"), Pair(ePairStatusControl.Status, 0, "Closed"))
        ' The graphic pair for value 1 supplies the image for the status "Open".
        door.VGPairs.SetValue(New VGPair With {.PairType = VSVGPairType.SingleValue, .Value = 1, .Graphic = "/images/door_open.png"})
        SetDevValue(door.HSRef, 1, False)
        Dim st As CAPIStatus = CAPICode.CAPIGetStatus(door.HSRef)
        Assert.Equal("Open", st.Status)
        Assert.Equal("/images/door_open.png", st.ImageFile)

        Dim root As DeviceClass = AddDevice("Thermostat")
        Dim feature As DeviceClass = AddDevice("Mode", Pair(ePairStatusControl.Control, 0, "Off"), Pair(ePairStatusControl.Status, 2, "Heat"))
        feature.Version = 4
        feature.HSRelationship = Enums.eRelationship.Child
        feature.HSAssociatedDevice_Add(root.HSRef)
        root.HSRelationship = Enums.eRelationship.Parent_Root
        root.HSAssociatedDevice_Add(feature.HSRef)
        ' Graphic range 1 to 3 covers the value 2, and status pair 2 gives "Heat". The test
        ' expects a version-4 child feature to take its status and image from its own pairs.
        feature.VGPairs.SetValue(New VGPair With {.PairType = VSVGPairType.Range, .RangeStart = 1, .RangeEnd = 3, .Graphic = "/images/heat.png"})
        SetDevValue(feature.HSRef, 2, False)
        st = CAPICode.CAPIGetStatus(feature.HSRef)
        Assert.Equal("Heat", st.Status)
        Assert.Equal("/images/heat.png", st.ImageFile)
    End Sub

    <Fact>
    Public Sub DeletedDeviceTakesItsFeaturesAndTechAddressWithIt()
        TestServer.EnsureStarted()
        Dim root As DeviceClass = AddDevice("Blind")
        Dim f1 As DeviceClass = AddDevice("Position")
        Dim f2 As DeviceClass = AddDevice("Battery")
        root.HSRelationship = Enums.eRelationship.Parent_Root
        For Each f As DeviceClass In {f1, f2}
            f.HSRelationship = Enums.eRelationship.Child
            f.HSAssociatedDevice_Add(root.HSRef)
            root.HSAssociatedDevice_Add(f.HSRef)
        Next
        TechAddress("blind-1") = root.HSRef
        ' One TechAddress entry holds the root's ref and the other holds an array of the feature
        ' refs. Deleting the root must remove both entries, both features and the name "Position"
        ' from the device file.
        TechAddress("blind-1-f") = New Integer() {f1.HSRef, f2.HSRef}

        Assert.True(DV_Request(DeviceList_Request.Delete_Device, root.HSRef))
        Assert.Null(GetDeviceByRef(root.HSRef))
        Assert.Null(GetDeviceByRef(f1.HSRef))
        Assert.Null(GetDeviceByRef(f2.HSRef))
        Assert.False(TechAddress.ContainsKey("blind-1"))
        Assert.False(TechAddress.ContainsKey("blind-1-f"))
        Assert.DoesNotContain("""Position""", File.ReadAllText(clsHSCoreEvents.DeviceFile))
    End Sub

    <Fact>
    Public Sub RangePairWritesValueWithPrefixSuffixAndDecimals()
        TestServer.EnsureStarted()
        Dim dv As DeviceClass = AddDevice("Porch Temp")
        ' The range runs from -50 to 150 with one decimal. The value 72.46 becomes "Temp 72.5 F",
        ' and that is the text $$DSR:ref: is expected to be replaced by.
        dv.VSPairs.SetValue(New VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairType.Range, .RangeStart = -50, .RangeEnd = 150,
                            .RangeStatusPrefix = "Temp ", .RangeStatusSuffix = " F", .RangeStatusDecimals = 1})
        SetDevValue(dv.HSRef, 72.46, True)
        Assert.Equal("It is Temp 72.5 F", ReplacementVariables("It is $$DSR:" & dv.HSRef.ToString & ":"))
    End Sub

    <Fact>
    Public Sub BatchWithAnEmptyEntryAndAKnownDeviceIsSomeFailed()
        TestServer.EnsureStarted()
        Dim dv As DeviceClass = OnOffLight("Desk Lamp")
        ' The Nothing entry counts as failed, yet the valid On control beside it must still set
        ' the value to 100.
        Assert.Equal(CAPIControlResponse.Some_Failed, CAPICode.CAPIControlHandler({Nothing, CAPICode.CAPIGetControlByRefAndIndex(dv.HSRef, 1)}))
        Assert.Equal(100, dv.HSdevValue)
    End Sub

    <Fact>
    Public Sub RefGivenToAnEmptyListIsKeptInSettings()
        TestServer.EnsureStarted()
        ' Clearing the list first makes the new device the first one, and its ref must then be
        ' stored as LastDevRef under Settings.
        DV_Request(DeviceList_Request.z_Clear_Device_List)
        Dim dv As DeviceClass = AddDevice("First")
        Assert.Equal(dv.HSRef.ToString, GetConfigSetting("", "Settings", "LastDevRef"))
    End Sub

    <Fact>
    Public Sub DeletedFeatureLeavesItsDeviceWithoutTheLink()
        TestServer.EnsureStarted()
        Dim root As DeviceClass = AddDevice("Fan")
        Dim f As DeviceClass = AddDevice("Speed")
        root.HSRelationship = Enums.eRelationship.Parent_Root
        f.HSRelationship = Enums.eRelationship.Child
        f.HSAssociatedDevice_Add(root.HSRef)
        root.HSAssociatedDevice_Add(f.HSRef)
        ' Deleting only the child feature must leave the root as the same instance and empty its
        ' list of associated devices.
        Assert.True(DV_Request(DeviceList_Request.Delete_Device, f.HSRef))
        Assert.Same(root, GetDeviceByRef(root.HSRef))
        Assert.Empty(root.HSAssociatedDevices)
    End Sub

    <Fact>
    Public Sub StatusImageFoundAsPngInTheHtmlFolder()
        TestServer.EnsureStarted()
        Dim dv As DeviceClass = AddDevice("Gate", Pair(ePairStatusControl.Status, 1, "Gate Open"))
        SetDevValue(dv.HSRef, 1, False)
        ' The status "Gate Open" is expected to lead to the file gateopen.png in the html folder,
        ' looked up both by ref and by device. The empty file is deleted afterwards so later tests
        ' cannot find it.
        Dim img As String = Path.Combine(gExePath, "html", "gateopen.png")
        Directory.CreateDirectory(Path.GetDirectoryName(img))
        File.WriteAllText(img, "")
        Try
            Assert.Equal("gateopen.png", CAPICode.CAPIGetStatus(dv.HSRef).ImageFile)
            Assert.Equal("gateopen.png", CAPICode.CAPIGetStatus(dv).ImageFile)
        Finally
            File.Delete(img)
        End Try
    End Sub

    <Fact>
    Public Sub RangeAroundAnotherOfTheSameStatusIsRefused()
        ' Uses a bare pairs collection with no server. The range 0 to 30 encloses the range 10 to
        ' 20, and neither pair sets a status, so the second SetValue is refused and the count
        ' stays at 1.
        Dim pairs As New Scheduler.Classes.clsVSPairs
        Assert.True(pairs.SetValue(New VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairType.Range, .RangeStart = 10, .RangeEnd = 20}))
        Assert.False(pairs.SetValue(New VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairType.Range, .RangeStart = 0, .RangeEnd = 30}))
        Assert.Equal(1, pairs.Count)
    End Sub
End Class
