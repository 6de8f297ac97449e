Imports System.IO
Imports System.Reflection
Imports HomeSeerAPI
Imports HSPI_TradfriSeer
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The lighting jobs through the plug-in's own classes, against the gateway stand-in at GatewayIP.
''' </summary>
Public Class LightingTest
    Inherits PluginTest

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every fact gets its own gateway
    ''' loaded fresh from gateway.json. Changes one test makes to State do not reach the next test.
    ''' </summary>
    Private ReadOnly Gateway As New TradfriGateway.Gateway(GatewayKey, Path.Combine(AppContext.BaseDirectory, "gateway.json"), GatewayIP)

    Public Sub New()
        ' The gateway binds GatewayIP:5684 here, before any test starts the plug-in, so the
        ' plug-in's first requests already find a listener.
        Gateway.Start()
    End Sub

    Public Overrides Sub Dispose()
        ' The base is disposed first. The gateway's Dispose then closes its socket and marks every
        ' DTLS session dead.
        MyBase.Dispose()
        Gateway.Dispose()
    End Sub

    Private Sub AddHubOnHubPage()
        Start()
        SaveHubOnHubPage()
    End Sub

    ''' <summary>
    ''' Saves the hub on the hub page, then waits until the group's devices are made, the last step
    ''' of discovery.
    ''' </summary>
    Private Sub SaveHubOnHubPage()
        ' Each text box is sent as its own postback carrying the control id, the way the page
        ' posts one changed field at a time. The add button then only posts its id.
        Post("TradfriSeerHubs", "id=oTextboxIP&TextboxIP=" & GatewayIP)
        Post("TradfriSeerHubs", "id=oTextboxKey&TextboxKey=" & GatewayKey)
        Assert.Contains("Hub saved!", Post("TradfriSeerHubs", "id=oButtonAddHub"))
        ' Once there is one group and its scene device exists, the plug-in has made every device
        ' for the hub. The asserts that follow can then read bulbs and refs without waiting again.
        Assert.True(WaitFor(Function() Trådfri.Groups.Count = 1 AndAlso Trådfri.Groups(0).SceneDeviceRef > 0))
    End Sub

    ''' <summary>
    ''' LINQ Single throws if no bulb has this ID or if two do. A lookup failure ends the test right
    ''' here rather than showing up later as a wrong ref.
    ''' </summary>
    Private Shared Function Bulb(ByVal id As Integer) As TrådfriBulb
        Return Trådfri.Bulbs.Single(Function(b) b.ID = id)
    End Function

    Private Function Statuses(ByVal ref As Integer) As String()
        Return Host.StatusPairs(ref).Select(Function(p) p.Status).ToArray
    End Function

    ''' <summary>
    ''' The gateway's session threads merge PUTs into these same objects, so the read takes the
    ''' lock. DeepClone returns a copy the caller can read after the lock is released.
    ''' </summary>
    Private Function Light(ByVal path As String) As JToken
        SyncLock Gateway.State
            Dim state As JObject = Gateway.State(path)
            ' A bulb path such as "/15001/65537" keeps its light fields in the first element of
            ' its 3311 array. A path without a 3311 key, such as the group path used below, is
            ' returned whole.
            Return If(state("3311") Is Nothing, state, state("3311")(0)).DeepClone
        End SyncLock
    End Function

    Private Sub Control(ByVal ref As Integer, ByVal value As Double)
        ' This drives the plug-in through SetIOMulti as HomeSeer would when a device control is
        ' used. It sends one control per call.
        PlugInApi.SetIOMulti(New List(Of CAPI.CAPIControl) From {New CAPI.CAPIControl With {.Ref = ref, .Label = "test", .ControlValue = value}})
    End Sub

    <Fact>
    Public Sub SavingAHubMakesDevicesForItsLights()
        AddHubOnHubPage()

        Dim descriptions As List(Of String) = Devices(False).Select(Function(d) d.DeviceType_Get(Host).Device_SubType_Description).ToList
        ' The assert counts every device the discovery made, with the main, temperature,
        ' transition and scene devices counted separately.
        Assert.Equal(12, descriptions.Count)
        For Each id In {65537, 65538, 65539}
            Assert.Contains("Type=Bulb,Key=" & GatewayKey & ",ID=" & id, descriptions)
            Assert.True(Bulb(id).TransitionTimeDeviceRef > 0)
        Next
        Assert.Contains("Type=Group,Key=" & GatewayKey & ",ID=131073", descriptions)
        ' The entry with ID 65536 in the state file gets no device, unlike the three bulbs and the
        ' group.
        Assert.DoesNotContain(descriptions, Function(d) d.EndsWith("ID=65536"))
        Assert.Equal({"Cool", "Normal", "Warm"}, Statuses(Bulb(65537).TemperatureDeviceRef))
        ' A ref of 0 means no temperature device was made for this bulb. Bulb 65539 instead gets
        ' one status for each ColorName value.
        Assert.Equal(0, Bulb(65538).TemperatureDeviceRef)
        Assert.Equal([Enum].GetNames(GetType(TrådfriBulb.ColorName)).Length, Statuses(Bulb(65539).TemperatureDeviceRef).Length)
        Assert.Equal({"Cool", "Normal", "Warm"}, Statuses(Trådfri.Groups(0).TemperatureDeviceRef))
        Assert.Equal({" ", "Relax", "Focus"}, Statuses(Trådfri.Groups(0).SceneDeviceRef))

        Dim found As List(Of TrådfriBulb) = Trådfri.Bulbs.ToList
        ' A rescan makes new bulb objects, so none of the old ones may remain. The device count
        ' stays at twelve and the main refs come back in the same order, which shows the rescan
        ' reuses the existing HomeSeer devices instead of adding new ones.
        Post("TradfriSeerHubs", "id=oButtonRescanHub")
        Assert.True(WaitFor(Function() Trådfri.Bulbs.Count = 3 AndAlso Trådfri.Bulbs.All(Function(b) Not found.Contains(b) AndAlso b.TransitionTimeDeviceRef > 0)))
        Assert.Equal(12, Host.Devices.Count)
        Assert.Equal(found.Select(Function(b) b.MainDeviceRef), Trådfri.Bulbs.Select(Function(b) b.MainDeviceRef))
    End Sub

    <Fact>
    Public Sub ASwitchedOffHubHoldsUpNoOtherHubInARescan()
        Start()
        Dim switchedOff As New TrådfriHub("127.0.0.3", "SwitchedOff1")
        switchedOff.Dispose()
        CType(GetType(TrådfriHub).GetField("PingThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(switchedOff), Threading.Thread).Join()
        GetType(TrådfriHub).GetField("_isOnline", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(switchedOff, False)
        Trådfri.Hubs.Add(switchedOff)
        Trådfri.Hubs.Add(New TrådfriHub(GatewayIP, GatewayKey))

        Post("TradfriSeerHubs", "id=oButtonRescanHub")
        ' The test passes only if the second hub's bulbs still get devices within the given wait.
        Assert.True(WaitFor(Function() Trådfri.Bulbs.Count = 3 AndAlso Trådfri.Bulbs.All(Function(b) b.MainDeviceRef > 0), 60))
    End Sub

    <Fact>
    Public Sub SceneDevicesListTheScenesOfTheirOwnHubsGroup()
        Using other As New TradfriGateway.Gateway("OtherKey789", Path.Combine(AppContext.BaseDirectory, "gateway.json"), "127.0.0.3")
            ' The second gateway loads the same state file, so both hubs have a group 131073. The
            ' two hubs differ only in this scene's 9001 field, which the check below expects among
            ' the scene statuses.
            other.State("/15005/131073/196608")("9001") = "Night"
            other.Start()
            ' Both hubs go into the INI before Start, so the plug-in loads them together at
            ' startup rather than through the hub page.
            Host.SaveINISetting("Hubs", "HubIP_1", GatewayIP, "TradfriSeer.ini")
            Host.SaveINISetting("Hubs", "HubKey_1", GatewayKey, "TradfriSeer.ini")
            Host.SaveINISetting("Hubs", "HubIP_2", "127.0.0.3", "TradfriSeer.ini")
            Host.SaveINISetting("Hubs", "HubKey_2", "OtherKey789", "TradfriSeer.ini")
            Start()

            Assert.True(WaitFor(Function() Trådfri.Groups.Count = 2 AndAlso Trådfri.Groups.All(Function(g) g.SceneDeviceRef > 0), 40))
            ' The second group shows "Night" while the first keeps its own list. This shows scene
            ' lists are kept per hub even though both groups share an ID.
            Assert.True(WaitFor(Function() Statuses(Trådfri.Groups(1).SceneDeviceRef).Contains("Night")))
            Assert.Equal({" ", "Relax", "Focus"}, Statuses(Trådfri.Groups(0).SceneDeviceRef))
        End Using
    End Sub

    <Fact>
    Public Sub ControlsReachTheGateway()
        AddHubOnHubPage()
        Dim ws As TrådfriBulb = Bulb(65537)
        Dim group As TrådfriGroup = Trådfri.Groups(0)

        ' The transition time is set first and takes effect with the switching command that
        ' follows. A control value of 2.5 reaches field 5712 as 25, ten times the value.
        Control(ws.TransitionTimeDeviceRef, 2.5)
        Control(ws.MainDeviceRef, 0)
        Assert.True(WaitFor(Function() CInt(Light("/15001/65537")("5850")) = 0 AndAlso Host.DeviceValue(ws.MainDeviceRef) = 0))
        Assert.Equal(25, CInt(Light("/15001/65537")("5712")))
        ' A main value of 50 reaches the dimmer field 5851 as 127, about half its range. A value
        ' of 255 only switches the light on again (5850 = 1).
        Control(ws.MainDeviceRef, 50)
        Assert.True(WaitFor(Function() CInt(Light("/15001/65537")("5851")) = 127 AndAlso Host.DeviceValue(ws.MainDeviceRef) = 50))
        Control(ws.MainDeviceRef, 255)
        Assert.True(WaitFor(Function() CInt(Light("/15001/65537")("5850")) = 1))

        ' The temperature control takes a ColorTemperature value and the gateway gets the hex
        ' string in 5706. The device value then reads back as the matching ColorName.
        Control(ws.TemperatureDeviceRef, TrådfriBulb.ColorTemperature.Warm)
        Assert.True(WaitFor(Function() CStr(Light("/15001/65537")("5706")) = "efd275" AndAlso Host.DeviceValue(ws.TemperatureDeviceRef) = TrådfriBulb.ColorName.Warm))
        Control(Bulb(65539).TemperatureDeviceRef, TrådfriBulb.ColorName.Blue)
        Assert.True(WaitFor(Function() CStr(Light("/15001/65539")("5706")) = "4a418a"))

        ' The same controls on the group write to the group path "/15004/131073". A scene control
        ' value is the scene's own ID, 196609, which lands in 9039.
        Control(group.MainDeviceRef, 50)
        Assert.True(WaitFor(Function() CInt(Light("/15004/131073")("5851")) = 127))
        Control(group.MainDeviceRef, 0)
        Assert.True(WaitFor(Function() CInt(Light("/15004/131073")("5850")) = 0))
        Control(group.MainDeviceRef, 255)
        Assert.True(WaitFor(Function() CInt(Light("/15004/131073")("5850")) = 1))
        Control(group.SceneDeviceRef, 196609)
        Assert.True(WaitFor(Function() CInt(Light("/15004/131073")("9039")) = 196609 AndAlso Host.DeviceValue(group.SceneDeviceRef) = 196609))
        Control(group.TemperatureDeviceRef, TrådfriBulb.ColorTemperature.Cool)
        Assert.True(WaitFor(Function() CStr(Light("/15004/131073")("5706")) = "f5faf6"))
    End Sub

    <Fact>
    Public Sub PollsFollowTheGateway()
        AddHubOnHubPage()
        ' These changes are made straight in the gateway's state under its lock, as if the lights
        ' were changed elsewhere. Removing 65538 makes later GETs on its path answer 4.04.
        SyncLock Gateway.State
            Gateway.State("/15001/65537")("3311")(0)("5851") = 127
            Gateway.State("/15001/65539")("3311")(0)("5706") = "4a418a"
            Gateway.State("/15004/131073")("9039") = 196609
            Gateway.State.Remove("/15001/65538")
        End SyncLock

        ' Polling must map each change back. Dimmer 127 reads as 50, the color string reads as
        ' Blue, and the scene ID goes to the scene device. The bulb that vanished reads -1.
        Assert.True(WaitFor(Function() Host.DeviceValue(Bulb(65537).MainDeviceRef) = 50 AndAlso
                                Host.DeviceValue(Bulb(65539).TemperatureDeviceRef) = TrådfriBulb.ColorName.Blue AndAlso
                                Host.DeviceValue(Trådfri.Groups(0).SceneDeviceRef) = 196609 AndAlso
                                Host.DeviceValue(Bulb(65538).MainDeviceRef) = -1, 40))
    End Sub

    <Fact>
    Public Sub HubDeviceShowsTheHubOnline()
        Start(GatewayKey)

        Dim hubRef As Integer = Trådfri.Hubs(0).DeviceRef
        ' The hub's own device is marked by this subtype description, and a device value of 1
        ' means the hub is online.
        Assert.Equal("Type=Hub,Key=" & GatewayKey, Host.Devices(hubRef).DeviceType_Get(Host).Device_SubType_Description)
        Assert.True(WaitFor(Function() Host.DeviceValue(hubRef) = 1))
    End Sub

    <Fact>
    Public Sub WrongKeyGetsNoDevicesUntilTheRightKeyIsSaved()
        ' Debug logging has to be on for the "Gettin groups done!" line to be written. Waiting for
        ' that line shows discovery has run to its end even though the key is wrong.
        Host.SaveINISetting("Settings", "DebugLog", "True", "TradfriSeer.ini")
        Start("WrongKey456")

        Assert.True(WaitFor(Function() Host.LogLines.ToArray.Any(Function(l) l.EndsWith("Gettin groups done!")), 60))
        Assert.Empty(Trådfri.Bulbs)
        Assert.Empty(Trådfri.Groups)
        ' With the wrong key only one device exists; going by the next assert, saving the right
        ' key adds twelve.
        Assert.Equal(1, Host.Devices.Count)

        SaveHubOnHubPage()
        Assert.Equal(3, Trådfri.Bulbs.Count)
        Assert.Equal(1 + 12, Host.Devices.Count)
    End Sub

    <Fact>
    Public Sub PluginDevicesGetNoConfigTab()
        Start(GatewayKey)

        Dim hubRef As Integer = Trådfri.Hubs(0).DeviceRef
        ' The hub device gets an empty config page. Any post to it answers DoneAndCancel, so
        ' HomeSeer shows no config tab.
        Assert.Equal("", PlugInApi.ConfigDevice(hubRef, "admin", 1, False))
        Assert.Equal(Enums.ConfigDevicePostReturn.DoneAndCancel, PlugInApi.ConfigDevicePost(hubRef, "id=x", "admin", 1))
    End Sub
End Class
