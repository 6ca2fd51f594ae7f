' Helper functions for the web page templates (the plugin calls take a Scriban ScriptArray) read
' and format data for the setup, config, plugin, category, icon, energy, timer, counter, global
' variable and log pages. Most of them wrap one call to a shared manager in Try/Catch and, on
' failure, return an empty string, zero or a list, so a bad lookup does not stop the page from
' rendering. The settings helpers turn stored values into HTML fragments, and hs_checkbox_setting
' builds a whole toggle on top of get_setting_bool. The log functions read shared filter state
' (Log_Date_Start, Log_Date_End, Log_Type, Log_From, _StartIndex), and log_search_phrase and
' StartIndex also write it, so every page request sees the same values.
Imports System.Web
Imports System.Text
Imports System.Linq
Imports System.Globalization
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports Scheduler

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' Shared, so every request and page reads and writes the same value; it starts as
        ''' "timers".
        ''' </summary>
        Public Shared Property timers_counters_selected_tab As String = "timers"
#Region "Setup"
        ''' <summary>
        ''' Builds a one-line license text from the edition string and the "valbedex" license ID,
        ''' for example "Licensed as X (LicenseID=42)". When the registration status is trial mode,
        ''' the days left on the trial are added to the end.
        ''' </summary>
        Public Shared Function licenseinfo() As String
            Try
                Dim info As String = "Licensed as " & clsRegister.GetHSEditionString & " (LicenseID=" & clsRegister.GetLicenseID("valbedex").ToString & ")"
                If clsRegister.GetRegistrationStatus("valbedex", False, False, False, "") = Enums.REGISTRATION_MODES.REGISTRATION_MODE_TRIAL Then info &= " (Trial Mode with " & clsRegister.DaysLeftOnTrial("valbedex").ToString & " days left)"
                licenseinfo = info
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Returns the attribute text "checked" so the result can go straight into an input tag. A
        ''' false value, or a lookup or Boolean conversion that throws, gives "".
        ''' </summary>
        Public Shared Function get_setting_bool(ByVal setting As String) As String
            Try
                If SettingsManager.getVar(setting) Then
                    Return "checked"
                End If
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_bool: " & ex.Message)
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' HTML-encodes the value so that quotes or angle brackets in a setting cannot break the
        ''' markup it is placed in. Any error gives "".
        ''' </summary>
        Public Shared Function get_setting_text(ByVal setting As String) As String
            Try
                Return HttpUtility.HtmlEncode(CStr(SettingsManager.getVar(setting)))
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_text: " & ex.Message)
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' The stored value is converted to Integer implicitly. A value that will not convert, or a
        ''' failed lookup, is logged to the console and gives 0.
        ''' </summary>
        Public Shared Function get_setting_int(ByVal setting As String) As Integer
            Try
                Return SettingsManager.getVar(setting)
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_int: " & ex.Message)
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Unlike get_setting_text, this returns the stored value raw, without HTML encoding;
        ''' errors give "".
        ''' </summary>
        Public Shared Function get_setting_text_w_file(ByVal setting As String, ByVal file As String) As String
            Try
                Return SettingsManager.getVar(setting)
            Catch ex As Exception
                Console.WriteLine("Error in get_setting_text: " & ex.Message)
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Builds a toggle switch whose checkbox id and name are both the setting key, so a posted
        ''' form field maps back to that setting. The label text is inserted as given, without
        ''' encoding. Any error returns "".
        ''' </summary>
        Public Shared Function hs_checkbox_setting(ByVal setting As String, ByVal label As String, Optional ByVal disabled As Boolean = False) As String
            Try
                Dim sb As New System.Text.StringBuilder
                sb.Append("<div class='hs-toggle'>")
                sb.Append("<span class='hs-toggle-control'><span class='form-check form-check-inline hs-toggle-checkbox'>")
                ' get_setting_bool adds either "checked" or nothing after the name attribute, and
                ' the space before it keeps the attributes apart.
                sb.Append("<input type='checkbox' class='form-check-input' id='" & setting & "' name='" & setting & "' " & get_setting_bool(setting))
                ' The disabled attribute has to be added here, before the tag is closed on the
                ' next line.
                If disabled Then sb.Append(" disabled")
                sb.Append("/>")
                ' This empty label is tied to the checkbox by its for attribute, so clicking it
                ' toggles the box just as the visible text label does.
                sb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='" & setting & "'></label>")
                sb.Append("</span></span>")
                sb.Append("<label class='hs-toggle-text' for='" & setting & "'>" & label & "</label>")
                sb.Append("</div>")
                Return sb.ToString
            Catch ex As Exception
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' The list always starts with the manual-entry choice, so it has at least one item even
        ''' when no locations file is found.
        ''' </summary>
        Public Shared Function geolocations() As List(Of String)
            Dim tmp As New List(Of String)
            tmp.Add("(Manually enter Latitude and Longitude)")
            Try
                Dim filepath As String = ""
                If (FileExists(FixPath(gExePath & "\Config\locations.csv"))) Then filepath = FixPath(gExePath & "\Config\locations.csv") Else If (FileExists(FixPath(gExePath & "\Config\us.txt"))) Then filepath = FixPath(gExePath & "\Config\us.txt") Else If (FileExists(FixPath(gExePath & "\us.txt"))) Then filepath = FixPath(gExePath & "\us.txt") Else WriteMon("Error", "Cannot find the locations file in the config folder ""locations.csv"", locations will not be available in setup. ", "", 0, "HomeSeer", 0, True, 0, 0) : Return tmp
                Dim locations As String = System.IO.File.ReadAllText(filepath)
                If locations <> "" Then
                    ' Splitting on LF and then removing CR handles both LF and CRLF line endings.
                    ' For example, "version 3\r\nParis,48.8,2.3\r\n" gives "version 3",
                    ' "Paris,48.8,2.3" and a final empty entry from the trailing newline.
                    Dim arr() As String = locations.Split(vbLf)
                    For Each loc As String In arr
                        loc = loc.Replace(vbCr, "")
                        loc = loc.Replace(vbLf, "")
                        ' Any line starting with "version", in any letter case, is treated as a
                        ' header and skipped.
                        If Not loc.ToLower.StartsWith("version") Then tmp.Add(loc)
                    Next
                End If
            Catch ex As Exception
                Console.WriteLine("Error in locations: " & ex.Message)
            End Try
            Return tmp
        End Function
