' Does HomeSeer's part for the plug-in: hands it the HomeSeer stand-in (stubs/HomeSeer), creates
' HSPI and starts it, then shows the hub page and stops it.
Imports HomeSeerAPI
Imports HSPI_TradfriSeer

Module Program
    Sub Main()
        Dim host As New HomeSeerStandIn(IO.Path.Combine(AppContext.BaseDirectory, "Config"))
        utils.hs = host
        utils.callback = host
        Dim plugIn As New HSPI
        plugIn.InitIO("")
        Console.WriteLine(plugIn.GetPagePlugin("TradfriSeerHubs", "", 0, ""))
        plugIn.ShutdownIO()
    End Sub
End Module
