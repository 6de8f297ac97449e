Imports System.Text
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports System.Threading

Public Class CurrentPlugin
#Region "IPlugInAPI additions"
    ''' <summary>
    ''' Created in InitIO and saved in ShutdownIO; its Location and Location2 are copied onto every
    ''' device made here, and RestartTimer reads its TimerInterval.
    ''' </summary>
    Public Settings As Settings

    ''' <summary>
    ''' ShutdownIO stops and disposes it only when it is not Nothing; RestartTimer calls Change on
    ''' it without checking, so it must already exist by then.
    ''' </summary>
    Private WithEvents updateTimer As System.Threading.Timer
    ''' <summary>
    ''' Field initializers run when the class is constructed, so these page names come from Name()
    ''' at that moment; SelectPage matches incoming page names against the PageName of the two page
    ''' objects built from them.
    ''' </summary>
    Dim hubPageName As String = Name() & "Hubs"
    Dim devicePageName As String = Name() & "Devices"
    Dim configPage As New web_HubPage(hubPageName)
    Dim statusPage As New web_DevicePage(devicePageName)

    ''' <summary>
    ''' Hold the names offered to HomeSeer; ActionName and TriggerName return entries prefixed with
    ''' the plug-in name, and ActionCount and TriggerCount return their sizes.
    ''' </summary>
    Private actions As New classes.hsCollection
    Private triggers As New classes.hsCollection
    ''' <summary>
    ''' Class-level scratch objects handed to DeSerializeObject by the trigger and action UI
    ''' methods, so they are shared between calls; the two BuildUI methods replace them with new
    ''' empty ones when no stored data comes in.
    ''' </summary>
    Private trigger As New classes.Trigger
    Private action As New classes.Action
    ''' <summary>
    ''' Page name given to every drop-down list built for trigger and action settings.
    ''' </summary>
    Private Const Pagename As String = "Events"

    ''' <summary>
    ''' Values compared against TrigInfo.TANumber in TriggerFormatUI.
    ''' </summary>
    Private Enum TriggerTypes
        WithoutSubtriggers = 1
        WithSubtriggers = 2
    End Enum

    ''' <summary>
    ''' Values compared against TrigInfo.SubTANumber when the trigger type is WithSubtriggers.
    ''' </summary>
    Private Enum SubTriggerTypes
        LowerThan = 1
        EqualTo = 2
        HigherThan = 3
    End Enum

#End Region


#Region "IFACE Methods"
    ''' <summary>
    ''' Inistializes I/O for the plug-in. Typically, this is where communication ports 
    ''' are intialized and and starting of threads.
    ''' </summary>
    ''' <param name="port">Not used, contains a passed value from the config file.</param>
    Function InitIO(ByVal port As String) As String
        ' The order below matters: Trådfri is initialized before LoadHubList replaces
        ' Trådfri.Hubs, hub devices are built from the loaded list, and the bulb and group scan
        ' starts only when at least one hub was loaded. The scan runs on a background worker, so
        ' InitIO returns before any bulb or group device exists.
        Log("Starting initializiation.", LogType.Normal)

        If Now > New Date(2018, 3, 1) Then
            hs.WriteLog(plugin.Name & " ERROR", "This beta has expired. Check www.hjemmeautomasjon.no for a new version.")
            Environment.Exit(0)
        Else
            hs.WriteLog(plugin.Name, "This beta will expire on March 1, 2018.")
        End If


        ' Must exist before any device is created, because every create method copies
        ' Settings.Location and Location2 onto the new device.
        Me.Settings = New Settings

        RegisterWebPage(hubPageName, "Configure Trådfri", "Trådfri Configuration")
        RegisterWebPage(devicePageName, "Trådfri devices", "Trådfri Devices")


        Trådfri.InitializeTrådfri()




        Log("Checking hubs...", LogType.Debug)
        ' LoadHubList disposes any hubs already in the list and rebuilds it from the INI file, so
        ' CheckAndCreateHubDevices sees only the saved hubs.
        LoadHubList()
        CheckAndCreateHubDevices()
        If Trådfri.Hubs.Count > 0 Then
            Log("Checking bulbs and groups async...", LogType.Debug)
            GetBulbsAndGroupsAsync()
        Else
            Log("No hubs configured, skipping GetBulbsAndGroupsAsync()", LogType.Debug)
        End If


        ' 300000 ms; RestartTimer aligns the timer to whole multiples of this interval in the day.
        Settings.TimerInterval = 300000 '5 minuttes


        Console.WriteLine("Initializing done! Ready...")
        ' Every path that reaches this point returns an empty string.
        Return ""
    End Function
    Public Sub ShutdownIO()
        Try
            ' Settings and the hub list are saved while Trådfri.Hubs is still filled, and only
            ' then are the timer stopped and the hubs disposed. Hub disposal has its own empty
            ' catch, so a failing hub cannot stop the final device save; the outer catch only
            ' logs.
            IsShuttingDown = True

            ' clean up, and  terminate all threads.
            Settings.Save()
            SaveHubList()
            If updateTimer IsNot Nothing Then
                ' Change(-1, -1) disables both the due time and the period before the timer is
                ' disposed.
                updateTimer.Change(-1, -1)
                updateTimer.Dispose()
            End If
            Trådfri.IsRunning = False
            Try
                For Each hub In Trådfri.Hubs
                    hub.Dispose()
                Next
            Catch ex As Exception
            End Try


            Try
                hs.SaveEventsDevices()
            Catch ex As Exception
                Log("Could Not save devices", LogType.Error)
            End Try

        Catch ex As Exception
            Log("Error ending " & Name() & " Plug-In", LogType.Error)
        End Try

        Console.WriteLine("ShutdownIO complete.")

    End Sub
    ''' <summary>
    ''' Return the name of this interface.
    ''' </summary>
    Public Function Name() As String
        ' Used for the web page names, as each device's Interface value, to test device type
        ' strings in ConfigDevice, and to prefix trigger and action names.
        Return IFACE_NAME
    End Function
    ''' <summary>
    ''' This will access levels for this plugin. Please see constants in the HomeSeerAPI module.
    ''' </summary>
    Function AccessLevel() As Integer
        Return 1
    End Function

#End Region

#Region "WebPage Methods"
    Private webPage As Object

    ''' <summary>
    ''' Any page name that matches neither page falls back to the configuration page.
    ''' </summary>
    Private Function SelectPage(pageName As String) As Object
        Select Case pageName

            Case configPage.PageName
                Return configPage
            Case statusPage.PageName
                Return statusPage
            Case Else
                Return configPage
        End Select
    End Function

    ''' <summary>
    ''' Calls the postBackProc for the classes
    ''' </summary>
    Public Function PostBackProc(page As String, data As String, user As String, ByVal userRights As Integer) As String
        ' webPage is typed Object, so postBackProc and GetPagePlugin are late-bound calls on
        ' whichever page SelectPage returned; the chosen page is also kept in the field between
        ' calls.
        webPage = SelectPage(page)
        Return webPage.postBackProc(page, data, user, userRights)
    End Function

    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Log("GetPagePlugin name: " & pageName, LogType.Debug)
        webPage = SelectPage(pageName)
        Return webPage.GetPagePlugin(pageName, user, userRights, queryString)

    End Function
#End Region