#End Region
        'Config Page
        Public Shared Function configlist() As List(Of String)
            ' Lists, by name, the directories under Data that match *.json, then the .hsd files
            ' with "(Import) " in front. If Data cannot be read, the names collected so far are
            ' returned.
            Dim tmp As New List(Of String)
            Try
                Dim di As New IO.DirectoryInfo(FixPath(gExePath & "\Data"))
                ' GetDirectories matches folders, not files, so only folders whose names end in
                ' .json are listed here.
                For Each fi In di.GetDirectories("*.json")
                    tmp.Add(fi.Name)
                Next
                For Each fi In di.GetFiles("*.hsd")
                    ' energy.hsd is left out whatever its letter case, because both sides of the
                    ' test are compared in lower case.
                    If fi.Name.ToLower <> "energy.hsd" Then tmp.Add("(Import) " & fi.Name)
                Next
            Catch ex As Exception

            End Try

            Return tmp
        End Function
        ''' <summary>
        ''' Returns only the file name part of gConfigFilename. "Not Set" is returned only when
        ''' GetFileName throws.
        ''' </summary>
        Public Shared Function current_config() As String
            Try
                Return IO.Path.GetFileName(gConfigFilename)
            Catch ex As Exception

            End Try
            Return "Not Set"
        End Function
