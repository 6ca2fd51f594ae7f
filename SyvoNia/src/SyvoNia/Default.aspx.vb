' Serves device history recorded in a history database as JSON for charts and tables, as CSV text
' for download, and handles deletion of a single recorded change. HistoryData is the read entry
' point: it resolves the time range through HistoryResolveRange, then either checks one device and
' dispatches on "what" to the chart, table or CSV builder, or, when "refs" is given, hands off to
' HistoryDataMultiChart. That method runs HistoryDeviceChartJson once per device under a shared
' point budget. HistoryDataPost is the write entry point and is limited to administrators. All
' JSON is assembled by hand, with text passed through JsonConvert.ToString and numbers formatted
' with Database_Utils.P, and failures come back as an "error" object rather than being thrown.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Text
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.Util.Devices
Imports SyvoNia.AlvoTra

Namespace SyvoNia
    Partial Public Class Web_UI_BootstrapDefault
        Inherits clsPageBuilder

#Region "History query"

        ''' <summary>
        ''' Largest number of devices one listed-devices request charts; refs beyond this count,
        ''' after duplicates are removed, are dropped and refsTruncated is reported as true.
        ''' </summary>
        Private Const HISTORY_MAX_REFS As Integer = 10

        ''' <summary> Largest number of change rows returned with a csv download. </summary>
        Private Const HISTORY_CSV_MAX_ROWS As Integer = 250000

        ''' <summary>
        ''' Writes both results through ByRef, so callers pass zeroed locals and read them back.
        ''' </summary>
        Private Sub HistoryResolveRange(ByRef parts As NameValueCollection, ByRef startTs As Long, ByRef endTs As Long)
            ' Resolves the requested time range.  A start and an end measured in seconds
            ' give a range chosen by the user; otherwise the range is backward from now,
            ' measured in the chosen unit, and runs to now.
            Dim sStart As String = parts("start")
            Dim sEnd As String = parts("end")

            ' Both values must be present. A value that fails to parse is left at 0, so a valid
            ' end with an unparseable start still passes the check below with startTs 0. A range
            ' where end is not after start, for example start=100 end=50, falls through and both
            ' values are overwritten by the relative range.
            If (Not StringIsNullOrEmpty(sStart)) AndAlso Not (StringIsNullOrEmpty(sEnd)) Then
                Long.TryParse(sStart, startTs)
                Long.TryParse(sEnd, endTs)
                If (endTs > startTs) Then Exit Sub
            End If

            Dim rel As Integer = 0
            ' A missing, unparseable or non-positive rel becomes 24, so a bare request covers the
            ' last 24 hours.
            Integer.TryParse(parts("rel"), rel)
            If (rel <= 0) Then rel = 24

            ' A missing unit means hours; it is lower-cased so "Days" matches, and any
            ' unrecognised unit also counts as hours.
            Dim unit As String = If(parts("unit"), "hours").ToLower
            ' Now is read once so that start and end derive from the same instant; rel=7 with
            ' unit=days gives a start exactly 7 days before the end.
            Dim Now As Date = Date.Now
            Dim fromDate As Date
            Select Case unit
                Case "minutes"
                    fromDate = Now.AddMinutes(-rel)
                Case "hours"
                    fromDate = Now.AddHours(-rel)
                Case "days"
                    fromDate = Now.AddDays(-rel)
                Case "months"
                    fromDate = Now.AddMonths(-rel)
                Case "years"
                    fromDate = Now.AddYears(-rel)
                Case Else
                    fromDate = Now.AddHours(-rel)
            End Select
            ' Both ends are converted by the same helper, so the range is in whatever unit
            ' TsFromDate produces, matching the explicit start/end branch only if callers send
            ' that unit.
            startTs = Database_Utils.TsFromDate(fromDate)
            endTs = Database_Utils.TsFromDate(Now)
        End Sub

        Private Function HistoryData(ByRef state As StateObject, ByRef parts As NameValueCollection) As String
            ' A history data endpoint returning JSON.
            Try
                ' The content type is set before any branch, so it applies to every reply from
                ' this method, including the error objects.
                gWebServer.SetContentType(state, "application/json")

                ' The presence of refs alone selects the multi-device path; any ref sent alongside
                ' it is then ignored.
                If (StringIsNullOrEmpty(parts("refs"))) Then
                    ' A request for one device's chart, table or CSV data.
                    Dim dvRef As Integer = 0
                    Integer.TryParse(parts("ref"), dvRef)
                    If (dvRef <= 0) Then Return "{""error"":""missing or invalid ref""}"

                    Dim dv As DeviceClass = GetDeviceByRef(dvRef)
                    If (dv Is Nothing) Then Return "{""error"":""no such device""}"

                    ' Existence is checked before access, so an unknown ref reports "no such
                    ' device" whatever the user's rights; any answer other than "checked" is
                    ' treated as denied.
                    If (Global_UtilsVALBEDEX.functions.user_has_access_for_display(dvRef.ToString, state.UserName) <> "checked") Then Return "{""error"":""access denied""}"
                    If (HSDBHistory Is Nothing) Then Return "{""error"":""history database not available""}"

                    Dim startTs As Long = 0
                    Dim endTs As Long = 0
                    HistoryResolveRange(parts, startTs, endTs)

                    ' Only "table" and "csv" are special, compared case-insensitively; a missing
                    ' or any other value gives the chart.
                    Dim what As String = If(parts("what"), "chart").ToLower
                    If (what = "table") Then Return HistoryDataTable(dv, dvRef, startTs, endTs, parts)
                    If (what = "csv") Then Return HistoryDataCsv(dv, dvRef, startTs, endTs)
                    Return HistoryDataChart(dv, dvRef, startTs, endTs, parts)
                End If

                ' A listed-devices request returning each device's chart for the same
                ' time range and down-sampling interval.
                If (HSDBHistory Is Nothing) Then Return "{""error"":""history database not available""}"

                ' No access check is made here because HistoryDataMultiChart checks each device
                ' separately and reports denial per device.
                Dim startTsAll As Long = 0
                Dim endTsAll As Long = 0
                HistoryResolveRange(parts, startTsAll, endTsAll)

                Return HistoryDataMultiChart(state, parts, startTsAll, endTsAll)
            Catch ex As Exception
                ' Any exception from the builders, including the database calls, is logged with
                ' its message while the client receives only a generic error.
                WriteMon("Error", "History data endpoint error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return "{""error"":""internal error""}"
            End Try
        End Function

        ''' <summary>
        ''' Parses the qualifier/limit pairs sent with a listed-devices request to
        ''' the individual limit each device's chart is drawn against.
        ''' </summary>
        ''' <param name="s">The qualifier/limit pairs, device ref, qualifier and limit, separated by semi-colons.</param>
        ''' <returns>The limits keyed by device ref.</returns>
        Private Shared Function ParseHistoryLimits(ByVal s As String) As Dictionary(Of Integer, HistoryLimit)
            ' For example "12:0:100;bad;15:1:2:9" yields entries for 12 and 15. "bad" has fewer
            ' than three fields and is skipped, and extra fields after the third are ignored. A
            ' repeated ref keeps its last accepted pair, and a pair FromParts rejects adds
            ' nothing.
            Dim result As New Dictionary(Of Integer, HistoryLimit)
            For Each part As String In If(s, "").Split(";"c)
                Dim fields() As String = part.Split(":"c)
                If (fields.Length < 3) Then Continue For
                Dim dvRef As Integer = 0
                If (Integer.TryParse(fields(0).Trim, dvRef)) AndAlso (dvRef > 0) Then
                    Dim hl As HistoryLimit = HistoryLimit.FromParts(fields(1), fields(2))
                    If (Not hl Is Nothing) Then result(dvRef) = hl
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Only the "delete_record" action exists. It must identify the exact record by ref,
        ''' timestamp, value, string and invalid flag, since all of them are passed to the delete.
        ''' </summary>
        Private Function HistoryDataPost(ByRef state As StateObject, ByRef parts As NameValueCollection) As String
            ' A history change endpoint returning JSON, receiving the change as a posted
            ' form.
            Try
                ' Deleting recorded history is administrator only.
                If (CheckUserAccess(USER_ADMIN, state.UserName) = False) Then
                    ' The administrator check comes before the database check, so a
                    ' non-administrator never learns whether the database is available.
                    Return "{""error"":""Only an administrator can delete recorded history.""}"
                End If
                If (HSDBHistory Is Nothing) Then Return "{""error"":""The history database is not available.""}"

                ' A missing action gives Nothing, which VB compares as an empty string, so it ends
                ' at "Unknown history action."
                Dim action As String = CStr(parts("action"))
                If (action = "delete_record") Then
                    ' Deletes one recorded change from the selected device's history.
                    Dim dvRef As Integer = 0
                    Dim ts As Long = 0
                    ' OrElse stops at the first failure. The timestamp accepts only digits with an
                    ' optional leading sign in the invariant culture, so spaces or group
                    ' separators reject the request.
                    If (Not Integer.TryParse(parts("ref"), dvRef)) OrElse (dvRef <= 0) OrElse _
                            (Not Long.TryParse(parts("ts"), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, ts)) Then
                        Return "{""error"":""The record to delete was not identified.""}"
                    End If

                    ' v stays Nothing when vnull is "1", meaning the record to match has no
                    ' numeric value. Otherwise v must parse in the invariant culture, so "21.5" is
                    ' accepted and "21,5" is rejected.
                    Dim v As Double?
                    v = Nothing
                    If (CStr(parts("vnull")) <> "1") Then
                        Dim nv As Double
                        If (Not Double.TryParse(parts("v"), NumberStyles.Float, CultureInfo.InvariantCulture, nv)) Then
                            Return "{""error"":""The record to delete was not identified.""}"
                        End If
                        v = nv
                    End If
                    ' snull="1" selects a null string, which is distinct from an empty one;
                    ' without it the s field is passed as sent, which is Nothing if absent.
                    Dim s As String = If(CStr(parts("snull")) <> "1", CStr(parts("s")), Nothing)
                    Dim invalid As Boolean = (CStr(parts("inv")) = "1")

                    ' The returned count is reported as it is, so a request that matches nothing
                    ' gets {"deleted":0} rather than an error, and only a positive count is
                    ' logged.
                    Dim deleted As Integer = HSDBHistory.DeleteRecord(dvRef, ts, v, s, invalid)
                    If (deleted > 0) Then
                        WriteMon("History", "A recorded change of " & DeviceName(dvRef) & " at " & _
                            Database_Utils.DateFromTs(ts).ToString & " was deleted by " & state.UserName & ".", "", 0, "HomeSeer", 0, True, 0, 0)
                    End If
                    Return "{""deleted"":" & deleted.ToString(Database_Utils.P) & "}"
                End If

                Return "{""error"":""Unknown history action.""}"
            Catch ex As Exception
                WriteMon("Error", "History data post error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return "{""error"":""The change could not be made.""}"
            End Try
        End Function

        Private Function HistoryDataMultiChart(ByRef state As StateObject, ByRef parts As NameValueCollection, startTs As Long, endTs As Long) As String
            ' Returns, for several devices at once, each device's chart the same down-
            ' sampled view a single-device chart gives, so a listed-devices page does
            ' not load history more than once.  refs is the devices requested.
            Dim refs As New List(Of Integer)
            ' seen removes repeats while keeping first-seen order; "3, 5,3,x,-1" gives [3,5],
            ' since entries that are unparseable or not positive are dropped.
            Dim seen As New HashSet(Of Integer)
            For Each s As String In If(parts("refs"), "").Split(","c)
                Dim r As Integer = 0
                If (Integer.TryParse(s.Trim, r)) AndAlso (r > 0) AndAlso (seen.Add(r)) Then refs.Add(r)
            Next
            ' An empty or fully invalid refs list fails the whole request, unlike per-device
            ' errors, which are reported inside the array.
            If (refs.Count = 0) Then Return "{""error"":""missing or invalid refs""}"

            Dim refsTruncated As Boolean = False
            If (refs.Count > HISTORY_MAX_REFS) Then
                refs.RemoveRange(HISTORY_MAX_REFS, refs.Count - HISTORY_MAX_REFS)
                refsTruncated = True
            End If

            Dim nDev As Integer = refs.Count
            Dim maxPoints As Integer = 0
            ' The point budget defaults to 1000 and is capped at 20000 per device, then capped so
            ' all devices together stay within 20000. For example, 10 devices asking for 5000 each
            ' gives 50000, which exceeds 20000, so each gets 20000\10 = 2000.
            Integer.TryParse(parts("maxpoints"), maxPoints)
            If (maxPoints <= 0) Then maxPoints = 1000
            If (maxPoints > 20000) Then maxPoints = 20000
            If (maxPoints * nDev > 20000) Then maxPoints = Math.Max(200, 20000 \ nDev)
            ' The segment budget shrinks with device count but not below 500: 1 device gives 2000,
            ' 3 give 666, and 4 or more give 500.
            Dim maxSegs As Integer = Math.Max(500, 2000 \ nDev)
            Dim limits As Dictionary(Of Integer, HistoryLimit) = ParseHistoryLimits(CStr(parts("limits")))

            Dim sb As New StringBuilder
            ' The shared range is echoed once at the top level, so the client sees the range
            ' actually resolved from rel and unit.
            sb.Append("{""start"":" & startTs.ToString(Database_Utils.P))
            sb.Append(",""end"":" & endTs.ToString(Database_Utils.P))
            sb.Append(",""refsTruncated"":" & If(refsTruncated, "true", "false"))
            sb.Append(",""devices"":[")
            For k As Integer = 0 To refs.Count - 1
                If (k > 0) Then sb.Append(",")
                Dim r As Integer = refs(k)
                Dim dvM As DeviceClass = GetDeviceByRef(r)
                ' Each device gets an entry in the same order as refs, so a missing or denied
                ' device yields an error object in its place instead of failing the response.
                If (dvM Is Nothing) Then
                    sb.Append("{""ref"":" & r.ToString(Database_Utils.P) & ",""error"":""no such device""}")
                ElseIf (Global_UtilsVALBEDEX.functions.user_has_access_for_display(r.ToString, state.UserName) <> "checked") Then
                    sb.Append("{""ref"":" & r.ToString(Database_Utils.P) & ",""error"":""access denied""}")
                Else
                    Dim hl As HistoryLimit = Nothing
                    ' Without a limit for this ref, hl stays Nothing and the chart is unfiltered.
                    limits.TryGetValue(r, hl)
                    sb.Append(HistoryDeviceChartJson(dvM, r, startTs, endTs, maxPoints, maxSegs, hl))
                End If
            Next
            sb.Append("]}")

            Return sb.ToString
        End Function


        ''' <summary>
        ''' A single-device chart allows 2000 segments and applies no value limit, unlike the
        ''' multi-device path.
        ''' </summary>
        Private Function HistoryDataChart(ByRef dv As DeviceClass, dvRef As Integer, startTs As Long, endTs As Long, ByRef parts As NameValueCollection) As String
            ' Returns one device's history for its history page chart.
            Dim maxPoints As Integer = 0
            Integer.TryParse(parts("maxpoints"), maxPoints)
            If (maxPoints <= 0) Then maxPoints = 1000
            If (maxPoints > 20000) Then maxPoints = 20000
            Return HistoryDeviceChartJson(dv, dvRef, startTs, endTs, maxPoints, 2000)
        End Function

        ''' <summary>
        ''' Two ways to fill the points: when the range's total count fits within maxPoints, every
        ''' record is read and written as it is; otherwise the series query returns a reduced set,
        ''' requested with maxPoints\4 and at least 1, so 1000 gives 250.
        ''' </summary>
        Private Function HistoryDeviceChartJson(ByRef dv As DeviceClass, dvRef As Integer, startTs As Long, endTs As Long, _
                maxPoints As Integer, maxSegs As Integer, Optional ByVal lim As HistoryLimit = Nothing) As String
            ' Renders one device's history for its history page chart as a JSON object,
            ' down-sampled to fit, whether read here or for several devices at once.
            Dim mode As eDeviceHistoryMode = dv.HistoryMode
            ' Counts are read first so the points and segments queries run only when the range
            ' holds values or strings, and so the raw or reduced path can be chosen before reading
            ' any records.
            Dim cc As AlvoTra.HistoryDatabase.RangeCounts = HSDBHistory.GetRangeCounts(dvRef, startTs, endTs)
            Dim hasValues As Boolean = (cc.WithValue > 0)
            Dim hasStrings As Boolean = (cc.WithString > 0)

            Dim sb As New StringBuilder
            sb.Append("{")
            sb.Append("""ref"":" & dvRef.ToString(Database_Utils.P))
            sb.Append(",""name"":" & JsonConvert.ToString(DeviceName(dvRef)))
            sb.Append(",""mode"":" & CInt(mode).ToString(Database_Utils.P))
            sb.Append(",""discrete"":" & If(Status.HasDiscreteStates(dv), "true", "false"))
            sb.Append(",""sgkey"":" & JsonConvert.ToString(Status.StatusShapeKey(dv)))
            sb.Append(",""start"":" & startTs.ToString(Database_Utils.P))
            sb.Append(",""end"":" & endTs.ToString(Database_Utils.P))

            ' The path is chosen on Total, which includes records with no numeric value, so a
            ' range of many string-only changes can push the value points onto the reduced path.
            Dim totalCount As Long = cc.Total
            Dim distinct As New HashSet(Of Double)
            Dim outOfRange As Integer = 0
            sb.Append(",""points"":[")
            If (hasValues) Then
                Dim firstPt As Boolean = True
                If (totalCount > 0) AndAlso (totalCount <= maxPoints) Then
                    For Each rec As AlvoTra.HistoryRecord In HSDBHistory.GetRecords(dvRef, startTs, endTs)
                        ' Flag bit 1 marks an invalid record, the same bit the table and CSV show
                        ' as invalid. Invalid records are never filtered by the limit, while a
                        ' valid value the limit rejects is counted and skipped.
                        If (Not lim Is Nothing) AndAlso (rec.Value.HasValue) AndAlso ((rec.Flags And 1) = 0) AndAlso _
                                (Not lim.Accepts(rec.Value.Value)) Then
                            outOfRange += 1
                            Continue For
                        End If
                        ' Invalid records are written as [ts,null] to break the line, and records
                        ' with neither a value nor the flag, such as string-only changes, produce
                        ' no point.
                        If (rec.Value.HasValue) OrElse ((rec.Flags And 1) <> 0) Then
                            If (Not firstPt) Then sb.Append(",")
                            firstPt = False
                            sb.Append("[" & rec.Ts.ToString(Database_Utils.P) & ",")
                            If (rec.Value.HasValue) AndAlso ((rec.Flags And 1) = 0) Then
                                sb.Append(rec.Value.Value.ToString("R", Database_Utils.P))
                                ' Collection stops at 500 distinct values, and the labels step
                                ' below requires fewer than 500, so reaching 500 suppresses labels
                                ' entirely.
                                If (distinct.Count < 500) Then distinct.Add(rec.Value.Value)
                            Else
                                sb.Append("null")
                            End If
                            sb.Append("]")
                        End If
                    Next
                ElseIf (totalCount > 0) Then
                    ' Without a limit both bounds are Nothing; otherwise the limit's bounds go to
                    ' the series query, which receives outOfRange for its count.
                    Dim vMin As Double? = If(lim Is Nothing, CType(Nothing, Double?), lim.Min)
                    Dim vMax As Double? = If(lim Is Nothing, CType(Nothing, Double?), lim.Max)
                    For Each pt As AlvoTra.HistoryDatabase.ChartPoint In HSDBHistory.GetChartSeries(dvRef, startTs, endTs, Math.Max(1, maxPoints \ 4), vMin, vMax, outOfRange)
                        If (Not firstPt) Then sb.Append(",")
                        firstPt = False
                        sb.Append("[" & pt.Ts.ToString(Database_Utils.P) & ",")
                        If (pt.Value.HasValue) Then
                            sb.Append(pt.Value.Value.ToString("R", Database_Utils.P))
                            If (distinct.Count < 500) Then distinct.Add(pt.Value.Value)
                        Else
                            sb.Append("null")
                        End If
                        sb.Append("]")
                    Next
                End If
            End If
            sb.Append("]")

            sb.Append(",""segments"":[")
            Dim segsTruncated As Boolean = False
            If (hasStrings) Then
                ' Segments are fetched only when some record in the range carries a string;
                ' segsTruncated is passed to the query and reported at the end.
                Dim segs As List(Of AlvoTra.HistoryDatabase.StateSegment) = HSDBHistory.GetStateSegments(dvRef, startTs, endTs, maxSegs, segsTruncated)
                For k As Integer = 0 To segs.Count - 1
                    If (k > 0) Then sb.Append(",")
                    sb.Append("{""s"":" & segs(k).StartTs.ToString(Database_Utils.P))
                    sb.Append(",""e"":" & segs(k).EndTs.ToString(Database_Utils.P))
                    ' A segment with no label is written as an empty string rather than null.
                    sb.Append(",""l"":" & JsonConvert.ToString(If(segs(k).Label, "")) & "}")
                Next
            End If
            sb.Append("]")

            ' Map the distinct values plotted to statuses so the chart shows a device's
            ' labels.  Labels are resolved only when the distinct values are few.
            sb.Append(",""labels"":{")
            Dim firstL As Boolean = True
            ' Keys are the values formatted with "R" as JSON strings, since object keys must be
            ' strings, so 1 becomes "1"; values whose status is empty or missing get no entry.
            If (distinct.Count > 0) AndAlso (distinct.Count < 500) Then
                For Each d As Double In distinct
                    Dim st As String = Status.GetStatusForValue(dv, d)
                    If (Not String.IsNullOrEmpty(st)) Then
                        If (Not firstL) Then sb.Append(",")
                        firstL = False
                        sb.Append(JsonConvert.ToString(d.ToString("R", Database_Utils.P)) & ":" & JsonConvert.ToString(st))
                    End If
                Next
            End If
            sb.Append("}")

            ' Describe how much was recorded and how it was reduced to fit.  totalCount
            ' is the number of changes recorded in the range.
            sb.Append(",""rawCount"":" & totalCount.ToString(Database_Utils.P))
            ' With a non-zero total this is true exactly when the reduced series path was taken;
            ' an empty range reports false.
            sb.Append(",""downsampled"":" & If(totalCount > maxPoints, "true", "false"))
            sb.Append(",""segmentsTruncated"":" & If(segsTruncated, "true", "false"))
            sb.Append(",""outOfRange"":" & outOfRange.ToString(Database_Utils.P))
            sb.Append("}")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' page is clamped to 0 or more and pageSize to 1..1000, defaulting to 50; page 3 of size
        ''' 50 skips 150 records. A page large enough to overflow page*pageSize raises, and
        ''' HistoryData reports that as an internal error.
        ''' </summary>
        Private Function HistoryDataTable(ByRef dv As DeviceClass, dvRef As Integer, startTs As Long, endTs As Long, ByRef parts As NameValueCollection) As String
            ' Returns one page of raw history for the history page change table.
            Dim page As Integer = 0
            Integer.TryParse(parts("page"), page)
            If (page < 0) Then page = 0
            Dim pageSize As Integer = 0
            Integer.TryParse(parts("pagesize"), pageSize)
            If (pageSize <= 0) Then pageSize = 50
            If (pageSize > 1000) Then pageSize = 1000

            Dim cc As AlvoTra.HistoryDatabase.RangeCounts = HSDBHistory.GetRangeCounts(dvRef, startTs, endTs)
            ' total counts the whole range, not this page, so the client can work out how many
            ' pages exist.
            Dim total As Long = cc.Total
            Dim records As List(Of AlvoTra.HistoryRecord) = HSDBHistory.GetRecordsPage(dvRef, startTs, endTs, _
                page * pageSize, pageSize)

            Dim sb As New StringBuilder
            sb.Append("{""ref"":" & dvRef.ToString(Database_Utils.P))
            sb.Append(",""page"":" & page.ToString(Database_Utils.P))
            sb.Append(",""pagesize"":" & pageSize.ToString(Database_Utils.P))
            sb.Append(",""total"":" & total.ToString(Database_Utils.P))
            sb.Append(",""hasValue"":" & If(cc.WithValue > 0, "true", "false"))
            sb.Append(",""hasString"":" & If(cc.WithString > 0, "true", "false"))

            ' Unlike the chart, the table returns every row and only marks rejected values with
            ' "oor"; without vmin/vmax, FromParts yields the limit used and no rows are marked
            ' when it is Nothing.
            Dim lim As HistoryLimit = HistoryLimit.FromParts(parts("vmin"), parts("vmax"))

            sb.Append(",""rows"":[")
            For k As Integer = 0 To records.Count - 1
                If (k > 0) Then sb.Append(",")
                Dim rec As AlvoTra.HistoryRecord = records(k)
                sb.Append("{""ts"":" & rec.Ts.ToString(Database_Utils.P))
                ' ts carries the raw timestamp for a later delete request, while t is a readable
                ' form with milliseconds in a fixed pattern.
                sb.Append(",""t"":" & JsonConvert.ToString(Database_Utils.DateFromTs(rec.Ts).ToString("yyyy-MM-dd HH:mm:ss.fff", Database_Utils.P)))
                If (rec.Value.HasValue) Then
                    sb.Append(",""v"":" & rec.Value.Value.ToString("R", Database_Utils.P))
                    ' The status text is looked up for every row with a value, including rows
                    ' flagged invalid.
                    sb.Append(",""d"":" & JsonConvert.ToString(Status.GetStatusForValue(dv, rec.Value.Value)))
                Else
                    sb.Append(",""v"":null,""d"":null")
                End If
                If (rec.Str Is Nothing) Then
                    sb.Append(",""s"":null")
                Else
                    sb.Append(",""s"":" & JsonConvert.ToString(rec.Str))
                End If
                sb.Append(",""invalid"":" & If((rec.Flags And 1) <> 0, "true", "false"))
                ' The check mirrors the chart filter, so invalid rows are never marked; "oor" is
                ' only written when true, and its absence means the value was accepted or not
                ' checked.
                If (Not lim Is Nothing) AndAlso (rec.Value.HasValue) AndAlso ((rec.Flags And 1) = 0) AndAlso _
                        (Not lim.Accepts(rec.Value.Value)) Then
                    sb.Append(",""oor"":true")
                End If
                sb.Append("}")
            Next
            sb.Append("]}")

            Return sb.ToString
        End Function

        Private Function HistoryDataCsv(ByRef dv As DeviceClass, dvRef As Integer, startTs As Long, endTs As Long) As String
            ' Returns a device's recorded changes in a range as CSV text, in the
            ' settings of the current culture, for download to a spreadsheet.  It
            ' holds every change recorded in the range, up to a limit.
            Dim ci As CultureInfo = CultureInfo.CurrentCulture

            Dim cc As AlvoTra.HistoryDatabase.RangeCounts = HSDBHistory.GetRangeCounts(dvRef, startTs, endTs)
            ' The total is checked before any record is read. The refusal comes back as a JSON
            ' error object, with counts formatted for the culture, such as 300,000 against
            ' 250,000.
            If (cc.Total > HISTORY_CSV_MAX_ROWS) Then
                Return "{""error"":" & JsonConvert.ToString("This period holds " & cc.Total.ToString("N0", ci) & _
                    " changes, more than the " & HISTORY_CSV_MAX_ROWS.ToString("N0", ci) & " a download can contain. " & _
                    "Choose a shorter range and try again.") & "}"
            End If

            Dim hasValues As Boolean = (cc.WithValue > 0)
            Dim hasStrings As Boolean = (cc.WithString > 0)
            ' A range with neither kind still gets the Status and Value columns, so the file
            ' always has more than the Time column.
            If (Not hasValues) AndAlso (Not hasStrings) Then hasValues = True

            ' Separate the fields by the culture's list separator and write times in its
            ' date and time patterns, so a spreadsheet in that culture opens the file
            ' in columns.
            Dim sep As String = ci.TextInfo.ListSeparator
            ' A culture with no list separator falls back to a comma.
            If StringIsNullOrEmpty(sep) Then sep = ","
            Dim datePattern As String = ci.DateTimeFormat.ShortDatePattern & " " & ci.DateTimeFormat.LongTimePattern

            Dim sb As New StringBuilder
            Dim hdr As New List(Of String) From {"Time"}
            If (hasValues) Then
                hdr.Add("Status")
                hdr.Add("Value")
            End If
            If (hasStrings) Then hdr.Add("Status String")
            AppendCsvRow(sb, hdr, sep)

            For Each rec As AlvoTra.HistoryRecord In HSDBHistory.GetRecords(dvRef, startTs, endTs)
                Dim row As New List(Of String) From {Database_Utils.DateFromTs(rec.Ts).ToString(datePattern, ci)}
                If (hasValues) Then
                    ' The invalid flag takes precedence over any stored value, leaving the Value
                    ' column empty.
                    If ((rec.Flags And 1) <> 0) Then
                        row.Add("invalid")
                        row.Add("")
                    ElseIf (rec.Value.HasValue) Then
                        row.Add(Status.GetStatusForValue(dv, rec.Value.Value))
                        ' Values use the culture's decimal separator, so 21.5 becomes "21,5" in a
                        ' comma-decimal culture; if that comma were also the separator,
                        ' AppendCsvRow would quote the field.
                        row.Add(rec.Value.Value.ToString("R", ci))
                    Else
                        row.Add("")
                        row.Add("")
                    End If
                End If
                ' A null string becomes an empty field, so null and empty strings are not
                ' distinguished in the file.
                If (hasStrings) Then row.Add(If(rec.Str, ""))
                AppendCsvRow(sb, row, sep)
            Next

            Return sb.ToString
        End Function

        ''' <summary>
        ''' A field is wrapped in quotes with each inner quote doubled, so a"b becomes "a""b". Every
        ''' row, including the last, ends with CRLF.
        ''' </summary>
        Private Shared Sub AppendCsvRow(ByRef sb As StringBuilder, ByVal fields As List(Of String), ByVal sep As String)
            ' Appends one row to CSV text, quoting a field that holds the separator,
            ' quote, or line break.
            For k As Integer = 0 To fields.Count - 1
                If (k > 0) Then sb.Append(sep)
                ' A Nothing field is written as an empty field rather than failing on Contains.
                Dim f As String = If(fields(k), "")
                If (f.Contains(sep)) OrElse (f.Contains("""")) OrElse (f.Contains(vbCr)) OrElse (f.Contains(vbLf)) Then
                    f = """" & f.Replace("""", """""") & """"
                End If
                sb.Append(f)
            Next
            sb.Append(vbCrLf)
        End Sub

#End Region

    End Class
End Namespace