#Region "Timer Methods"
    ''' <summary>
    ''' Deserializes into a new local Trigger, so the shared trigger field is untouched. Returns the
    ''' value of the first key containing key_to_find, an underscore and the UID, for example a key
    ''' containing "SomeValue_5" for UID 5, or Nothing when DataIn is Nothing or no key matches.
    ''' </summary>
    Private Function GetTriggerValue(key_to_find As String, TrigInfo As IPlugInAPI.strTrigActInfo) As Object
        Dim myTrigger As New classes.Trigger
        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, myTrigger)
        End If
        For Each key As String In myTrigger.Keys
            If key.Contains(key_to_find & "_" & CStr(TrigInfo.UID)) = True Then
                Return myTrigger(key)
            End If
        Next
        Return Nothing
    End Function

    Public Sub RestartTimer()
        Dim timeNow As TimeSpan = Now.TimeOfDay
        ' Rounds the time of day up to the next multiple of the interval. Example with 300000 ms:
        ' at 10:02:30 the time is 36150000 ms, 36150000 / 300000 = 120.5, the ceiling 121 gives
        ' 36300000 ms, which is 10:05:00, so timeToNext is 150000 ms.
        Dim nextWhole As TimeSpan = TimeSpan.FromMilliseconds(Math.Ceiling(Now.TimeOfDay.TotalMilliseconds / Settings.TimerInterval) * Settings.TimerInterval)
        Dim timeToNext As Long = nextWhole.Subtract(timeNow).TotalMilliseconds
        Log("RestartTimer, timeNow: " & timeNow.ToString, LogType.Debug)
        Log("RestartTimer, nextWhole: " & nextWhole.ToString, LogType.Debug)
        Log("RestartTimer, diff: " & CStr(timeToNext), LogType.Debug)
        ' The first callback comes timeToNext ms from now and then every TimerInterval ms; when
        ' the current time already sits on a boundary, timeToNext is 0 and it fires at once.
        updateTimer.Change(timeToNext, Settings.TimerInterval)
    End Sub
#End Region

#Region "Build all device types"
    ''' <summary>
    ''' Gives each hub in Trådfri.Hubs a DeviceRef, reusing a device whose description has Type Hub
    ''' and the hub's key, or creating one; a failed creation returns 0, which is then stored as the
    ''' ref.
    ''' </summary>
    Private Sub CheckAndCreateHubDevices()
        Log("CheckAndCreateHubDevices() trigging...", LogType.Normal)
        Dim trådfriDevices = Devices(False)
        Log("Plugin devices found count: " & trådfriDevices.Count, LogType.Normal)

        For Each hub In Trådfri.Hubs
            ' The Where query is deferred, so Count and FirstOrDefault each run it again within
            ' this iteration.
            ' A hub device is identified by Type "Hub" plus its key. It has no ID, so
            ' GetIDFromDevice would give 0 for it.
            Dim filteredHub = trådfriDevices.Where(Function(d As DeviceClass) GetTypeFromDevice(d) = "Hub" And GetKeyFromDevice(d) = hub.Key)
            If filteredHub.Count = 0 Then
                Log("Creating hub device for hub with key: " & hub.Key, LogType.Debug)
                hub.DeviceRef = CreateHubDevice(hub.Key)
            Else
                Log("Device found for hub with key: " & hub.Key, LogType.Debug)
                ' FirstOrDefault takes the first match when several devices share this type and
                ' key.
                hub.DeviceRef = filteredHub.FirstOrDefault.Ref(hs)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each Async method here starts a fresh BackgroundWorker and returns at once; no
    ''' RunWorkerCompleted handler is attached, so nothing is told when the work ends, and two calls
    ''' close together run in parallel.
    ''' </summary>
    Public Sub GetBulbsAsync()
        Log("GettingBulbsAsync() starting...", LogType.Debug)
        Dim bgw As New System.ComponentModel.BackgroundWorker
        AddHandler bgw.DoWork, Sub()
                                   GetBulbs()
                               End Sub
        bgw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; the device pass starts only after GetBulbListWhenHubIsOnline has
    ''' refilled Trådfri.Bulbs from every hub.
    ''' </summary>
    Private Sub GetBulbs()
        GetBulbListWhenHubIsOnline()
        CheckAndCreateBulbDevices()

        Log("Gettin bulbs done!", LogType.Debug)
    End Sub

    Public Sub GetGroupsAsync()
        Log("GettingGroupsAsync() starting...", LogType.Debug)
        Dim bgw As New System.ComponentModel.BackgroundWorker
        AddHandler bgw.DoWork, Sub()
                                   GetGroups()
                               End Sub
        bgw.RunWorkerAsync()
    End Sub

    Private Sub GetGroups()
        GetGroupListWhenHubIsOnline()
        CheckAndCreateGroupDevices()
        Log("Gettin groups done!", LogType.Debug)
    End Sub

    Public Sub GetBulbsAndGroupsAsync()
        Log("GetBulbsAndGroupsAsync() starting...", LogType.Debug)
        Dim bgw As New System.ComponentModel.BackgroundWorker
        AddHandler bgw.DoWork, Sub()
                                   GetBulbsAndGroups()
                               End Sub
        bgw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Bulbs are fetched and their devices built before groups, all on the calling thread; InitIO
    ''' and UpdateHub reach this through GetBulbsAndGroupsAsync.
    ''' </summary>
    Public Sub GetBulbsAndGroups()
        Log("Getting bulbs and groups...", LogType.Debug)
        GetBulbs()
        GetGroups()
    End Sub


    ''' <summary>
    ''' Matches each bulb to a root device by Type Bulb, Key and ID, or creates one. It then records
    ''' the refs of the ColorTemperature and TransitionTime children found among the root's
    ''' associated devices, and rewrites the value and graphic pairs of each device found. A second
    ''' run over existing devices rebuilds their pairs and adds no devices.
    ''' </summary>
    Private Sub CheckAndCreateBulbDevices()
        Log("CheckAndCreateBulbDevices() starting...", LogType.Debug)
        Dim trådfriDevices = Devices(False)
        Log("Plugin devices found count: " & trådfriDevices.Count, LogType.Normal)

        ' The loop walks this copy rather than Trådfri.Bulbs itself; any exception inside the loop
        ' ends the pass for every remaining bulb and is logged as a warning.
        Dim list As List(Of TrådfriBulb) = Trådfri.Bulbs.ToList
        Try
            For Each bulb In list
                ' Example: a bulb with Key "abc" and ID 7 matches a device whose description is
                ' "Type=Bulb,Key=abc,ID=7".
                Dim filteredDevice = trådfriDevices.Where(Function(d As DeviceClass) GetTypeFromDevice(d) = TrådfriDevice.DeviceTypes.Bulb.ToString And GetKeyFromDevice(d) = bulb.Key And GetIDFromDevice(d) = bulb.ID)
                Dim rootDevice As DeviceClass = Nothing
                If filteredDevice.Count = 0 Then
                    Log("Creating device for bulb with key: " & bulb.Key & ", ID=" & bulb.ID, LogType.Debug)
                    bulb.MainDeviceRef = CreateMainDevice(bulb, TrådfriDevice.DeviceTypes.Bulb)
                    rootDevice = hs.GetDeviceByRef(bulb.MainDeviceRef)
                Else
                    Log("Device found for bulb with key: " & bulb.Key & ", ID=" & bulb.ID, LogType.Debug)
                    rootDevice = filteredDevice.FirstOrDefault
                    bulb.MainDeviceRef = rootDevice.Ref(hs)
                End If

                ' Children are told apart by the Type in their own description; an RGBW bulb's
                ' colour child also carries Type ColorTemperature.
                For Each associatedDevice In rootDevice.AssociatedDevices(hs)
                    Dim device As DeviceClass = hs.GetDeviceByRef(associatedDevice)
                    If GetTypeFromDevice(device) = "ColorTemperature" Then
                        bulb.TemperatureDeviceRef = associatedDevice
                    End If
                    If GetTypeFromDevice(device) = "TransitionTime" Then
                        bulb.TransitionTimeDeviceRef = associatedDevice
                    End If
                Next

                ' A root without a TransitionTime child gets one now. The new ref is not stored on
                ' the bulb, and CreateTransitionTimeDevice has already configured the device, so
                ' the configure step below is skipped for it.
                If bulb.TransitionTimeDeviceRef = 0 Then
                    Dim ttRef = CreateTransitionTimeDevice(bulb.Name & " Transition time", bulb, rootDevice.Ref(hs))
                    rootDevice.AssociatedDevice_Add(hs, ttRef)
                End If

                If bulb.MainDeviceRef > 0 Then
                    ConfigureMainDevice(hs.GetDeviceByRef(bulb.MainDeviceRef), bulb, TrådfriDevice.DeviceTypes.Bulb)
                End If

                If bulb.TransitionTimeDeviceRef > 0 Then
                    ConfigureTransitionTimeDevice(hs.GetDeviceByRef(bulb.TransitionTimeDeviceRef))
                End If


                ' Only WhiteAdjustable and RGBW bulbs get their colour child reconfigured; for
                ' other types the child, if any, keeps its pairs.
                If bulb.TemperatureDeviceRef > 0 Then
                    If bulb.BulbType = TrådfriBulb.BulbTypes.WhiteAdjustable Then
                        ConfigureTemperatureDevice(hs.GetDeviceByRef(bulb.TemperatureDeviceRef))
                    ElseIf bulb.BulbType = TrådfriBulb.BulbTypes.RGBW Then
                        ConfigureColorDevice(hs.GetDeviceByRef(bulb.TemperatureDeviceRef))
                    End If
                End If
            Next
        Catch ex As Exception
            Log("Bulb collection was modified, please rescan bulbs manually. Error: " & ex.Message, LogType.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Same pass as CheckAndCreateBulbDevices, over Trådfri.Groups and with a Scene child as well.
    ''' A group's colour child is always configured with temperature pairs. A root that lacks a
    ''' Scene child does not get one here; scene devices are made only when CreateMainDevice builds
    ''' a new group root.
    ''' </summary>
    Private Sub CheckAndCreateGroupDevices()
        Log("CheckAndCreateGroupDevices() starting...", LogType.Debug)
        Dim trådfriDevices = Devices(False)
        Log("Plugin devices found count: " & trådfriDevices.Count, LogType.Normal)

        Dim list As List(Of TrådfriGroup) = Trådfri.Groups.ToList
        Try
            For Each group In list
                Dim filteredDevice = trådfriDevices.Where(Function(d As DeviceClass) GetTypeFromDevice(d) = TrådfriDevice.DeviceTypes.Group.ToString And GetKeyFromDevice(d) = group.Key And GetIDFromDevice(d) = group.ID)
                Dim rootDevice As DeviceClass = Nothing
                If filteredDevice.Count = 0 Then
                    Log("Creating device for Group with key: " & group.Key & ", ID=" & group.ID, LogType.Debug)
                    ' The group is handed in where a TrådfriBulb is expected, and the Group type
                    ' makes CreateMainDevice add the Scene child.
                    group.MainDeviceRef = CreateMainDevice(group, TrådfriDevice.DeviceTypes.Group)
                    rootDevice = hs.GetDeviceByRef(group.MainDeviceRef)
                Else
                    Log("Device found for Group with key: " & group.Key & ", ID=" & group.ID, LogType.Debug)
                    rootDevice = filteredDevice.FirstOrDefault
                    group.MainDeviceRef = rootDevice.Ref(hs)
                End If

                For Each associatedDevice In rootDevice.AssociatedDevices(hs)
                    Dim device As DeviceClass = hs.GetDeviceByRef(associatedDevice)
                    If GetTypeFromDevice(device) = "ColorTemperature" Then
                        group.TemperatureDeviceRef = associatedDevice
                    End If
                    If GetTypeFromDevice(device) = "TransitionTime" Then
                        group.TransitionTimeDeviceRef = associatedDevice
                    End If
                    If GetTypeFromDevice(device) = "Scene" Then
                        group.SceneDeviceRef = associatedDevice
                    End If
                Next

                If group.TransitionTimeDeviceRef = 0 Then
                    Dim ttRef = CreateTransitionTimeDevice(group.Name & " Transition time", group, rootDevice.Ref(hs))
                    rootDevice.AssociatedDevice_Add(hs, ttRef)
                End If

                If group.MainDeviceRef > 0 Then
                    ConfigureMainDevice(hs.GetDeviceByRef(group.MainDeviceRef), group, TrådfriDevice.DeviceTypes.Group)
                End If
                If group.TemperatureDeviceRef > 0 Then
                    ConfigureTemperatureDevice(hs.GetDeviceByRef(group.TemperatureDeviceRef))
                End If


                If group.TransitionTimeDeviceRef > 0 Then
                    ConfigureTransitionTimeDevice(hs.GetDeviceByRef(group.TransitionTimeDeviceRef))
                End If


                If group.SceneDeviceRef > 0 Then
                    ' The scene list is rebuilt from the group's current scenes on each pass,
                    ' found by the group ID and by the Key read back from the scene device's
                    ' description.
                    ConfigureSceneDevice(hs.GetDeviceByRef(group.SceneDeviceRef), group.ID)
                End If
            Next
        Catch ex As Exception
            Log("Group collection was modified, please rescan Groups manually. Error: " & ex.Message, LogType.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the new device ref, or 0 when any step throws. The description
    ''' "Type=Hub,Key=&lt;key&gt;" is what CheckAndCreateHubDevices later matches on.
    ''' </summary>
    Private Function CreateHubDevice(ByVal key As String) As Integer
        '4 - hub
        Try
            'Create a new device
            Dim dvc As DeviceClass = hs.GetDeviceByRef(hs.NewDeviceRef(Name))
            Dim deviceID As Integer = dvc.Ref(hs)
            Dim dT As New DeviceTypeInfo_m.DeviceTypeInfo
            dT.Device_Type = 4
            dT.Device_SubType_Description = "Type=Hub,Key=" & key
            dvc.DeviceType_Set(hs) = dT
            dvc.Can_Dim(hs) = False
            dvc.Interface(hs) = Name()
            dvc.InterfaceInstance(hs) = instance
            dvc.Device_Type_String(hs) = "Trådfri Hub"
            dvc.Name(hs) = "Trådfri Hub"
            dvc.Location(hs) = Settings.Location
            dvc.Location2(hs) = Settings.Location2
            dvc.Status_Support(hs) = False
            dvc.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            dvc.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            ' The device is saved before ConfigureHubDevice adds its status pairs.
            hs.SaveEventsDevices()
            ConfigureHubDevice(dvc)
            Log("Hub device created!", LogType.Normal)
            Return deviceID
        Catch ex As Exception
            Log("Unable to create basic device. Error: " & ex.Message, LogType.Warning)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Clears all value/status and value/graphic pairs first, so calling it again replaces them
    ''' rather than adding duplicates. Value 0 shows Disconnected and value 1 shows Online, each as
    ''' a status-only pair with its own graphic, side by side in row 1.
    ''' </summary>
    Public Sub ConfigureHubDevice(device As DeviceClass)
        Dim rootRef As Integer = device.Ref(hs)
        hs.DeviceVSP_ClearAll(rootRef, True)
        hs.DeviceVGP_ClearAll(rootRef, True)

        Dim pair As VSVGPairs.VSPair
        Dim pair2 As VSVGPairs.VGPair

        'Online status
        pair = New VSVGPairs.VSPair(ePairStatusControl.Status)
        pair.PairType = VSVGPairs.VSVGPairType.SingleValue
        pair.Value = 0
        pair.Status = "Disconnected"
        pair.Render = Enums.CAPIControlType.Button
        pair.ControlUse = ePairControlUse.Not_Specified
        Dim loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 1, .ColumnSpan = 0}
        pair.Render_Location = loc2
        hs.DeviceVSP_AddPair(rootRef, pair)
        pair2 = New VSVGPairs.VGPair
        pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
        pair2.Set_Value = 0
        pair2.Graphic = "/images/HomeSeer/contemporary/alarm.png"
        hs.DeviceVGP_AddPair(rootRef, pair2)

        pair = New VSVGPairs.VSPair(ePairStatusControl.Status)
        pair.PairType = VSVGPairs.VSVGPairType.SingleValue
        pair.Value = 1
        pair.Status = "Online"
        pair.Render = Enums.CAPIControlType.Button
        pair.ControlUse = ePairControlUse.Not_Specified
        loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 2, .ColumnSpan = 0}
        pair.Render_Location = loc2
        hs.DeviceVSP_AddPair(rootRef, pair)
        pair2 = New VSVGPairs.VGPair
        pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
        pair2.Set_Value = 1
        pair2.Graphic = "/images/HomeSeer/contemporary/ok.png"
        hs.DeviceVGP_AddPair(rootRef, pair2)


    End Sub

    ''' <summary>
    ''' These parsers read back the sub-type description written when the device was created.
    ''' Example: "Type=Bulb,Key=abc,ID=7" gives "Bulb", "abc" and 7.
    ''' </summary>
    Public Function GetTypeFromDevice(device As DeviceClass) As String
        Return GetTypeFromString(device.DeviceType_Get(hs).Device_SubType_Description)
    End Function
    Public Function GetTypeFromString(input As String) As String
        ' The '.' takes the first character after "Type=" whatever it is; letters and digits
        ' follow up to the first other character, such as the comma before Key. No match gives an
        ' empty string.
        Dim matcher As Regex = New Regex("(?<=Type=)(.[A-Za-z0-9]*)")
        Dim retVal As String = ""
        If matcher.IsMatch(input) Then
            retVal = matcher.Match(input).Value
        End If
        Return retVal
    End Function
    Public Function GetKeyFromDevice(device As DeviceClass) As String
        Return GetKeyFromString(device.DeviceType_Get(hs).Device_SubType_Description)
    End Function
    Public Function GetKeyFromString(input As String) As String
        ' Same pattern as the Type parser, so a key stops at the first character after its first
        ' that is not a letter or digit; "Key=ab-cd" gives "ab".
        Dim matcher As Regex = New Regex("(?<=Key=)(.[A-Za-z0-9]*)")
        Dim retVal As String = ""
        If matcher.IsMatch(input) Then
            retVal = matcher.Match(input).Value
        End If
        Return retVal
    End Function
    Public Function GetIDFromDevice(device As DeviceClass) As Integer
        Return GetIDFromString(device.DeviceType_Get(hs).Device_SubType_Description)
    End Function
    Public Function GetIDFromString(input As String) As Integer
        ' Returns 0 when the description has no "ID=" at all.
        Dim matcher As Regex = New Regex("(?<=ID=)\d*")
        Dim retVal As Integer = 0
        If matcher.IsMatch(input) Then
            retVal = CInt(matcher.Match(input).Value)
        End If
        Return retVal
    End Function


    ''' <summary>
    ''' Builds a root device for a bulb or group and its children: a colour device for
    ''' WhiteAdjustable or RGBW, always a transition time device, and a scene device for groups.
    ''' Each child is linked from the root only when its create call returned a ref above 0, so a
    ''' failed child is left out and the root is still created. Returns the root ref, or 0 if a step
    ''' here throws.
    ''' </summary>
    Private Function CreateMainDevice(bulb As TrådfriBulb, type As TrådfriDevice.DeviceTypes) As Integer
        '4 - light

        Try 'Create a new device
            Dim dvc As DeviceClass = hs.GetDeviceByRef(hs.NewDeviceRef(Name))
            Dim deviceID As Integer = dvc.Ref(hs)
            Dim dT As New DeviceTypeInfo_m.DeviceTypeInfo

            dT.Device_Type = 4
            ' The Type, Key and ID written here are the only link CheckAndCreateBulbDevices and
            ' CheckAndCreateGroupDevices use to find this device again.
            dT.Device_SubType_Description = "Type=" & type.ToString & ",Key=" & bulb.Key & ",ID=" & bulb.ID
            dvc.DeviceType_Set(hs) = dT
            dvc.Interface(hs) = Name()
            dvc.InterfaceInstance(hs) = instance
            dvc.Name(hs) = bulb.Name
            dvc.Location(hs) = Settings.Location
            dvc.Location2(hs) = Settings.Location2
            ' ConfigureMainDevice saves the device and adds its pairs before any child is created.
            ConfigureMainDevice(dvc, bulb, type)

            Dim tempRef As Integer = 0
            If bulb.BulbType = TrådfriBulb.BulbTypes.WhiteAdjustable OrElse bulb.BulbType = TrådfriBulb.BulbTypes.RGBW Then
                tempRef = CreateColorTemperatureDevice(bulb.Name & " Temperature", bulb, deviceID)
                If tempRef > 0 Then
                    dvc.AssociatedDevice_Add(hs, tempRef)
                End If
            End If

            tempRef = CreateTransitionTimeDevice(bulb.Name & " Transition time", bulb, deviceID)
            If tempRef > 0 Then
                dvc.AssociatedDevice_Add(hs, tempRef)
            End If


            If type = TrådfriDevice.DeviceTypes.Group Then
                tempRef = CreateSceneDevice(bulb.Name & " Scene", bulb.Key, bulb.ID, deviceID)
                If tempRef > 0 Then
                    dvc.AssociatedDevice_Add(hs, tempRef)
                End If
            End If

            hs.SaveEventsDevices()
            Log("Bulb device created!", LogType.Normal)
            Return deviceID
        Catch ex As Exception
            Log("Unable to create bulb device. Error: " & ex.Message, LogType.Error)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Marks the device as a dimmable parent root with status support and replaces all its pairs.
    ''' Values: -1 Offline (status only), 0 Off, 100 On, 255 On Last Level, and 1 to 99 as a "Dim
    ''' n%" slider in row 2. SetIOMulti passes the chosen value straight to SetDimLevelAsync.
    ''' Returns False after logging when any call throws.
    ''' </summary>
    Private Function ConfigureMainDevice(device As DeviceClass, bulb As TrådfriBulb, type As TrådfriDevice.DeviceTypes) As Boolean
        Try
            Dim rootRef As Integer = device.Ref(hs)
            device.Can_Dim(hs) = True
            device.Device_Type_String(hs) = "Trådfri " & type.ToString
            device.Relationship(hs) = Enums.eRelationship.Standalone
            device.Relationship(hs) = Enums.eRelationship.Parent_Root
            device.Status_Support(hs) = True
            device.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            device.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            hs.SaveEventsDevices()

            hs.DeviceVSP_ClearAll(rootRef, True)
            hs.DeviceVGP_ClearAll(rootRef, True)

            Dim pair As VSVGPairs.VSPair
            Dim pair2 As VSVGPairs.VGPair


            'Online status
            pair = New VSVGPairs.VSPair(ePairStatusControl.Status)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = -1
            pair.Status = "Offline"
            pair.Render = Enums.CAPIControlType.Button
            pair.ControlUse = ePairControlUse.Not_Specified
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = -1
            pair2.Graphic = "/images/HomeSeer/status/unknown.png"
            hs.DeviceVGP_AddPair(rootRef, pair2)


            'Status
            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = 0
            pair.Status = "Off"
            pair.Render = Enums.CAPIControlType.Button
            pair.ControlUse = ePairControlUse._Off
            Dim loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 1, .ColumnSpan = 0}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = 0
            pair2.Graphic = "/images/HomeSeer/status/off.gif"
            hs.DeviceVGP_AddPair(rootRef, pair2)

            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = 100
            pair.Status = "On"
            pair.Render = Enums.CAPIControlType.Button
            pair.ControlUse = ePairControlUse._On
            loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 2, .ColumnSpan = 0}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = 100
            pair2.Graphic = "/images/HomeSeer/status/on.gif"
            hs.DeviceVGP_AddPair(rootRef, pair2)


            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = 255
            pair.Status = "On Last Level"
            pair.Render = Enums.CAPIControlType.Button
            pair.ControlUse = ePairControlUse._On_Alternate
            loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 3, .ColumnSpan = 0}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = 255
            pair2.Graphic = "/images/HomeSeer/status/on.gif"
            hs.DeviceVGP_AddPair(rootRef, pair2)


            'Actual dimmer settings are a % setting
            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.Range
            pair.RangeStart = 1
            pair.RangeEnd = 99
            pair.Value = 255
            pair.RangeStatusPrefix = "Dim "
            pair.RangeStatusSuffix = "%"
            pair.RangeStatusDecimals = 0
            pair.Render = Enums.CAPIControlType.ValuesRangeSlider
            pair.ControlUse = ePairControlUse._Dim
            loc2 = New Enums.CAPIControlLocation With {.Row = 2, .Column = 1, .ColumnSpan = 3}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            ' Graphic ranges: 1 to 5.99 uses dim-00. The loop then adds 6 to 15.99 with dim-00, 16
            ' to 25.99 with dim-10 and so on, up to 96 to 105.99 with dim-90, and 96 to 99.99 is
            ' added again with on.gif. Example: 42 falls in i = 3, the range 36 to 45.99, drawn
            ' with dim-30.gif.
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.Range
            pair2.RangeStart = 1
            pair2.RangeEnd = 5.99999999
            pair2.Graphic = "/images/HomeSeer/status/dim-00.gif"
            hs.DeviceVGP_AddPair(rootRef, pair2)
            For i As Integer = 0 To 9
                pair2 = New VSVGPairs.VGPair
                pair2.PairType = VSVGPairs.VSVGPairType.Range
                pair2.RangeStart = i * 10 + 6
                pair2.RangeEnd = i * 10 + 15.99999999
                pair2.Graphic = "/images/HomeSeer/status/dim-" & CStr(i) & "0.gif"
                hs.DeviceVGP_AddPair(rootRef, pair2)
            Next
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.Range
            pair2.RangeStart = 96
            pair2.RangeEnd = 99.99999999
            pair2.Graphic = "/images/HomeSeer/status/on.gif"
            hs.DeviceVGP_AddPair(rootRef, pair2)

            Return True
        Catch ex As Exception
            Log("Unable to configure color bulb device. Error: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a child tied to rootRef, described as Type ColorTemperature with the bulb's Key and
    ''' ID, then adds temperature or colour pairs by bulb type; for any other type it adds no pairs.
    ''' Returns the ref, or 0 if a step throws.
    ''' </summary>
    Private Function CreateColorTemperatureDevice(deviceName As String, bulb As TrådfriBulb, rootRef As Integer) As Integer
        '4 - light

        Try 'Create a new device
            Dim dvc As DeviceClass = hs.GetDeviceByRef(hs.NewDeviceRef(deviceName))
            Dim deviceID As Integer = dvc.Ref(hs)
            Dim dT As New DeviceTypeInfo_m.DeviceTypeInfo
            dT.Device_Type = 4
            dT.Device_SubType_Description = "Type=ColorTemperature,Key=" & bulb.Key & ",ID=" & bulb.ID
            dvc.DeviceType_Set(hs) = dT

            dvc.Can_Dim(hs) = True
            dvc.Interface(hs) = Name()
            dvc.InterfaceInstance(hs) = instance
            ' The child side of the link is set here; CreateMainDevice adds the link from the root
            ' side with the returned ref.
            dvc.Relationship(hs) = Enums.eRelationship.Child
            dvc.AssociatedDevice_Add(hs, rootRef)
            dvc.Name(hs) = deviceName
            dvc.Location(hs) = Settings.Location
            dvc.Location2(hs) = Settings.Location2
            dvc.Status_Support(hs) = True
            dvc.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            dvc.MISC_Set(hs, Enums.dvMISC.NO_LOG)

            hs.SaveEventsDevices()
            If bulb.BulbType = TrådfriBulb.BulbTypes.WhiteAdjustable Then
                ConfigureTemperatureDevice(dvc)
            ElseIf bulb.BulbType = TrådfriBulb.BulbTypes.RGBW Then
                ConfigureColorDevice(dvc)
            End If
            hs.SaveEventsDevices()
            Return deviceID
        Catch ex As Exception
            Log("Unable to create colortemperature device. Error: " & ex.Message, LogType.Error)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Replaces all pairs with three buttons in one row, Cool, Normal and Warm, whose values come
    ''' from ColorTemperature and labels from ColorName. SetIOMulti casts whichever value is chosen
    ''' to ColorName before SetColorAsync.
    ''' </summary>
    Private Function ConfigureTemperatureDevice(device As DeviceClass, Optional RGB_device As Boolean = False) As Boolean
        Try
            Dim rootRef As Integer = device.Ref(hs)
            device.Can_Dim(hs) = False
            device.Device_Type_String(hs) = "Trådfri Bulb Temperature"
            device.Status_Support(hs) = True
            device.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            device.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            hs.SaveEventsDevices()

            hs.DeviceVSP_ClearAll(rootRef, True)
            hs.DeviceVGP_ClearAll(rootRef, True)

            Dim pair As VSVGPairs.VSPair
            Dim pair2 As VSVGPairs.VGPair

            'Control dimming
            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = TrådfriBulb.ColorTemperature.Cool
            pair.Status = TrådfriBulb.ColorName.Cool.ToString
            pair.Render = Enums.CAPIControlType.Button
            pair.ControlUse = ePairControlUse.Not_Specified
            Dim loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 1, .ColumnSpan = 0}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = TrådfriBulb.ColorTemperature.Cool
            pair2.Graphic = "/images/HomeSeer/contemporary/cool.png"
            hs.DeviceVGP_AddPair(rootRef, pair2)

            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = TrådfriBulb.ColorTemperature.Normal
            pair.Status = TrådfriBulb.ColorName.Normal.ToString
            pair.Render = Enums.CAPIControlType.Button
            pair.ControlUse = ePairControlUse.Not_Specified
            loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 2, .ColumnSpan = 0}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = TrådfriBulb.ColorTemperature.Normal
            pair2.Graphic = "/images/HomeSeer/contemporary/yellow.png"
            hs.DeviceVGP_AddPair(rootRef, pair2)

            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = TrådfriBulb.ColorTemperature.Warm
            pair.Status = TrådfriBulb.ColorName.Warm.ToString
            pair.Render = Enums.CAPIControlType.Button
            pair.ControlUse = ePairControlUse.Not_Specified
            loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 3, .ColumnSpan = 0}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = TrådfriBulb.ColorTemperature.Warm
            pair2.Graphic = "/images/HomeSeer/contemporary/red.png"
            hs.DeviceVGP_AddPair(rootRef, pair2)

            Return True
        Catch ex As Exception
            Log("Unable to configure temperature device. Error: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one value per ColorName member in enum order, shown as a value list rather than
    ''' buttons. Each label swaps underscores for spaces, so Cold_sky reads "Cold sky". The device
    ''' type string is the same one temperature devices get.
    ''' </summary>
    Private Function ConfigureColorDevice(device As DeviceClass, Optional RGB_device As Boolean = False) As Boolean
        Try
            Dim rootRef As Integer = device.Ref(hs)
            device.Can_Dim(hs) = False
            device.Device_Type_String(hs) = "Trådfri Bulb Temperature"
            device.Status_Support(hs) = True
            device.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            device.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            hs.SaveEventsDevices()

            hs.DeviceVSP_ClearAll(rootRef, True)
            hs.DeviceVGP_ClearAll(rootRef, True)


            Dim pair As VSVGPairs.VSPair
            Dim pair2 As VSVGPairs.VGPair

            'Control dimming
            For Each item In [Enum].GetValues(GetType(TrådfriBulb.ColorName))
                pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                pair.PairType = VSVGPairs.VSVGPairType.SingleValue
                pair.Value = CInt(item)
                pair.Status = item.ToString.Replace("_", " ")
                pair.Render = Enums.CAPIControlType.Values
                pair.ControlUse = ePairControlUse.Not_Specified
                hs.DeviceVSP_AddPair(rootRef, pair)
                pair2 = New VSVGPairs.VGPair
                pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
                pair2.Set_Value = CInt(item)
                pair2.Graphic = GetColorImageUrl(CInt(item))
                hs.DeviceVGP_AddPair(rootRef, pair2)
            Next

            Return True
        Catch ex As Exception
            Log("Unable to configure color device. Error: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cool, Normal and Warm get the blue, yellow and red images also used by the temperature
    ''' buttons; every other listed colour gets custom-color.png, and a value outside the listed
    ''' names gets unknown.png.
    ''' </summary>
    Private Function GetColorImageUrl(color As TrådfriBulb.ColorName) As String
        Select Case color
            Case TrådfriBulb.ColorName.Blue

                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Candlelight
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Cold_sky
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Cool
                Return "/images/HomeSeer/contemporary/blue.png"
            Case TrådfriBulb.ColorName.Cool_daylight
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Dark_Peach
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Light_Blue
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Light_Pink
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Light_Purple
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Lime
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Normal
                Return "/images/HomeSeer/contemporary/yellow.png"
            Case TrådfriBulb.ColorName.Peach
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Saturated_Pink
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Saturated_Purple
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Saturated_Red
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Sunrise
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Warm
                Return "/images/HomeSeer/contemporary/red.png"
            Case TrådfriBulb.ColorName.Warm_Amber
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case TrådfriBulb.ColorName.Yellow
                Return "/images/HomeSeer/contemporary/custom-color.png"
            Case Else
                Return "/images/HomeSeer/contemporary/unknown.png"
        End Select
    End Function

    ''' <summary>
    ''' Creates a child described as Type TransitionTime with the bulb's Key and ID, configures it,
    ''' and sets its starting value to 0.5 with the trigger flag False. Returns the ref, or 0 if a
    ''' step throws.
    ''' </summary>
    Private Function CreateTransitionTimeDevice(deviceName As String, bulb As TrådfriBulb, rootRef As Integer) As Integer
        '4 - light

        Try 'Create a new device
            Dim dvc As DeviceClass = hs.GetDeviceByRef(hs.NewDeviceRef(deviceName))
            Dim deviceID As Integer = dvc.Ref(hs)
            Dim dT As New DeviceTypeInfo_m.DeviceTypeInfo
            dT.Device_Type = 4
            dT.Device_SubType_Description = "Type=TransitionTime,Key=" & bulb.Key & ",ID=" & bulb.ID
            dvc.DeviceType_Set(hs) = dT
            dvc.Can_Dim(hs) = True
            dvc.Interface(hs) = Name()
            dvc.InterfaceInstance(hs) = instance
            dvc.Relationship(hs) = Enums.eRelationship.Child
            dvc.AssociatedDevice_Add(hs, rootRef)
            dvc.Name(hs) = deviceName
            dvc.Location(hs) = Settings.Location
            dvc.Location2(hs) = Settings.Location2
            dvc.Status_Support(hs) = True
            dvc.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            dvc.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            hs.SaveEventsDevices()
            ConfigureTransitionTimeDevice(dvc)
            hs.SetDeviceValueByRef(dvc.Ref(hs), 0.5, False)
            hs.SaveEventsDevices()
            Return deviceID
        Catch ex As Exception
            Log("Unable to create transition time device. Error: " & ex.Message, LogType.Error)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Replaces the pairs with one number text box taking 0 to 65535, shown with one decimal and "
    ''' seconds", so the start value 0.5 reads "0.5 seconds".
    ''' </summary>
    Private Function ConfigureTransitionTimeDevice(device As DeviceClass) As Boolean
        Try
            Dim rootRef As Integer = device.Ref(hs)
            device.Can_Dim(hs) = False
            device.Device_Type_String(hs) = "Trådfri Bulb Transition Time"
            device.Status_Support(hs) = True
            device.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            device.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            hs.SaveEventsDevices()

            hs.DeviceVSP_ClearAll(rootRef, True)
            hs.DeviceVGP_ClearAll(rootRef, True)

            Dim pair As VSVGPairs.VSPair
            Dim pair2 As VSVGPairs.VGPair

            'Transition time
            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.Range
            pair.RangeStart = 0
            pair.RangeEnd = 65535
            pair.RangeStatusSuffix = " seconds"
            pair.RangeStatusDecimals = 1
            pair.Render = Enums.CAPIControlType.TextBox_Number
            pair.ControlUse = ePairControlUse.Not_Specified
            Dim loc2 = New Enums.CAPIControlLocation With {.Row = 1, .Column = 1, .ColumnSpan = 0}
            pair.Render_Location = loc2
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair
            pair2.PairType = VSVGPairs.VSVGPairType.Range
            pair2.RangeStart = 0
            pair2.RangeEnd = 65535
            pair2.Set_Value = TrådfriBulb.ColorTemperature.Cool
            pair2.Graphic = "/images/HomeSeer/contemporary/timers.png"
            hs.DeviceVGP_AddPair(rootRef, pair2)


            Return True
        Catch ex As Exception
            Log("Unable to configure transition time device. Error: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The scene device keeps the group's Key and ID, and ConfigureSceneDevice finds the group's
    ''' scenes by that Key and ID.
    ''' </summary>
    Private Function CreateSceneDevice(deviceName As String, key As String, ID As Integer, rootRef As Integer) As Integer
        Try 'Create a new device
            Dim dvc As DeviceClass = hs.GetDeviceByRef(hs.NewDeviceRef(deviceName))
            Dim deviceID As Integer = dvc.Ref(hs)
            Dim dT As New DeviceTypeInfo_m.DeviceTypeInfo
            dT.Device_Type = 4
            dT.Device_SubType_Description = "Type=Scene,Key=" & key & ",ID=" & CStr(ID)
            dvc.DeviceType_Set(hs) = dT
            dvc.Interface(hs) = Name()
            dvc.InterfaceInstance(hs) = instance
            dvc.Relationship(hs) = Enums.eRelationship.Child
            dvc.AssociatedDevice_Add(hs, rootRef)
            dvc.Name(hs) = deviceName
            dvc.Location(hs) = Settings.Location
            dvc.Location2(hs) = Settings.Location2
            dvc.Status_Support(hs) = True
            dvc.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            dvc.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            hs.SaveEventsDevices()
            ' Configuring needs a group with this ID and Key already in Trådfri.Groups; without
            ' one ConfigureSceneDevice logs and returns False, and the device is still kept and
            ' its ref returned.
            ConfigureSceneDevice(dvc, ID)
            hs.SaveEventsDevices()
            Return deviceID
        Catch ex As Exception
            Log("Unable to create scene device. Error: " & ex.Message, LogType.Error)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Rebuilds the scene list: value 0 with a blank label comes first, then one value per scene,
    ''' with its SceneID as value and its Name as label. SetIOMulti sends the chosen SceneID to
    ''' SetSceneAsync.
    ''' </summary>
    Private Function ConfigureSceneDevice(device As DeviceClass, ID As Integer) As Boolean
        Try
            ' The group is matched by ID and by the hub key in the device's description. If no
            ' group matches, FirstOrDefault returns Nothing, and the exception raised below is
            ' caught, logged, and returns False.
            Dim scenes As List(Of TrådfriScene) = Trådfri.Groups.Where(Function(d As TrådfriGroup) d.ID = ID And d.Key = GetKeyFromDevice(device)).FirstOrDefault.Scenes

            Dim rootRef As Integer = device.Ref(hs)
            device.Can_Dim(hs) = False
            device.Device_Type_String(hs) = "Trådfri Scene"
            device.Status_Support(hs) = True
            device.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            device.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            hs.SaveEventsDevices()

            hs.DeviceVSP_ClearAll(rootRef, True)
            hs.DeviceVGP_ClearAll(rootRef, True)

            Dim pair As VSVGPairs.VSPair
            Dim pair2 As VSVGPairs.VGPair

            pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            pair.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair.Value = 0
            pair.Status = " "
            pair.Render = Enums.CAPIControlType.Values
            hs.DeviceVSP_AddPair(rootRef, pair)
            pair2 = New VSVGPairs.VGPair()
            pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
            pair2.Set_Value = 0
            pair2.Graphic = "/images/HomeSeer/contemporary/alarmheartbeat.png"
            hs.DeviceVGP_AddPair(rootRef, pair2)

            If scenes.Count > 0 Then
                For Each scene In scenes
                    pair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    pair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    pair.Value = scene.SceneID
                    pair.Status = scene.Name
                    pair.Render = Enums.CAPIControlType.Values
                    hs.DeviceVSP_AddPair(rootRef, pair)
                    pair2 = New VSVGPairs.VGPair
                    pair2.PairType = VSVGPairs.VSVGPairType.SingleValue
                    pair2.Set_Value = scene.SceneID
                    pair2.Graphic = "/images/HomeSeer/contemporary/alarmheartbeat.png"
                    hs.DeviceVGP_AddPair(rootRef, pair2)
                Next
            End If
            Return True
        Catch ex As Exception
            Log("Unable to configure scene device. Error: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function
#End Region

#Region "LoadHubList save and restore"
    ''' <summary>
    ''' Clears the Hubs section first so a removed hub leaves no entry, then writes HubIP_n and
    ''' HubKey_n for n counting from 1 in list order. LoadHubList and UpdateHub read these same
    ''' 1-based names.
    ''' </summary>
    Public Sub SaveHubList()
        Log("SaveHubList() starting...", LogType.Debug)
        hs.ClearINISection("Hubs", "TradfriSeer.ini")
        Dim i = 0
        For Each hub In Trådfri.Hubs
            i += 1
            hs.SaveINISetting("Hubs", "HubIP_" & i, hub.IPaddress, "TradfriSeer.ini")
            hs.SaveINISetting("Hubs", "HubKey_" & i, hub.Key, "TradfriSeer.ini")
        Next
        Log("SaveHubList() done!", LogType.Debug)
    End Sub

    ''' <summary>
    ''' Disposes the current hubs before replacing the list; an empty INI section leaves
    ''' Trådfri.Hubs empty.
    ''' </summary>
    Sub LoadHubList()
        Log("LoadHubList() starting...", LogType.Debug)
        For Each hub In Trådfri.Hubs
            hub.Dispose()
        Next
        Trådfri.Hubs = New List(Of TrådfriHub)
        Dim keys() As String = hs.GetINISectionEx("Hubs", "TradfriSeer.ini")
        If keys.Count = 0 Then
            Exit Sub
        End If
        ' The hub count is the single digit after the first underscore in the last section entry.
        ' SaveHubList writes HubKey_n last, so with two hubs the last entry is HubKey_2 and
        ' hubsToLoad is 2.
        Dim hubsToLoad = CInt(New Regex("(?<=_)(\d)").Match(keys(keys.Count - 1)).Value)
        For i = 1 To hubsToLoad
            Dim ip = hs.GetINISetting("Hubs", "HubIP_" & i, "", "TradfriSeer.ini")
            Dim key = hs.GetINISetting("Hubs", "HubKey_" & i, "", "TradfriSeer.ini")
            ' A number with a missing IP or key is skipped, so hubs after it move down one place
            ' in the list.
            If ip <> "" AndAlso key <> "" Then
                Dim hub = New TrådfriHub(ip, key, "")
                Trådfri.Hubs.Add(hub)
            End If
        Next
        Log("LoadHubList() done!", LogType.Debug)
    End Sub

#End Region

    ''' <summary>
    ''' hubNumber is the 1-based index used in the INI names. If a hub already sits at that place,
    ''' its IP and key are overwritten and InitializeCoAP is called again; otherwise a new hub is
    ''' appended only when both values are non-empty. Example: with two hubs, hubNumber 2 updates
    ''' Trådfri.Hubs(1) and hubNumber 3 adds one. Either way a background rescan of bulbs and groups
    ''' follows.
    ''' </summary>
    Public Sub UpdateHub(ByVal hubNumber As Integer)
        Log("UpdateHub() #" & hubNumber, LogType.Debug)
        Dim ip = hs.GetINISetting("Hubs", "HubIP_" & hubNumber, "", "TradfriSeer.ini")
        Dim key = hs.GetINISetting("Hubs", "HubKey_" & hubNumber, "", "TradfriSeer.ini")
        If Trådfri.Hubs.Count >= hubNumber Then
            Log("Updating existing hub", LogType.Debug)
            Trådfri.Hubs(hubNumber - 1).IPaddress = ip
            Trådfri.Hubs(hubNumber - 1).Key = key
            Trådfri.Hubs(hubNumber - 1).InitializeCoAP()
        Else
            Log("Adding new hub", LogType.Debug)
            If ip <> "" AndAlso key <> "" Then
                Log("IP=" & ip & ", Key=" & key, LogType.Debug)
                Dim hub = New TrådfriHub(ip, key, "")
                Trådfri.Hubs.Add(hub)
            End If
        End If
        Log("UpdateHub() done! Getting bulbs async...", LogType.Debug)
        GetBulbsAndGroupsAsync()
    End Sub

    ''' <summary>
    ''' Empties Trådfri.Bulbs under SyncHandle, then for each hub in turn queues one GetBulbs
    ''' command and blocks until that command's AutoResetEvent is set, so hubs are read one after
    ''' another. That wait has no timeout. Any exception stops the remaining hubs and is logged.
    ''' </summary>
    Private Sub GetBulbListWhenHubIsOnline()
        Log("GetBulbListWhenHubIsOnline() starting...", LogType.Debug)
        Try
            SyncLock Trådfri.SyncHandle
                Trådfri.Bulbs.Clear()
            End SyncLock
            For Each hub In Trådfri.Hubs
                If hub.IsOnline = False Then
                    Log("GetBulbListWhenHubIsOnline(): Waiting for hub to be online...", LogType.Debug)
                End If
                ' Polls every 250 ms for up to 30 seconds, so an offline hub holds up no hub after
                ' it in the list. Queries to a hub still offline then return at once.
                Dim waitUntil As Date = Now.AddSeconds(30)
                Do Until hub.IsOnline OrElse Now > waitUntil
                    Thread.Sleep(250)
                Loop
                Log("GetBulbListWhenHubIsOnline(): Hub is online, getting bulbs...", LogType.Debug)
                Dim cmd As TrådfriCommand
                SyncLock Trådfri.SyncHandle
                    cmd = New TrådfriCommand(hub.Key, TrådfriCommand.QueueCommands.GetBulbs)
                    ' A command is queued only when Contains finds no equal one already waiting.
                    If Not Trådfri.CommandQueue.Contains(cmd) Then
                        Trådfri.CommandQueue.Enqueue(cmd)
                    End If
                End SyncLock
                Log("GetBulbListWhenHubIsOnline(): GetBulbs() queued...", LogType.Debug)
                cmd.AutoResetEvent.WaitOne()
                Log("GetBulbListWhenHubIsOnline(): Total bulbs found: " & Trådfri.Bulbs.Count, LogType.Debug)
            Next
        Catch ex As Exception
            Log("GetBulbListWhenHubIsOnline() ERROR: " & ex.Message, LogType.Error)
        End Try
        Log("GetBulbListWhenHubIsOnline() done!", LogType.Debug)
    End Sub
    ''' <summary>
    ''' Same sequence as GetBulbListWhenHubIsOnline, clearing Trådfri.Groups and queuing the
    ''' GetGroups command.
    ''' </summary>
    Private Sub GetGroupListWhenHubIsOnline()
        Log("GetGroupsListWhenHubIsOnline() starting...", LogType.Debug)
        Try
            SyncLock Trådfri.SyncHandle
                Trådfri.Groups.Clear()
            End SyncLock
            For Each hub In Trådfri.Hubs
                If hub.IsOnline = False Then
                    Log("GetGroupsListWhenHubIsOnline(): Waiting for hub to be online...", LogType.Debug)
                End If
                Dim waitUntil As Date = Now.AddSeconds(30)
                Do Until hub.IsOnline OrElse Now > waitUntil
                    Thread.Sleep(250)
                Loop
                Log("GetGroupsListWhenHubIsOnline(): Hub is online, getting groups...", LogType.Debug)
                Dim cmd As TrådfriCommand
                SyncLock Trådfri.SyncHandle
                    cmd = New TrådfriCommand(hub.Key, TrådfriCommand.QueueCommands.GetGroups)
                    If Not Trådfri.CommandQueue.Contains(cmd) Then
                        Trådfri.CommandQueue.Enqueue(cmd)
                    End If
                End SyncLock
                Log("GetGroupListWhenHubIsOnline(): GetGroups() queued...", LogType.Debug)
                cmd.AutoResetEvent.WaitOne()
                Log("GetGroupsListWhenHubIsOnline(): Total groups found: " & Trådfri.Groups.Count, LogType.Debug)
            Next
        Catch ex As Exception
            Log("GetGroupsListWhenHubIsOnline() ERROR: " & ex.Message, LogType.Error)
        End Try
        Log("GetGroupsListWhenHubIsOnline() done!", LogType.Debug)
    End Sub

#Region "Hidden Interface Methods"
    ''' <summary>
    ''' Returns an empty body for a device whose type string does not contain Name(). Otherwise the
    ''' type string, with the name removed and trimmed, picks the page: "Root" shows a fixed note,
    ''' "Temperature" shows a text box with a Save button, and any other gets an empty string.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Dim m_WebPage_Body As String
        Dim dvc As DeviceClass = Nothing
        Dim stb As StringBuilder = New StringBuilder
        Dim deviceName As String

        dvc = hs.GetDeviceByRef(ref)

        If Not dvc.Device_Type_String(hs).Contains(Name) Then
            Return String.Empty
        End If

        Dim ped As PlugExtraData.clsPlugExtraData = dvc.PlugExtraData_Get(hs) 'grab the current device PED
        Dim pluginName As String = Name()
        deviceName = dvc.Device_Type_String(hs).Replace(Name, "").Trim
        Select Case deviceName
            Case "Root" 'device 
                stb.Append("<form id='frmSample' name='SampleTab' method='Post'>")

                stb.Append("Nothing special to configure for the basic device. :-)")

                stb.Append("</form>")

                m_WebPage_Body = stb.ToString
            Case "Temperature" 'device type string

                ' PEDGet reads this plug-in's entry from the device's extra data; an empty result
                ' is replaced by a prompt text.
                Dim valToDisplay As String = PEDGet(ped, pluginName)

                If valToDisplay = String.Empty Then
                    valToDisplay = "The text in this textbox is saved with the actual device"
                End If

                Dim textbox As New clsJQuery.jqTextBox("savedTextbox", "", valToDisplay, "", 100, False)
                Dim button As New clsJQuery.jqButton("Save", "Done", "DeviceUtility", True)

                stb.Append("<form id='frmSample' name='SampleTab' method='Post'>")

                stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='610'>")
                stb.Append("  <tr><td colspan='4' align='Center' style='font-size:10pt; height:30px;' nowrap>Text to be saved with the device.</td></tr>")
                stb.Append("  <tr>")
                stb.Append("   <td nowrap class='tablecolumn' align='center' width='70'>Text:</td>")
                stb.Append("   <td nowrap class='tablecolumn' align='center' width='200'>&nbsp;</td>")
                stb.Append("  </tr>")
                stb.Append("  <tr>")
                stb.Append("   <td class='tablerowodd' align='center'>" & textbox.Build & "</td>")
                stb.Append("   <td class='tablerowodd' align='left'>" & button.Build & "</td>")
                stb.Append("  </tr>")
                stb.Append(" </table>")

                stb.Append("</form>")

                m_WebPage_Body = stb.ToString
            Case Else
                m_WebPage_Body = String.Empty
        End Select
        Return m_WebPage_Body

    End Function

    ''' <summary>
    ''' Parses the posted form as a query string. Only an "Advanced" type string stores the
    ''' savedTextbox value in the device's extra data and saves devices; "Hub" and any other name
    ''' change nothing. DoneAndCancel is returned on every path, including after a logged exception.
    ''' </summary>
    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Dim result As Enums.ConfigDevicePostReturn = Enums.ConfigDevicePostReturn.DoneAndCancel

        Try

            Dim dvc As DeviceClass = hs.GetDeviceByRef(ref)
            Dim ped As PlugExtraData.clsPlugExtraData = dvc.PlugExtraData_Get(hs) 'grab the current device PED
            Dim pluginName As String = Name()

            Dim parts As Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(data)

            Dim isObjectName As String = dvc.Device_Type_String(hs).Replace(Name, "").Trim

            Select Case isObjectName
                Case "Hub"
                Case "Advanced"
                    Dim value As String = parts("savedTextbox")
                    ped = dvc.PlugExtraData_Get(hs)
                    PEDAdd(ped, pluginName, value)

                    dvc.PlugExtraData_Set(hs) = ped
                    hs.SaveEventsDevices()
            End Select

            Return result

        Catch ex As Exception
            Log("ConfigDevicePost: " & ex.Message, LogType.Error)

        End Try

        Return result

    End Function
#End Region

#Region "Device control"
    ''' <summary>
    ''' Each control is routed by the Type in its device's description: Bulb and Group by
    ''' MainDeviceRef, Scene by SceneDeviceRef, and ColorTemperature by TemperatureDeviceRef over
    ''' bulbs and groups together. Hub and unknown types do nothing, and a request whose ref matches
    ''' no object is dropped without a log.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        For Each CC In colSend
            Log("SetIOMulti triggered, checking CAPI '" & CC.Label & "' on device " & CStr(CC.Ref), LogType.Debug)
            Dim device As DeviceClass = hs.GetDeviceByRef(CC.Ref)
            ' The lists are read under SyncHandle, as a rescan clears and refills them.
            SyncLock Trådfri.SyncHandle
                Select Case GetTypeFromDevice(device)
                    Case "Hub"
                    Case "Bulb"
                        ' Example: the On button sends ControlValue 100, so SetDimLevelAsync(100)
                        ' runs; the slider at 40 sends 40.
                        Dim bulb As TrådfriBulb = Trådfri.Bulbs.Where(Function(b As TrådfriBulb) b.MainDeviceRef = CC.Ref).FirstOrDefault
                        If bulb IsNot Nothing Then
                            bulb.SetDimLevelAsync(CInt(CC.ControlValue))
                        End If
                    Case "Group"
                        Dim group As TrådfriGroup = Trådfri.Groups.Where(Function(g As TrådfriGroup) g.MainDeviceRef = CC.Ref).FirstOrDefault
                        If group IsNot Nothing Then
                            group.SetDimLevelAsync(CInt(CC.ControlValue))
                        End If
                    Case "Scene"
                        Dim group As TrådfriGroup = Trådfri.Groups.Where(Function(g As TrådfriGroup) g.SceneDeviceRef = CC.Ref).FirstOrDefault
                        If group IsNot Nothing Then
                            group.SetSceneAsync(CInt(CC.ControlValue))
                        End If
                    Case "ColorTemperature"
                        ' Groups join the search because their colour child also stores its ref in
                        ' TemperatureDeviceRef; the control value is cast to a ColorName.
                        Dim bulb As TrådfriBulb = Trådfri.Bulbs.Concat(Trådfri.Groups).Where(Function(b As TrådfriBulb) b.TemperatureDeviceRef = CC.Ref).FirstOrDefault
                        If bulb IsNot Nothing Then
                            bulb.SetColorAsync(CType(CInt(CC.ControlValue), TrådfriBulb.ColorName))
                        End If
                    Case "TransitionTime"
                        ' Transition time is kept only as the device value, rounded to one decimal
                        ' (2.46 becomes 2.5) and set with events triggered.
                        hs.SetDeviceValueByRef(CC.Ref, Math.Round(CC.ControlValue, 1), True)
                End Select
            End SyncLock
        Next
    End Sub
#End Region

#Region "Triggers"
    ''' <summary>
    ''' True when the triggers collection has any entry.
    ''' </summary>
    Public ReadOnly Property HasTriggers() As Boolean
        Get
            Return TriggerCount() > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns True for any trigger number.
    ''' </summary>
    Default Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Get
            Return True
        End Get
    End Property

    Public Function TriggerCount() As Integer
        Return triggers.Count
    End Function

    ''' <summary>
    ''' 0 for a number outside 1 to TriggerCount or a missing entry, otherwise the count of that
    ''' trigger.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        Get
            If IsValidTrigger(TriggerNumber) Then
                Dim trig As classes.Trigger = triggers.Item(TriggerNumber)
                If trig IsNot Nothing Then
                    Return trig.Count
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        Get
            If Not IsValidTrigger(TriggerNumber) Then
                Return ""
            Else
                ' The number is 1-based, so the collection is read at TriggerNumber - 1.
                Return Name() & ": " & triggers(TriggerNumber - 1)
            End If
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Get
            If IsValidSubTrigger(TriggerNumber, SubTriggerNumber) Then
                Dim trig As classes.Trigger = triggers.Item(TriggerNumber)
                Return Name() & ": " & trig(SubTriggerNumber - 1)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Valid numbers run from 1 to triggers.Count inclusive; 0 and negatives are rejected.
    ''' </summary>
    Friend Function IsValidTrigger(ByVal TrigIn As Integer) As Boolean
        If TrigIn > 0 AndAlso TrigIn <= triggers.Count Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both numbers are 1-based; the sub-trigger must lie within the count of the trigger found at
    ''' TrigIn.
    ''' </summary>
    Public Function IsValidSubTrigger(ByVal TrigIn As Integer, ByVal SubTrigIn As Integer) As Boolean
        Dim trig As classes.Trigger = Nothing
        If TrigIn > 0 AndAlso TrigIn <= triggers.Count Then
            trig = triggers.Item(TrigIn)
            If trig IsNot Nothing AndAlso SubTrigIn > 0 AndAlso SubTrigIn <= trig.Count Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fires through the callback first, then looks up the event name only for the console line; if
    ''' no event has TrigInfo.evRef, First throws and the error is logged after the trigger has
    ''' already fired.
    ''' </summary>
    Public Sub TriggerFire(ByVal TrigInfo As IPlugInAPI.strTrigActInfo)
        Try
            callback.TriggerFire(Name(), TrigInfo)
            Console.WriteLine("TriggerFire: Fired on event with ref = " & CStr(TrigInfo.evRef) & "  (name: " & Events().Where(Function(ee As strEventData) ee.Event_Ref = TrigInfo.evRef).First.Event_Name & ")")
        Catch ex As Exception
            Log("Error while running trigger: " & ex.Message, LogType.Error)
        End Try
    End Sub

    Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim key As String = "SomeValue"
        Dim value As Integer = CInt(GetTriggerValue(key, TrigInfo))
        Return False
    End Function

    ''' <summary>
    ''' Counts keys containing "SomeValue_" plus the UID that hold a non-empty value. The trigger is
    ''' configured only when exactly one such key is found, so no stored data, an empty value or two
    ''' matching keys all give False.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Get
            Dim itemsConfigured As Integer = 0
            Dim itemsToConfigure As Integer = 1
            Dim UID As String = TrigInfo.UID.ToString
            If TrigInfo.DataIn IsNot Nothing Then
                DeSerializeObject(TrigInfo.DataIn, trigger)
                For Each key As String In trigger.Keys
                    Select Case True
                        Case key.Contains("SomeValue_" & UID) AndAlso trigger.Item(key) <> ""
                            itemsConfigured += 1
                    End Select
                Next
                If itemsConfigured = itemsToConfigure Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds one auto-posting drop-down whose id is "SomeValue_" plus UID plus sUnique, with a
    ''' "--Please Select--" entry of -1 and then 0 to 100 in steps of 10, eleven choices. The stored
    ''' value is pre-selected; with none, someValue stays -1 and no entry is selected.
    ''' </summary>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String
        Dim UID As String = TrigInfo.UID.ToString
        Dim stb As New StringBuilder
        Dim someValue As Integer = -1
        Dim dd As New clsJQuery.jqDropList("SomeValue_" & UID & sUnique, Pagename, True)
        dd.autoPostBack = True
        dd.AddItem("--Please Select--", CStr(-1), False)

        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        Else
            trigger = New classes.Trigger
        End If

        Dim key As String
        For Each key In trigger.Keys
            Select Case True
                Case key.Contains("SomeValue_" & UID)
                    ' Contains lets a stored key that carries the sUnique suffix still match on
                    ' its "SomeValue_" and UID part.
                    someValue = CInt(trigger.Item(key))
            End Select
        Next

        For i As Integer = 0 To 100 Step 10
            dd.AddItem(CStr(i), CStr(i), i = someValue)
        Next

        stb.Append("Select value:")
        stb.Append(dd.Build())
        Return stb.ToString
    End Function

    ''' <summary>
    ''' With no post data, DataOut keeps the incoming DataIn. Otherwise each posted key containing
    ''' "SomeValue_" plus UID is added with its value to the trigger collection, which is then
    ''' serialized into DataOut; a failed serialization or an exception puts a message in sResult,
    ''' which is left empty when both succeed.
    ''' </summary>
    Public Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Dim Ret As New IPlugInAPI.strMultiReturn
        Dim UID As String = TrigInfo.UID.ToString

        Ret.sResult = ""
        Ret.DataOut = TrigInfo.DataIn
        Ret.TrigActInfo = TrigInfo
        If PostData Is Nothing Then Return Ret
        If PostData.Count < 1 Then Return Ret

        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If

        Try
            For Each key As String In PostData.Keys
                If key Is Nothing Then Continue For
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                Select Case True
                    Case key.Contains("SomeValue_" & UID)
                        ' Add takes the posted value first and the posted key second.
                        trigger.Add(PostData(key), key)
                End Select
            Next
            If Not SerializeObject(trigger, Ret.DataOut) Then
                Ret.sResult = Name() & " Error, Serialization failed. Signal Trigger not added."
                Return Ret
            End If
        Catch ex As Exception
            Ret.sResult = "ERROR, Exception in Trigger UI of " & Name() & ": " & ex.Message
            Return Ret
        End Try

        Ret.sResult = ""
        Return Ret
    End Function

    ''' <summary>
    ''' Reads the stored value and describes the trigger in words: type 1 always says "lower than",
    ''' and type 2 takes the comparison from SubTANumber. Example: type 2, sub-type 3 and value 40
    ''' give " the random value generator picks a number higher than 40". Devices are saved each
    ''' time the text is built.
    ''' </summary>
    Public Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String
        Dim stb As New StringBuilder
        Dim key As String
        Dim someValue As String = ""
        Dim UID As String = TrigInfo.UID.ToString

        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If

        For Each key In trigger.Keys
            Select Case True
                Case key.Contains("SomeValue_" & UID)
                    someValue = CStr(trigger.Item(key))
            End Select
        Next

        Select Case TrigInfo.TANumber
            Case TriggerTypes.WithoutSubtriggers
                stb.Append(" the random value generator picks a number lower than " & someValue)
            Case TriggerTypes.WithSubtriggers
                stb.Append(" the random value generator picks a number ")
                Select Case TrigInfo.SubTANumber
                    Case SubTriggerTypes.LowerThan
                        stb.Append("lower than ")
                    Case SubTriggerTypes.EqualTo
                        stb.Append("equal to ")
                    Case SubTriggerTypes.HigherThan
                        stb.Append("higher than ")
                End Select
                stb.Append(someValue)
        End Select
        hs.SaveEventsDevices()
        Return stb.ToString
    End Function
#End Region

#Region "Actions"
    Public Function ActionCount() As Integer
        Return actions.Count
    End Function

    ''' <summary>
    ''' The number is 1-based and read at ActionNumber - 1; outside 1 to ActionCount the name is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Get
            If ActionNumber > 0 AndAlso ActionNumber <= actions.Count Then
                Return Name() & ": " & actions(ActionNumber - 1)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when there is no stored data. Otherwise it reads the house and unit
    ''' codes, passes them to SendCommand and returns True, even when an exception was caught and
    ''' logged. A code with no stored key is passed as an empty string.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim houseCode As String = ""
        Dim deviceCode As String = ""
        Dim UID As String = ActInfo.UID.ToString

        Try
            If ActInfo.DataIn IsNot Nothing Then
                DeSerializeObject(ActInfo.DataIn, action)
            Else
                Return False
            End If

            For Each key As String In action.Keys
                Select Case True
                    Case key.Contains("HouseCodes_" & UID)
                        houseCode = CStr(action.Item(key))
                    Case key.Contains("DeviceCodes_" & UID)
                        deviceCode = CStr(action.Item(key))
                End Select
            Next

            Console.WriteLine("HandleAction, Command received with data: " & houseCode & ", " & deviceCode)
            SendCommand(houseCode, deviceCode)
        Catch ex As Exception
            Log("Error executing action: " & ex.Message, LogType.Error)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Needs both a non-empty house code and a non-empty unit code; Select Case True counts a key
    ''' only under its first matching case. Example: house "C" with unit "" gives 1 of 2, so False.
    ''' </summary>
    Public Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim configured As Boolean = False
        Dim itemsConfigured As Integer = 0
        Dim itemsToConfigure As Integer = 2
        Dim UID As String = ActInfo.UID.ToString

        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
            For Each key As String In action.Keys
                Select Case True
                    Case key.Contains("HouseCodes_" & UID) AndAlso action.Item(key) <> ""
                        itemsConfigured += 1
                    Case key.Contains("DeviceCodes_" & UID) AndAlso action.Item(key) <> ""
                        itemsConfigured += 1
                End Select
            Next
            If itemsConfigured = itemsToConfigure Then
                configured = True
            End If
        End If
        Return configured
    End Function

    ''' <summary>
    ''' Builds two auto-posting lists: house codes A to P, sixteen letters, and unit codes "All"
    ''' then 1 to 16. Each list starts with a blank "--Please Select--" and pre-selects the stored
    ''' choice; with no stored data the action field is reset to an empty Action first.
    ''' </summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String
        Dim UID As String = ActInfo.UID.ToString
        Dim stb As New StringBuilder
        Dim houseCode As String = ""
        Dim deviceCode As String = ""
        Dim dd As New clsJQuery.jqDropList("HouseCodes_" & UID & sUnique, Pagename, True)
        Dim dd1 As New clsJQuery.jqDropList("DeviceCodes_" & UID & sUnique, Pagename, True)

        dd.autoPostBack = True
        dd.AddItem("--Please Select--", "", False)
        dd1.autoPostBack = True
        dd1.AddItem("--Please Select--", "", False)

        Dim key As String
        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        Else
            action = New classes.Action
        End If

        For Each key In action.Keys
            Select Case True
                Case key.Contains("HouseCodes_" & UID)
                    houseCode = CStr(action.Item(key))
                Case key.Contains("DeviceCodes_" & UID)
                    deviceCode = CStr(action.Item(key))
            End Select
        Next

        For Each c As Char In "ABCDEFGHIJKLMNOP"
            dd.AddItem(CStr(c), CStr(c), CStr(c) = houseCode)
        Next
        stb.Append("Select House Code:")
        stb.Append(dd.Build())

        dd1.AddItem("All", "All", "All" = deviceCode)
        For i As Integer = 1 To 16
            dd1.AddItem(i.ToString, i.ToString, i.ToString = deviceCode)
        Next
        stb.Append("Select Unit Code:")
        stb.Append(dd1.Build())

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Same flow as TriggerProcessPostUI, accepting posted keys for either the house code or the
    ''' unit code of this UID.
    ''' </summary>
    Public Function ActionProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Dim Ret As New IPlugInAPI.strMultiReturn
        Dim UID As String = ActInfo.UID.ToString

        Ret.sResult = ""
        Ret.DataOut = ActInfo.DataIn
        Ret.TrigActInfo = ActInfo
        If PostData Is Nothing Then Return Ret
        If PostData.Count < 1 Then Return Ret

        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        End If

        Try
            For Each key As String In PostData.Keys
                If key Is Nothing Then Continue For
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                Select Case True
                    Case key.Contains("HouseCodes_" & UID), key.Contains("DeviceCodes_" & UID)
                        action.Add(PostData(key), key)
                End Select
            Next
            If Not SerializeObject(action, Ret.DataOut) Then
                Ret.sResult = Name() & " Error, Serialization failed. Signal Action not added."
                Return Ret
            End If
        Catch ex As Exception
            Ret.sResult = "ERROR, Exception in Action UI of " & Name() & ": " & ex.Message
            Return Ret
        End Try

        Ret.sResult = ""
        Return Ret
    End Function

    ''' <summary>
    ''' Example: house "B" with unit "All" gives " the system will do 'something' to a device with
    ''' HouseCode B for all Unitcodes"; with unit "5" the text ends "and Unitcode 5".
    ''' </summary>
    Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String
        Dim stb As New StringBuilder
        Dim houseCode As String = ""
        Dim deviceCode As String = ""
        Dim UID As String = ActInfo.UID.ToString

        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        End If

        For Each key As String In action.Keys
            Select Case True
                Case key.Contains("HouseCodes_" & UID)
                    houseCode = CStr(action.Item(key))
                Case key.Contains("DeviceCodes_" & UID)
                    deviceCode = CStr(action.Item(key))
            End Select
        Next

        stb.Append(" the system will do 'something' to a device with ")
        stb.Append("HouseCode " & houseCode & " ")
        If deviceCode = "All" Then
            stb.Append("for all Unitcodes")
        Else
            stb.Append("and Unitcode " & deviceCode)
        End If

        Return stb.ToString
    End Function
#End Region

End Class
