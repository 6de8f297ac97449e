' Stand-in for HomeSeer HS3's HomeSeerAPI types: only the members TradfriSeer calls. Not the real
' HomeSeer program.
Namespace HomeSeerAPI

    Public Interface IHSApplication
        Sub WriteLog(ByVal mtype As String, ByVal message As String)
        Function GetDeviceByRef(ByVal ref As Integer) As Object
        Function GetDeviceEnumerator() As Object
        Function NewDeviceRef(ByVal name As String) As Integer
        Function DeviceValue(ByVal ref As Integer) As Integer
        Function DeviceValueEx(ByVal ref As Integer) As Double
        Sub SetDeviceValueByRef(ByVal ref As Integer, ByVal value As Double, ByVal trigger As Boolean)
        Function DeviceVSP_AddPair(ByVal ref As Integer, ByVal pair As Object) As Boolean
        Function DeviceVGP_AddPair(ByVal ref As Integer, ByVal pair As Object) As Boolean
        Function DeviceVSP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean) As Integer
        Function DeviceVGP_ClearAll(ByVal ref As Integer, ByVal trueConfirm As Boolean) As Integer
        Sub SaveEventsDevices()
        Function GetINISetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal fileName As String) As String
        Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal value As String, ByVal fileName As String)
        Sub ClearINISection(ByVal section As String, ByVal fileName As String)
        Function GetINISectionEx(ByVal section As String, ByVal fileName As String) As String()
        Function GetPageHeader(ByVal pageName As String, ByVal title As String, ByVal iHead As String, ByVal iBody As String, ByVal hideLinks As Boolean, ByVal noHeader As Boolean) As String
        Function RegisterPage(ByVal pageName As String, ByVal plugInName As String, ByVal plugInInstance As String) As String
        Function Event_Info_All() As strEventData()
    End Interface

    Public Interface IAppCallbackAPI
        Sub TriggerFire(ByVal plugName As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo)
    End Interface

    ''' <summary>
    ''' What HomeSeer calls on a plug-in's HSPI class.
    ''' </summary>
    Public Interface IPlugInAPI
        Structure strTrigActInfo
            Public evRef As Integer
            Public UID As Integer
            Public TANumber As Integer
            Public SubTANumber As Integer
            Public DataIn As Byte()
        End Structure

        Structure strMultiReturn
            Public sResult As String
            Public DataOut As Byte()
            Public TrigActInfo As strTrigActInfo
        End Structure

        Function InitIO(ByVal port As String) As String
        Sub ShutdownIO()
        Function Name() As String
        Function AccessLevel() As Integer
        Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        ReadOnly Property HasTriggers As Boolean
        ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Function TriggerCount() As Integer
        ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Function TriggerTrue(ByVal TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property TriggerConfigured(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As strTrigActInfo) As String
        Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As strTrigActInfo) As strMultiReturn
        Function TriggerFormatUI(ByVal TrigInfo As strTrigActInfo) As String
        Function ActionCount() As Integer
        ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Function HandleAction(ByVal ActInfo As strTrigActInfo) As Boolean
        Function ActionConfigured(ByVal ActInfo As strTrigActInfo) As Boolean
        Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As strTrigActInfo) As String
        Function ActionProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As strTrigActInfo) As strMultiReturn
        Function ActionFormatUI(ByVal ActInfo As strTrigActInfo) As String
    End Interface

    Public Structure strEventData
        Public Event_Ref As Integer
        Public Event_Name As String
    End Structure

    Public Class CAPI
        Public Class CAPIControl
            Public Ref As Integer
            Public Label As String
            Public ControlValue As Double
        End Class
    End Class

    Public Class DeviceTypeInfo_m
        Public Class DeviceTypeInfo
            Public Device_Type As Integer
            Public Device_SubType_Description As String = ""
        End Class
    End Class

    Public Class PlugExtraData
        Public Class clsPlugExtraData
            Private ReadOnly named As New Dictionary(Of String, Object)

            Public Function GetNamed(ByVal key As String) As Object
                Dim value As Object = Nothing
                named.TryGetValue(key, value)
                Return value
            End Function

            ''' <summary>
            ''' Here a key that is already present is overwritten and nothing is returned.
            ''' HomeSeer's AddNamed instead returns a Boolean, which is False for a key that already
            ''' exists, and keeps the old value, so callers there remove the key first.
            ''' </summary>
            Public Sub AddNamed(ByVal key As String, ByVal value As Object)
                named(key) = value
            End Sub
        End Class
    End Class

    Public Class Enums
        Public Enum dvMISC
            NO_LOG = 8
            SHOW_VALUES = 16
        End Enum

        Public Enum CAPIControlType
            Values = 2
            Button = 5
            ValuesRangeSlider = 7
            TextBox_Number = 9
        End Enum

        Public Class CAPIControlLocation
            Public Property Row As Integer
            Public Property Column As Integer
            Public Property ColumnSpan As Integer
        End Class

        Public Enum eRelationship
            Standalone = 1
            Parent_Root = 2
            Child = 4
        End Enum

        Public Enum ConfigDevicePostReturn
            DoneAndCancel = 2
        End Enum
    End Class

    Public Enum ePairStatusControl
        Status = 1
        Both = 3
    End Enum

    Public Enum ePairControlUse
        Not_Specified = 0
        _On = 1
        _Off = 2
        _Dim = 3
        _On_Alternate = 4
    End Enum

    Public Class VSVGPairs
        Public Enum VSVGPairType
            SingleValue = 1
            Range = 2
        End Enum

        Public Class VSPair
            Public ControlStatus As ePairStatusControl
            Public PairType As VSVGPairType
            Public Value As Double
            Public Status As String = ""
            Public Render As Enums.CAPIControlType
            Public ControlUse As ePairControlUse
            Public Render_Location As Enums.CAPIControlLocation
            Public RangeStart As Double
            Public RangeEnd As Double
            Public RangeStatusPrefix As String = ""
            Public RangeStatusSuffix As String = ""
            Public RangeStatusDecimals As Integer

            Public Sub New(ByVal statusControl As ePairStatusControl)
                ControlStatus = statusControl
            End Sub
        End Class

        Public Class VGPair
            Public PairType As VSVGPairType
            Public Set_Value As Double
            Public RangeStart As Double
            Public RangeEnd As Double
            Public Graphic As String = ""
        End Class
    End Class

End Namespace
