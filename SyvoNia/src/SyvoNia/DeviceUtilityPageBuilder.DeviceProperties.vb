Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text
Imports System.Web

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder

    Private Function BuildUserNoteSpan(ByRef dv As Scheduler.Classes.DeviceClass) As String
        Dim stb As New StringBuilder

        ' Build the user note contents
        'changing to button as per some requests
        Dim jbnote As New Scheduler.clsJQuery.jqButton("note_" & dv.HSRef.ToString, "", PAGE_NAME, False)
        ' An empty or all-space note shows the plain icon, and any other text shows the filled
        ' one.
        If dv.HSUserNote.Trim = "" Then
            jbnote.imagePathNormal = "images/HomeSeer/ui/note.gif"
        Else
            jbnote.imagePathNormal = "images/HomeSeer/ui/note-filled.gif"
        End If
        jbnote.toolTip = dv.HSUserNote
        stb.Append(jbnote.Build)


        Return stb.ToString
    End Function

    ''' <summary>
    ''' Breaks <paramref name="text"/> up into a series of strings where none are longer than <paramref name="size"/>. These are joined together with spaces and returned.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="size"></param>
    ''' <returns>The text with spaces between newly shortened portions.</returns>
    ''' <remarks></remarks>
    Function BreakString(Text As String, size As Integer) As String
        ' Example: BreakString("abcdefgh ij", 3) gives "abc def gh ij". Only words longer than
        ' size are cut; shorter ones pass through unchanged.
        If Text.Length < size Then Return Text

        Dim wordArray As String() = Text.Split(" ")
        ' Splits on single spaces only, so runs of spaces give empty entries that are kept, and
        ' the original spacing survives the join.
        For inloop As Integer = 0 To wordArray.Count - 1
            If wordArray(inloop).Length > size Then
                wordArray(inloop) = BreakStringOne(wordArray(inloop), size)
            End If
        Next
        Return String.Join(" ", wordArray)
    End Function

    Private Function BreakStringOne(Text As String, size As Integer) As String
        Dim rval As New StringBuilder
        ' Expects size of at least 1, since each pass removes size characters from the front and
        ' the loop ends only when Text is empty.
        Do
            Dim tp As String
            If Text.Length >= size Then
                tp = Text.Substring(0, size)
                Text = Text.Substring(size)
            Else
                tp = Text
                Text = ""
            End If
            If tp <> "" Then
                If rval.Length = 0 Then
                    rval.Append(tp)
                Else
                    rval.Append(" " + tp)
                End If
            End If
        Loop While Text <> ""
        Return rval.ToString
    End Function

    Friend Function DeviceProperties(ByVal devref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal tabToDisplay As String,
                                  ByVal justplugins As Boolean, ByVal newdevice As Boolean, ByVal plugname As String) As String

        Dim stb As New StringBuilder
        Dim dv As Classes.DeviceClass = Nothing
        Dim add As Boolean
        If user = "" Then user = "Unknown"
        ' Spaces become underscores to match tab div IDs built the same way, as for plugin tabs.
        tabToDisplay = tabToDisplay.Replace(" ", "_")

        'If Current Page Is a plugin (ie: From the plugins section... plugin: HTC)
        'GetPluginPage to build the html from the plugin and refresh once data is entered...

        'First case is that the request is for a new device... THIS is bad Mojo.  THIS SHOULD NEVER HAPPEN!
        ' UNLESS there was an ADD with no Ref #.
        If devref = 0 Then
            add = True
            dv = New Scheduler.Classes.DeviceClass
            dv.HSRef = GenDevRef()
            dv.HSDevice_Type_String = ""

            dv.HSLocation2 = "Unknown"
            dv.HSLocation = "Unknown"

            dv.VSPairs.ClearAll()
            dv.VGPairs.ClearAll()
            Default_VSVG_Pairs(dv)

            ' set the device name
            dv.HSName = "New Device"

            dv.MISC_Set(hsiface, HomeSeerAPI.Enums.dvMISC.SHOW_IN_MAIN)
            SyncLock Scheduler.Global_Lists.DeviceListSync.SyncRoot
                ' Key is "K" plus the ref, the same form used for the lookup in the Else branch.
                Scheduler.Global_Lists.DeviceListSync.Add("K" & dv.HSRef.ToString, dv)
            End SyncLock
            gTimeLastDeviceAdded = Date.Now

            'Save new uid for device!!!!! and put in ref table
            Call SaveDevice(dv)

            Dim sbScript As New StringBuilder

            'This should show the new device screen and help...
            sbScript.Append("<script type='text/javascript' language='javascript'>" & vbCrLf)
            ' Clicks this element once the window has loaded, so it must exist in the
            ' Configuration tab content.
            sbScript.Append("$(window).load(function(){ " & vbCrLf)
            sbScript.Append(" $('#devname_ID598385').click();" & vbCrLf)
            sbScript.Append("});" & vbCrLf)
            sbScript.Append("</script>" & vbCrLf)
            MyBase.AddScript(sbScript.ToString)
        Else
            ' First see if I can retrieve the device information
            Try

                ' A missing key throws, and the Catch returns an error page with no tabs.
                dv = Scheduler.Global_Lists.DeviceListSync("K" & devref.ToString)
                Dim dv2 As Classes.DeviceClass = New Classes.DeviceClass
                Global_Lists.CopyDeviceClass(dv2, dv)
            Catch ex As Exception
                stb.Append(PageTitle("", "Error", user))
                stb.Append("<p>")
                stb.Append("<b>" & RM.GS("Device_not_found") & "</b><br><br>")
                stb.Append("</p>")

                Return stb.ToString
            End Try
        End If

        ' case when we are adding the device
        If add Then
            stb.Append(PageTitle("", "Add Device", user))

        Else
            ' Null location and name fields are replaced with empty strings before DeviceName
            ' builds the title.
            If dv.HSLocation Is Nothing Then
                dv.HSLocation = ""
            End If
            If dv.HSLocation2 Is Nothing Then
                dv.HSLocation2 = ""
            End If
            If dv.HSName Is Nothing Then
                dv.HSName = ""
            End If

            stb.Append(PageTitle("", "Modify " & DeviceName(dv), user))

        End If

        stb.Append(AddMenuBar())
        ' Title and menu bar are already in the output when access is refused, so a refused user
        ' still sees them.
        If CheckUserAccess(USER_GUEST) Or CheckUserAccess(USER_NORMAL) Then
            stb.Append("<b>You do not have access to this page</b>")
            Return stb.ToString
        End If


        'Added on request
        MyBase.RefreshIntervalMilliSeconds = 2000
        ' Refresh runs every 2000 ms once enabled, but the timer begins stopped.
        MyBase.TimerStartsDisabled = True

        stb.Append(HTML_StartTable(0, 0, -1, "", "full_width_table", Classes.HTML_TableAlign.left, -1, -1))
        stb.Append(HTML_StartRow())
        stb.Append(HTML_StartCell())


        ' Now start the Configuration Web Page
        Dim t1 As New clsJQuery.jqTabs("devtabs", Me.PageName)
        ' With justplugins the built-in tabs and the default tab are skipped, leaving only plugin
        ' tabs.
        If Not justplugins Then
            t1.defaultTab = tabToDisplay

            ' first tab is the main configuration tab
            Dim t_tab As New clsJQuery.Tab
            t_tab.tabTitle = "Configuration"
            t_tab.tabDIVID = "Configuration"
            t_tab.tabContent = DeviceConfig(dv, add, user)
            t1.tabs.Add(t_tab)

            'Add Advanced
            t_tab = New clsJQuery.Tab
            t_tab.tabTitle = "Advanced" '"More Info"
            t_tab.tabDIVID = "Device InformationID"
            t_tab.tabContent = DeviceInfo(dv)
            t1.tabs.Add(t_tab)

            'Add Status Graphics
            t_tab = New clsJQuery.Tab
            t_tab.tabTitle = "Status Graphics"
            t_tab.tabDIVID = "StatusGraphicsID"
            t_tab.tabContent = StatusGraphicsContent(dv)
            t1.tabs.Add(t_tab)
        End If

        'Next, get pages from All Plugins
        Dim ioHtml As String
        ioHtml = ""

        'Do this only on a new device page...
        If newdevice = True Then
            ' Set after the page title is chosen, so newdevice changes only the add flag passed to
            ' plugins, not the heading.
            add = True
        End If

        If IOobjs IsNot Nothing Then
            Dim HSPI As AbstractPluginHolder
            Dim i As Integer = 0

            ' Index-based loop, so every path, including the skip below, must advance i or the
            ' loop never ends.
            While i < IOobjs.Count

                HSPI = IOobjs.Values(i)
                If HSPI IsNot Nothing Then
                    If justplugins Then
                        'So if we are asked to display just a plugin and the current one isn't it, skip to the next one.
                        If HSPI.Name <> plugname Then
                            ' Advances i before Continue While, because the increment at the
                            ' bottom of the loop is skipped.
                            i += 1
                            Continue While
                        End If
                    End If
                    ioHtml = gHSPI.GetPlugConfigDevice(HSPI.PluginName, HSPI.InstanceName, dv, user, userRights, add)
                    ' A plugin that returns empty HTML gets neither a tab nor a post handler.
                    If ioHtml <> "" Then
                        ' The ref, plugin and instance values here match the hidden fields written
                        ' by BuildPluginDeviceTab.
                        stb.Append(MyBase.AddAjaxHandlerPost("action=pluginpost&ref=" & dv.HSRef.ToString & "&plugin=" & HSPI.PluginName & "&instance=" & HSPI.InstanceName, Me.PageName))

                        Dim tdev As New clsJQuery.Tab
                        tdev.tabTitle = HSPI.PluginName
                        If HSPI.InstanceName <> "" Then
                            tdev.tabTitle &= "-" & HSPI.InstanceName
                        End If
                        ' The ID joins name and instance with no separator, while the title joins
                        ' them with "-".
                        tdev.tabDIVID = HSPI.PluginName.Replace(" ", "_")
                        If HSPI.InstanceName <> "" Then
                            tdev.tabDIVID &= HSPI.InstanceName.Replace(" ", "_")
                        End If
                        tdev.tabContent = BuildPluginDeviceTab(ioHtml, dv.HSRef, HSPI.PluginName, HSPI.InstanceName)
                        t1.tabs.Add(tdev)
                    End If
                End If
                i += 1
            End While
        End If
        stb.Append(t1.Build)


        ' Closes the cell, row and table opened before the tabs.
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append("</table>" & vbCrLf)


        Return stb.ToString
    End Function


    Private Function BuildPluginDeviceTab(ByVal tabhtml As String, ByVal ref As Integer,
                                 ByVal pluginName As String, ByVal pluginInstance As String) As String

        ' A null plugin name yields plain error text instead of a form. A null instance becomes
        ' empty, and null tab HTML becomes an error message.
        If pluginName Is Nothing Then Return "Error, plugin Name is nothing"
        If pluginInstance Is Nothing Then pluginInstance = ""
        If tabhtml Is Nothing Then tabhtml = "Error on " & pluginName

        Dim stb As New StringBuilder


        stb.Append(clsPageBuilder.FormStart("Form_" & pluginName.Replace(" ", "_") & "_" & pluginInstance.Replace(" ", "_"), pluginName.Replace(" ", "_") & "_" & pluginInstance.Replace(" ", "_"), "Post"))


        ' These hidden fields send the same action, ref, plugin and instance back with the plugin
        ' form.
        stb.Append("<input name='ref' value='" & ref.ToString & "' type='hidden'>")
        stb.Append("<input name='plugin' value='" & pluginName & "' type='hidden'>")
        stb.Append("<input name='instance' value='" & pluginInstance & "' type='hidden'>")
        stb.Append("<input name='action' value='pluginpost' type='hidden'>")
        stb.Append(tabhtml)

        stb.Append("</form>" & vbCrLf)

        Return stb.ToString

    End Function

End Class
End Namespace
