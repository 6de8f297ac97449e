Imports System.Collections.Specialized
Imports HomeSeerAPI
Imports HSPI_TradfriSeer
Imports Xunit

Public Class RulesTest
    Inherits PluginTest

    Public Sub New()
        Start()
    End Sub

    <Fact>
    Public Sub DescriptionsGiveTypeKeyAndID()
        ' Descriptions are comma-separated name=value pairs, and Type, Key and ID are each read by
        ' name.
        Assert.Equal("Bulb", plugin.GetTypeFromString("Type=Bulb,Key=abc,ID=65537"))
        Assert.Equal("abc", plugin.GetKeyFromString("Type=Bulb,Key=abc,ID=65537"))
        Assert.Equal(65537, plugin.GetIDFromString("Type=Bulb,Key=abc,ID=65537"))
        Assert.Equal("Hub", plugin.GetTypeFromString("Type=Hub,Key=abc"))
        Assert.Equal("abc", plugin.GetKeyFromString("Type=Hub,Key=abc"))
        ' A hub description has no ID, and the missing ID reads as 0 rather than failing.
        Assert.Equal(0, plugin.GetIDFromString("Type=Hub,Key=abc"))
    End Sub

    <Fact>
    Public Sub GatewayDevicesBecomeBulbsByTheirModel()
        ' One JSON template serves all three bulbs; only the model text is swapped in, so the bulb
        ' type has to come from the model string alone.
        Dim json As String = "{""9003"":65537,""9001"":""Lamp"",""5750"":2,""3"":{""1"":""MODEL""},""3311"":[{""5850"":1,""5851"":127,""5706"":""efd275""}]}"

        Dim ws As TrådfriBulb = Trådfri.GetDeviceByJSON(GatewayKey, json.Replace("MODEL", "TRADFRI bulb E27 WS opal 980lm"))
        Assert.Equal(TrådfriBulb.BulbTypes.WhiteAdjustable, ws.BulbType)
        Assert.Equal(TrådfriBulb.ColorName.Warm, ws.Color)
        Assert.Equal(50, ws.Value)
        ' The light data is identical for every bulb, yet the CWS model gives RGBW, and the W
        ' model gives a Normal type and Normal colour.
        Dim cws As TrådfriBulb = Trådfri.GetDeviceByJSON(GatewayKey, json.Replace("MODEL", "TRADFRI bulb E27 CWS opal 600lm"))
        Assert.Equal(TrådfriBulb.BulbTypes.RGBW, cws.BulbType)
        Dim plain As TrådfriBulb = Trådfri.GetDeviceByJSON(GatewayKey, json.Replace("MODEL", "TRADFRI bulb E27 W opal 1000lm"))
        Assert.Equal(TrådfriBulb.BulbTypes.Normal, plain.BulbType)
        Assert.Equal(TrådfriBulb.ColorName.Normal, plain.Color)
        ' A device whose model is a remote and not a bulb comes back as Nothing.
        Assert.Null(Trådfri.GetDeviceByJSON(GatewayKey, "{""9003"":65536,""9001"":""Remote"",""5750"":0,""3"":{""1"":""TRADFRI remote control""}}"))
    End Sub

    <Fact>
    Public Sub GroupThatIsOffReadsZero()
        Dim group As New TrådfriGroup(GatewayKey)
        ' An off group reads 0 even with a nonzero level stored; once it is on, the same level
        ' reads 79.
        Assert.Equal(0, group.GetDimLevel("{""5850"":0,""5851"":200}"))
        Assert.Equal(79, group.GetDimLevel("{""5850"":1,""5851"":200}"))
    End Sub

    <Fact>
    Public Sub DebugLinesAreLoggedOnlyWhileDebugLoggingIsOn()
        ' DebugLog is checked at the time of each Log call, so switching it between calls decides
        ' each line. Normal lines get the plain prefix and debug lines get the Debug prefix.
        plugin.Settings.DebugLog = False
        Log("hidden debug line", LogType.Debug)
        Log("normal line", LogType.Normal)
        plugin.Settings.DebugLog = True
        Log("shown debug line", LogType.Debug)

        Dim lines As String() = Host.LogLines.ToArray
        Assert.DoesNotContain(lines, Function(l) l.Contains("hidden debug line"))
        Assert.Contains("TradfriSeer: normal line", lines)
        Assert.Contains("TradfriSeer Debug: shown debug line", lines)
    End Sub

    <Fact>
    Public Sub ActionDataIsStoredAndHandled()
        Dim info As New IPlugInAPI.strTrigActInfo With {.UID = 7, .evRef = 3}
        ' A fresh plug-in reports no actions and no triggers.
        Assert.Equal(0, PlugInApi.ActionCount())
        Assert.False(PlugInApi.HasTriggers)
        ' Control names join the UID with the suffix passed in, which is why the posted names
        ' below are HouseCodes_7_a and DeviceCodes_7_a.
        Assert.Contains("HouseCodes_7", PlugInApi.ActionBuildUI("_a", info))

        ' DataOut from processing is fed back as DataIn, so the later calls see the stored house
        ' and unit codes.
        info.DataIn = PlugInApi.ActionProcessPostUI(New NameValueCollection From {{"HouseCodes_7_a", "C"}, {"DeviceCodes_7_a", "12"}}, info).DataOut
        Assert.True(PlugInApi.ActionConfigured(info))
        Assert.Equal(" the system will do 'something' to a device with HouseCode C and Unitcode 12", PlugInApi.ActionFormatUI(info))
        Assert.True(PlugInApi.HandleAction(info))
        Assert.Contains(Host.LogLines.ToArray, Function(l) l.Contains("house code C, unit code 12"))

        ' Posting an empty house code replaces the stored data, and the action then counts as not
        ' configured.
        info.DataIn = PlugInApi.ActionProcessPostUI(New NameValueCollection From {{"HouseCodes_7_a", ""}}, info).DataOut
        Assert.False(PlugInApi.ActionConfigured(info))
    End Sub
End Class
