' Setting handlers for an advanced settings page. Each takes a setting name, the submitted value
' and a post flag. When post is True, a handler checks or applies the value and returns a Boolean
' accepting or refusing it. When post is False, it either returns button HTML or a Boolean that
' decides whether a field is enabled. Handlers report back to the browser by adding "popmessage"
' or "newpage" entries to pageCommands, or attribute changes to propertySet. They read and change
' shared globals such as gFlashSystem, gEnergySizeMB, gSessions, HST_Server and gWebServer.
Imports HomeSeerAPI
Imports System.IO
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Scheduler.clsMyDialup
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SQLite
Imports System.Drawing.Imaging
Imports Scheduler.HSPI_HSTOUCH
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Web.HttpUtility
Imports System.Net.Mime.MediaTypeNames

Namespace SyvoNia

    Partial Class WebUISetup
        Inherits clsPageBuilder


#Region "Advanced Settings"

#Region "Advanced Settings Post Handlers"

        ''' <summary>
        ''' Saves the value at once instead of waiting for the form save, then reads the global
        ''' gNoPW192. When it is False, every stored session is cleared and the browser is sent to
        ''' /logo. The result is True in every case.
        ''' </summary>
        Public Function PostNoPass(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
            If post = True Then
                SettingsManager.setVar("Settings", varName, value, True, "")
                If gNoPW192 = False Then
                    If gSessions IsNot Nothing Then gSessions.Clear()
                    ' clear all sessions
                    pageCommands.Add("newpage", "/logo") ' remove the no pw in a doc option and we need to back to logon to get session info
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' On post, saves the value and then enables or disables the three dependent location
        ''' fields from the global bUseLocation2. Without post, it returns bUseLocation2 for those
        ''' three names and True for any other name.
        ''' </summary>
        Public Function PostLocation2EnableChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
            If post = True Then
                SettingsManager.setVar("Settings", varName, value, True, "")
                Dim bEnabled As Boolean = GetConfigSetting("HomeSeer", "Settings", "bUseLocation2", CStr(False))

                ' Each dependent field gets an addattr or removeattr instruction, so the three
                ' inputs are disabled exactly when bUseLocation2 is False.
                If bUseLocation2 = False Then
                    propertySet.Add("SETRESET_gLocLabel2_ID598385", "addattr=disabled=disabled")
                    propertySet.Add("SETRESET_bLocationFirst_ID598385", "addattr=disabled=disabled")
                    propertySet.Add("SETRESET_bUseLocDrillDown_ID598385", "addattr=disabled=disabled")
                Else
                    propertySet.Add("SETRESET_gLocLabel2_ID598385", "removeattr=disabled")
                    propertySet.Add("SETRESET_bLocationFirst_ID598385", "removeattr=disabled")
                    propertySet.Add("SETRESET_bUseLocDrillDown_ID598385", "removeattr=disabled")
                End If
            Else
                ' Only the three fields that depend on the second location are gated here, so
                ' their enabled state follows the same flag used on post.
                Select Case varName
                    Case "gLocLabel2", "bLocationFirst", "bUseLocDrillDown"
                        If bUseLocation2 = False Then
                            Return False
                        Else
                            Return True
                        End If
                End Select
            End If
            Return True
        End Function

        ''' <summary>
        ''' Renders one of two buttons, picked by varName, and only when post is False. Any other
        ''' name, or a post call, returns an empty string, so nothing is drawn.
        ''' </summary>
        Public Function ExportImportEvents(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As String
            If post = False Then
                If varName = "gSaveEventsJSON" Then
                    Dim jB As New clsJQuery.jqButton("but_save_events_json", "Export Events", PageName, False)
                    jB.toolTip = "Exports all events to JSON file html/events.json (only parts of the events are exported)"
                    ' The click shows a blocking "Exporting" message. This method only builds the
                    ' button and does not run the export itself.
                    jB.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Exporting")
                    Return jB.Build
                ElseIf varName = "gLoadEventsJSON" Then
                    Dim jB As New clsJQuery.jqButton("but_load_events_json", "Import Events", PageName, False)
                    jB.toolTip = "Imports all events from JSON file html/events.json"
                    jB.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Importing")
                    Return jB.Build
                End If
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Ignores varName and value. Every non-post call gets the same clear-data button, and a
        ''' post call gets an empty string.
        ''' </summary>
        Public Function EnergyReset(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As String
            If post = False Then
                Dim jB As New clsJQuery.jqButton("clear_energy_db", "Clear Saved Data", PageName, False)
                jB.toolTip = "Clears all saved energy data from the energy database"
                jB.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Clearing...")
                Return jB.Build()
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Like the energy reset button, this only renders markup when post is False and returns an
        ''' empty string on post.
        ''' </summary>
        Public Function FixParentChild(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As String
            If post = False Then
                Dim jB As New clsJQuery.jqButton("fix_parent_child", "Fix Relationships", PageName, False)
                jB.toolTip = "Attempt to repair the parent/child relationships, back up your system first!"
                jB.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Fixing...")
                Return jB.Build()
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Checks run in order: null, blank, non-numeric, then range. The range is 0 to 100 on
        ''' flash systems and 0 to 1000 elsewhere. For example, "250" passes on a normal system but
        ''' fails on a flash system, which pops the 0 to 100 message and returns False.
        ''' </summary>
        Public Function PostEnergySize(ByVal varname As String, ByVal value As String, ByVal post As Boolean) As Boolean
            If post = True Then
                Dim bad As Boolean = False
                Try
                    If value Is Nothing Then
                        bad = True
                    ElseIf String.IsNullOrEmpty(value.Trim()) Then
                        bad = True
                    ElseIf IsNumeric(value) = False Then
                        bad = True
                    Else
                        ' IsNumeric accepts "1.5", but Convert.ToInt32 then throws. That input
                        ' reaches the exception message rather than the range message.
                        Dim num As Integer = Convert.ToInt32(value)
                        If num < 0 Then
                            bad = True
                        ElseIf gFlashSystem = True AndAlso num > 100 Then
                            bad = True
                        ElseIf gFlashSystem = False AndAlso num > 1000 Then
                            bad = True
                        Else
                            ' Moving from a positive size to 0 only shows a warning. gEnergySizeMB
                            ' is not changed on this path.
                            If num = 0 AndAlso gEnergySizeMB > 0 Then
                                pageCommands.Add("popmessage", "The energy database size is set to 0 which disables it.  No energy usage information will be saved.")
                            End If
                            ' Moving from 0 to a positive size assigns gEnergySizeMB before the
                            ' start call. If starting fails, the error is swallowed and the value
                            ' is still accepted.
                            If gEnergySizeMB = 0 AndAlso num > 0 Then
                                pageCommands.Add("popmessage", "The energy database has been enabled. Energy usage information from qualifying devices will be saved.")
                                gEnergySizeMB = num
                                Try
                                    StartUp_StartEnergy_Real()
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                    ' Any failed check above funnels through this flag, so there is one range
                    ' message per system type.
                    If bad = True Then
                        If gFlashSystem = True Then
                            pageCommands.Add("popmessage", "Bad energy database size entered, range is 0 to 100")
                        Else
                            pageCommands.Add("popmessage", "Bad energy database size entered, range is 0 to 1000 (1GB)")
                        End If
                        Return False
                    Else
                        Return True
                    End If
                Catch ex As Exception
                    pageCommands.Add("popmessage", "Exception validating the energy database size value - please check your entry.")
                    WriteMon("Warning", "User input validation entry exception on energy database size: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return False
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' A size of 0 is accepted at once. Otherwise the range is 4 to 100 on flash systems and 4
        ''' to 1000 elsewhere.
        ''' </summary>
        Public Function PostLogSize(ByVal varname As String, ByVal value As String, ByVal post As Boolean) As Boolean
            If post = True Then
                Dim bad As Boolean = False
                Try
                    ' allow user to disable event logging by setting the size to 0
                    Dim num = Convert.ToInt32(value)
                    If num = 0 Then
                        Return True
                    End If
                    If value Is Nothing Then
                        bad = True
                    ElseIf String.IsNullOrEmpty(value.Trim()) Then
                        bad = True
                    ElseIf IsNumeric(value) = False Then
                        bad = True
                    Else
                        num = Convert.ToInt32(value)
                        ' For example, "2" fails this lower bound and pops the 4-to-N message, and
                        ' "500" fails only on a flash system.
                        If num < 4 Then
                            bad = True
                        ElseIf gFlashSystem = True AndAlso num > 100 Then ' for flash systems, so really big sizes
                            bad = True
                        ElseIf gFlashSystem = False AndAlso num > 1000 Then
                            bad = True
                        End If
                    End If
                    If bad = True Then
                        If gFlashSystem = True Then
                            pageCommands.Add("popmessage", "Bad event log database size entered, range is 4 to 100")
                        Else
                            pageCommands.Add("popmessage", "Bad event log database size entered, range is 4 to 1000 (1GB)")
                        End If
                        Return False
                    Else
                        Return True
                    End If
                Catch ex As Exception
                    pageCommands.Add("popmessage", "Exception validating the event log database size value - please check your entry.")
                    WriteMon("Warning", "User input validation entry exception on event log database size: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return False
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs on both post and render calls and ignores all three arguments. Any error from
        ''' clearing the watches is swallowed and True is returned.
        ''' </summary>
        Public Function PostTempScaleChange(ByVal varname As String, ByVal value As String, ByVal post As Boolean) As Boolean
            Try
                ClearAllRSSWatches()
            Catch ex As Exception
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Requires at least 1 day. Only flash systems have an upper limit, which is 30. Elsewhere
        ''' any positive value that fits an Int32 passes, and a larger value throws and reaches the
        ''' exception message.
        ''' </summary>
        Public Function PostLogDays(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
            If post = True Then
                Dim bad As Boolean = False
                Try
                    If value Is Nothing Then
                        bad = True
                    ElseIf String.IsNullOrEmpty(value.Trim()) Then
                        bad = True
                    ElseIf IsNumeric(value) = False Then
                        bad = True
                    Else
                        Dim num As Integer = Convert.ToInt32(value)
                        If num < 1 Then
                            bad = True
                        ElseIf gFlashSystem = True AndAlso num > 30 Then ' for flash systems, so really big sizes
                            bad = True
                        End If
                    End If
                    If bad = True Then
                        If gFlashSystem = True Then
                            pageCommands.Add("popmessage", "Bad event log database 'days to keep' entered, range is 1 to 30.")
                        Else
                            pageCommands.Add("popmessage", "Bad event log database 'days to keep' entered, you must keep at least 1 day (but can limit by size also).")
                        End If
                        Return False
                    Else
                        Return True
                    End If
                Catch ex As Exception
                    pageCommands.Add("popmessage", "Exception validating the event log database days value - please check your entry.")
                    WriteMon("Warning", "User input validation entry exception on event log database days: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return False
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' Acts only on a post of gHSTouchEnabled. The global gHSTouchEnabled is read after the
        ''' value is saved to hspi_HSTouch.ini. When it is True and a server exists, the server is
        ''' shut down and replaced with a new one. When it is False, the existing server is shut
        ''' down but the reference is kept. Errors are swallowed and True is returned.
        ''' </summary>
        Public Function PostHSTouchEnabledChanged(varName As String, value As String, post As Boolean) As Boolean
            Try
                'if enabled change, start or shutdown the hs touch server
                If post AndAlso varName = "gHSTouchEnabled" Then
                    SettingsManager.setVar("Settings", varName, value, True, "hspi_HSTouch.ini") ' save it now, as part of the rest will not be saved until form save
                    If gHSTouchEnabled = True Then
                        If HST_Server IsNot Nothing Then
                            HST_Server.Shutdown()
                            HST_Server = New HSTServer
                        End If
                    Else
                        If HST_Server IsNot Nothing Then
                            HST_Server.Shutdown()
                        End If
                    End If
                End If
            Catch

            End Try
            Return True
        End Function

        ''' <summary>
        ''' On post, the port name is first checked against a fixed list. Then the value is saved,
        ''' the web server restarts, and the browser is sent to /setup.
        ''' </summary>
        Public Function PostWebServerChanged(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
            If post = True Then
                Try
                    If varName = "gWebSvrPort" Then
                        Select Case value
                            ' Matching is on the exact string, so "025" or " 25" do not match. A
                            ' match pops a message and returns False before anything is saved or
                            ' restarted.
                            Case "7", "9", "11", "13", "15", "17", "19", "20", "21", "22", "23", "25", "37", "42", "53", "77", "79", "87", "95", "101", "102", "103", "104", "109", "110", "111", "113", "115", "117", "119", "123", "135", "139", "143", "179", "389", "465", "512", "513", "514", "515", "526", "530", "531", "532", "540", "556", "563", "587", "601", "636", "993", "995", "2049", "3659", "4045", "6000", "6665", "6666", "6667", "6668", "6669", "10200"
                                pageCommands.Add("popmessage", "You have selected a port that may be blocked by your browser or in use by other services, please pick a different port number.")
                                Return False
                        End Select
                    End If
                    ' Save the port before restarting so the restart runs after the new value is
                    ' stored. Any exception is logged and False is returned, so the caller saves nothing.
                    SettingsManager.setVar("Settings", varName, value, False, "")
                    gWebServer.Server_Restart()
                    ' BuildBaseURL is called after the restart, so the redirect is built once the
                    ' restart call has returned.
                    pageCommands.Add("newpage", BuildBaseURL() & "/setup")
                Catch ex As Exception
                    WriteMon("Warning", "Web server restart failed for " & varName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return False
                End Try
            End If
            ' Non-post calls always return True, so this handler never disables a field.
            Return True
        End Function

#End Region

#End Region

    End Class
End Namespace
