' Stand-in for the HomeSeer HS3 host program: an in-memory HomeSeer holding devices, values,
' status and graphic pairs, INI files (plain text in a config folder), the log, registered pages
' and events. Not the real HomeSeer program.
Imports System.IO
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace HomeSeerAPI

    Public Class HomeSeerStandIn
        Implements IHSApplication, IAppCallbackAPI

        Private ReadOnly configFolder As String
        Private ReadOnly sync As New Object
        Private nextRef As Integer = 1
        Public ReadOnly Devices As New Dictionary(Of Integer, DeviceClass)
        Public ReadOnly Values As New Dictionary(Of Integer, Double)
        Public ReadOnly StatusPairs As New Dictionary(Of Integer, List(Of VSVGPairs.VSPair))
        Public ReadOnly GraphicPairs As New Dictionary(Of Integer, List(Of VSVGPairs.VGPair))
        Public ReadOnly LogLines As New List(Of String)
        Public ReadOnly Pages As New List(Of String)
        Public ReadOnly Events As New List(Of strEventData)

        Public Sub New(ByVal configFolder As String)
            Me.configFolder = configFolder
            Directory.CreateDirectory(configFolder)
        End Sub

#Region "Log"
        Public Sub WriteLog(ByVal mtype As String, ByVal message As String) Implements IHSApplication.WriteLog
            Dim line As String = mtype & ": " & message
            Console.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & line)
            SyncLock LogLines
                LogLines.Add(line)
            End SyncLock
        End Sub

        ''' <summary>
        ''' This only writes a log line. HomeSeer would pass the trigger on to the matching event,
        ''' and it can run that event. No event is ever checked or run here.
        ''' </summary>
        Public Sub TriggerFire(ByVal plugName As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) Implements IAppCallbackAPI.TriggerFire
            WriteLog(plugName, "Trigger fired for event " & TrigInfo.evRef)
        End Sub
#End Region

