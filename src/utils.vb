Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.Classes

''' <summary>
''' Shared plug-in state and helpers: the HomeSeer interfaces, logging, device and event lookups,
''' page registration and the stored data of triggers and actions.
''' </summary>
Public Module utils
    Public Const IFACE_NAME As String = "TradfriSeer"
    ' Set by HomeSeer (or the host that loads the plug-in) before InitIO.
    Public hs As IHSApplication
    Public callback As IAppCallbackAPI
    Public instance As String = ""
    Public currentPage As Object
    Public IsShuttingDown As Boolean

    Public Enum LogType
        Normal
        Debug
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Debug lines are written only while debug logging is on. Settings is still Nothing at
    ''' InitIO's first line, and debug lines are then left out.
    ''' </summary>
    Public Sub Log(ByVal message As String, ByVal type As LogType)
        If type = LogType.Debug AndAlso (plugin.Settings Is Nothing OrElse Not plugin.Settings.DebugLog) Then Exit Sub
        hs.WriteLog(If(type = LogType.Normal, IFACE_NAME, IFACE_NAME & " " & type.ToString), message)
    End Sub

#Region "Devices and events"
    ''' <summary>
    ''' All HomeSeer devices when all is True, else only those of this plug-in.
    ''' </summary>
    Public Function Devices(ByVal all As Boolean) As List(Of DeviceClass)
        Dim result As New List(Of DeviceClass)
        Dim enumerator As clsDeviceEnumeration = hs.GetDeviceEnumerator
        Do While Not enumerator.Finished
            Dim device As DeviceClass = enumerator.GetNext
            If all OrElse device.Interface(hs) = IFACE_NAME Then result.Add(device)
        Loop
        Return result
    End Function

    Public Function Events() As strEventData()
        Return hs.Event_Info_All
    End Function

    Public Sub RegisterWebPage(ByVal link As String, ByVal linktext As String, ByVal page_title As String)
        Try
            hs.RegisterPage(link, IFACE_NAME, instance)
            Log("Registered page " & link & " (" & linktext & ", " & page_title & ")", LogType.Debug)
        Catch ex As Exception
            Log("Registering web page " & link & " failed: " & ex.Message, LogType.Error)
        End Try
    End Sub
#End Region

#Region "Trigger and action data"
    Public Function SerializeObject(ByVal objIn As Object, ByRef bytesOut As Byte()) As Boolean
        Try
            bytesOut = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(objIn))
            Return True
        Catch ex As Exception
            Log("SerializeObject ERROR: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' objOut must be set beforehand; its type is the type read back.
    ''' </summary>
    Public Function DeSerializeObject(ByVal bytesIn As Byte(), ByRef objOut As Object) As Boolean
        Try
            objOut = JsonConvert.DeserializeObject(Encoding.UTF8.GetString(bytesIn), objOut.GetType)
            Return True
        Catch ex As Exception
            Log("DeSerializeObject ERROR: " & ex.Message, LogType.Error)
            Return False
        End Try
    End Function

    Public Function PEDGet(ByVal ped As PlugExtraData.clsPlugExtraData, ByVal key As String) As Object
        Return If(ped Is Nothing, Nothing, ped.GetNamed(key))
    End Function

    Public Sub PEDAdd(ByVal ped As PlugExtraData.clsPlugExtraData, ByVal key As String, ByVal value As Object)
        ped.AddNamed(key, value)
    End Sub

    ''' <summary>
    ''' The plug-in has no house-code devices, so an action's command is only logged.
    ''' </summary>
    Public Sub SendCommand(ByVal houseCode As String, ByVal deviceCode As String)
        Log("SendCommand: house code " & houseCode & ", unit code " & deviceCode, LogType.Normal)
    End Sub
#End Region
End Module
