' Keeps the shared state for one or more gateways, each found by its key, and for the bulbs and
' groups known on them, and turns the gateways' JSON replies into bulb, group and scene objects.
' InitializeTrådfri must run first: it creates the lists, sets the running flag and starts two
' background threads. One thread queues a poll command every 2.5 seconds for each bulb and group
' whose hub is online. The other drains the shared command queue and runs each command in order.
' Both threads, and any code that adds commands, lock SyncHandle, so only one of them uses the
' queue at a time.
Imports Com.AugustCellars.CoAP
Imports Newtonsoft.Json.Linq

Public MustInherit Class Trådfri

#Region "Variables"
    Shared _IsRunning As Boolean

    Public Shared Hubs As List(Of TrådfriHub)
    Public Shared Bulbs As List(Of TrådfriBulb)
    Public Shared Groups As List(Of TrådfriGroup)
    ''' <summary>
    ''' Lock object for CommandQueue; ProcessQueue, PollBulbs and the bulb's Async methods all take
    ''' it before touching the queue.
    ''' </summary>
    Public Shared SyncHandle As New Object
    Public Shared CommandQueue As New Queue(Of TrådfriCommand)
    Public Shared PollTimerThread As Threading.Thread       'Polls bulbs for state changes
    Public Shared ProcessQueueThread As Threading.Thread    'Processes commands in the command queue
#End Region

#Region "Tradfri device queries"
    ''' <summary>
    ''' HubKey must match a hub in Hubs, or GetHub yields Nothing and the call fails. An empty reply
    ''' gives Nothing instead of a device.
    ''' </summary>
    Public Shared Function GetDeviceByID(ByVal HubKey As String, ByVal ID As Integer) As TrådfriDevice
        'Get JSON string from gateway
        Dim jsonString As String = GetHub(HubKey).PerformQuery("/15001/" & ID)
        If jsonString = "" Then Return Nothing

        Log("GetDeviceByID, got json-string: " & jsonString, LogType.Debug)

        'Convert JSON to TrådfriDevice object
        Return GetDeviceByJSON(HubKey, jsonString)
    End Function

    Public Shared Function GetDeviceByJSON(ByVal HubKey As String, ByVal jsonString As String) As TrådfriDevice
        Dim jsonObj As JObject = JObject.Parse(jsonString)
        Dim deviceID As Integer = CInt(jsonObj.SelectToken(CStr(TrådfriDevice.Parameters.ID)).ToString)
        Dim deviceTypeCode As Integer = CInt(jsonObj.SelectToken(CStr(TrådfriDevice.Parameters.TYPE)).ToString)

        'Light bulb
        If deviceTypeCode = TrådfriDevice.DeviceTypes.Bulb Then
            Dim tmpBulb = New TrådfriBulb(HubKey)
            Dim deviceTypeString As String = jsonObj.SelectToken("3").SelectToken("1").ToString
            ' Order matters: a type string containing CWS also contains WS, so the first test sets
            ' WhiteAdjustable and the second replaces it with RGBW. A string with neither keeps
            ' the constructor's Normal.
            If deviceTypeString.Contains("WS") Then tmpBulb.BulbType = TrådfriBulb.BulbTypes.WhiteAdjustable
            If deviceTypeString.Contains("CWS") Then tmpBulb.BulbType = TrådfriBulb.BulbTypes.RGBW
            tmpBulb.DeviceTypeString = deviceTypeString
            tmpBulb.Name = jsonObj.SelectToken(CStr(TrådfriDevice.Parameters.NAME)).ToString
            tmpBulb.ID = deviceID
            tmpBulb.GetDimLevel(jsonString)
            tmpBulb.GetColor(jsonString)
            ' GetColor returns early for Normal bulbs without setting Color, so Color is set here
            ' explicitly.
            If tmpBulb.BulbType = TrådfriBulb.BulbTypes.Normal Then tmpBulb.Color = TrådfriBulb.ColorName.Normal
            Return tmpBulb
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetGroupByID(ByVal HubKey As String, ByVal ID As Integer) As TrådfriGroup
        'Get JSON string from gateway
        Dim jsonString As String = GetHub(HubKey).PerformQuery("/15004/" & ID)
        If jsonString = "" Then Return Nothing

        Log("GetGroupByID, got json-string: " & jsonString, LogType.Debug)

        'Convert JSON to TrådfriGroup object
        Return GetGroupByJSON(HubKey, jsonString)
    End Function

    Public Shared Function GetGroupByJSON(ByVal HubKey As String, ByVal jsonString As String) As TrådfriGroup
        Dim jsonObj As JObject = JObject.Parse(jsonString)
        Dim ID As Integer = CInt(jsonObj.SelectToken(CStr(TrådfriDevice.Parameters.ID)).ToString)
        ' Groups always get the WhiteAdjustable type and the type string Group, whatever the reply
        ' holds.
        Dim group As New TrådfriGroup(HubKey)
        group.DeviceTypeString = "Group"
        group.Name = jsonObj.SelectToken(CStr(TrådfriDevice.Parameters.NAME)).ToString
        group.ID = ID
        group.BulbType = TrådfriBulb.BulbTypes.WhiteAdjustable
        group.GetDimLevel(jsonString)
        ' Loading scenes costs one query for the scene list plus one per scene, so building a
        ' group takes several round trips.
        group.Scenes = GetScenes(ID, HubKey)
        Return group
    End Function
