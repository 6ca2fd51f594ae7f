' Shared helper functions report details of the running server: the current culture's date, time
' and number formats as a JSON string, the current time in a given format, version and update
' status, page URLs and the embedded license text. Almost every function wraps its work in
' Try/Catch and returns a fallback such as "{}", "", "None" or Nothing instead of throwing. The
' postback and query members read and write shared fields, so a value stored by one caller is what
' every later caller sees.
Imports System.IO
Imports System.Reflection
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public Class functions

        ''' <summary>
        ''' Builds the JSON by hand, passing each value through JsonConvert.ToString, which returns
        ''' it quoted and escaped. Only the first property has no leading comma, and every later
        ''' Append, including those inside AppendNameArray, starts with one, so new keys must keep
        ''' that pattern.
        ''' </summary>
        Public Shared Function system_locale_json() As String
            Try
                Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                Dim dtf As System.Globalization.DateTimeFormatInfo = ci.DateTimeFormat
                Dim sb As New System.Text.StringBuilder()
                sb.Append("{")
                sb.Append("""datePattern"":" & Newtonsoft.Json.JsonConvert.ToString(dtf.ShortDatePattern))
                ' Every capital M becomes lowercase while d and y stay as they are, so "M/d/yyyy"
                ' becomes "m/d/yyyy".
                sb.Append(",""pickerDatePattern"":" & Newtonsoft.Json.JsonConvert.ToString(dtf.ShortDatePattern.Replace("M", "m")))
                sb.Append(",""timePattern"":" & Newtonsoft.Json.JsonConvert.ToString(dtf.ShortTimePattern))
                sb.Append(",""longTimePattern"":" & Newtonsoft.Json.JsonConvert.ToString(dtf.LongTimePattern))
                sb.Append(",""am"":" & Newtonsoft.Json.JsonConvert.ToString(dtf.AMDesignator))
                sb.Append(",""pm"":" & Newtonsoft.Json.JsonConvert.ToString(dtf.PMDesignator))
                ' DateTimeFormatInfo month arrays hold 13 entries with an empty last one, so
                ' passing 12 keeps the trailing blank out of the JSON.
                AppendNameArray(sb, "months", dtf.MonthNames, 12)
                AppendNameArray(sb, "monthsAbbr", dtf.AbbreviatedMonthNames, 12)
                AppendNameArray(sb, "days", dtf.DayNames, 7)
                AppendNameArray(sb, "daysAbbr", dtf.AbbreviatedDayNames, 7)
                Dim nfi As System.Globalization.NumberFormatInfo = ci.NumberFormat
                sb.Append(",""decimalSeparator"":" & Newtonsoft.Json.JsonConvert.ToString(nfi.NumberDecimalSeparator))
                sb.Append(",""groupSeparator"":" & Newtonsoft.Json.JsonConvert.ToString(nfi.NumberGroupSeparator))
                sb.Append("}")
                Return sb.ToString()
            Catch ex As Exception

            End Try
            ' Reached only when building the string throws, so the caller still gets a parsable
            ' empty object.
            Return "{}"
        End Function

        ''' <summary>
        ''' Always writes a leading comma before the key, so it may only be called after at least
        ''' one property has been written. It emits exactly count entries and fills any missing name
        ''' with "", so a Nothing array with count 7 yields seven empty strings.
        ''' </summary>
        Private Shared Sub AppendNameArray(ByRef sb As System.Text.StringBuilder, key As String, names() As String, count As Integer)
            sb.Append(",""" & key & """:[")
            For i As Integer = 0 To count - 1
                If i > 0 Then
                    sb.Append(",")
                End If
                sb.Append(Newtonsoft.Json.JsonConvert.ToString(If(names IsNot Nothing AndAlso i < names.Length, names(i), "")))
            Next i
            sb.Append("]")
        End Sub

        ''' <summary>
        ''' Formats the current local time with the current culture, so "HH:mm" at 2:05 PM gives
        ''' "14:05". An invalid format string throws inside the Try, and the function then returns
        ''' "".
        ''' </summary>
        Public Shared Function format_date_to_string(modifier As String) As String
            Dim curr_time As String = ""
            Try
                Dim dt As DateTime = DateTime.Now
                curr_time = dt.ToString(modifier, System.Globalization.CultureInfo.CurrentCulture)
            Catch ex As Exception

            End Try
            Return curr_time
        End Function

        Public Shared Function registration_server() As String
            Return Scheduler.Global_Vars.regserver
        End Function

        Public Shared Function platform() As String
            Return "windows"
        End Function

        Public Shared Function compare_file_version(v1 As String, v2 As String) As Integer
            Return CompareFileVersion(v1, v2)
        End Function

        ''' <summary>
        ''' The result is set through the function name, so it stays Nothing if
        ''' GetAssemblyFileVersion throws.
        ''' </summary>
        Public Shared Function hs_version() As String
            hs_version = Nothing
            Try
                hs_version = GetAssemblyFileVersion()
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function beta_version_available() As String
            Try
                Dim version As String = UpdateAvailableBeta
                ' In Visual Basic, comparing Nothing with "" is True, so both an empty and an
                ' unset UpdateAvailableBeta are reported as "None".
                If version = "" Then version = "None"
                Return version
            Catch ex As Exception

            End Try
            Return "None"
        End Function

        ''' <summary>
        ''' Empty or Nothing UpdateAvailable becomes "None", but if an exception occurs the result
        ''' stays "" rather than "None", unlike beta_version_available.
        ''' </summary>
        Public Shared Function release_version_available() As String
            release_version_available = ""
            Try
                Dim version As String = ""
                If UpdateAvailable = "" Then
                    version = "None"
                Else
                    version = UpdateAvailable
                End If
                release_version_available = version
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function release_notes_url() As String
            Try
                Return ReleaseNotesURL
            Catch ex As Exception

            End Try
            Return ""
        End Function

        Public Shared Function release_notes_url_beta() As String
            Try
                Return ReleaseNotesURLBeta
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Maps a page name (case-insensitive) to the corresponding URL.
        ''' </summary>
        ''' <param name="page">The page name to look up, e.g. "devices" or "setup_general"</param>
        ''' <returns>The corresponding URL, such as "devices.html", or an empty string if the page
        ''' name is unrecognized.</returns>
        Public Shared Function gethsurl([page] As String) As String
            Try
                ' The lookup lowercases the input, so "Devices" and "DEVICES" both match. A
                ' Nothing page throws on ToLower and is caught. Any name not listed falls through
                ' to the final empty string.
                Select Case [page].ToLower
                    Case "devices"
                        Return "devices.html"
                    Case "events"
                        Return "events.html"
                    Case "setup"
                        Return "setup.html"
                    Case "setup_general"
                        Return "setup.html?tab=general"
                    Case "setup_users"
                        Return "setup.html?tab=users"
                    Case "setup_categories"
                        Return "setup.html?tab=categories"
                    Case "setup_network"
                        Return "setup.html?tab=network"
                    Case "setup_email"
                        Return "setup.html?tab=email"
                    Case "setup_cameras"
                        Return "setup.html?tab=cameras"
                    Case "setup_voice"
                        Return "setup.html?tab=voice"
                    Case "setup_custom"
                        Return "setup.html?tab=custom"
                    Case "setup_labs"
                        Return "setup.html?tab=labs"
                    Case "cameras_live"
                        Return "cameras.html"
                    Case "cameras_recordings"
                        Return "recordings.html"
                    Case "tools_help"
                        Return "help.html"
                    Case "tools_timerscounters"
                        Return "timerscounters.html"
                    Case "tools_runscript"
                        Return "runscript.html"
                    Case "tools_energy"
                        Return "energy.html"
                    Case "tools_log"
                        Return "log.html"
                    Case "tools_about"
                        Return "about.html"
                    Case "plugins_add"
                        Return "shop.html"
                    Case "plugins_installed"
                        Return "plugins.html"
                    ' The shutdown, restart and tools entries return a linuxtools route with a
                    ' query flag and no .html extension, unlike the other pages.
                    Case "shutdown"
                        Return "linuxtools?show_shutdown_system=yes"
                    Case "restart"
                        Return "linuxtools?show_restart_system=yes"
                    Case "linuxtools"
                        Return "linuxtools?show_tools=yes"
                    Case "linuxchangepw"
                        Return "newpass.html"
                End Select
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Scans the pairs in order with a case-sensitive comparison, so the first matching name
        ''' wins when names repeat, and its value is returned trimmed. If the array or the matched
        ''' value is Nothing, the exception is caught and "" is returned.
        ''' </summary>
        Public Shared Function postback_val(varname As String) As String
            Try
                For i = 0 To _postback_name_values.Length - 1
                    If _postback_name_values(i).Name = varname Then
                        Return _postback_name_values(i).Value.Trim
                    End If
                Next
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Wraps the shared field directly with no checks, so any value set here replaces the one
        ''' every caller reads.
        ''' </summary>
        Public Shared Property postback_data As String
            Get
                Return _postback_data
            End Get
            Set(value As String)
                _postback_data = value
            End Set
        End Property

        ''' <summary>
        ''' The getter hands back the shared dictionary itself, so entries a caller adds or removes
        ''' change what every other caller sees.
        ''' </summary>
        Public Shared Property queries As Dictionary(Of String, String)
            Get
                Return _queries
            End Get
            Set(value As Dictionary(Of String, String))
                _queries = value
            End Set
        End Property

        ''' <summary>
        ''' Reads the license.txt file from the SyvoNia assembly resources
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>assembly resource is embedded as SyvoNia.license.txt</remarks>
        Public Shared Function license_agreement() As String
            Try
                Dim assembly As Assembly = Assembly.GetExecutingAssembly()
                ' The resource name is the assembly name plus ".license.txt", so an assembly named
                ' SyvoNia looks up "SyvoNia.license.txt". If the assembly is renamed, the
                ' embedded file must be renamed to match.
                Dim fs As Stream = assembly.GetManifestResourceStream(assembly.GetName().Name & ".license.txt")
                ' If no resource has the expected name, GetManifestResourceStream returns Nothing,
                ' the StreamReader constructor throws, and the catch makes the function return "".
                Dim sr As New StreamReader(fs)
                Dim license As String = sr.ReadToEnd()
                ' Closing the reader also closes the resource stream it wraps.
                sr.Close()
                Return license
            Catch ex As Exception

            End Try
            Return ""
        End Function
    End Class

End Module
End Namespace
