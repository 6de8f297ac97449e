Imports HomeSeerAPI
Imports System.Collections.Generic
Imports System
Imports System.Web
Imports Scheduler.PageBuilderAndMenu
Imports scheduler.clsJQuery.jqBase
Public Class web_HubPage
    Inherits clsPageBuilder
    ''' <summary>
    ''' Set by PostMessage and cleared by the "timer" postback, so the two together control how
    ''' long a status message remains visible.
    ''' </summary>
    Dim TimerEnabled As Boolean
    ''' <summary>
    ''' The typed IP and key are held here between postbacks and reach the INI file only when
    ''' Save is pressed.
    ''' </summary>
    Dim _ipAddress As String
    Dim _key As String
    ''' <summary>
    ''' Initializes a new instance of the <see cref="web_HubPage"/> class.
    ''' </summary>
    ''' <param name="pagename">The pagename.</param>
    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Handles the user input.
    ''' </summary>
    ''' <param name="page">The page.</param>
    ''' <param name="data">The data.</param>
    ''' <param name="user">The user.</param>
    ''' <param name="userRights">The user rights.</param>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(data)

        Select Case parts("id")
            '
            ' Demo textbox
            '
            Case "oTextbox1"
                Dim value = parts("Textbox1")
                PostMessage(value)
                BuildTextBox("Textbox1", True, value)
            '
            ' Toggle logging options
            '
            Case "oCheckboxLogTimer"
                Console.WriteLine("oCheckboxLogTimer: " & parts("CheckboxLogTimer"))
                'The return strings are "checked" or undefined (not checked).
                'The checkbox state is streamed in postbacks only if checked.
                Dim value As Boolean = parts("CheckboxLogTimer") = "checked"
                plugin.Settings.LogTimerElapsed = value
                ' The rebuilt checkbox takes its state from Settings, so the setting must be
                ' assigned first.
                BuildCheckbox("CheckboxLogTimer", True)
                PostMessage("Log timer: " & value)
            Case "oCheckboxDebugLogging"
                Console.WriteLine("oCheckboxDebugLogging: " & parts("CheckboxDebugLogging"))
                ' An unchecked box is not posted, so the lookup gives Nothing and the value
                ' becomes False.
                Dim value As Boolean = parts("CheckboxDebugLogging") = "checked"
                plugin.Settings.DebugLog = value
                BuildCheckbox("CheckboxDebugLogging", True)
                PostMessage("Debug logging " & If(value, "ON", "OFF"))
            Case "oCheckboxLogPoll"
                Console.WriteLine("oCheckboxLogPoll: " & parts("CheckboxLogPoll"))
                'The return strings are "checked" or undefined (not checked).
                'The checkbox state is streamed in postbacks only if checked.
                Dim value As Boolean = parts("CheckboxLogPoll") = "checked"
                plugin.Settings.LogPoll = value
                BuildCheckbox("CheckboxLogPoll", True)
                PostMessage("Logging polls and pings: " & value)
            Case "oDropListLocation"
                Dim value = parts("DropListLocation")
                plugin.Settings.Location = value
                ' The text box and drop list are both rebuilt so they show the same location.
                ' Both read Settings, so they follow the assignment.
                BuildTextBox("TextboxLocation", True, value)
                BuildDropList("DropListLocation", True)
                PostMessage("New location: " & value)
            Case "oTextboxLocation"
                Dim value = parts("TextboxLocation")
                plugin.Settings.Location = value
                BuildTextBox("TextboxLocation", True, value)
                BuildDropList("DropListLocation", True)
                PostMessage("New location: " & value)
            Case "oDropListLocation2"
                Dim value = parts("DropListLocation2")
                plugin.Settings.Location2 = value
                BuildTextBox("TextboxLocation2", True, value)
                BuildDropList("DropListLocation2", True)
                PostMessage("New location2: " & value)
            Case "oTextboxLocation2"
                Dim value = parts("TextboxLocation2")
                plugin.Settings.Location2 = value
                BuildTextBox("TextboxLocation2", True, value)
                BuildDropList("DropListLocation2", True)
                PostMessage("New location2: " & value)
            Case "oTextboxIP"
                Dim value = parts("TextboxIP")
                ' This is kept in memory only and is not saved until Save is pressed.
                _ipAddress = value
                BuildTextBox("TextboxIP", True, value)
            Case "oTextboxKey"
                Dim value = parts("TextboxKey")
                _key = value
                BuildTextBox("TextboxKey", True, value)
            Case "oButtonAddHub"
                ' In VB a Nothing string equals "", so fields never posted also count as
                ' missing here.
                If _ipAddress <> "" AndAlso _key <> "" Then
                    ' The index is fixed at 1, so each Save overwrites the same HubIP_1 and
                    ' HubKey_1 entries that BuildContent reads back.
                    Dim hubIndex = 1
                    ' The section, key names and file name must match the reads in
                    ' BuildContent, or a saved hub will not show up again.
                    hs.SaveINISetting("Hubs", "HubIP_" & hubIndex, _ipAddress, "TradfriSeer.ini")
                    hs.SaveINISetting("Hubs", "HubKey_" & hubIndex, _key, "TradfriSeer.ini")
                    PostMessage("Hub saved!")
                    ' The hub settings are written to the INI file before the plugin is told
                    ' to update hub 1.
                    plugin.UpdateHub(hubIndex)
                Else
                    PostMessage("Information is missing...")
                End If

            Case "oButtonRescanHub"
                plugin.GetBulbsAsync()
                PostMessage("Rescanning bulbs")
                'Timer (called @ 3000 ms)
            Case "timer"
                ' A message stays up for at least one full timer tick. The tick after
                ' PostMessage only clears the flag, and the next tick stops the timer and
                ' blanks the message div.
                If TimerEnabled Then
                    TimerEnabled = False
                Else
                    pageCommands.Add("stoptimer", "")
                    divToUpdate.Add("message", "&nbsp;")
                End If
        End Select

        ' This is checked outside the Select, so the interval is handled whatever id was
        ' posted. A malformed value makes TimeSpan.Parse throw and leaves this method before
        ' the base call.
        If parts("oTimespanTimer") IsNot Nothing Then
            Dim value As String = parts("oTimespanTimer")
            Console.WriteLine("oTimespanTimer: " & value)
            Dim result = TimeSpan.Parse(value)
            ' The value is stored in milliseconds, e.g. "00:05:00" gives 300 s, which becomes
            ' 300000. A span above about 596 hours overflows CInt.
            plugin.Settings.TimerInterval = CInt(result.TotalSeconds * 1000)
            plugin.Settings.Save()
            ' This rebuild reads TimerInterval back, so it must come after the assignment and
            ' shows the stored value.
            BuildTimespan("TimespanTimer", True)
            PostMessage("New timer: " & result.ToString)
        End If
        ' Runs after all divToUpdate and pageCommands entries for this postback have been
        ' queued.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Returns the page in HTML format.
    ''' </summary>
    ''' <param name="pageName">Name of the page.</param>
    ''' <param name="user">The user.</param>
    ''' <param name="userRights">The user rights.</param>
    ''' <param name="queryString">The query string.</param>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Try
            Dim stb As New System.Text.StringBuilder
            '
            ' Reset the page and set this instance as the current, so the rebuild functions don't need to specify the page.
            '
            Me.reset()
            utils.currentPage = Me
            Dim querystringParams As Collections.Specialized.NameValueCollection
            If (queryString IsNot Nothing) AndAlso queryString <> String.Empty Then
                querystringParams = HttpUtility.ParseQueryString(queryString)
            End If

            Dim instanceText As String = ""
            If utils.instance <> "" Then
                instanceText = " - " + utils.instance
            End If
            ' The plugin name is removed from the page name so the title does not repeat it.
            stb.Append("<title>" & plugin.Name & " " & pageName.Replace(plugin.Name, "") & "</title>")

            'HomeSeer header
            '===============
            'Must be called to insert CSS class definitions in the page
            stb.Append(hs.GetPageHeader(pageName, plugin.Name & " " & pageName.Replace(plugin.Name, "") & instanceText, "", "", False, False))


            'Plugin page start
            '=================
            'It is not necessary to start a DIV element with the plugin name, but it is advisable 
            'Give it the class "pluginpage" to get the correct HomeSeer backgound and default margins
            'Signal starts with a HomeSeer header (see above)
            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))
            ' A message area for error messages from jquery ajax postback (optional, only needed if using AJAX calls to get data)
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            'Refresh interval (optional)
            'This (optional) instruction forces a refresh of this page every 3000 ms
            'You can trigger page reload from the system timer, or add a small html file with Javascript to provide a custom function.
            Me.RefreshIntervalMilliSeconds = 3000
            '
            ' Set up the timer
            '
            stb.Append(Me.AddAjaxHandlerPost("id=timer", pageName))
            ' 
            ' The following call builds UI content
            '
            stb.Append(BuildContent)

            stb.Append(clsPageBuilder.DivEnd)

            'Add the body html to the page
            '=============================
            AddBody(stb.ToString)

            Return Me.BuildPage()
        Catch ex As Exception
            ' Errors are returned as the page text instead of being thrown to the caller.
            Return "ERROR in GetPagePlugin: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Post a message and start timer.
    ''' </summary>
    ''' <param name="message">The message.</param>
    Private Sub PostMessage(message As String)
        divToUpdate.Add("message", message)
        pageCommands.Add("starttimer", "")
        TimerEnabled = True
    End Sub


    ''' <summary>
    ''' Builds the content.
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Function BuildContent() As String

        ' Hub 1 is loaded from the INI file only while a field is empty, so typed but unsaved
        ' values survive page rebuilds for the life of this instance.
        If _ipAddress = "" Then
            _ipAddress = hs.GetINISetting("Hubs", "HubIP_" & 1, "", "TradfriSeer.ini")
        End If
        If _key = "" Then
            _key = hs.GetINISetting("Hubs", "HubKey_" & 1, "", "TradfriSeer.ini")
        End If
        Dim stb As New System.Text.StringBuilder

        stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        ' This div is the target of the "message" entries added by PostMessage and by the
        ' timer postback.
        stb.Append(" <tr><td width='1000' align='center' style='color:#FF0000; font-size:14pt; height:30px;'><strong><div id='message'>&nbsp;</div></strong></tr>")
        stb.Append(" </table>")

        stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        stb.Append("  <tr class='tableheader'><td width='250'>" & plugin.Name & "</td><td width='750'>General settings</td></tr>")


        stb.Append("  <tr class='tableroweven'><td>Select default Floor for new devices (Location2):</td><td>" & BuildDropList("DropListLocation2") & "&nbsp;" & BuildTextBox("TextboxLocation2") & "</td></tr>")
        stb.Append("  <tr class='tableroweven'><td>Select default Room for new devices (Location):</td><td>" & BuildDropList("DropListLocation") & "&nbsp;" & BuildTextBox("TextboxLocation") & "</td></tr>")
        stb.Append("  <tr class='tablerowodd'><td>Debug logging:</td><td>" & BuildCheckbox("CheckboxDebugLogging") & "</td></tr>")
        stb.Append("  <tr class='tablerowodd'><td>Logg ping and polling:</td><td>" & BuildCheckbox("CheckboxLogPoll") & "</td></tr>")

        stb.Append(" </table>")

        stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        stb.Append("  <tr class='tableheader'><td width='250'>" & plugin.Name & "</td><td width='750'>Hub</td></tr>")

        stb.Append("  <tr class='tableroweven'><td>The hubs IP address:</td><td>" & BuildTextBox("TextboxIP") & "</td></tr>")
        stb.Append("  <tr class='tablerowodd'><td>Key (from the back of the Hub):</td><td>" & BuildTextBox("TextboxKey") & "</td></tr>")

        stb.Append("  <tr class='tableroweven'><td>Add</td><td>" & BuildButton("ButtonAddHub") & "</td></tr>")
        stb.Append("  <tr class='tableroweven'><td>&nbsp;</td><td>" & BuildButton("ButtonRescanHub") & "</td></tr>")
        stb.Append(" </table>")
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the text box.
    ''' </summary>
    ''' <param name="Name">The name.</param>
    ''' <param name="Rebuilding">if set to <c>true</c> [rebuilding].</param>
    ''' <param name="Text">The text.</param>
    ''' <returns>System.String.</returns>
    Public Function BuildTextBox(Name As String, Optional Rebuilding As Boolean = False, Optional Text As String = "") As String
        Dim TB As New Scheduler.clsJQuery.jqTextBox(Name, "", Text, Me.PageName, 20, False)
        Dim stb As String = ""
        'Assign a unique id before Build
        '
        TB.id = "o" + Name
        Select Case Name
            ' For these names the shown text comes from Settings or the fields, so callers
            ' must update those before rebuilding.
            Case "TextboxLocation" : TB.defaultText = plugin.Settings.Location
            Case "TextboxLocation2" : TB.defaultText = plugin.Settings.Location2
            Case "TextboxIP" : TB.defaultText = _ipAddress
            Case "TextboxKey" : TB.defaultText = _key
        End Select

        If Rebuilding Then
            'When rebuilding an element, return a string that will rebuild the instance on the client
            stb = TB.Build()
            ' The key matches the wrapper div id from the first build, so the client can
            ' replace the control in place.
            divToUpdate.Add(Name & "_div", stb)
        Else
            'When building a form for the first tine encapsulate the returned control string in a div and return it to the caller
            stb = "<div style='float: left;' " & " id='" & Name & "_div'>" & TB.Build() & "</div>"
        End If
        Return stb
    End Function

    ''' <summary>
    ''' Builds the button.
    ''' </summary>
    ''' <param name="Name">The name.</param>
    ''' <param name="Rebuilding">if set to <c>true</c> [rebuilding].</param>
    ''' <returns>System.String.</returns>
    Public Function BuildButton(Name As String, Optional Rebuilding As Boolean = False) As String
        Dim B As New Scheduler.clsJQuery.jqButton(Name, "", Me.PageName, False)
        Dim label As String = "Submit"
        Dim stb As String = String.Empty
        Select Case Name
            Case "Button1"
                label = "Go To Status Page"
                B.submitForm = False
            Case "ButtonAddHub"
                label = "Save"
                B.submitForm = False
            Case "ButtonRescanHub"
                label = "Rescan bulbs"
                B.submitForm = False
        End Select
        'set button name
        B.id = "o" + Name
        B.label = label

        stb = B.Build

        If Rebuilding Then
            divToUpdate.Add(Name & "_div", stb)
        Else
            stb = "<div style='float: left;' id='" & Name & "_div'>" & stb & "</div>"
        End If
        Return stb
    End Function

    ''' <summary>
    ''' Builds the drop list.
    ''' </summary>
    ''' <param name="Name">The name.</param>
    ''' <param name="Rebuilding">if set to <c>true</c> [rebuilding].</param>
    ''' <returns>System.String.</returns>
    Public Function BuildDropList(Name As String, Optional Rebuilding As Boolean = False) As String
        Dim DL As New Scheduler.clsJQuery.jqDropList(Name, Me.PageName, False)
        Dim stb As String = ""
        DL.id = "o" + Name
        ' Each selection posts back at once under the id "oDropListLocation" or
        ' "oDropListLocation2".
        DL.autoPostBack = True
        Dim list As New List(Of String)
        Dim selectedValue As String = String.Empty
        Select Case Name
            Case "DropListLocation"
                ' Locations are sorted and de-duplicated. With no devices the list holds only
                ' the blank entry.
                list = utils.Devices(True).Select(Function(d) d.Location(utils.hs)).OrderBy(Function(Value) Value).Distinct.ToList
                selectedValue = plugin.Settings.Location
            Case "DropListLocation2"
                list = utils.Devices(True).Select(Function(d) d.Location2(utils.hs)).OrderBy(Function(Value) Value).Distinct.ToList
                selectedValue = plugin.Settings.Location2
        End Select
        '
        ' Add an empty entry
        DL.AddItem("", "", True)

        For Each v In list
            ' Only an exact match with the stored setting is preselected.
            DL.AddItem(v, v, v = selectedValue)
        Next
        'finalize
        '========
        If Rebuilding Then
            stb = DL.Build()
            divToUpdate.Add(Name & "_div", stb)
        Else
            stb = "<div style='float: left;' " & " id='" & Name & "_div'>" & DL.Build() & "</div>"
        End If
        Return stb
    End Function
    ''' <summary>
    ''' Builds a a checkbox.
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="Rebuilding"></param>
    Public Function BuildCheckbox(Name As String, Optional Rebuilding As Boolean = False, Optional label As String = "") As String
        Dim CB As New Scheduler.clsJQuery.jqCheckBox(Name, label, PageName, True)
        CB.id = "o" + Name
        Select Case Name
            Case "CheckboxLogTimer" : CB.checked = plugin.Settings.LogTimerElapsed
            Case "CheckboxDebugLogging" : CB.checked = plugin.Settings.DebugLog
            Case "CheckboxLogPoll" : CB.checked = plugin.Settings.LogPoll
        End Select
        Dim stb As String = String.Empty
        If Rebuilding Then
            stb = CB.Build()
            divToUpdate.Add(Name & "_div", stb)
        Else
            stb = "<div style='float: left;' " & " id='" & Name & "_div'>" & CB.Build() & "</div>"
        End If
        Return stb
    End Function

    ''' <summary>
    ''' Builds the Timespan.
    ''' </summary>
    ''' <param name="Name">The name.</param>
    ''' <param name="Rebuilding">if set to <c>true</c> [rebuilding].</param>
    ''' <returns>System.String.</returns>
    Public Function BuildTimespan(Name As String, Optional Rebuilding As Boolean = False, Optional label As String = "") As String
        Dim TS As New Scheduler.clsJQuery.jqTimeSpanPicker(Name, label, PageName, False)
        TS.id = "o" + Name
        ' The picker offers only hours, minutes and seconds.
        TS.showDays = False

        Select Case Name
            Case "TimespanTimer"
                ' Milliseconds are rounded back to whole seconds with CInt, which rounds
                ' halves to even. For example, 2500 ms shows as 2 s and 1500 ms as 2 s.
                TS.defaultTimeSpan = New TimeSpan(0, 0, CInt(plugin.Settings.TimerInterval / 1000))
        End Select

        Dim stb As String = String.Empty
        If Rebuilding Then
            stb = TS.Build()
            divToUpdate.Add(Name & "_div", stb)
        Else
            stb = "<div style='float: left;' " & " id='" & Name & "_div'>" & TS.Build() & "</div>"
        End If
        Return stb
    End Function
End Class
