Imports HSPI_TradfriSeer
Imports Xunit

''' <summary>
''' Drives the plug-in's two web pages through the HSPI interface, with Start called without a hub
''' key, so no hub comes from the INI and no bulb fetch begins. Each test checks the rendered HTML
''' or the postback answers against the shared plugin.Settings and Trådfri lists. The shutdown tests
''' confirm that ShutdownIO writes the settings and the hub list to where a fresh Settings object
''' and LoadHubList read them back.
''' </summary>
Public Class PagesTest
    Inherits PluginTest

    Public Sub New()
        Start()
    End Sub

    <Fact>
    Public Sub HubPageShowsItsFields()
        ' Uses the same page name that Start registered; the checks only look for element ids and
        ' button captions in the returned HTML.
        Dim page As String = PlugInApi.GetPagePlugin("TradfriSeerHubs", "admin", 1, "")

        For Each id In {"oDropListLocation", "oDropListLocation2", "oTextboxLocation", "oTextboxLocation2", "oCheckboxDebugLogging", "oCheckboxLogPoll", "oTextboxIP", "oTextboxKey", "oButtonAddHub", "oButtonRescanHub"}
            Assert.Contains("id='" & id & "'", page)
        Next
        Assert.Contains(">Save</button>", page)
        Assert.Contains(">Rescan bulbs</button>", page)
    End Sub

    <Fact>
    Public Sub HubPagePostbacksChangeTheSettings()
        ' The Kitchen device exists before the page is rendered, and the postback answer is
        ' expected to mark Kitchen as the selected option.
        Host.Devices(Host.NewDeviceRef("Lamp")).Location(Host) = "Kitchen"
        PlugInApi.GetPagePlugin("TradfriSeerHubs", "admin", 1, "")

        Assert.Contains("<option value='Kitchen' selected>", Post("TradfriSeerHubs", "id=oDropListLocation&DropListLocation=Kitchen"))
        Assert.Equal("Kitchen", plugin.Settings.Location)
        ' Free text arrives URL-encoded, so %20 must reach Location2 as a space, and the answer
        ' echoes the new value.
        Dim answer As String = Post("TradfriSeerHubs", "id=oTextboxLocation2&TextboxLocation2=First%20floor")
        Assert.Equal("First floor", plugin.Settings.Location2)
        Assert.Contains("New location2: First floor", answer)

        Post("TradfriSeerHubs", "id=oCheckboxDebugLogging&CheckboxDebugLogging=checked")
        Assert.True(plugin.Settings.DebugLog)
        Post("TradfriSeerHubs", "id=oCheckboxLogPoll&CheckboxLogPoll=checked")
        Assert.True(plugin.Settings.LogPoll)
        ' A checkbox postback that carries no value unchecks the box, so LogPoll goes back to
        ' False.
        Post("TradfriSeerHubs", "id=oCheckboxLogPoll")
        Assert.False(plugin.Settings.LogPoll)
    End Sub

    <Fact>
    Public Sub SavingAHubWithoutItsKeyIsRefused()
        ' The IP is set but the key is posted empty, so adding the hub must return the
        ' missing-information message and leave the Hubs INI section empty.
        Post("TradfriSeerHubs", "id=oTextboxIP&TextboxIP=127.0.0.5")
        Post("TradfriSeerHubs", "id=oTextboxKey&TextboxKey=")

        Assert.Contains("Information is missing...", Post("TradfriSeerHubs", "id=oButtonAddHub"))
        Assert.Empty(Host.GetINISectionEx("Hubs", "TradfriSeer.ini"))
    End Sub

    <Fact>
    Public Sub DevicesPageListsBulbsAndGroups()
        ' Bulbs and groups go straight into the shared Trådfri lists without any gateway call.
        Trådfri.Bulbs.Add(New TrådfriBulb(GatewayKey) With {.Name = "Desk lamp", .ID = 65537, .DeviceTypeString = "TRADFRI bulb E27 WS opal 980lm"})
        Trådfri.Groups.Add(New TrådfriGroup(GatewayKey) With {.Name = "Living room", .ID = 131073, .DeviceTypeString = "Group"})

        Dim page As String = PlugInApi.GetPagePlugin("TradfriSeerDevices", "admin", 1, "")

        ' Each row is expected as name, gateway key and ID cells in that order; the group row also
        ' carries its type string.
        Assert.Contains("<td>Desk lamp</td><td>" & GatewayKey & "</td><td>65537</td>", page)
        Assert.Contains("<td>Living room</td><td>" & GatewayKey & "</td><td>131073</td><td>Group</td>", page)
    End Sub

    <Fact>
    Public Sub ShutdownSavesTheSettings()
        plugin.Settings.Location = "Kitchen"
        plugin.Settings.DebugLog = True

        ' A new Settings object reads the values back, which shows that ShutdownIO wrote them out
        ' rather than only keeping them in memory.
        PlugInApi.ShutdownIO()

        Dim settings As New Settings
        Assert.Equal("Kitchen", settings.Location)
        Assert.True(settings.DebugLog)
    End Sub

    <Fact>
    Public Sub ShutdownSavesTheHubListThatLoadHubListReads()
        Trådfri.Hubs.Add(New TrådfriHub("127.0.0.6", GatewayKey))

        PlugInApi.ShutdownIO()
        ' Hubs are numbered from 1 as paired HubIP_n and HubKey_n entries, the same layout Start
        ' writes when it is given a key.
        Assert.Equal({"HubIP_1=127.0.0.6", "HubKey_1=" & GatewayKey}, Host.GetINISectionEx("Hubs", "TradfriSeer.ini"))

        ' Single requires exactly one hub after reloading, so LoadHubList must replace the list
        ' rather than append to the hub already in it.
        plugin.LoadHubList()
        Assert.Equal("127.0.0.6", Trådfri.Hubs.Single.IPaddress)
        Assert.Equal(GatewayKey, Trådfri.Hubs.Single.Key)
    End Sub
End Class
