' Helpers for date strings in which the letters M, D and Y stand for the current month, day and
' year, and culture day or month names may appear, plus tick-based rounding of DateTime and
' TimeSpan values, script-extension checks, and HomeSeer device removal and lookup.
' DateStringReplaceWildcards is the core: DateStringDisplayFormat and DateStringToCollection pass
' each comma-separated entry through it before parsing, and DateStringReplaceWithWildcards uses it
' before rebuilding a string with the letters it recognises. All name and pattern handling follows
' CultureInfo.CurrentCulture. Device removal clears the shared EnergyList, HSDBEnergy,
' HSDBHistory, gHistoryRecorder and gCategories state for the device.
Imports System.Globalization
Imports System.IO
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia.AlvoTra

Namespace SyvoNia
Partial Module Global_Utils

#Region "Date/Time Utilities"

    ''' <summary>Replaces convenient characters, like "M", "D", "Y"
    ''' </summary>
    ''' <param name="DS"></param>
    ''' <returns></returns>
    ''' <remarks>Replaces convenient characters, like "M", "D", "Y" with full day of week and month names for simpler parsing</remarks>
    Public Function DateStringReplaceWildcards(DS As String) As String
        ' Nothing and blank input both yield an empty string rather than an exception.
        If (DS Is Nothing) Then Return ""
        If DS.Trim = "" Then Return ""
        Dim ci As CultureInfo = CultureInfo.CurrentCulture
        Dim ctr As Integer
        ' ss is the upper-cased working copy, so lower-case m, d and y count as wildcards too, and
        ' any literal text comes back upper-cased.
        Dim ss As String = DS.ToUpper.Trim
        Dim DayOfMonth As String = ""
        Dim dtfi As DateTimeFormatInfo = ci.DateTimeFormat
        Dim shortDatePattern As String = dtfi.ShortDatePattern

        Dim AAAA As String() = dtfi.MonthNames  'Array of long Month names
        Dim AA As String() = dtfi.AbbreviatedMonthNames  'Array of Abbreviated month names
        Dim MonthIndex As Integer = -1             '1-based index into  array
        Dim MonthSelected As String = ""

        Dim DDDDD As String() = dtfi.DayNames   'Array of long Day names
        Dim DDD As String() = dtfi.AbbreviatedDayNames   'Array of abbreviated day names
        Dim DayOfWeekIndex As Integer = -1         '1-based index into array
        Dim DayOfWeekSelected As String = ""


        ' Day names are scanned only when the culture's short pattern itself shows them; for a
        ' pattern such as M/d/yyyy this block is skipped. The scan runs on DS with case-sensitive
        ' Contains, so the name must match the culture's casing.
        If shortDatePattern.Contains("ddd") Or shortDatePattern.Contains("dddd") Then

            'check for day of week replacement
            For ctr = 0 To UBound(DDDDD)
                ' Full names are tried before abbreviations because an abbreviation is usually a
                ' prefix of the full name and would otherwise leave the remainder behind.
                If DS.Contains(DDDDD(ctr)) Then
                    DayOfWeekIndex = ctr + 1
                    DayOfWeekSelected = DDDDD(ctr)
                    ' The placeholder has no M, D or Y in it, so the later letter replacements
                    ' cannot damage it; the five-A and four-A forms record whether the full or
                    ' abbreviated name was seen.
                    DS = Replace(DS, DDDDD(ctr), "AAAAA")
                    ss = DS.ToUpper.Trim
                    Exit For
                End If
            Next

            If DayOfWeekIndex < 0 Then
                For ctr = 0 To UBound(DDD)
                    If DS.Contains(DDD(ctr)) Then
                        DayOfWeekIndex = ctr + 1
                        DayOfWeekSelected = DDD(ctr)
                        DS = Replace(DS, DDD(ctr), "AAAA")
                        ss = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If

        End If

        ' Month names get the same treatment, but both forms share the XXXXX placeholder because
        ' MonthSelected keeps the exact text that was matched.
        If shortDatePattern.Contains("MMM") Or shortDatePattern.Contains("MMMM") Then

            'check for user-entered month full name replacement
            For ctr = 0 To 11
                If DS.Contains(AAAA(ctr)) Then
                    MonthIndex = ctr + 1
                    MonthSelected = AAAA(ctr)
                    DS = Replace(DS, AAAA(ctr), "XXXXX")
                    ss = DS.ToUpper.Trim
                    Exit For
                End If
            Next

            If MonthIndex < 0 Then
                For ctr = 0 To 11
                    If DS.Contains(AA(ctr)) Then
                        MonthIndex = ctr + 1
                        MonthSelected = AA(ctr)
                        DS = Replace(DS, AA(ctr), "XXXXX")
                        ss = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If

        End If

        ' A bare M or MM is filled with today's month in the form the short pattern uses (full
        ' name, abbreviation or number); this overwrites any month name found above. Every
        ' occurrence is replaced, not just the first.
        If ss.Contains("MM") Then
            If shortDatePattern.Contains("MMMM") Then
                ss = Replace(ss, "MM", "XXXXX")
                ' Month(Now) is 1-based and the name arrays are 0-based, hence the minus one.
                MonthSelected = AAAA(Month(Now) - 1)
            ElseIf shortDatePattern.Contains("MMM") Then
                ss = Replace(ss, "MM", "XXXXX")
                MonthSelected = AA(Month(Now) - 1)
            Else
                ss = Replace(ss, "MM", "XXXXX")
                MonthSelected = Month(Now).ToString
            End If
        ElseIf ss.Contains("M") Then
            If shortDatePattern.Contains("MMMM") Then
                ss = Replace(ss, "M", "XXXXX")
                MonthSelected = AAAA(Month(Now) - 1)
            ElseIf shortDatePattern.Contains("MMM") Then
                ss = Replace(ss, "M", "XXXXX")
                MonthSelected = AA(Month(Now) - 1)
            Else
                ss = Replace(ss, "M", "XXXXX")
                MonthSelected = Month(Now).ToString
            End If
        End If

        'replace day 
        If ss.Contains("DD") Then
            ' Only the first D or DD becomes the BBBBB placeholder. Its presence also means any
            ' day-of-week name found earlier is replaced by today's name, not the one typed.
            DayOfMonth = Now.Day.ToString
            ss = Replace(ss, "DD", "BBBBB", 1, 1)
            ' Now.DayOfWeek counts from Sunday as 0, which matches the order of DayNames and
            ' AbbreviatedDayNames. AAAAA goes first so that its first four letters are not taken
            ' as AAAA.
            ss = Replace(ss, "AAAAA", DDDDD(Now.DayOfWeek))
            ss = Replace(ss, "AAAA", DDD(Now.DayOfWeek))
        ElseIf ss.Contains("D") Then
            DayOfMonth = Now.Day.ToString
            ss = Replace(ss, "D", "BBBBB", 1, 1)
            ss = Replace(ss, "AAAAA", DDDDD(Now.DayOfWeek))
            ss = Replace(ss, "AAAA", DDD(Now.DayOfWeek))
        End If

        'year
        If ss.Contains("YY") Then
            ' The year is put in as digits, which no later step touches. For example, with pattern
            ' M/d/yyyy, M/D/Y becomes XXXXX/BBBBB/ followed by the year, then today's month and
            ' day numbers.
            ss = Replace(ss, "YY", Year(Now).ToString, 1, 1)
        ElseIf ss.Contains("Y") Then
            ss = Replace(ss, "Y", Year(Now).ToString, 1, 1)
        End If

        'replace day 
        If ss.Contains("BBBBB") Then
            ' Placeholders are expanded only at the end so that inserted names containing M, D or
            ' Y are not seen as wildcards again.
            ss = Replace(ss, "BBBBB", DayOfMonth)
        End If
        ss = Replace(ss, "XXXXX", MonthSelected)
        'replace day of week
        ss = Replace(ss, "AAAAA", DayOfWeekSelected)
        ' These only matter when no D was present; otherwise the day-of-week placeholders were
        ' already filled with today's names.
        ss = Replace(ss, "AAAA", DayOfWeekSelected)
        DateStringReplaceWildcards = ss
    End Function

    ''' <summary>
    ''' Returns a date string with any wildcards replaced with a character requesting a specific date part to replaced with the wildcard
    ''' </summary>
    ''' <param name="ds">The string to process</param>
    ''' <param name="wildcards">Object indicating which date parts contain wildcards</param>
    ''' <returns>A processed date string that contains requestor characters where wildcards were found</returns>
    Public Function DateStringReplaceWithWildcards(ByVal ds As String, ByVal wildcards As DateWildcards) As String
        ' Produces the inverse form: a concrete date whose wildcard parts are shown as the letters
        ' D, M and Y, which DateStringReplaceWildcards later fills in again.
        Dim newDs As String
        If (ds Is Nothing) Then Return ""
        If (ds.Trim = "") Then Return ""
        ' With no flags object the text comes back untouched, not even resolved.
        If wildcards Is Nothing Then Return ds
        newDs = DateStringReplaceWildcards(ds)

        'If no wildcards were found, return the string as-is
        If (Not (wildcards.AnyDay OrElse wildcards.AnyMonth OrElse wildcards.AnyYear)) Then Return newDs

        'Return date string with wildcards replaced by a date part requestor character (to be replaced later when user changes the wildcard)
        Dim createFormat As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        ' Parse has no guard here, so a string that does not resolve to a date raises an exception
        ' to the caller.
        Dim createDate As DateTime = DateTime.Parse(newDs)

        ' Only the longest day token found is swapped, at all its occurrences; D is not a custom
        ' format specifier, so ToString writes it literally.
        If (wildcards.AnyDay) Then
            If (createFormat.Contains("dddd")) Then
                createFormat = Replace(createFormat, "dddd", "D")
            ElseIf (createFormat.Contains("ddd")) Then
                createFormat = Replace(createFormat, "ddd", "D")
            ElseIf (createFormat.Contains("dd")) Then
                createFormat = Replace(createFormat, "dd", "D")
            ElseIf (createFormat.Contains("d")) Then
                createFormat = Replace(createFormat, "d", "D")
            End If
        End If
        ' The M is escaped with a backslash because M is itself a month specifier and would
        ' otherwise be formatted as the month number.
        If (wildcards.AnyMonth) Then
            If (createFormat.Contains("MMMM")) Then
                createFormat = Replace(createFormat, "MMMM", "\M")
            ElseIf (createFormat.Contains("MMM")) Then
                createFormat = Replace(createFormat, "MMM", "\M")
            ElseIf (createFormat.Contains("MM")) Then
                createFormat = Replace(createFormat, "MM", "\M")
            ElseIf (createFormat.Contains("M")) Then
                createFormat = Replace(createFormat, "M", "\M")
            End If
        End If
        ' For pattern M/d/yyyy with AnyDay and AnyYear set, the format becomes M/D/Y and a date in
        ' month 3 prints as 3/D/Y.
        If (wildcards.AnyYear) Then
            If (createFormat.Contains("yyyy")) Then
                createFormat = Replace(createFormat, "yyyy", "Y")
            ElseIf (createFormat.Contains("yyy")) Then
                createFormat = Replace(createFormat, "yyy", "Y")
            ElseIf (createFormat.Contains("yy")) Then
                createFormat = Replace(createFormat, "yy", "Y")
            ElseIf (createFormat.Contains("y")) Then
                createFormat = Replace(createFormat, "y", "Y")
            End If
        End If

        Return createDate.ToString(createFormat)

    End Function

    ''' <summary>
    ''' Entries are resolved through DateStringReplaceWildcards for comparison, but the returned
    ''' range uses the entries as written, so wildcards survive for display.
    ''' </summary>
    Public Function DateStringDisplayFormat(DS As String, Optional ByVal FirstOnly As Boolean = False) As String
        If DS Is Nothing Then Return ""
        If DS.Trim = "" Then Return ""
        'Return the first date in a list of dates if FirstOnly = True
        'Otherwise, return the range of dates as starting..ending
        On Error Resume Next
        ' On Error Resume Next is active, so a failed Parse here skips the return statement and
        ' execution continues into the list handling below.
        If (Not DS.Contains(",")) Then
            If (FirstOnly) Then
                Return (DateTime.Parse(DateStringReplaceWildcards(DS.Trim))).ToShortDateString
            Else
                Return DS.Trim
            End If
        End If

        ' A comma-separated list is scanned for the earliest and latest entries. For "3/9/Y,
        ' 1/2/Y, 5/5/Y" the result is "1/2/Y...5/5/Y".
        Dim dates() As String = Split(DS.Trim, ",")
        Dim ctr As Integer
        Dim firstString As String
        Dim lastString As String
        Dim firstDT As DateTime
        Dim lastDT As DateTime
        Dim curr As DateTime
        Dim diff As Integer

        If (UBound(dates) = 0) Then Return dates(0).Trim

        ' DateTime.MinValue marks that no entry has been seen yet.
        firstDT = DateTime.MinValue
        lastDT = DateTime.MinValue
        firstString = ""
        lastString = ""
        For ctr = 0 To UBound(dates)
            If dates(ctr) Is Nothing Then dates(ctr) = ""
            If dates(ctr).Trim = "" Then Continue For

            ' The first non-blank entry seeds the earliest date; later ones replace it only when
            ' DateDiff gives a negative day count from it.
            If (DateTime.Compare(firstDT, DateTime.MinValue) = 0) Then
                firstDT = DateTime.Parse(DateStringReplaceWildcards(dates(ctr).Trim))
                firstString = dates(ctr).Trim
            Else
                ' Entries that TryParse rejects are skipped, and so are not considered for the
                ' latest date either.
                If Not DateTime.TryParse(DateStringReplaceWildcards(dates(ctr).Trim), curr) Then Continue For
                diff = CType(DateDiff(DateInterval.Day, firstDT, curr), Integer)
                If (diff < 0) Then
                    firstDT = curr
                    firstString = dates(ctr).Trim
                End If
            End If

            If (DateTime.Compare(lastDT, DateTime.MinValue) = 0) Then
                lastDT = DateTime.Parse(DateStringReplaceWildcards(dates(ctr).Trim))
                lastString = dates(ctr).Trim
            Else
                curr = DateTime.Parse(DateStringReplaceWildcards(dates(ctr).Trim))
                ' The operands are reversed here, so a negative count means curr is later than the
                ' current latest.
                diff = CType(DateDiff(DateInterval.Day, curr, lastDT), Integer)
                If (diff < 0) Then
                    lastDT = curr
                    lastString = dates(ctr).Trim
                End If
            End If
        Next

        If (FirstOnly) Then
            Return firstDT.ToShortDateString
        End If

        ' With FirstOnly the earliest date is returned in the culture's short date form instead.
        Return firstString & "..." & lastString

    End Function

    ''' <summary>
    ''' Returns Nothing for Nothing or blank input, but an empty Collection when a single entry
    ''' fails to parse. In a list, bad entries are dropped silently and the rest are kept in input
    ''' order, duplicates included.
    ''' </summary>
    Public Function DateStringToCollection(DS As String) As Collection
        If DS Is Nothing Then Return Nothing
        If DS.Trim = "" Then Return Nothing
        Dim coll As New Collection
        Dim ctr As Integer
        Dim parsed As String
        If (Not DS.Contains(",")) Then
            Try
                parsed = DateStringReplaceWildcards(DS.Trim)
                coll.Add(Date.Parse(parsed))
            Catch ex As Exception
                ' A fresh Collection is returned so the caller gets an empty result, not a partial
                ' one.
                coll = New Collection
                Return coll
            End Try
            Return coll
        End If
        Dim dates() As String = Split(DS, ",")
        For ctr = 0 To UBound(dates)
            If dates(ctr) Is Nothing Then Continue For
            If dates(ctr).Trim = "" Then Continue For
            Try
                parsed = DateStringReplaceWildcards(dates(ctr).Trim)
                coll.Add(Date.Parse(parsed))
            Catch ex As Exception
                'do nothing
            End Try
        Next
        Return coll
    End Function

    ''' <summary>Rounds or truncates the DateTime to the Hour, Minute or Second
    ''' </summary>
    ''' <param name="DT"></param>
    ''' <param name="Interval">Valid options are Hour, Minute and Second only; milliseconds are ignored</param>
    ''' <param name="truncate">If True, simply truncates to the Hour, Minute or Second.  Eg, truncate a DateTime 
    ''' of 9/23/08 3:45:23.999 to the Hour would be 9/23/08 3:00:00.000. If False, rounds to the closest value;
    ''' Eg, round a DateTime of 9/23/08 3:45:23.999 to the closest Second would be 9/23/08 3:45:24.000</param>
    ''' <returns></returns>
    Public Function DateTimeRound(DT As DateTime, Interval As DateInterval, Optional ByVal truncate As Boolean = True) As DateTime
        Dim tt As Long
        Try
            ' Works on raw ticks: divide by the interval's tick count, take Int (floor) or
            ' Math.Round, and multiply back. Day is handled as well as the documented units.
            tt = DT.Ticks
            If truncate Then
                Select Case Interval

                    Case DateInterval.Day
                        ' Int floors, so 3:45:23.999 truncated to Minute gives 3:45:00.
                        tt = Int(tt / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay
                    Case DateInterval.Hour
                        tt = Int(tt / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour
                    Case DateInterval.Minute
                        tt = Int(tt / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute
                    Case DateInterval.Second
                        tt = Int(tt / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond
                    Case Else
                        ' For a DateTime, Nothing is the default value, DateTime.MinValue; an
                        ' exception also falls through and returns that same default.
                        Return Nothing
                End Select
            Else
                Select Case Interval
                    Case DateInterval.Day
                        ' Math.Round uses banker's rounding, so an exact half goes to the even
                        ' unit: 2:30:00 rounded to Hour gives 2:00, while 3:30:00 gives 4:00.
                        tt = Math.Round(tt / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay
                    Case DateInterval.Hour
                        tt = Math.Round(tt / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour
                    Case DateInterval.Minute
                        tt = Math.Round(tt / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute
                    Case DateInterval.Second
                        tt = Math.Round(tt / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond
                    Case Else
                        Return Nothing
                End Select
            End If
            Return New Date(tt)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>Rounds or truncates the TimeSpan to the Hour, Minute or Second
    ''' </summary>
    ''' <param name="TS"></param>
    ''' <param name="Interval">Valid options are Hour, Minute and Second only; milliseconds are ignored</param>
    ''' <param name="Truncate">If True, simply truncates to the Hour, Minute or Second.  Eg, truncate a TimeSpan 
    ''' of 3:45:23.999 to the Hour would be 3:00:00.000. If False, rounds to the closest value;
    ''' Eg, round a TimeSpan of 3:45:23.999 to the closest Second would be 3:45:24.000</param>
    ''' <returns></returns>
    Public Function TimeSpanRound(TS As TimeSpan, Interval As DateInterval, Optional Truncate As Boolean = True, Optional Normalize As Boolean = False) As TimeSpan
        Dim tt As Long
        Try
            ' Normalize adds one day to a negative span, turning -1:00 into 23:00; a span below
            ' minus one day stays negative.
            If Normalize And TimeSpan.Compare(TS, TimeSpan.Zero) < 0 Then TS = TimeSpan.FromDays(1).Add(TS)
            tt = TS.Ticks
            If (Truncate) Then
                Select Case Interval

                    Case DateInterval.Day
                        ' Because Int floors, negative spans move away from zero: -1:30 truncated
                        ' to Hour gives -2:00.
                        tt = Int(tt / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay
                    Case DateInterval.Hour
                        tt = Int(tt / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour
                    Case DateInterval.Minute
                        tt = Int(tt / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute
                    Case DateInterval.Second
                        tt = Int(tt / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond
                    Case Else
                        Return TimeSpan.Zero
                End Select
            Else
                Select Case Interval
                    Case DateInterval.Day
                        ' Rounding uses banker's rounding at exact halves, as in DateTimeRound.
                        tt = Math.Round(tt / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay
                    Case DateInterval.Hour
                        tt = Math.Round(tt / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour
                    Case DateInterval.Minute
                        tt = Math.Round(tt / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute
                    Case DateInterval.Second
                        tt = Math.Round(tt / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond
                    Case Else
                        Return TimeSpan.Zero
                End Select
            End If
            ' An unsupported interval gives TimeSpan.Zero, and an exception returns the default
            ' TimeSpan, which is also zero.
            Return New TimeSpan(tt)
        Catch ex As Exception
        End Try
    End Function

    Public Function IsVBNetScript(script_name As String) As Boolean
        Dim ext As String = Path.GetExtension(script_name)
        ' GetExtension returns only the last extension with its dot, so the test is a
        ' case-insensitive match on .vb or .vben; a name such as x.vb.txt is not a script.
        If (ext.ToLower.EndsWith(".vb") Or ext.ToLower.EndsWith(".vben")) Then Return True
        Return False
    End Function

    Public Function IsCSharpScript(script_name As String) As Boolean
        Dim ext As String = Path.GetExtension(script_name)
        ' Same last-extension, case-insensitive test for .cs.
        If (ext.ToLower.EndsWith(".cs")) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Removes a device from HomeSeer
    ''' </summary>
    ''' <param name="dv">The device to remove.  It must have been "previously retrieved from HomeSeer, or an error will occur"</param>
    ''' <returns>Returns true if successful, False Otherwise.  if False, The device may be removed from HomeSeer,
    ''' but there will be a trace left behind.</returns>
    ''' <remarks>If an error occurs, the device is NOT removed from HomeSeer, and a system log message and debug
    ''' message are generated.</remarks>
    Function RemoveDeviceFromHomeSeer(ByRef dv As DeviceClass) As Boolean
        ' Nothing is rejected before any lookup, so no log message is written for it.
        If dv Is Nothing Then Return False

        ' The reference is captured once and used as the key for the energy and history cleanup
        ' below.
        Dim HSRef As Integer = dv.HSRef
        Dim dvs As String = ""

        ' The label is built only for the failure messages and falls back to "(Unknown)" so that
        ' logging still works when the name cannot be read.
        Try
            dvs = DeviceName(dv, False, False, False)
        Catch ex As Exception
            dvs = "(Unknown)"
        End Try

        Try
            dvs = dvs & ", Ref=" & dv.HSRef.ToString
        Catch ex As Exception
        End Try

        ' Steps run in order. An exception in the config-record delete, the device-list removal or
        ' the category removal ends the sequence with False and leaves any earlier steps done.
        Try
            DoDBConfigItem(DBDoWhat.DeleteRecord, 0, dv.HSRef)
            DV_Request(DeviceList_Request.RemoveDevice, dv.HSRef)

            ' Energy entries are keyed by "K" followed by the reference number.
            If (EnergyList IsNot Nothing AndAlso EnergyList.ContainsKey("K" & HSRef.ToString)) Then
                Try
                    EnergyList.Remove("K" & HSRef.ToString)
                Catch ex As Exception
                End Try
            End If
            If (HSDBEnergy IsNot Nothing) Then
                Try
                    HSDBEnergy.DeleteEnergy(HSRef)
                Catch ex As Exception
                End Try
            End If

            ' History is cleared for the device and for each associated device, with duplicates
            ' dropped; each call is guarded on its own so one failure does not stop the rest, and
            ' none of them affects the result.
            Try
                Dim hrefs As New List(Of Integer)
                hrefs.Add(HSRef)
                If (dv.HSAssociatedDevices IsNot Nothing) Then
                    For Each refNum As Integer In dv.HSAssociatedDevices
                        If (Not hrefs.Contains(refNum)) Then hrefs.Add(refNum)
                    Next
                End If
                For Each href As Integer In hrefs
                    If (HSDBHistory IsNot Nothing) Then
                        Try
                            HSDBHistory.DeleteHistory(href)
                        Catch ex As Exception
                        End Try
                    End If
                    If (gHistoryRecorder IsNot Nothing) Then
                        Try
                            gHistoryRecorder.ForgetDevice(href)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception
            End Try

            ' Unlike the guarded cleanups above, a failure here reaches the outer handler and
            ' makes the function return False.
            gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)

        Catch ex As Exception
            ' The failure is reported twice: once to the database debug output and once as an
            ' error entry in the system log.
            fDEBUG_DATABASE("A device failed to be removed from the database.(D)  Device=" & dvs)
            WriteMon("Error", "A device failed to be removed from the database.(D)  Device=" & dvs & " (It is not being removed from the system.)", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
        ' True means the three unguarded steps completed; failures in the energy and history
        ' cleanup are ignored.
        Return True
    End Function

    ''' <summary>
    ''' Looks for any device whose location, second location and name all equal the given values,
    ''' ignoring case and surrounding spaces; returns True at the first match. For example, "
    ''' kitchen", "First Floor", "light" matches a device with KITCHEN, first floor and Light.
    ''' </summary>
    Function DeviceExistsLocationName(ByRef loc As String, ByRef loc2 As String, ByRef Nam As String) As Boolean
        Dim DeviceFound As DeviceClass = Nothing
        ' The parameters are ByRef, so a Nothing argument is replaced by an empty string in the
        ' caller's variable too.
        If loc Is Nothing Then loc = ""
        If loc2 Is Nothing Then loc2 = ""
        If Nam Is Nothing Then Nam = ""
        Dim eList As clsDeviceEnumeration
        eList = DV_Request(DeviceList_Request.GetDevices, "")
        If Not eList Is Nothing Then
            Do While Not eList.Finished
                DeviceFound = eList.GetNext
                If Not DeviceFound Is Nothing Then
                    ' Missing fields on each device are set to empty strings on the device itself
                    ' before comparing, so an empty argument matches a device whose field was
                    ' Nothing.
                    If DeviceFound.HSLocation Is Nothing Then DeviceFound.HSLocation = ""
                    If DeviceFound.HSLocation2 Is Nothing Then DeviceFound.HSLocation2 = ""
                    If DeviceFound.HSName Is Nothing Then DeviceFound.HSName = ""
                    If ((DeviceFound.HSLocation.Trim.ToUpper = loc.Trim.ToUpper) And (DeviceFound.HSLocation2.Trim.ToUpper = loc2.Trim.ToUpper) And (DeviceFound.HSName.Trim.ToUpper = Nam.Trim.ToUpper)) Then Return True
                End If
            Loop
        End If
        Return False
    End Function

    Function DayOfWeekAbbreviation(dow As DayOfWeek) As String
        ' The enum value is the array index, Sunday being 0, so the result follows the current
        ' culture's abbreviations.
        Return CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames(dow)
    End Function

#End Region

End Module
End Namespace