#End Region

#Region "Groups and scenes"
    ' /15004            # list all groups
    ' /15004/<group>    # show group
    ' /15005/<group>    # list all scenes in that group
    ' /15005/<group>/<scene> # show scene
    Public Shared Function GetAllItems(ByVal path As String, ByVal key As String) As List(Of Integer)
        Dim jsonString As String = GetHub(key).PerformQuery(path)
        ' The reply is treated as a flat array of integers. Removing the brackets leaves a comma
        ' list, so "[3,7]" becomes "3,7" and then 3 and 7. An empty array leaves an empty string
        ' and gives Nothing, not an empty list.
        jsonString = jsonString.Replace("[", "").Replace("]", "")
        If jsonString = String.Empty Then Return Nothing

        Dim result As New List(Of Integer)
        Dim itemArr As List(Of String) = jsonString.Split(","c).ToList
        itemArr.ForEach(Sub(x) result.Add(Integer.Parse(x)))

        Return result
    End Function

    'Gets all scenes for a group from gateway
    Public Shared Function GetScenes(ByVal groupID As Integer, ByVal key As String) As List(Of TrådfriScene)
        Log("GetScenes for group: " & groupID & " (hub: " & key & ")", LogType.Debug)
        Dim Result As New List(Of TrådfriScene)
        Dim scenes As List(Of Integer) = GetAllItems("/15005/" & groupID, key)
        ' Callers always get a list, which is empty when the group has no scenes.
        If scenes Is Nothing Then Return Result

        For Each sceneNumber As Integer In scenes
            Dim jsonString As String = GetHub(key).PerformQuery("/15005/" & groupID & "/" & sceneNumber)
            If jsonString = "" Then Continue For
            Dim jsonObj As JObject = JObject.Parse(jsonString)
            Dim sceneName As String = jsonObj.SelectToken(CStr(TrådfriDevice.Parameters.NAME)).ToString
            Dim scene As New TrådfriScene(sceneNumber, sceneName)
            Result.Add(scene)

            Log("Scene found: ID=" & sceneNumber & ", name=" & sceneName, LogType.Debug)
        Next

        Return Result
    End Function
#End Region

#Region "Supporting functions"
    Public Shared Function GetHub(ByVal key As String) As TrådfriHub
        ' Gives the first hub with a matching key, or Nothing if there is none; InitializeTrådfri
        ' must have created Hubs before this is called.
        Return Hubs.Where(Function(h) h.Key = key).FirstOrDefault
    End Function
#End Region