#Region "Plugin Utility functions"
        ''' <summary>
        ''' Copies the script arguments, in order, into an Object array, finds the plugin by ID and
        ''' calls its PluginFunction. An unknown plugin gives "".
        ''' </summary>
        Public Shared Function plugin_function(ByVal plugid As String, ByVal func As String, ByVal scrparms As Scriban.Runtime.ScriptArray) As Object
            Dim strparms() As Object = Nothing
            Try

                ' When there are no arguments, strparms stays Nothing and Nothing is passed to the
                ' plugin, not an empty array.
                If scrparms.Count > 0 Then
                    ' The upper bound is Count - 1, so the array holds exactly Count elements; idx
                    ' starts at 0 as the default value of an Integer.
                    ReDim strparms(scrparms.Count - 1)
                    Dim idx As Integer
                    For Each parm In scrparms
                        strparms(idx) = parm
                        idx += 1
                    Next
                End If
                Dim pih As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)
                If pih Is Nothing Then Return ""
                Return pih.PluginFunction(func, strparms)
            Catch ex As Exception
                ' strparms?.Length is Nothing when there were no arguments, so the count shows as
                ' blank in the logged message.
                WriteMon(Logging.ELogType.Error, plugid, String.Format("Error while executing plugin_function {0} with {1} parameters : {2}", func, strparms?.Length, ex.Message))
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Reads a plugin property through PluginPropertyGet and converts it with CStr. A missing
        ''' plugin gives "", and an error is logged under the plugin ID.
        ''' </summary>
        Public Shared Function plugin_property_get(ByVal plugid As String, ByVal prop As String, Optional ByVal scrparms As Scriban.Runtime.ScriptArray = Nothing) As String
            Try
                Dim pih As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)
                If pih Is Nothing Then Return ""

                Return CStr(pih.PluginPropertyGet(prop, Nothing))
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, plugid, String.Format("plugin_property_get: Error while getting property with the name {0} : {1}", prop, ex.Message))
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Passes the value to the plugin as it is. A missing plugin makes this do nothing, and
        ''' errors are logged under the plugin ID.
        ''' </summary>
        Public Shared Sub plugin_property_set(ByVal plugid As String, ByVal prop As String, value As Object)
            Try
                Dim pih As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)
                If pih Is Nothing Then Return
                pih.PluginPropertySet(prop, value)
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, plugid, String.Format("plugin_property_set: Error while setting property with the name {0} : {1}", prop, ex.Message))
            End Try
        End Sub
#End Region
#Region "Manage Categories"
        ''' <summary>
        ''' Returns the sorted category collection from gCategories, or Nothing on failure, so
        ''' callers must handle a null result.
        ''' </summary>
        Public Shared Function get_categories_details() As System.Collections.Specialized.OrderedDictionary
            Try
                Return gCategories.GetAllCategoriesSorted()

            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns the icon file names, not full paths, from html\images\Categories in default
        ''' string order. On an error the names gathered so far are returned, unsorted.
        ''' </summary>
        Public Shared Function category_icons() As List(Of String)
            Dim ret As New List(Of String)
            Try
                Dim p = IO.Directory.EnumerateFiles(FixPath(gExePath & "\html\images\Categories"))
                For Each icon_file In p
                    ret.Add(IO.Path.GetFileName(icon_file))
                Next
                Return ret.OrderBy(Function(q) q).ToList
            Catch ex As Exception

            End Try
            Return ret
        End Function