#Region "Devices"
        Public Function NewDeviceRef(ByVal name As String) As Integer Implements IHSApplication.NewDeviceRef
            SyncLock sync
                Dim ref As Integer = nextRef
                nextRef += 1
                Devices(ref) = New DeviceClass(ref, name)
                Values(ref) = 0
                StatusPairs(ref) = New List(Of VSVGPairs.VSPair)
                GraphicPairs(ref) = New List(Of VSVGPairs.VGPair)
                Return ref
            End SyncLock
        End Function

        Public Function GetDeviceByRef(ByVal ref As Integer) As Object Implements IHSApplication.GetDeviceByRef
            SyncLock sync
                Return If(Devices.ContainsKey(ref), Devices(ref), Nothing)
            End SyncLock
        End Function

        Public Function GetDeviceEnumerator() As Object Implements IHSApplication.GetDeviceEnumerator
            SyncLock sync
                Return New clsDeviceEnumeration(Devices.Values.ToList)
            End SyncLock
        End Function

        Public Function DeviceValue(ByVal ref As Integer) As Integer Implements IHSApplication.DeviceValue
            Return CInt(DeviceValueEx(ref))
        End Function

        Public Function DeviceValueEx(ByVal ref As Integer) As Double Implements IHSApplication.DeviceValueEx
            SyncLock sync
                Return If(Values.ContainsKey(ref), Values(ref), 0)
            End SyncLock
        End Function

        ''' <summary>
        ''' The trigger argument is ignored. Only the stored value changes, and no event runs,
        ''' whereas HomeSeer can fire events on a value change when trigger is True.
        ''' </summary>
        Public Sub SetDeviceValueByRef(ByVal ref As Integer, ByVal value As Double, ByVal trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
            SyncLock sync
                If Devices.ContainsKey(ref) Then Values(ref) = value
            End SyncLock
        End Sub

        Public Function DeviceVSP_AddPair(ByVal ref As Integer, ByVal pair As Object) As Boolean Implements IHSApplication.DeviceVSP_AddPair
            SyncLock sync
                If Not StatusPairs.ContainsKey(ref) Then Return False
                StatusPairs(ref).Add(pair)
                Return True
            End SyncLock
        End Function

        Public Function DeviceVGP_AddPair(ByVal ref As Integer, ByVal pair As Object) As Boolean Implements IHSApplication.DeviceVGP_AddPair
            SyncLock sync
                If Not GraphicPairs.ContainsKey(ref) Then Return False
                GraphicPairs(ref).Add(pair)
                Return True
            End SyncLock
        End Function

        Public Function DeviceVSP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean) As Integer Implements IHSApplication.DeviceVSP_ClearAll
            SyncLock sync
                If Not trueConfirm OrElse Not StatusPairs.ContainsKey(ref) Then Return 0
                Dim count As Integer = StatusPairs(ref).Count
                StatusPairs(ref).Clear()
                Return count
            End SyncLock
        End Function

        Public Function DeviceVGP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean) As Integer Implements IHSApplication.DeviceVGP_ClearAll
            SyncLock sync
                If Not trueConfirm OrElse Not GraphicPairs.ContainsKey(ref) Then Return 0
                Dim count As Integer = GraphicPairs(ref).Count
                GraphicPairs(ref).Clear()
                Return count
            End SyncLock
        End Function

        ''' <summary>
        ''' Everything is kept in memory, so there is nothing to write.
        ''' </summary>
        Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices
        End Sub

        Public Function Event_Info_All() As strEventData() Implements IHSApplication.Event_Info_All
            Return Events.ToArray
        End Function
#End Region

#Region "INI files"
        Private Function ReadIni(ByVal fileName As String) As List(Of String)
            Dim file As String = Path.Combine(configFolder, fileName)
            Return If(IO.File.Exists(file), IO.File.ReadAllLines(file).ToList, New List(Of String))
        End Function

        ''' <summary>
        ''' The index of the section's header line, or -1, and the index after its last line.
        ''' </summary>
        Private Function FindSection(ByVal lines As List(Of String), ByVal section As String, ByRef sectionEnd As Integer) As Integer
            Dim start As Integer = lines.FindIndex(Function(l) l.Trim.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase))
            sectionEnd = lines.Count
            If start < 0 Then Return -1
            For i As Integer = start + 1 To lines.Count - 1
                If lines(i).Trim.StartsWith("[") Then
                    sectionEnd = i
                    Exit For
                End If
            Next
            Return start
        End Function

        Public Function GetINISectionEx(ByVal section As String, ByVal fileName As String) As String() Implements IHSApplication.GetINISectionEx
            SyncLock sync
                Dim lines As List(Of String) = ReadIni(fileName)
                Dim sectionEnd As Integer
                Dim start As Integer = FindSection(lines, section, sectionEnd)
                If start < 0 Then Return New String() {}
                Return lines.GetRange(start + 1, sectionEnd - start - 1).Where(Function(l) l.Contains("=")).ToArray
            End SyncLock
        End Function

        Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal fileName As String) As String Implements IHSApplication.GetINISetting
            Dim line As String = GetINISectionEx(section, fileName).FirstOrDefault(Function(l) l.Split("="c)(0).Trim.Equals(key, StringComparison.OrdinalIgnoreCase))
            Return If(line Is Nothing, defaultValue, line.Substring(line.IndexOf("="c) + 1))
        End Function

        Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal value As String, ByVal fileName As String) Implements IHSApplication.SaveINISetting
            SyncLock sync
                Dim lines As List(Of String) = ReadIni(fileName)
                Dim sectionEnd As Integer
                Dim start As Integer = FindSection(lines, section, sectionEnd)
                If start < 0 Then
                    lines.Add("[" & section & "]")
                    start = lines.Count - 1
                    sectionEnd = lines.Count
                End If
                Dim existing As Integer = lines.FindIndex(start + 1, sectionEnd - start - 1, Function(l) l.Split("="c)(0).Trim.Equals(key, StringComparison.OrdinalIgnoreCase))
                If existing >= 0 Then
                    lines(existing) = key & "=" & value
                Else
                    lines.Insert(sectionEnd, key & "=" & value)
                End If
                IO.File.WriteAllLines(Path.Combine(configFolder, fileName), lines)
            End SyncLock
        End Sub

        Public Sub ClearINISection(ByVal section As String, ByVal fileName As String) Implements IHSApplication.ClearINISection
            SyncLock sync
                Dim lines As List(Of String) = ReadIni(fileName)
                Dim sectionEnd As Integer
                Dim start As Integer = FindSection(lines, section, sectionEnd)
                If start < 0 Then Return
                lines.RemoveRange(start + 1, sectionEnd - start - 1)
                IO.File.WriteAllLines(Path.Combine(configFolder, fileName), lines)
            End SyncLock
        End Sub
#End Region

#Region "Pages"
        ''' <summary>
        ''' This returns only an encoded heading and ignores iHead, iBody and hideLinks. HomeSeer
        ''' returns its full page header, with its scripts and menu.
        ''' </summary>
        Public Function GetPageHeader(ByVal pageName As String, ByVal title As String, ByVal iHead As String, ByVal iBody As String, ByVal hideLinks As Boolean, ByVal noHeader As Boolean) As String Implements IHSApplication.GetPageHeader
            Return If(noHeader, "", "<div class='hsheader'><h1>" & Net.WebUtility.HtmlEncode(title) & "</h1></div>")
        End Function

        ''' <summary>
        ''' This only records the name. HomeSeer also makes the page reachable through its web
        ''' server, which then calls the plug-in's GetPagePlugin for it. Nothing here serves the
        ''' page.
        ''' </summary>
        Public Function RegisterPage(ByVal pageName As String, ByVal plugInName As String, ByVal plugInInstance As String) As String Implements IHSApplication.RegisterPage
            SyncLock Pages
                Pages.Add(pageName)
            End SyncLock
            Return ""
        End Function
#End Region

    End Class

End Namespace
