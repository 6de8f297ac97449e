' Represents one gateway bulb: builds the JSON bodies that set its brightness, on/off state and
' color, and reads those values back from the gateway's JSON. Each Direct method sends its request
' at once through the hub found by Key. The Async methods only enqueue a command under
' Trådfri.SyncHandle, and the shared queue thread runs it later. Brightness is kept as a
' percentage in Value and converted to and from the gateway's 0-254 scale. Every write includes
' the transition time from GetTransitionTime.
Imports Newtonsoft.Json.Linq

Public Class TrådfriBulb
    Inherits TrådfriDevice

    'Bulb: choose one value settings
    Public Enum BulbTypes As Integer
        Normal = 0   'Bulb on off
        WhiteAdjustable = 1 'Bulb with color temp
        RGBW = 2        'Color bulb
    End Enum

    ''' <summary>
    ''' GetColor reads colors as hexadecimal and casts them to this enum, so a value that matches no
    ''' member still comes through as that number.
    ''' </summary>
    Public Enum ColorName As Integer
        Warm = 15716981
        Normal = 15851701
        Cool = 16120566
        Blue = 4866442
        Light_Blue = 7111610
        Saturated_Purple = 9381510
        Lime = 11130411
        Light_Purple = 13206715
        Yellow = 14083147
        Saturated_Pink = 14234492
        Dark_Peach = 14310721
        Saturated_Red = 14437169
        Cold_sky = 14479608
        Pink = 14979503
        Peach = 15037253
        Warm_Amber = 15173684
        Light_Pink = 15253213
        Cool_daylight = 15398651
        Candlelight = 15447614
        Sunrise = 15920335
    End Enum

    ''' <summary>
    ''' The temperature device's choices. They have ColorName's numbers, since the chosen value is
    ''' sent as a ColorName and the poll writes ColorName numbers into the same device.
    ''' </summary>
    Public Enum ColorTemperature As Integer
        Cool = ColorName.Cool
        Normal = ColorName.Normal
        Warm = ColorName.Warm
    End Enum

    Public Property Value As Integer       'Dim level, between 0-100%
    Public Property Color As ColorName
    Public Property BulbType As BulbTypes
    Public Property MainDeviceRef As Integer
    Public Property TemperatureDeviceRef As Integer
    ''' <summary>
    ''' A reference above 0 makes GetTransitionTime read the transition from it; at 0 every write
    ''' has no transition.
    ''' </summary>
    Public Property TransitionTimeDeviceRef As Integer

    ''' <summary>
    ''' Key must match a hub in Trådfri.Hubs for any request to work. A bulb is Normal until the
    ''' caller sets BulbType.
    ''' </summary>
    Public Sub New(ByVal HubKey As String, Optional ByVal observe As Boolean = False)
        BulbType = BulbTypes.Normal
        DeviceType = DeviceTypes.Bulb
        Key = HubKey
    End Sub

    ''' <summary>
    ''' Sets color for bulb (this is done immediately)
    ''' </summary>
    ''' <param name="color"></param>
    Public Overridable Function SetColorDirect(ByVal color As ColorName) As Boolean
        Dim transTime As Integer = GetTransitionTime()
        ' The enum's hex format gives eight uppercase digits. Dropping the first two and
        ' lowercasing leaves the six-digit form that GetColor parses back.
        Dim command As String = """5706"":""" & color.ToString("X").Substring(2).ToLower & """"
        command = "{""3311"":[{" & command & ",""5712"":" & CStr(transTime) & "}]}"
        Return Trådfri.GetHub(Key).PerformQuery("/15001/" & ID, command)
    End Function

    ''' <summary>
    ''' Sets color for bulb (puts command in queue)
    ''' </summary>
    ''' <param name="color"></param>
    Public Sub SetColorAsync(ByVal color As ColorName)
        ' Takes effect only when the queue thread reaches it, after any commands already waiting.
        Dim Command As New TrådfriCommand(Me, TrådfriCommand.QueueCommands.SetColor, color)
        SyncLock Trådfri.SyncHandle
            Trådfri.CommandQueue.Enqueue(Command)
        End SyncLock
    End Sub

    Public Overridable Function SetDimLevelDirect(ByVal level As Integer) As Boolean
        ' 0 sends only the off state and 255 sends only the on state; any other value is read as a
        ' percent. For example, 50 becomes byte 127, and 101 to 254 are clamped to 100, which
        ' becomes byte 254.
        If level = 0 Then
            Return TurnOff()
        ElseIf level = 255 Then
            Return TurnOn()
        Else
            Return SetDimLevelDirectAsByte(PercentToByte(level))
        End If
    End Function

    Public Sub SetDimLevelAsync(ByVal level As Integer)
        Dim Command As New TrådfriCommand(Me, TrådfriCommand.QueueCommands.SetDimLevel, level)
        SyncLock Trådfri.SyncHandle
            Trådfri.CommandQueue.Enqueue(Command)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets dim level as the raw brightness value sent to the gateway
    ''' </summary>
    ''' <param name="level">Dim level, 0-254</param>
    Public Overridable Function SetDimLevelDirectAsByte(ByVal level As Byte) As Boolean
        Dim transTime As Integer = GetTransitionTime()
        ' Brightness goes under "5851" and the transition under "5712", inside the one-element
        ' "3311" array that GetDimLevel and GetColor read back.
        Dim jsonfmt = "{""3311"":[{""5851"":" & level.ToString & ",""5712"":" & CStr(transTime) & "}]}"
        Return Trådfri.GetHub(Key).PerformQuery("/15001/" & ID, jsonfmt)
    End Function

    Public Overridable Function TurnOn() As Boolean
        Dim transTime As Integer = GetTransitionTime()
        Dim jsonfmt = "{""3311"":[{""5850"":1,""5712"":" & CStr(transTime) & "}]}"
        Return Trådfri.GetHub(Key).PerformQuery("/15001/" & ID, jsonfmt)
    End Function

    Public Overridable Function TurnOff() As Boolean
        Dim transTime As Integer = GetTransitionTime()
        Dim jsonfmt = "{""3311"":[{""5850"":0,""5712"":" & CStr(transTime) & "}]}"
        Return Trådfri.GetHub(Key).PerformQuery("/15001/" & ID, jsonfmt)
    End Function

    Public Overridable Function Poll() As Boolean
        'Poll bulb data
        Try
            'Get JSON string from gateway
            Dim jsonString As String = Trådfri.GetHub(Key).PerformQuery("/15001/" & ID)
            ' Returns False for an empty reply or one without the "5850" entry; otherwise it
            ' returns True, because the read methods log their own parse errors.
            If jsonString = "" Then Return False
            If Not jsonString.Contains("5850") Then Return False

            'Get dimlevel
            GetDimLevel(jsonString)

            'Get color
            If Me.BulbType <> BulbTypes.Normal Then
                GetColor(jsonString)
            End If
        Catch ex As Exception
            Log("TrådfriBulb -> Poll() ERROR: " & ex.Message, LogType.Error)
        End Try
        Return True
    End Function

    Public Overridable Function GetDimLevel(ByVal jsonString As String) As Integer   'Return percent
        Try
            Dim jsonObj As JObject = JObject.Parse(jsonString)
            Dim byteValue As Integer = 0
            ' An off bulb or an empty light-control array leaves byteValue at 0, so Value becomes
            ' 0 even if the reply holds a brightness.
            If jsonObj.SelectToken(CStr(Parameters.LIGHT_CONTROL)).HasValues Then        'Get the on/off value
                Dim childObj As JToken = jsonObj.SelectToken(CStr(Parameters.LIGHT_CONTROL))(0)
                'On/off state has priority
                If CInt(childObj.SelectToken(CStr(Parameters.POWERSTATE), False).ToString) <> 0 Then
                    byteValue = CInt(childObj.SelectToken(CStr(Parameters.DIMLEVEL), False).ToString)
                End If
            End If
            ' CByte throws above 255; the catch then logs the error and returns -1, leaving Value
            ' unchanged.
            Me.Value = ByteToPercent(CByte(byteValue))
            Return Me.Value
        Catch ex As Exception
            Log("GetDimLevel() ERROR: " & ex.Message & " --- " & jsonString, LogType.Error)
        End Try
        Return -1
    End Function

    Public Overridable Function GetColor(ByVal jsonString As String) As ColorName  'Get color
        Try
            If Me.BulbType = BulbTypes.Normal Then
                Return ColorName.Normal
            End If

            Dim jsonObj As JObject = JObject.Parse(jsonString)
            If jsonObj.SelectToken(CStr(Parameters.LIGHT_CONTROL)).HasValues Then
                Me.Color = CType(Convert.ToInt32(jsonObj.SelectToken(CStr(Parameters.LIGHT_CONTROL))(0).SelectToken(CStr(Parameters.COLOR), False).ToString, 16), ColorName)
                Return Me.Color
            End If
        Catch ex As Exception
            Log("GetColor() ERROR: " & ex.Message & " --- " & jsonString, LogType.Error)
        End Try
        Return ColorName.Normal
    End Function

    Public Function GetTransitionTime() As Integer
        Dim transtime As Integer = 0
        ' The value read for the reference is multiplied by 10 and rounded to an integer, so 1.5
        ' gives 15.
        If Me.TransitionTimeDeviceRef > 0 Then transtime = CInt(hs.DeviceValueEx(Me.TransitionTimeDeviceRef) * 10)
        Return transtime
    End Function

    Public Function ByteToPercent(ByVal level As Byte) As Integer
        If level > 254 Then level = 254
        If level < 0 Then level = 0
        ' Maps 0-254 to 0-100 with Math.Round's default rounding: 127 gives 50 and 254 gives 100.
        ' A nonzero byte that would round to 0, such as 1 (0.39), is raised to 1, so a lit bulb
        ' never reads as 0%.
        Dim percent As Integer = CInt(Math.Round(level * 100 / 254, 0))
        If percent < 1 And level > 0 Then percent = 1
        Return percent
    End Function

    Public Function PercentToByte(ByVal level As Integer) As Byte
        If level > 100 Then level = 100
        If level < 0 Then level = 0
        ' The reverse of ByteToPercent, after clamping to 0-100: 50 gives 127, 100 gives 254, and
        ' 1 gives 3 (2.54 rounded).
        Return CByte(Math.Round(level * 254 / 100, 0))
    End Function
End Class
