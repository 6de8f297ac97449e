' Stand-in for HomeSeer HS3's Scheduler types (devices, page builder, jQuery controls): only the
' members TradfriSeer calls, making plain HTML. Not the real HomeSeer program.
Imports System.Collections.Specialized
Imports System.Net
Imports HomeSeerAPI

Namespace Scheduler.Classes

    ''' <summary>
    ''' A HomeSeer device. The hs arguments are taken as HomeSeer takes them and not needed here.
    ''' </summary>
    Public Class DeviceClass
        Private ReadOnly _ref As Integer
        Private _name As String = ""
        Private _interface As String = ""
        Private _interfaceInstance As String = ""
        Private _location As String = ""
        Private _location2 As String = ""
        Private _typeString As String = ""
        Private _canDim As Boolean
        Private _statusSupport As Boolean
        Private _relationship As Enums.eRelationship
        Private _misc As Integer
        Private _type As New DeviceTypeInfo_m.DeviceTypeInfo
        Private _ped As New PlugExtraData.clsPlugExtraData
        Private ReadOnly _associated As New List(Of Integer)

        Public Sub New(ByVal ref As Integer, ByVal name As String)
            _ref = ref
            _name = name
        End Sub

        Public ReadOnly Property Ref(ByVal hs As IHSApplication) As Integer
            Get
                Return _ref
            End Get
        End Property

        Public Property Name(ByVal hs As IHSApplication) As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public Property [Interface](ByVal hs As IHSApplication) As String
            Get
                Return _interface
            End Get
            Set(ByVal value As String)
                _interface = value
            End Set
        End Property

        Public Property InterfaceInstance(ByVal hs As IHSApplication) As String
            Get
                Return _interfaceInstance
            End Get
            Set(ByVal value As String)
                _interfaceInstance = value
            End Set
        End Property

        Public Property Location(ByVal hs As IHSApplication) As String
            Get
                Return _location
            End Get
            Set(ByVal value As String)
                _location = value
            End Set
        End Property

        Public Property Location2(ByVal hs As IHSApplication) As String
            Get
                Return _location2
            End Get
            Set(ByVal value As String)
                _location2 = value
            End Set
        End Property

        Public Property Device_Type_String(ByVal hs As IHSApplication) As String
            Get
                Return _typeString
            End Get
            Set(ByVal value As String)
                _typeString = value
            End Set
        End Property

        Public Property Can_Dim(ByVal hs As IHSApplication) As Boolean
            Get
                Return _canDim
            End Get
            Set(ByVal value As Boolean)
                _canDim = value
            End Set
        End Property

        Public Property Status_Support(ByVal hs As IHSApplication) As Boolean
            Get
                Return _statusSupport
            End Get
            Set(ByVal value As Boolean)
                _statusSupport = value
            End Set
        End Property

        Public Property Relationship(ByVal hs As IHSApplication) As Enums.eRelationship
            Get
                Return _relationship
            End Get
            Set(ByVal value As Enums.eRelationship)
                _relationship = value
            End Set
        End Property

        Public Sub MISC_Set(ByVal hs As IHSApplication, ByVal misc As Enums.dvMISC)
            _misc = _misc Or misc
        End Sub

        Public Function DeviceType_Get(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Return _type
        End Function

        Public WriteOnly Property DeviceType_Set(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Set(ByVal value As DeviceTypeInfo_m.DeviceTypeInfo)
                _type = value
            End Set
        End Property

        Public Function PlugExtraData_Get(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Return _ped
        End Function

        Public WriteOnly Property PlugExtraData_Set(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Set(ByVal value As PlugExtraData.clsPlugExtraData)
                _ped = value
            End Set
        End Property

        Public Sub AssociatedDevice_Add(ByVal hs As IHSApplication, ByVal ref As Integer)
            SyncLock _associated
                If Not _associated.Contains(ref) Then _associated.Add(ref)
            End SyncLock
        End Sub

        Public Function AssociatedDevices(ByVal hs As IHSApplication) As Integer()
            SyncLock _associated
                Return _associated.ToArray
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Walks the devices HomeSeer held when the enumerator was made.
    ''' </summary>
    Public Class clsDeviceEnumeration
        Private ReadOnly _devices As Queue(Of DeviceClass)

        Public Sub New(ByVal devices As IEnumerable(Of DeviceClass))
            _devices = New Queue(Of DeviceClass)(devices)
        End Sub

        Public ReadOnly Property Finished As Boolean
            Get
                Return _devices.Count = 0
            End Get
        End Property

        Public Function GetNext() As DeviceClass
            Return _devices.Dequeue()
        End Function
    End Class

End Namespace

