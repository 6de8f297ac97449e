''' <summary>
''' The plug-in's settings, kept in section "Settings" of TradfriSeer.ini.
''' </summary>
Public Class Settings
    Public Property Location As String
    Public Property Location2 As String
    Public Property DebugLog As Boolean
    ''' <summary>
    ''' PollBulbs reads this through Main.plugin.Settings after queuing bulb polls and again after
    ''' queuing group polls, to decide whether to log the counts.
    ''' </summary>
    Public Property LogPoll As Boolean
    Public Property LogTimerElapsed As Boolean
    Public Property TimerInterval As Integer

    ''' <summary>
    ''' Each property is read once, here. If a stored text cannot be converted by CBool or CInt, an
    ''' InvalidCastException is thrown and no object is built.
    ''' </summary>
    Public Sub New()
        Location = hs.GetINISetting("Settings", "Location", "", "TradfriSeer.ini")
        Location2 = hs.GetINISetting("Settings", "Location2", "", "TradfriSeer.ini")
        DebugLog = CBool(hs.GetINISetting("Settings", "DebugLog", "False", "TradfriSeer.ini"))
        LogPoll = CBool(hs.GetINISetting("Settings", "LogPoll", "False", "TradfriSeer.ini"))
        LogTimerElapsed = CBool(hs.GetINISetting("Settings", "LogTimerElapsed", "False", "TradfriSeer.ini"))
        TimerInterval = CInt(hs.GetINISetting("Settings", "TimerInterval", "300000", "TradfriSeer.ini"))
    End Sub

    ''' <summary>
    ''' Every property is written back. Boolean.ToString gives "True" or "False", which the
    ''' constructor's CBool reads back, so a save followed by a reload keeps the values.
    ''' </summary>
    Public Sub Save()
        hs.SaveINISetting("Settings", "Location", Location, "TradfriSeer.ini")
        hs.SaveINISetting("Settings", "Location2", Location2, "TradfriSeer.ini")
        hs.SaveINISetting("Settings", "DebugLog", DebugLog.ToString, "TradfriSeer.ini")
        hs.SaveINISetting("Settings", "LogPoll", LogPoll.ToString, "TradfriSeer.ini")
        hs.SaveINISetting("Settings", "LogTimerElapsed", LogTimerElapsed.ToString, "TradfriSeer.ini")
        hs.SaveINISetting("Settings", "TimerInterval", TimerInterval.ToString, "TradfriSeer.ini")
    End Sub
End Class