#End Region
#Region "Manage Status Icons"
        ''' <summary>
        ''' Works the same way as category_icons, but for the status icon folder.
        ''' </summary>
        Public Shared Function status_icons() As List(Of String)
            Dim ret As New List(Of String)
            Try
                Dim p = IO.Directory.EnumerateFiles(FixPath(gExePath & "\html\images\HomeSeer\status"))
                For Each icon_file In p
                    ret.Add(IO.Path.GetFileName(icon_file))
                Next
                Return ret.OrderBy(Function(q) q).ToList
            Catch ex As Exception

            End Try
            Return ret
        End Function
#End Region
#Region "Energy page Utility functions"
        ''' <summary>
        ''' Passes the energy page's current graph straight through, and exceptions are swallowed.
        ''' </summary>
        Public Shared Function latest_energy_graph() As String
            Try
                Return WebUIEnergyPage.GetGraph()
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Passes the energy page's list of device references straight through, and exceptions are
        ''' swallowed.
        ''' </summary>
        Public Shared Function energy_devices() As List(Of WebUIEnergyPageBuilder.eref)
            Try
                Return WebUIEnergyPage.GetEnergyDevicesRefs()
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Passes the energy page's list of graphs straight through, and exceptions are swallowed.
        ''' </summary>
        Public Shared Function energy_graphs() As List(Of WebUIEnergyPageBuilder.energy_graph)
            Try
                Return WebUIEnergyPage.GetGraphs()
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Returns the current graph's YAxis value, or 0 when there is no graph or the read fails.
        ''' </summary>
        Public Shared Function energy_graph_usage_cost() As Integer
            Try
                If WebUIEnergyPage.Graph IsNot Nothing Then
                    Return WebUIEnergyPage.Graph.YAxis
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Each row is one BuildGraphStatString result split on commas into fields, and the rows
        ''' come in a fixed order from "Current:" to "This Month Projected:". If one row throws, the
        ''' rows built before it are still returned.
        ''' </summary>
        Public Shared Function energy_stats() As List(Of String())
            Dim stats As New List(Of String())
            Try
                stats.Add(WebUIEnergyPage.BuildGraphStatString("Current:", 9, Nothing, True).Split(","))
                stats.Add(WebUIEnergyPage.BuildGraphStatString("Last Hour:", 0, Nothing, True).Split(","))
                stats.Add(WebUIEnergyPage.BuildGraphStatString("Today:", 1, Nothing, True).Split(","))
                stats.Add(WebUIEnergyPage.BuildGraphStatString("Yesterday:", 2, Nothing, True).Split(","))
                stats.Add(WebUIEnergyPage.BuildGraphStatString("This Month:", 4, Nothing, True).Split(","))
                stats.Add(WebUIEnergyPage.BuildGraphStatString("Last Month:", 5, Nothing, True).Split(","))
                stats.Add(WebUIEnergyPage.BuildGraphStatString("Today Projected:", 7, Nothing, True).Split(","))
                stats.Add(WebUIEnergyPage.BuildGraphStatString("This Month Projected:", 8, Nothing, True).Split(","))
            Catch ex As Exception

            End Try
            Return stats
        End Function
#End Region
#Region "Timers and Counters"
#If False Then ' second copies of timer_item and counter_item: the callers use the ones in Utils_Monitor.vb
        Public Class timer_item
            Public timername As String
            Public id As String
            Public running As Boolean
            Public elapsed As String
        End Class
        Public Class counter_item
            Public countername As String
            Public id As String
            Public value As Integer
        End Class
#End If
        ''' <summary>
        ''' Makes one item per timer. The name is HTML-encoded for display, while the id is made
        ''' with EncodeHex from the raw name. The elapsed time is measured at Now and formatted
        ''' without milliseconds.
        ''' </summary>
        Public Shared Function timers() As List(Of timer_item)
            Dim tmp As New List(Of timer_item)
            Try
                For Each tmr In EventManager.GetTimers()
                    Dim t As New timer_item
                    t.timername = HttpUtility.HtmlEncode(tmr.TimerName)
                    t.id = EncodeHex(tmr.TimerName, Nothing)
                    t.running = tmr.Running
                    t.elapsed = FormatTimeSpanNoMS(tmr.T_Elapsed(Now))
                    tmp.Add(t)
                Next
            Catch ex As Exception
            End Try
            Return tmp
        End Function
        ''' <summary>
        ''' Makes one item per counter. The name is copied as it is, and the id is made with
        ''' EncodeHex from that same name.
        ''' </summary>
        Public Shared Function counters() As List(Of counter_item)
            Dim tmp As New List(Of counter_item)
            Try
                For Each ctr In EventManager.GetCounters()
                    Dim c As New counter_item
                    c.countername = ctr.CounterName
                    c.id = EncodeHex(ctr.CounterName, Nothing)
                    c.value = ctr.Value
                    tmp.Add(c)
                Next
            Catch ex As Exception
            End Try
            Return tmp
        End Function
        ''' <summary>
        ''' The global variables (names as stored, in lower case), read under the list's lock.
        ''' </summary>
        Public Shared Function global_variables() As List(Of NameValue)
            ' If the variable table does not exist yet, an empty list is returned. Locking on
            ' SyncRoot keeps other threads from changing the table while it is read, since a
            ' change during a For Each would make it throw. Null values become "".
            Dim tmp As New List(Of NameValue)
            Try
                If Scheduler.Global_Vars2.GlobalSysVariables Is Nothing Then Return tmp
                SyncLock Scheduler.Global_Vars2.GlobalSysVariables.SyncRoot
                    For Each de As DictionaryEntry In Scheduler.Global_Vars2.GlobalSysVariables
                        tmp.Add(New NameValue With {.Name = CStr(de.Key), .Value = If(de.Value Is Nothing, "", de.Value.ToString)})
                    Next
                End SyncLock
            Catch ex As Exception
            End Try
            Return tmp
        End Function
#End Region
#Region "Log"
        ''' <summary>
        ''' Uses the current culture's short date pattern; any error gives "".
        ''' </summary>
        Public Shared Function date_short_format(ByVal dt As Date) As String
            Try
                Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            Catch : End Try
            Return ""
        End Function
        ''' <summary>
        ''' Uses the current culture's short time pattern; any error gives "".
        ''' </summary>
        Public Shared Function time_short_format(ByVal dt As Date) As String
            Try
                Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            Catch : End Try
            Return ""
        End Function
        ''' <summary>
        ''' Uses the current culture's long time pattern, which includes seconds; any error gives
        ''' "".
        ''' </summary>
        Public Shared Function time_long_format(ByVal dt As Date) As String
            Try
                Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern)
            Catch : End Try
            Return ""
        End Function

        ''' <summary>
        ''' Passes straight through to Log_Entry_Text, so the page can both show and set the shared
        ''' log search text.
        ''' </summary>
        Public Shared Property log_search_phrase() As String
            Set(value As String)
                Log_Entry_Text = value
            End Set
            Get
                Return Log_Entry_Text
            End Get
        End Property
        Public Shared Function log_start() As String
            Try
                ' "d" is the current culture's short date pattern, the same pattern
                ' date_short_format uses.
                Return Log_Date_Start.ToString("d")
            Catch
            End Try
        End Function
        Public Shared Function log_start_time() As String
            Try
                Return Log_Date_Start.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            Catch
            End Try
            Return ""
        End Function
        Public Shared Function log_end() As String
            Try
                ' Date.MaxValue means no end date is set, so the field is shown empty.
                If Log_Date_End = Date.MaxValue Then Return ""
                Return Log_Date_End.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            Catch
            End Try
            Return ""
        End Function
        Public Shared Function log_end_time() As String
            Try
                ' Uses the same Date.MaxValue test as log_end, so the time field is empty whenever
                ' there is no end date.
                If Log_Date_End = Date.MaxValue Then Return ""
                Return Log_Date_End.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            Catch
            End Try
        End Function

        ''' <summary>
        ''' Starts as a one-element array holding "None", which is returned if the database lookup
        ''' fails. Otherwise the unique log types from the database are returned.
        ''' </summary>
        Public Shared Function log_types() As String()
            Dim arr(0) As String
            arr(0) = "None"
            Try
                arr = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Log_Type)
            Catch
            End Try
            Return arr
        End Function
        Public Shared Function log_type_selected() As String
            Try
                Return Log_Type
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Works like log_types, but returns the unique log sources, with "None" as the fallback.
        ''' </summary>
        Public Shared Function log_froms() As String()
            Dim arr(0) As String
            arr(0) = "None"
            Try
                arr = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Log_From)
            Catch
            End Try
            Return arr
        End Function
        Public Shared Function log_from_selected() As String
            Try
                Return Log_From
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Returns the log system's match count from the database, or 0 on error.
        ''' </summary>
        Public Shared Function total_log_entries() As Integer
            Try
                Return gLogSystem.GetDBLogDataMatchCountOnly
            Catch
            End Try
            Return 0
        End Function
        Public Shared Function min_log_date() As String
            Try
                ' GetLog_Date is called with True here and with False in max_log_date. The month
                ' is made zero-based, so a date in March gives "year,2,day".
                Dim d = HSDBLog.GetLog_Date(True)
                Dim day = d.Day
                Dim month = d.Month - 1
                Dim year = d.Year
                Return year.ToString & "," & month.ToString & "," & day.ToString
            Catch
            End Try
            Return ""
        End Function

        Public Shared Function max_log_date() As String
            Try
                ' Uses the same year,month,day format as min_log_date, with the same zero-based
                ' month.
                Dim d = HSDBLog.GetLog_Date(False)
                Dim day = d.Day
                Dim month = d.Month - 1
                Dim year = d.Year
                Return year.ToString & "," & month.ToString & "," & day.ToString
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Wraps the shared _StartIndex, so the value set here is what start_index reads back.
        ''' </summary>
        Public Shared Property StartIndex() As Integer
            Set(value As Integer)
                _StartIndex = value
            End Set
            Get
                Return _StartIndex
            End Get
        End Property

        Public Shared Function start_index() As Integer
            ' A stored -1 is reported as 0, so the page always gets an index that is not negative.
            If StartIndex = -1 Then Return 0
            Return StartIndex
        End Function

        Public Shared Function end_index() As Integer
            Return EndIndex
        End Function
        ''' <summary>
        ''' Shared and set to -1 at start, so every page request reads and writes this one value.
        ''' </summary>
        Public Shared Property total_log_entries_last_div_update As Integer = -1
#End Region
    End Class
End Module
End Namespace
