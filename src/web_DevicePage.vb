Imports Scheduler.PageBuilderAndMenu

''' <summary>
''' The devices page: the bulbs and groups the plug-in knows. Postbacks go to the base class.
''' </summary>
Public Class web_DevicePage
    Inherits clsPageBuilder

    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Returns the page in HTML format.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Try
            Dim stb As New System.Text.StringBuilder
            Me.reset()
            utils.currentPage = Me
            stb.Append("<title>" & plugin.Name & " " & pageName.Replace(plugin.Name, "") & "</title>")
            stb.Append(hs.GetPageHeader(pageName, plugin.Name & " " & pageName.Replace(plugin.Name, ""), "", "", False, False))
            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))

            stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
            stb.Append("  <tr class='tableheader'><td>Name</td><td>Hub key</td><td>ID</td><td>Type</td><td>Dim level</td></tr>")
            ' Copies, since a rescan may change the lists meanwhile.
            For Each bulb As TrådfriBulb In Trådfri.Bulbs.ToList.Concat(Trådfri.Groups.ToList)
                stb.Append("  <tr class='tablerowodd'><td>" & bulb.Name & "</td><td>" & bulb.Key & "</td><td>" & bulb.ID & "</td><td>" & bulb.DeviceTypeString & "</td><td>" & bulb.Value & "%</td></tr>")
            Next
            stb.Append(" </table>")

            stb.Append(clsPageBuilder.DivEnd)
            AddBody(stb.ToString)
            Return Me.BuildPage()
        Catch ex As Exception
            Return "ERROR in GetPagePlugin: " & ex.Message
        End Try
    End Function
End Class