#Region "IsRunning"
    Public Shared Property IsRunning() As Boolean
        Get
            Return _IsRunning
        End Get
        Set(ByVal value As Boolean)
            _IsRunning = value
        End Set
    End Property
#End Region

#Region "Threaded functions"
    Public Shared Sub InitializeTrådfri()
        Log("InitializeTrådfri() starting...", LogType.Debug)

        Com.AugustCellars.CoAP.Log.LogManager.Level = Com.AugustCellars.CoAP.Log.LogLevel.None

        Hubs = New List(Of TrådfriHub)
        Bulbs = New List(Of TrådfriBulb)
        Groups = New List(Of TrådfriGroup)

        ' Set before the threads start; otherwise both loops would see False and exit at once.
        IsRunning = True
        Log("Starting ProcessQueueThread...", LogType.Debug)
        ProcessQueueThread = New Threading.Thread(AddressOf ProcessQueue)
        ProcessQueueThread.Start()
        Log("Starting PollTimerThread...", LogType.Debug)
        PollTimerThread = New Threading.Thread(AddressOf PollBulbs)
        PollTimerThread.Start()

        Log("InitializeTrådfri() done!", LogType.Debug)
    End Sub

    Private Shared Sub ProcessQueue(ByVal obj As Object)
        While IsRunning
            ' The lock is held while the whole queue drains, so code adding commands waits until
            ' every queued command has run.
            SyncLock SyncHandle
                Dim Command As TrådfriCommand = Nothing
                Try
                    'Execute the commands in the command queue
                    While CommandQueue.Count > 0
                        ' A command is dequeued before it runs, so one that throws is dropped, not
                        ' retried. The catch ends this drain, and the remaining commands wait for
                        ' the next pass 50 ms later.
                        Command = CommandQueue.Dequeue()
                        Command.ExecuteCommand()
                    End While
                Catch ex As Exception
                    If Command IsNot Nothing Then
                        Log("ProcessQueue() ERROR: " & ex.Message & ". QueueCommand: " & Command.ToString, LogType.Error)
                    Else
                        Log("ProcessQueue() ERROR: " & ex.Message, LogType.Error)
                    End If
                End Try
            End SyncLock
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Private Shared Sub PollBulbs()
        Threading.Thread.Sleep(10000) 'Give the bulbs time to start up
        While IsRunning
            SyncLock SyncHandle
                Try
                    For j As Integer = 0 To Bulbs.Count - 1

                        If GetHub(Bulbs(j).Key).IsOnline Then
                            Dim bulbCommand As New TrådfriCommand(Bulbs(j), TrådfriCommand.QueueCommands.Poll)
                            ' Contains uses TrådfriCommand's equality, which decides whether a
                            ' poll already waiting for the same item blocks a duplicate.
                            If Not CommandQueue.Contains(bulbCommand) Then CommandQueue.Enqueue(bulbCommand)
                        End If
                    Next
                    ' The count is every bulb in the list, including those skipped because their
                    ' hub is offline.
                    If Main.plugin.Settings.LogPoll Then Log("Polled " & Bulbs.Count & " bulbs...", LogType.Debug)

                    For j As Integer = 0 To Groups.Count - 1

                        If GetHub(Groups(j).Key).IsOnline Then
                            Dim groupCommand As New TrådfriCommand(Groups(j), TrådfriCommand.QueueCommands.Poll)
                            If Not CommandQueue.Contains(groupCommand) Then CommandQueue.Enqueue(groupCommand)
                        End If
                    Next
                    If Main.plugin.Settings.LogPoll Then Log("Polled " & Groups.Count & " groups...", LogType.Debug)
                Catch ex As Exception
                    ' Any error, such as an unknown hub key making GetHub return Nothing, abandons
                    ' the rest of this pass; the next pass goes over all items again.
                    Log("PollBulbs() ERROR: " & ex.Message, LogType.Error)
                End Try
            End SyncLock
            Threading.Thread.Sleep(2500)
        End While
    End Sub
#End Region

End Class
