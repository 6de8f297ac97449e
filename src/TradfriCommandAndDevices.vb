' Connects HomeSeer to a Trådfri hub over CoAP with DTLS. TrådfriCommand objects are queued work
' items. ExecuteCommand sends each one to a discovery, polling or setting method, and those
' methods copy successful results into HomeSeer device values through hs. TrådfriGroup overrides
' the bulb operations so that they send JSON GETs and PUTs to the group's path on its hub.
' TrådfriHub performs those requests through one DTLS endpoint keyed by the hub key, while a
' background thread pings the hub every second to keep IsOnline and the hub's root device current.
Imports System.Net
Imports System.Threading
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports Com.AugustCellars
Imports Com.AugustCellars.CoAP
Imports Com.AugustCellars.CoAP.Net
Imports Com.AugustCellars.CoAP.DTLS
Imports Newtonsoft.Json
Imports Scheduler
Imports System.Web

''' <summary>
''' A queued unit of work, built either with a hub key for discovery or with a bulb or group plus an
''' optional Value. AutoResetEvent lets a caller block until discovery results have been added to
''' Trådfri.Bulbs or Trådfri.Groups.
''' </summary>
Public Class TrådfriCommand
    Public AutoResetEvent As New AutoResetEvent(False)
    Public HubKey As String
    Public Device As TrådfriBulb

    ''' <summary>
    ''' The numbering has gaps: discovery commands are 1 to 3, Poll is 20 and the setters are 30 to
    ''' 32. GetDevice has no case in ExecuteCommand, so queuing it does nothing.
    ''' </summary>
    Enum QueueCommands
        GetDevice = 1
        GetBulbs
        GetGroups
        Poll = 20
        SetDimLevel = 30
        SetColor
        SetScene
    End Enum

    Public Property Command As QueueCommands
    Public Property Value As Integer

    Public Sub New(ByRef dev As TrådfriBulb, ByVal command As QueueCommands, Optional ByVal value As Integer = 0)
        Device = dev
        Me.Command = command
        Me.Value = value
    End Sub
    ''' <summary>
    ''' Only the GetBulbs and GetGroups cases read HubKey; the other cases use Device, which stays
    ''' Nothing with this constructor.
    ''' </summary>
    Public Sub New(key As String, command As QueueCommands)
        HubKey = key
        Me.Command = command
    End Sub
    ''' <summary>
    ''' For example, a SetDimLevel command with value 50 and no hub key gives "[Command:
    ''' SetDimLevel, Level: 50, Hub: ]".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "[Command: " & Command.ToString & ", Level: " & Value & ", Hub: " & HubKey & "]"
    End Function

    ''' <summary>
    ''' Each branch catches and logs its own exception, so no command failure reaches the caller,
    ''' and the function always returns Nothing.
    ''' </summary>
    Public Function ExecuteCommand()
        Select Case Command
            Case QueueCommands.GetBulbs
                Try
                    Dim Bulbs As List(Of TrådfriBulb) = GetBulbs(HubKey)
                    Trådfri.Bulbs.AddRange(Bulbs)
                    ' The event is set only after the new items are added; if discovery throws,
                    ' this command never signals a waiting thread.
                    AutoResetEvent.Set()
                Catch ex As Exception
                    Log("ExecuteCommand(GetBulbs) Error: " & ex.Message, LogType.Normal)
                End Try

            Case QueueCommands.GetGroups
                Try
                    Dim Groups As List(Of TrådfriGroup) = GetGroups(HubKey)
                    Trådfri.Groups.AddRange(Groups)
                    AutoResetEvent.Set()
                Catch ex As Exception
                    Log("ExecuteCommand(GetGroups) Error: " & ex.Message, LogType.Normal)
                End Try

            Case QueueCommands.Poll
                Try
                    Poll(Device)
                Catch ex As Exception
                    Log("ExecuteCommand(Poll) Error: " & ex.Message, LogType.Normal)
                End Try

            Case QueueCommands.SetDimLevel
                Try
                    SetDimLevel(Device, Value)
                Catch ex As Exception
                    Log("ExecuteCommand(SetDimLevel) Error: " & ex.Message, LogType.Normal)
                End Try

            Case QueueCommands.SetColor
                Try
                    ' Value is converted to TrådfriBulb.ColorName here, so for this command Value
                    ' holds the enum's numeric value.
                    SetColor(Device, Value)
                Catch ex As Exception
                    Log("ExecuteCommand(SetColorTemperature) Error: " & ex.Message, LogType.Normal)
                End Try

            Case QueueCommands.SetScene
                Try
                    ' Device is declared as TrådfriBulb but SetScene takes a TrådfriGroup, so this
                    ' command has to be built with a group, as SetSceneAsync does.
                    SetScene(Device, Value)
                Catch ex As Exception
                    Log("ExecuteCommand(SetColorTemperature) Error: " & ex.Message, LogType.Normal)
                End Try

        End Select
        Return Nothing
    End Function

    'gets bulbs from the hub
    Public Function GetBulbs(ByVal key As String)

        ' GetAllItems lists the IDs under this path and each ID is then fetched one at a time. IDs
        ' for which GetDeviceByID returns Nothing are skipped, so the result can be shorter than
        ' the ID list.
        Dim allItems = GetAllItems("/15001", key)

        ' No items gives an empty list rather than Nothing, so AddRange in ExecuteCommand receives
        ' a list.
        If allItems Is Nothing Then Return New List(Of TrådfriBulb)

        'foreach found device, get more details
        Dim bulbs As New List(Of TrådfriBulb)
        For Each lampID In allItems
            Dim device = GetDeviceByID(key, lampID)
            If Not device Is Nothing Then
                bulbs.Add(device)
            End If
        Next
        Return bulbs
    End Function
    ''' <summary>
    ''' Follows the same pattern as GetBulbs, but uses the group path and GetGroupByID.
    ''' </summary>
    Public Function GetGroups(ByVal key As String)

        Dim allItems = GetAllItems("/15004", key)

        If allItems Is Nothing Then Return New List(Of TrådfriGroup)

        'foreach found device, get more details
        Dim groups As New List(Of TrådfriGroup)
        For Each groupId In allItems
            Dim Group = GetGroupByID(key, groupId)
            If Not Group Is Nothing Then
                groups.Add(Group)
            End If
        Next
        Return groups
    End Function
    ''' <summary>
    ''' Brackets are stripped from the reply and the rest is split on commas, so "[3,7]" becomes
    ''' "3,7" and then {3, 7}. An empty array or an empty reply, as PerformQuery gives when offline,
    ''' yields Nothing. Any non-numeric part makes Integer.Parse throw.
    ''' </summary>
    Private Function GetAllDeviceIDs(ByVal hub As TrådfriHub) As List(Of Integer)
        Dim IDlist As New List(Of Integer)
        Dim q = hub.PerformQuery("/15001")
        Dim cleaned = q.Replace("[", "").Replace("]", "")
        If cleaned = String.Empty Then Return Nothing
        Dim list = cleaned.Split(",").ToList()
        list.ForEach(Sub(x) IDlist.Add(Integer.Parse(x)))
        Return IDlist
    End Function

    ''' <summary>
    ''' Refreshes the object through its own Poll and then copies the results into HomeSeer. Each
    ''' HomeSeer value is written only when it differs, so unchanged state triggers no device
    ''' update.
    ''' </summary>
    Public Sub Poll(ByRef device As TrådfriBulb)

        Try
            If device.Poll Then
                If device.Value <> hs.DeviceValue(device.MainDeviceRef) Then
                    hs.SetDeviceValueByRef(device.MainDeviceRef, CDbl(device.Value), True)
                End If
                If device.Color <> CInt(hs.DeviceValue(device.TemperatureDeviceRef)) Then
                    hs.SetDeviceValueByRef(device.TemperatureDeviceRef, CDbl(device.Color), True)
                End If
                ' This compares types exactly, so only an object whose runtime type is
                ' TrådfriGroup gets its scene device updated.
                If device.GetType = GetType(TrådfriGroup) Then
                    Dim group = CType(device, TrådfriGroup)
                    If group.CurrentScene <> hs.DeviceValue(group.SceneDeviceRef) Then
                        hs.SetDeviceValueByRef(group.SceneDeviceRef, CDbl(group.CurrentScene), True)
                    End If
                End If
            Else
                ' When the device's Poll returns False, the main device is set to -1 once; later
                ' failed polls find it already at -1 and leave it alone.
                If hs.DeviceValue(device.MainDeviceRef) > -1 Then
                    hs.SetDeviceValueByRef(device.MainDeviceRef, -1, True)
                End If
            End If
        Catch ex As Exception
            Log("Poll() ERROR: " & ex.Message, LogType.Error)
        End Try


    End Sub
    ''' <summary>
    ''' This setter and the two after it update HomeSeer only after the hub accepts the change, so a
    ''' failed write leaves the HomeSeer value as it was.
    ''' </summary>
    Public Sub SetDimLevel(ByRef bulb As TrådfriBulb, ByVal level As Integer)
        If bulb.SetDimLevelDirect(level) Then
            hs.SetDeviceValueByRef(bulb.MainDeviceRef, CDbl(level), True)
        End If
    End Sub
    Public Sub SetColor(ByRef bulb As TrådfriBulb, ByVal color As TrådfriBulb.ColorName)
        If bulb.SetColorDirect(color) Then
            hs.SetDeviceValueByRef(bulb.TemperatureDeviceRef, CDbl(color), True)
        End If
    End Sub
    Public Sub SetScene(ByRef group As TrådfriGroup, ByVal sceneID As Integer)
        If group.SetSceneDirect(sceneID) Then
            hs.SetDeviceValueByRef(group.SceneDeviceRef, CDbl(sceneID), True)
        End If
    End Sub

End Class
Public Class TrådfriDevice

    Enum DeviceTypes
        Remote = 0
        Bulb = 2
        Group = 100
    End Enum
    ''' <summary>
    ''' These are the numeric keys of the hub's JSON resources. TrådfriGroup writes the same numbers
    ''' as literals, for example 5851 for DIMLEVEL and 9039 for SCENE_ID.
    ''' </summary>
    Enum Parameters
        LIGHT_CONTROL = 3311
        POWERSTATE = 5850
        DIMLEVEL = 5851
        COLOR = 5706
        COLOR_X = 5709
        COLOR_Y = 5710
        TYPE = 5750
        ID = 9003
        NAME = 9001
        SCENE_ID = 9039
        SCENE_INDEX = 9057
        IKEA_MOODS = 9068
    End Enum

    Public Property Name As String
    Public Property ID As Integer
    Public Property Key As String
    Public Property DeviceTypeString As String
    Public Property CreatedAt As Integer
    Public Property DeviceType As DeviceTypes

End Class
''' <summary>
''' Handled as a bulb whose reads and writes go to /15004/ID on its hub. The hub is looked up by Key
''' through Trådfri.GetHub on every call.
''' </summary>
Public Class TrådfriGroup
    Inherits TrådfriBulb

    'extra properties for groups
    Public Property Scenes As List(Of TrådfriScene)
    Public Property SceneDeviceRef As Integer
    Public Property CurrentScene As Integer

    Public Sub New(ByVal HubKey As String, Optional observe As Boolean = False)
        MyBase.New(HubKey, observe)
        ' Because BulbType is WhiteAdjustable, GetColor returns Normal without parsing anything,
        ' unless BulbType is changed later.
        BulbType = BulbTypes.WhiteAdjustable
        Scenes = New List(Of TrådfriScene)
    End Sub

    Public Overrides Function SetColorDirect(ByVal color As ColorName) As Boolean
        ' The enum value is formatted as upper-case hex, its first two characters are dropped and
        ' the rest is lower-cased, so hex text 1A2B3C4D is sent as "2b3c4d". A hex string shorter
        ' than two characters makes Substring throw.
        Dim json = "{""5706"":""" & color.ToString("X").Substring(2).ToLower & """}"
        Return Trådfri.GetHub(Me.Key).PerformQuery("/15004/" & ID, json)
    End Function
    ''' <summary>
    ''' The raw byte is sent under 5851 together with the value from GetTransitionTime under 5712.
    ''' </summary>
    Public Overrides Function SetDimLevelDirectAsByte(ByVal level As Byte) As Boolean
        Dim transitionTime = GetTransitionTime()
        Dim json = "{""5851"":" & level.ToString & ",""5712"":" & transitionTime & "}"
        Return Trådfri.GetHub(Key).PerformQuery("/15004/" & ID, json)
    End Function
    ''' <summary>
    ''' TurnOn and TurnOff set 5850 to 1 or 0 and send the same transition time that dim changes
    ''' use.
    ''' </summary>
    Public Overrides Function TurnOn() As Boolean
        Dim TransitionTime = GetTransitionTime()
        Dim Json = "{""5850"":1,""5712"":" & TransitionTime & "}"
        Return Trådfri.GetHub(Key).PerformQuery("/15004/" & ID, Json)
    End Function
    Public Overrides Function TurnOff() As Boolean
        Dim TransitionTime = GetTransitionTime()
        Dim Json = "{""5850"":0,""5712"":" & TransitionTime & "}"
        Return Trådfri.GetHub(Key).PerformQuery("/15004/" & ID, Json)
    End Function

    Public Function SetSceneDirect(ByVal sceneID As Integer) As Boolean
        Dim json = "{""9039"":" & sceneID.ToString & "}"
        Return Trådfri.GetHub(Key).PerformQuery("/15004/" & ID, json)
    End Function
    ''' <summary>
    ''' Does not contact the hub. The command is queued under Trådfri.SyncHandle and later runs
    ''' through ExecuteCommand, which calls SetScene and updates SceneDeviceRef on success.
    ''' </summary>
    Public Sub SetSceneAsync(ByVal scene_number As Integer)
        Dim Command As New TrådfriCommand(Me, TrådfriCommand.QueueCommands.SetScene, scene_number)
        SyncLock Trådfri.SyncHandle
            Trådfri.CommandQueue.Enqueue(Command)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns False only for an empty reply, which PerformQuery gives when the hub is offline,
    ''' sends no answer or the request throws. A parse failure is logged but still returns True,
    ''' leaving Value or CurrentScene as they were.
    ''' </summary>
    Public Overrides Function Poll() As Boolean
        Try
            Dim Q = Trådfri.GetHub(Key).PerformQuery("/15004/" & ID)
            If Q = "" Then Return False 'device not connected or deleted (if deleted ID still increments)
            ' GetDimLevel catches its own errors but GetCurrentScene does not, so a missing 9039
            ' token is caught by this method's handler.
            GetDimLevel(Q)
            GetCurrentScene(Q)
        Catch ex As Exception
            Log("TrådfriGroup -> Poll() ERROR: " & ex.Message, LogType.Error)
        End Try
        Return True
    End Function
    Public Overrides Function GetDimLevel(ByVal jsonString As String) As Integer
        Try
            Dim Json = JObject.Parse(jsonString)
            Dim level As Integer = 0
            ' A nonzero 5850 counts as on, and only then is the level read from 5851. For example
            ' {"5850":0,"5851":200} passes 0 to ByteToPercent.
            If CInt(Json.SelectToken("5850").ToString) Then
                'group is on
                level = CInt(Json.SelectToken("5851").ToString)
            End If
            ' CByte throws for levels above 255, which leads to the -1 return with Value
            ' unchanged.
            Value = ByteToPercent(CByte(level))
            Return Value
        Catch ex As Exception
            Log("TrådfriGroup -> GetDimLevel() ERROR: " & ex.Message & " --- " & jsonString, LogType.Error)
        End Try
        Return -1
    End Function
    Public Function GetCurrentScene(ByVal jsonString As String) As Integer
        Dim Json = JObject.Parse(jsonString)
        CurrentScene = CInt(Json.SelectToken("9039").ToString())
        Return CurrentScene
    End Function
    Public Overrides Function GetColor(jsonString As String) As ColorName
        Try
            ' HasValues is False for a plain JSON value, so a 5706 given as a string falls through
            ' to Normal. A missing token throws, which is logged and also gives Normal.
            If BulbType = BulbTypes.WhiteAdjustable Then Return ColorName.Normal
            Dim Json = JObject.Parse(jsonString)
            If Json.SelectToken("5706").HasValues Then
                Color = Convert.ToInt32(Json.SelectToken("5706", False).ToString, 16)
                Return Color
            End If
        Catch ex As Exception
            Log("TrådfriGroup -> GetColorTemperature() ERROR: " & ex.Message & " --- " & jsonString, LogType.Error)
        End Try
        Return ColorName.Normal
    End Function

End Class
Public Class TrådfriScene

    Public Property SceneID As Integer
    Public Property Name As String

    Public Sub New(ByVal _id As Integer, ByVal _name As String)
        SceneID = _id
        Name = _name
    End Sub

End Class
Public Class TrådfriHub
    Implements IDisposable

    ''' <summary>
    ''' Guards _isOnline. The ping thread holds this lock for the whole ping and root-device update,
    ''' so IsOnline readers, including every PerformQuery, wait until the current check finishes.
    ''' </summary>
    Public PingSyncHandle As New Object
    Public Property IPaddress As String
    Public Property MAC As String
    Public Property Key As String
    Private Property LastMessageTime As Date
    Public Property DeviceRef As Integer
    Private _isOnline As Boolean
    Public ReadOnly Property IsOnline As Boolean
        Get
            SyncLock PingSyncHandle
                Return _isOnline
            End SyncLock
        End Get
    End Property
    Private _isConnected As Boolean
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    Private PingThread As Thread
    Public IsRunning As Boolean

    ''' <summary>
    ''' IsRunning is set before the ping thread starts so that its loop runs. The endpoint is then
    ''' created by InitializeCoAP.
    ''' </summary>
    Public Sub New(ByVal _ip As String, ByVal _key As String, Optional ByVal _MAC As String = "")
        IPaddress = _ip
        Key = _key
        MAC = _MAC
        IsRunning = True
        PingThread = New Thread(AddressOf OnlineCheck)
        PingThread.Start()
        InitializeCoAP()
    End Sub

    Private Sub OnlineCheck()
        Log("OnlineCheck() starting... (hub: " & IPaddress & ")", LogType.Debug)
        ' Runs until Dispose clears IsRunning. The flag is checked only between rounds, so the
        ' thread exits after the current ping and the one-second sleep.
        While IsRunning
            SyncLock PingSyncHandle
                Using pingRequest As New System.Net.NetworkInformation.Ping()
                    ' Ping.Send without a timeout argument waits up to its default of five
                    ' seconds, holding the lock the whole time.
                    _isOnline = pingRequest.Send(IPaddress).Status = System.Net.NetworkInformation.IPStatus.Success
                End Using
                If plugin.Settings.LogPoll Then Log("Ping result for hub " & IPaddress & ": " & IIf(_isOnline, "Online", "Offline"), LogType.Debug)

                'update root device status
                Try
                    Dim currentRootStatus As Integer = hs.DeviceValue(DeviceRef)
                    ' The root device holds 1 for online and 0 for offline and is written only
                    ' when that changes.
                    Dim newRootState As Integer = IIf(_isOnline, 1, 0)
                    If currentRootStatus <> newRootState Then
                        hs.SetDeviceValueByRef(DeviceRef, newRootState, True)
                    End If
                Catch ex As Exception
                    Log("Ping(), couldn't update root status: " & ex.Message, LogType.Error)
                End Try

            End SyncLock
            Thread.Sleep(1000)
        End While
        Log("OnlineCheck() exiting... (hub: " & IPaddress & ")", LogType.Debug)
    End Sub

#Region "	IDisposable Support "
    Private disposedValue As Boolean

    ''' <summary>
    ''' Only a first call with disposing True stops the ping loop and the endpoint; any call marks
    ''' the hub as disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    IsRunning = False
                    endPoint.Stop()
                Catch ex As Exception
                    Console.WriteLine("Error while disposing Hub: " & ex.Message)
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region

    'COAP Client
    Private endPoint As CoAPEndPoint

    Public Sub InitializeCoAP()

        'Build the pre-shared key for secure communication
        Dim sitePSK As New COSE.OneKey()
        sitePSK.Add(COSE.CoseKeyKeys.KeyType, COSE.GeneralValues.KeyType_Octet)
        ' The hub key string is used as the DTLS pre-shared key, as its UTF-8 bytes. After Key is
        ' changed, calling this again builds a new endpoint with it.
        sitePSK.Add(COSE.CoseKeyParameterKeys.Octet_k, PeterO.Cbor.CBORObject.FromObject(System.Text.Encoding.UTF8.GetBytes(Key)))

        Dim replacedEndPoint = endPoint
        endPoint = New DTLSClientEndPoint(sitePSK)
        endPoint.Start()
        ' The endpoint built with the old key is stopped, ending its DTLS session and socket.
        If replacedEndPoint IsNot Nothing Then replacedEndPoint.Stop()
        LastMessageTime = Now
    End Sub

    Private performingQuery As Boolean = False
    ''' <summary>
    ''' A GET that returns the raw payload text. An empty string covers offline, no reply within 10
    ''' seconds, and exceptions.
    ''' </summary>
    Public Function PerformQuery(ByVal path As String) As String
        Try
            If Not IsOnline Then Return String.Empty

            performingQuery = True
            Dim _request As Request = Request.NewGet()
            _request.URI = New Uri("coaps://" & IPaddress & path)
            _request.EndPoint = endPoint
            _request.AckTimeout = 1000
            _request.Send()
            Dim _response As Response = _request.WaitForResponse(10000)
            ' No response marks the hub offline at once, so later queries return immediately until
            ' a later ping succeeds.
            If _response Is Nothing Then
                SyncLock PingSyncHandle
                    _isOnline = False
                End SyncLock
                Log("Empty response from Hub with path = " & path, LogType.Warning)
                Return String.Empty
            End If
            Dim value = _response.PayloadString
            performingQuery = False
            LastMessageTime = Now
            Return value
        Catch ex As Exception
            Log("PerformQuery() ERROR: " & ex.Message, LogType.Error)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' A PUT with a JSON payload. True means the hub replied within 5 seconds without rejecting the
    ''' message; False covers offline, timeout, rejection and exceptions.
    ''' </summary>
    Public Function PerformQuery(ByVal path As String, payload As String) As Boolean
        Try
            If Not IsOnline Then Return False

            performingQuery = True
            Dim _request As Request = Request.NewPut()
            _request.URI = New Uri("coaps://" & IPaddress & path)
            _request.EndPoint = endPoint
            _request.AckTimeout = 1000
            _request.SetPayload(payload)
            _request.Send()
            Dim _response As Response = _request.WaitForResponse(5000)
            If _response Is Nothing Then
                SyncLock PingSyncHandle
                    _isOnline = False
                End SyncLock
                Return False
            End If
            Dim value = _response.IsRejected = False
            performingQuery = False
            LastMessageTime = Now
            Return value
        Catch ex As Exception
            Log("PerformQuery(payload) ERROR: " & ex.Message, LogType.Error)
        End Try
        Return False
    End Function

End Class