Namespace Scheduler.PageBuilderAndMenu

    ''' <summary>
    ''' Builds a plug-in page, and answers postbacks with the divs to update and the page commands
    ''' queued since the last answer.
    ''' </summary>
    Public Class clsPageBuilder
        Public PageName As String
        Public RefreshIntervalMilliSeconds As Integer
        Public divToUpdate As New NameValueCollection
        Public pageCommands As New NameValueCollection
        Private body As String = ""

        Public Sub New(ByVal pagename As String)
            Me.PageName = pagename
        End Sub

        Public Overridable Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
            Dim answer As New System.Text.StringBuilder
            For Each key As String In divToUpdate.Keys
                answer.AppendLine("div " & key & ": " & divToUpdate(key))
            Next
            For Each key As String In pageCommands.Keys
                answer.AppendLine("command " & key & ": " & pageCommands(key))
            Next
            divToUpdate.Clear()
            pageCommands.Clear()
            Return answer.ToString
        End Function

        Public Sub reset()
            body = ""
            divToUpdate.Clear()
            pageCommands.Clear()
        End Sub

        Public Sub AddBody(ByVal html As String)
            body &= html
        End Sub

        Public Function AddAjaxHandlerPost(ByVal data As String, ByVal pageName As String) As String
            ' Only declares the post data, page name and refresh interval in a script, whereas
            ' HomeSeer's AddAjaxHandlerPost returns jQuery code that posts to the page and handles
            ' the answer.
            Return "<script>var postData = '" & data & "', postPage = '" & pageName & "', refresh = " & RefreshIntervalMilliSeconds & ";</script>"
        End Function

        Public Function BuildPage() As String
            ' Wraps only the added body in html and body tags, with none of the scripts and styles
            ' that HomeSeer's page builder puts into a page.
            Return "<html><body>" & body & "</body></html>"
        End Function

        Public Shared Function DivStart(ByVal id As String, ByVal attributes As String) As String
            Return "<div id='" & id & "' " & attributes & ">"
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>"
        End Function
    End Class

End Namespace

Namespace Scheduler

    ''' <summary>
    ''' Page controls; each Build gives the control's HTML.
    ''' </summary>
    Public Class clsJQuery
        Public MustInherit Class jqBase
            Public id As String
            Public name As String
            Public pageName As String
            Public submitForm As Boolean
            Public autoPostBack As Boolean

            Protected Function Attributes() As String
                Return "id='" & WebUtility.HtmlEncode(id) & "' name='" & WebUtility.HtmlEncode(name) & "' data-page='" & WebUtility.HtmlEncode(pageName) & "'" & If(autoPostBack OrElse submitForm, " data-postback='true'", "")
            End Function

            Public MustOverride Function Build() As String
        End Class

        Public Class jqTextBox
            Inherits jqBase
            Public defaultText As String
            Public size As Integer

            ''' <summary>
            ''' The type argument is ignored, so Build always writes a text input, unlike HomeSeer's
            ''' jqTextBox, which renders the input type it is given.
            ''' </summary>
            Public Sub New(ByVal name As String, ByVal type As String, ByVal text As String, ByVal pageName As String, ByVal size As Integer, ByVal submitForm As Boolean)
                Me.name = name
                Me.defaultText = text
                Me.pageName = pageName
                Me.size = size
                Me.submitForm = submitForm
            End Sub

            Public Overrides Function Build() As String
                Return "<input type='text' " & Attributes() & " size='" & size & "' value='" & WebUtility.HtmlEncode(defaultText) & "'>"
            End Function
        End Class

        Public Class jqButton
            Inherits jqBase
            Public label As String

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.label = label
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            Public Overrides Function Build() As String
                Return "<button " & Attributes() & ">" & WebUtility.HtmlEncode(label) & "</button>"
            End Function
        End Class

        Public Class jqDropList
            Inherits jqBase
            Private ReadOnly items As New System.Text.StringBuilder

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
                items.Append("<option value='" & WebUtility.HtmlEncode(value) & "'" & If(selected, " selected", "") & ">" & WebUtility.HtmlEncode(text) & "</option>")
            End Sub

            Public Overrides Function Build() As String
                Return "<select " & Attributes() & ">" & items.ToString & "</select>"
            End Function
        End Class

        Public Class jqCheckBox
            Inherits jqBase
            Public label As String
            Public checked As Boolean

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal autoPostBack As Boolean)
                Me.name = name
                Me.label = label
                Me.pageName = pageName
                Me.autoPostBack = autoPostBack
            End Sub

            Public Overrides Function Build() As String
                Return "<input type='checkbox' " & Attributes() & If(checked, " checked", "") & "><label>" & WebUtility.HtmlEncode(label) & "</label>"
            End Function
        End Class

        Public Class jqTimeSpanPicker
            Inherits jqBase
            Public label As String
            Public showDays As Boolean = True
            Public defaultTimeSpan As TimeSpan

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.label = label
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            Public Overrides Function Build() As String
                Dim format As String = If(showDays, "d\.hh\:mm\:ss", "hh\:mm\:ss")
                Return "<label>" & WebUtility.HtmlEncode(label) & "</label><input type='text' " & Attributes() & " value='" & defaultTimeSpan.ToString(format) & "'>"
            End Function
        End Class
    End Class

End Namespace
