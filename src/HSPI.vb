Imports HomeSeerAPI

''' <summary>
''' The class HomeSeer creates and calls. Every call is handed on to plugin.
''' </summary>
Public Class HSPI
    Implements IPlugInAPI

#Region "Start, stop and pages"
    ''' <summary>
    ''' InitIO hands port to the single plugin object that Main creates and returns its string
    ''' unchanged. HSPI keeps no state of its own, so every member here depends on that one
    ''' instance, and any exception plugin throws reaches the caller unhandled.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO
        Return plugin.InitIO(port)
    End Function

    ''' <summary>
    ''' This only forwards the call, so stopping any work begun during InitIO is left to plugin.
    ''' </summary>
    Public Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO
        plugin.ShutdownIO()
    End Sub

    Public Function Name() As String Implements IPlugInAPI.Name
        Return plugin.Name()
    End Function

    Public Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
        Return plugin.AccessLevel()
    End Function

    ''' <summary>
    ''' pageName, user, userRights and queryString pass through in the same order, and the returned
    ''' string goes back as is.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin
        Return plugin.GetPagePlugin(pageName, user, userRights, queryString)
    End Function

    ''' <summary>
    ''' The argument order differs from GetPagePlugin: data comes second and user third. Keep these
    ''' positions when editing, because a swap still compiles for the two String parameters.
    ''' </summary>
    Public Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements IPlugInAPI.PostBackProc
        Return plugin.PostBackProc(pageName, data, user, userRights)
    End Function
#End Region

#Region "Devices"
    ''' <summary>
    ''' ref, user, userRights and newDevice go to plugin unchanged.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
        Return plugin.ConfigDevice(ref, user, userRights, newDevice)
    End Function

    ''' <summary>
    ''' The enum result is returned directly, so the caller gets exactly the value plugin chose.
    ''' </summary>
    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
        Return plugin.ConfigDevicePost(ref, data, user, userRights)
    End Function

    ''' <summary>
    ''' colSend is a reference type passed ByVal, so plugin works on the same list object that the
    ''' caller holds, not a copy.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti
        plugin.SetIOMulti(colSend)
    End Sub
#End Region

#Region "Triggers"
    Public ReadOnly Property HasTriggers As Boolean Implements IPlugInAPI.HasTriggers
        Get
            Return plugin.HasTriggers
        End Get
    End Property

    ''' <summary>
    ''' HSPI does no range check on TriggerNumber. It forwards the number to plugin's member of the
    ''' same name, as the other indexed properties do.
    ''' </summary>
    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
        Get
            Return plugin.HasConditions(TriggerNumber)
        End Get
    End Property

    Public Function TriggerCount() As Integer Implements IPlugInAPI.TriggerCount
        Return plugin.TriggerCount()
    End Function

    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
        Get
            Return plugin.SubTriggerCount(TriggerNumber)
        End Get
    End Property

    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
        Get
            Return plugin.TriggerName(TriggerNumber)
        End Get
    End Property

    ''' <summary>
    ''' Both numbers are forwarded in order, trigger first and then sub-trigger.
    ''' </summary>
    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
        Get
            Return plugin.SubTriggerName(TriggerNumber, SubTriggerNumber)
        End Get
    End Property

    ''' <summary>
    ''' TriggerTrue, TriggerConfigured and the three trigger UI members all pass TrigInfo through
    ''' without reading it.
    ''' </summary>
    Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
        Return plugin.TriggerTrue(TrigInfo)
    End Function

    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
        Get
            Return plugin.TriggerConfigured(TrigInfo)
        End Get
    End Property

    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI
        Return plugin.TriggerBuildUI(sUnique, TrigInfo)
    End Function

    ''' <summary>
    ''' The posted NameValueCollection and TrigInfo go to plugin as received, and the strMultiReturn
    ''' comes back unmodified.
    ''' </summary>
    Public Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
        Return plugin.TriggerProcessPostUI(PostData, TrigInfo)
    End Function

    Public Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
        Return plugin.TriggerFormatUI(TrigInfo)
    End Function
#End Region

#Region "Actions"
    ''' <summary>
    ''' Actions mirror the trigger members: the count, name, configured check, UI build, post
    ''' processing and formatting each forward to plugin's member of the same name.
    ''' </summary>
    Public Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
        Return plugin.ActionCount()
    End Function

    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
        Get
            Return plugin.ActionName(ActionNumber)
        End Get
    End Property

    ''' <summary>
    ''' HandleAction returns plugin's Boolean directly, and HSPI adds no retry or error handling
    ''' around it.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction
        Return plugin.HandleAction(ActInfo)
    End Function

    Public Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
        Return plugin.ActionConfigured(ActInfo)
    End Function

    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI
        Return plugin.ActionBuildUI(sUnique, ActInfo)
    End Function

    ''' <summary>
    ''' This follows the same pattern as TriggerProcessPostUI, with ActInfo in place of TrigInfo.
    ''' </summary>
    Public Function ActionProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI
        Return plugin.ActionProcessPostUI(PostData, ActInfo)
    End Function

    Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI
        Return plugin.ActionFormatUI(ActInfo)
    End Function
#End Region
End Class
