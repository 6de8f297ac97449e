Imports System.IO
Imports System.Reflection
Imports HomeSeerAPI
Imports HSPI_TradfriSeer

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts the plug-in on a new HomeSeer stand-in as InitIO does after its expiry check;
''' the plug-in and Trådfri are shared, so the tests run one at a time.
''' </summary>
Public MustInherit Class PluginTest
    Implements IDisposable

    Protected Const GatewayKey As String = "GatewayKey123"
    Protected Const GatewayIP As String = "127.0.0.2"
    Protected ReadOnly Host As New HomeSeerStandIn(Path.Combine(Path.GetTempPath(), "TradfriSeerTests", Guid.NewGuid.ToString))
    Protected ReadOnly PlugInApi As IPlugInAPI = New HSPI

    ''' <summary>
    ''' What InitIO calls after the expiry check, with a hub at GatewayIP in the INI when a key is
    ''' given.
    ''' </summary>
    Protected Sub Start(Optional ByVal hubKey As String = Nothing)
        If hubKey IsNot Nothing Then
            Host.SaveINISetting("Hubs", "HubIP_1", GatewayIP, "TradfriSeer.ini")
            Host.SaveINISetting("Hubs", "HubKey_1", hubKey, "TradfriSeer.ini")
        End If
        utils.hs = Host
        utils.callback = Host
        plugin.Settings = New Settings
        RegisterWebPage("TradfriSeerHubs", "Configure Trådfri", "Trådfri Configuration")
        RegisterWebPage("TradfriSeerDevices", "Trådfri devices", "Trådfri Devices")
        Trådfri.InitializeTrådfri()
        plugin.LoadHubList()
        GetType(CurrentPlugin).GetMethod("CheckAndCreateHubDevices", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(plugin, Nothing)
        If Trådfri.Hubs.Count > 0 Then plugin.GetBulbsAndGroupsAsync()
        plugin.Settings.TimerInterval = 300000
    End Sub

    Protected Function Post(ByVal page As String, ByVal data As String) As String
        Return PlugInApi.PostBackProc(page, data, "admin", 1)
    End Function

    Protected Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until condition() OrElse Now > deadline
            Threading.Thread.Sleep(100)
        Loop
        Return condition()
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Trådfri.IsRunning = False
        If Trådfri.Hubs IsNot Nothing Then Trådfri.Hubs.ForEach(Sub(h) h.Dispose())
    End Sub
End Class
