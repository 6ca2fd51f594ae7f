Imports System.Data.SQLite
Imports HomeSeerAPI
Imports Scheduler
Imports SyvoNia.AlvoTra

Namespace SyvoNia
Partial Module Global_Utils

	'Routine is for web pages
	Public Function TextFileToString(ByVal fname As String, ByVal absolute As Boolean, ByVal ErrorCode As Integer, Optional ByVal UseCrLf As Boolean = False) As String

		Dim s As String = ""
		Dim x As Integer
		Dim dat As New Scheduler.Classes.clsString
		Dim line As String = ""
		Dim result As String = ""

		Try
			s = IIf(absolute, fname, gExePath & "\html\" & fname)

			If (IO.File.Exists(FixPath(s)) = False) Then
				Return ""
			End If
			' Only these four extensions are treated as encrypted scripts. Every other file is
			' served as plain text.
			Dim isScript As Boolean = IO.Path.GetExtension(FixPath(s)).ToUpper = ".VBH" OrElse IO.Path.GetExtension(FixPath(s)).ToUpper = ".JSH" OrElse IO.Path.GetExtension(FixPath(s)).ToUpper = ".ASH" OrElse IO.Path.GetExtension(FixPath(s)).ToUpper = ".VBEN"

			'Only script files need special attention.  All others look and behave just as before (no unicode encoding)
			'Original load defaulted to Unicode.  This was changing non standard ASCII characters (extended characters) to ? chars as they were converted
			'when read.  That is why a edit to one file in HS could cause another to change.

			'Test load using the default
			Dim FContents As String = ""
			If isScript = True Then

				Dim Bytes() As Byte = My.Computer.FileSystem.ReadAllBytes(FixPath(s))
				' Scripts are first decoded as UTF-16. Only HSENC2 content keeps that decoding.
				FContents = System.Text.Encoding.Unicode.GetChars(Bytes)
				' check next line to see if we didn't actually get ascii text
				If FContents IsNot Nothing AndAlso FContents.Length > 6 AndAlso
					   FContents.StartsWith("HSENC2") = False Then
					' Any other script text longer than 6 characters is decoded again as code page
					' 1252, so each byte maps to exactly one character and extended characters are
					' not turned into question marks.
					FContents = System.Text.Encoding.GetEncoding(1252).GetChars(Bytes)
				End If
			Else
				FContents = My.Computer.FileSystem.ReadAllText(FixPath(s), System.Text.Encoding.Default)
			End If

			If isScript = True Then

				' A script must start with ENC or HSENC2. Anything else is logged as not encrypted
				' and returns an empty string.
				If (FContents.StartsWith("ENC") Or FContents.StartsWith("HSENC2")) = True Then

					If FContents.StartsWith("ENC") Then
						' The 3-character ENC prefix is stripped and the rest is decrypted with
						' CRYPTO_PW. HSENC2 content is passed whole with an empty password.
						result = CryptoAPI.DecryptData(FContents.Substring(3), CRYPTO_PW, "", "")
					Else
						result = CryptoAPI.DecryptData(FContents, "", "", "")
					End If

					' Decrypted text of 2 characters or fewer is treated as a failed decryption.
					If (Len(result) > 2) Then
						' Lines are split on CR and any LF is dropped, so both CRLF and lone-CR
						' endings are normalised. For example, "a" CRLF "b" becomes "a" and "b",
						' each followed by the chosen terminator.
						Dim result_array() As String = Split(result, Chr(13))
						For x = 0 To UBound(result_array)
							line = Replace(result_array(x), Chr(10), "")
							If (UseCrLf = True) Then
								dat.Add(line & vbCrLf)
							Else
								dat.Add(line & Chr(10))
							End If
						Next
					Else
						GoTo err1
					End If
				Else
					GoTo err
				End If
			Else
				'Read file as ansi standard
				Dim result_array() As String = Split(FContents, vbCrLf)
				For x = 0 To UBound(result_array)
					If (UseCrLf = True) Then
						dat.Add(result_array(x) & vbCrLf)
					Else
						dat.Add(result_array(x) & Chr(10))
					End If
				Next
			End If

			ErrorCode = 200

			Return (dat.value)

		Catch e As Exception
			' On an exception the caller receives an HTTP-style 404 text as the content instead of
			' an empty string.
			If gWebSvrLogErrorsEnabled Then
				WriteMon("Web Server Error 404-1", "Cannot serve file: " & s)
			End If
			'Server error
			ErrorCode = 404
			TextFileToString = "HTTP/1.1 404 OK" & vbCrLf
			TextFileToString = TextFileToString & "Server: Domora" & vbCrLf & vbCrLf
			TextFileToString = TextFileToString & "<HTML>" & "<BR><i>Domora internal error</i><br>" & Err.Description & " File: " & fname & "</HTML>" & vbCrLf
		End Try
		Exit Function

' The err1 and err labels are reached only by GoTo from inside the Try. Both log the problem and
' return an empty string.
err1:
		WriteMon("Error", "Reading script: " & fname & " " & "Length of decrypted script is not valid at length of " & Convert.ToString(Len(result)))
		Return ""
err:
		WriteMon("Error", "Reading script: " & fname & " " & "Script does not appear to be encrypted properly.")
		Return ""
	End Function

	Public Sub WriteStartupLog(ByVal txt As String)
		Dim path As String = ""
		path = gExePath & "\Logs\Startup.log"

		' The first call of a run rotates the logs: Startup.log replaces Previous_Startup.log. The
		' flag is cleared before the attempt, so rotation is tried only once even if it fails.
		If gStartupLog Then
			gStartupLog = False

			If IO.File.Exists(FixPath(path)) Then
				Try
					If IO.File.Exists(FixPath(gExePath & "\Logs\Previous_Startup.log")) Then
						IO.File.Delete(FixPath(gExePath & "\Logs\Previous_Startup.log"))
					End If

					IO.File.Move(FixPath(path), FixPath(gExePath & "\Logs\Previous_Startup.log"))
				Catch e As Exception
					' Unable to get a minimize of previous startup log (probably locked) hopefully not a perminant lock.
				End Try

				' If the move failed, the old file is deleted so this run starts a fresh log.
				' Failures here are ignored.
				If IO.File.Exists(FixPath(path)) Then
					Try ' Delete extra stuff
						IO.File.Delete(FixPath(path))
					Catch e As Exception
						' Not going to fuss over anything at this point.
					End Try
				End If

			End If
		End If
		' Appends are serialised on loglock. The file is opened and closed for each entry, so
		' every line is on disk once the call returns.
		SyncLock loglock
			Try
				' File log each entry as event occurs, not at end of program.
				' Open file and seek to end of file.
				Using objWriter As IO.StreamWriter = IO.File.AppendText(FixPath(path))
					' Add to file Write method.
					objWriter.Write(txt)
					'clean up.
					objWriter.Close()
				End Using

			Catch e As Exception
				' After a write failure the general log is switched off.
				gLogEnabled = False
				WriteMon("Error", "Unable to access startup log file (Startup.log): " & e.Message)
			End Try
		End SyncLock
	End Sub
	''' <summary>
	''' Does nothing when there is no energy database. Exceptions are swallowed and only a False
	''' result is reported.
	''' </summary>
	Friend Sub VacuumEnergyDB()

		Try
			If HSDBEnergy Is Nothing Then Exit Sub

			'make sure the database file exists before accessing it
			If Not IO.File.Exists(HSDBEnergy.GetDB()) Then Exit Sub

			If Not HSDBEnergy.VacuumEnergyDB() Then WriteMon("Warning", "Maintenance (Vacuum) on the Energy database failed.")

		Catch ex As Exception

		End Try

	End Sub

	Friend Function DBLogNeedsPrune() As Boolean

		Try

			' A size limit of 0 means no limit. A missing or empty file (size below 1) also needs
			' no pruning.
			If gLogSizeMB = 0 Then Return False

			Dim size As Long = GetFileSize(HSDBLog.GetDB())

			If size < 1 Then Return False

			' The comparison is in MB as a double. With a 30 MB limit, 31,457,281 bytes (30.000001
			' MB) already needs pruning.
			If (size / (1024 * 1024)) <= gLogSizeMB Then Return False

		Catch ex As Exception
			' If the size cannot be read, pruning is requested anyway.
			Return True
		End Try

		Return True

	End Function
	Friend Function DBEnergyNeedsPrune() As Boolean

		If HSDBEnergy Is Nothing Then Return False

		If Not IO.File.Exists(HSDBEnergy.GetDB()) Then Return False

		If gEnergySizeMB = 0 Then Return False

		Try

			Dim size As Long = GetFileSize(HSDBEnergy.GetDB())

			If size < 1 Then Return False

			If (size / (1024 * 1024)) <= gEnergySizeMB Then Return False

		Catch ex As Exception
			Return True
		End Try

		Return True

	End Function
	Friend Sub PruneHSLog()

		'Delete all log entries older than x days.  As of 2.0.25.0, for mixed database, performance is best if an index is created on the logdate column.
		'Also, to prevent the log file from just growing without any way to control its size, we will also start deleting the oldest records (and then the next oldest, until the size limit is reached)
		'and, to save space, when the log is the ONLY thing using the database, perform a shrink to recover file space when old records are deleted.

		If In_PruneHSLog Then Exit Sub

		If HSDB Is Nothing Then Exit Sub

		If Not IO.File.Exists(HSDBLog.GetDB()) Then Exit Sub

		Dim sw As New Stopwatch
		sw.Start()

		Try
			fDEBUG_THREADPOOL("Prune HS log started...")

			In_PruneHSLog = True

			Dim StartDate As Date = Now.Subtract(New TimeSpan(gLogDaysToKeep, 0, 0, 0)) 'start here (logs are should be deleted from before this date)

			Dim size As Long = GetFileSize(HSDBLog.GetDB)
			' FirstSize is the full file size, including free pages. The later sizes exclude free
			' pages, so the vacuum test also counts space freed in earlier runs.
			Dim FirstSize As Double = size / (1024 * 1024) 'the current file size (in MB) before any entries are deleted (for comparison later per vacuum)

			'get the number of entries to be deleted per matching the date range and count return
			Dim Count As Integer = gLogSystem.GetDBLogDataMatchCount(StartDate)
			If Count > 0 Then
				'DELETE the entries

                If Not HSDBLog.DeleteLog(StartDate) Then
                    WriteMon("Log Error", Count.ToString & " failed to be deleted from the logging database - check the log for details or restart VALBEDEX to attempt to resolve this issue.")

                Else
                    ' Monitor messages are limited to about one per hour. LastLogPrune is only
                    ' updated at the end, so all messages of one run share the same hour check.
                    If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then
                        WriteMon("Log Maintenance", Count.ToString & " records, selected by date/time, were removed from the log database.")
                    End If
                End If
            End If

            'thjs may well be overkill, but someone may have the size set really large or delete any log size maintence
            size = HSDBLog.GetSizeWithoutFreePages()
            Dim tsize As Double = size / (1024 * 1024)
            If gLogSizeMB > 0 AndAlso tsize > gLogSizeMB Then

                'continue to delete day for day until the physical database size is under the max size set
                Dim TotalDeleted As Integer = 0
                Do
                    ' The cutoff moves forward in 1-hour steps while it is more than 2 hours old,
                    ' then in 5-minute steps. The loop stops once cutoff plus 5 minutes is no
                    ' longer before now. For example, a cutoff 3 days back takes about 70 hourly
                    ' steps, then 5-minute steps.
                    If StartDate.AddHours(1) >= Now.AddHours(-1) Then
                        If StartDate.AddMinutes(5) < Now Then
                            StartDate = StartDate.AddMinutes(5)
                        Else
                            Exit Do
                        End If
                    Else
                        StartDate = StartDate.AddHours(1)
                    End If

                    Count = gLogSystem.GetDBLogDataMatchCount(StartDate) 'oldest entry

                    TotalDeleted += Count

                    ' The size is only measured again after a step that found rows. Empty slices
                    ' just move the cutoff on.
                    If Count > 0 Then
                        If Not HSDBLog.DeleteLog(StartDate) Then
                            WriteMon("Log Error", Count.ToString & " failed to be deleted from the logging database - check the log for details or restart VALBEDEX to attempt to resolve this issue.")
                        End If

						size = HSDBLog.GetSizeWithoutFreePages()
						If size < 1 Then Exit Do

                        tsize = size / (1024 * 1024)

                        If tsize <= gLogSizeMB Then Exit Do

                    End If

                Loop

                If TotalDeleted > 0 Then
                    If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then
                        WriteMon("Log Maintenance", TotalDeleted.ToString & " additional records were removed from the log database")
                    End If

                End If

            End If

            'vacuum if needed - compare the before and after file sizes and perform the vacuum if > 5 (M) smaller
            If (FirstSize - tsize) > 5 Then

                'reclaim the space that deleted records may have left behind
                Try
                    HSDBLog.VacuumLogDB()
                Catch
                End Try
            End If

            ' The size is measured again from the file, so the report reflects any vacuum.
            size = GetFileSize(HSDBLog.GetDB())
            tsize = size / (1024 * 1024)

            If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then
                WriteMon("Log Info", "The log database is currently " & Math.Round(tsize, 2).ToString & "MB in size.")
            End If

            ' The warning allows 5 MB of overhead. A 50 MB limit warns only above 55 MB.
            If tsize > gLogSizeMB + 5 Then 'some overhead
                WriteMon("Log Warning", "Log database maintenance may be needed. (" & Convert.ToInt32(tsize).ToString & " >= " & gLogSizeMB.ToString & ")")
            End If

        Catch ex As Exception
            WriteMon("Log Error", "Exception pruning log database records: " & ex.Message)
            In_PruneHSLog = False
        End Try

        In_PruneHSLog = False

        If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then LastLogPrune = Now

        sw.Stop()
        fDEBUG_THREADPOOL("Prune HS log ended, elapsed time: " & sw.ElapsedMilliseconds.ToString & " milliseconds")

    End Sub

    Friend Function DBHistoryNeedsPrune() As Boolean

        If HSDBHistory Is Nothing Then Return False

        Try
            If Not gEnableHistory Then Return False

            'don't continue unless something is enabled to be removed
            If gHistoryDaysToKeep = 0 AndAlso gHistorySizeMB = 0 Then Return False

            If Not IO.File.Exists(HSDBHistory.GetDB()) Then Return False

            Dim size As Long = GetFileSize(HSDBHistory.GetDB())

            If size < 1 Then Return False

        Catch ex As Exception
            Return True
        End Try

        Return True

    End Function

    Friend Sub PruneHistoryDatabase()

        'Delete all history entries older than x days.  As of 2.0.25.0, an index is created on the logdate column.
        'Also, to prevent the history db from growing to big, delete older entries until it is under the max size set

        If In_PruneHistory Then Exit Sub

        If HSDBHistory Is Nothing Then Exit Sub

        If Not IO.File.Exists(HSDBHistory.GetDB()) Then Exit Sub

		Dim sw As New Stopwatch
		sw.Start()

		Dim plevel As Boolean = False  'true to show info in mon
		' plevel is decided once at the start, so the monitor messages of one run are either all
		' shown or all hidden.
		If (Now.Subtract(LastHistoryPrune).TotalMinutes > 59) Then plevel = True

		Try

			fDEBUG_THREADPOOL("Prune history database started...")

			In_PruneHistory = True

			'get the starting size of the database
			Dim size As Long = GetFileSize(HSDBHistory.GetDB)
			Dim FirstSize As Double = size / (1024 * 1024)

			Dim tsize As Double = FirstSize

			'clean up per-device retention
			Dim devicesWithCustomRetention As New List(Of Integer)
			Try
				For Each devid As Integer In HSDBHistory.GetDistinctRefs

					'device may no longer exist
					Dim dv = GetDeviceByRef(devid)
					' History rows of devices that no longer exist are deleted entirely.
					If dv Is Nothing Then
						HSDBHistory.DeleteHistory(devid)
						Continue For
					End If

					Dim retention As Integer = dv.HistoryDaysToKeep

					' A negative retention means the device follows the global days setting. A
					' value of 0 keeps its history from both day rules, but the size limit below
					' still applies to it.
					If retention < 0 Then
						devicesWithCustomRetention.Add(devid)
						Continue For
					ElseIf retention = 0 Then
						Continue For
					End If

					' A positive retention deletes that device's rows older than that many days.
					HSDBHistory.DeleteOlderThan(devid, TsFromDate(Now.Subtract(New TimeSpan(retention, 0, 0, 0))))

				Next
			Catch ex As Exception
				' A failure here is logged and the global and size rules still run.
				WriteMon("History Error", "Exception applying per-device history retention: " & ex.Message)

			End Try

			'All devices specified by number of days to keep
			Dim StartDate = DateTime.MinValue
			' With gHistoryDaysToKeep at 0, StartDate stays at MinValue, which tells the size step
			' to start from the oldest row.
			If gHistoryDaysToKeep > 0 Then
				StartDate = Now.Subtract(New TimeSpan(gHistoryDaysToKeep, 0, 0, 0)) 'start here (rows should be deleted from before this date)

				Dim tsStart As Long = TsFromDate(StartDate)

				For Each d As Integer In devicesWithCustomRetention
					HSDBHistory.DeleteOlderThan(d, tsStart)
				Next
			End If

			'SIZE MAINTENANCE ************************************************************************************************************
			'Delete oldest entries until size is < than the set limit
			If gHistorySizeMB > 0 Then

				'get sz of db
				size = HSDBHistory.GetSizeWithoutFreePages()
				If size > 0 Then
					tsize = size / (1024 * 1024)
				End If

				If tsize > gHistorySizeMB Then

					'there are more entries than allowed

					'get the date of the next oldest entry after the one used for the min date range value
					If StartDate = DateTime.MinValue Then
						StartDate = DateFromTs(HSDBHistory.GetOldestTimestamp(0)) 'get the oldest entry
						' If no oldest timestamp is found, the walk starts 10 years back.
						If StartDate = DateTime.MinValue Then StartDate = Now.AddYears(-10)
					End If

					' This uses the same 1-hour then 5-minute stepping as the log prune. It
					' deletes rows of all devices and stops when a delete reports failure or the
					' size fits.
					Do
						If StartDate.AddHours(1) >= Now.AddHours(-1) Then
							If StartDate.AddMinutes(5) < Now Then
								StartDate = StartDate.AddMinutes(5)
							Else
								Exit Do
							End If
						Else
							StartDate = StartDate.AddHours(1)
						End If

						If Not HSDBHistory.DeleteOlderThan(TsFromDate(StartDate)) Then Exit Do

						size = HSDBHistory.GetSizeWithoutFreePages()

						If size < 1 Then Exit Do

						tsize = size / (1024 * 1024)

					Loop Until tsize <= gHistorySizeMB

					If plevel Then WriteMon("History Maintenance", "History records were removed to bring the database under the " & gHistorySizeMB.ToString & "MB size limit.")

				End If
			End If

			'vacuum if needed - compare the before and after file sizes and perform the vacuum if > 5 (M) smaller
			If (FirstSize - tsize) > 5 Then
                'reclaim the space that deleted records may have left behind
                Try
                    HSDBHistory.VacuumDB()
                Catch
                End Try

            End If

            'also, since the DB is always in WAL mode, truncate the checkpoint even if not vacuumed
            Try
                HSDBHistory.CheckpointWAL()
            Catch
            End Try

            'verify new database size
            size = GetFileSize(HSDBHistory.GetDB)
            tsize = size / (1024 * 1024)

            If plevel Then WriteMon("History Info", "The device history database is currently " & Math.Round(tsize, 2).ToString & "MB in size.")

        Catch ex As Exception
            WriteMon("History Error", "Exception pruning device history records: " & ex.Message)
        Finally
            In_PruneHistory = False
        End Try

        If plevel Then
            LastHistoryPrune = Now
        End If

        sw.Stop()
        fDEBUG_THREADPOOL("Prune history database ended, elapsed time: " & sw.ElapsedMilliseconds.ToString & " milliseconds")

    End Sub

    Friend Sub PruneEnergyDatabase()

        'Delete all energy log entries older than x days
        'To prevent the log file from just growing without any way to control its size, we delete the oldest records when the file is too big (until the size limit is reached)

        If In_PruneEnergyLog Then Exit Sub

        ' An energy size limit of 0 disables all energy pruning.
        If gEnergySizeMB = 0 Then Exit Sub

        If HSDBEnergy Is Nothing Then Exit Sub

        If Not IO.File.Exists(HSDBEnergy.GetDB()) Then Exit Sub

        Try

            If HSDBEnergy Is Nothing Then
                LastEnergyPrune = Now
                Exit Sub
            End If

            In_PruneEnergyLog = True

            'get the current file size and size (in MB)
            Dim DeletedRows As Integer 'holds the count of rows deleted per call
            Dim TotalDeleted As Integer 'accumulates count of rows deleted
            Dim Size As Long
            Dim OldSize As Long
            Dim tsize As Double
            Dim vacuumed As Boolean = False

            Size = GetFileSize(HSDBEnergy.GetDB)
            ' The done label clears the running flag and updates the hourly message time.
            If Size < 1 Then GoTo done

            tsize = Size / (1024 * 1024)
            If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then
                WriteMon("Energy DB", "The Energy log database is currently " & Math.Round(tsize, 2).ToString & "MB in size.")
            End If

            If tsize <= gEnergySizeMB Then GoTo done

            'We have to prune
            'do one last fast index compress
            CompactEnergyDatabase()

            'get the file size after the compact all
            Size = GetFileSize(HSDBEnergy.GetDB)
            If Size < 1 Then GoTo done

            tsize = Size / (1024 * 1024)
            If tsize <= gEnergySizeMB Then GoTo done

            Dim LastRec As HomeSeerAPI.EnergyAPIModule.EnergyData = HSDBEnergy.GetEnergyLast()
            If LastRec Is Nothing Then GoTo done

            ' Deletion starts one hour after Amount_End of the record from GetEnergyLast. Each
            ' pass moves one hour forward until it reaches now.
            Dim NextPruneDate As DateTime = LastRec.Amount_End

            Do
                NextPruneDate = NextPruneDate.AddHours(1)
                If NextPruneDate >= Now Then Exit Do 'reached the last energy log entry added

                'delete one hour time slice SQL
                DeletedRows = HSDBEnergy.DeleteEnergyDetail(NextPruneDate)
                TotalDeleted += DeletedRows

                If DeletedRows > 0 Then
                    vacuumed = False

                    'get the current file size after the delete
                    OldSize = Size

                    Size = GetFileSize(HSDBEnergy.GetDB)
                    If Size < 1 Then Exit Do

                    tsize = Size / (1024 * 1024)

                    ' SQLite reuses freed pages instead of shrinking the file. When a delete does
                    ' not make the file smaller, a vacuum is run to release the space.
                    If OldSize <= Size Then
                        If vacuumed Then
                            Exit Do 'quit if vaccuum has been called (written out to disk), but the file still not smaller
                        Else
                            vacuumed = True
                            Try
                                HSDBEnergy.VacuumEnergyDB()
                            Catch

                            End Try
                        End If
                    End If

                    ' This tsize was measured before any vacuum in this pass. The next pass
                    ' measures the file again.
                    If tsize <= gEnergySizeMB Then Exit Do 'we are done

                End If

            Loop

            'check whether enough records were deleted to bring the db size within range
            If tsize > gEnergySizeMB Then WriteMon("Energy DB Warning", "Energy database maintenance may be needed. (" & Convert.ToInt32(tsize).ToString & " >= " & gEnergySizeMB.ToString & ")")

            'were any removed?
            If TotalDeleted > 0 Then
                ' The removal message is limited to about once per hour and reports the size
                ' measured again.
                If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then
                    'but only log a message if an hour has passed or this is the first deletion
                    Size = GetFileSize(HSDBEnergy.GetDB)
                    If Size > 0 Then tsize = Size / (1024 * 1024)

                    WriteMon("Energy DB Maintenance", TotalDeleted.ToString & " additional records were removed from the energy database to reduce its size to " & Math.Round(tsize, 2).ToString & "MB.")
                End If
            End If

        Catch ex As Exception
            WriteMon("Energy DB Error", "Exception pruning energy database records: " & ex.Message)
            In_PruneEnergyLog = False
        End Try

done:
        In_PruneEnergyLog = False
        If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then LastEnergyPrune = Now

	End Sub
	Friend Sub CompactEnergyDatabase()

		' Does nothing when there is no energy database file.
		If (HSDBEnergy IsNot Nothing AndAlso IO.File.Exists(HSDBEnergy.GetDB())) Then
			Try
				Try
					HSDBEnergy.Compact_Energy_Data()
				Catch
				End Try

			Catch ex As Exception
				WriteMon("Energy DB Error", "Exception compacting energy database records: " & ex.Message)
				In_PruneEnergyLog = False
			End Try
		End If

	End Sub

	' **********************************************************************************************
	'  Routine to check if reguested Debug output
	' **********************************************************************************************

	Public Sub fDEBUG_THREADPOOL(ByVal txt As String)
		' gDebug is a bit set, so each category is tested on its own and several can be active at
		' once. Monitor output is prefixed with a 12-hour time such as 03:07:45:1234.
		If ((gDebug And DebugCode.THREADPOOL) = DebugCode.THREADPOOL) Then
			WriteMon("THREADPOOL DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt)
		End If
	End Sub

	Public Sub fDEBUG_SCRIPTS(ByVal txt As String)
		If ((gDebug And DebugCode.SCRIPTS) = DebugCode.SCRIPTS) Then
			' This category goes to the debug log, tagged with its code, instead of the monitor.
			WriteDebugLog(txt, DebugCode.SCRIPTS)
		End If
	End Sub
	Public Sub fDEBUG_EVENTS(ByVal txt As String)
		If ((gDebug And DebugCode.EVENTS) = DebugCode.EVENTS) Then
			WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt)
		End If
	End Sub

	Public Sub fDEBUG_EMAIL(ByVal txt As String)
		If ((gDebug And DebugCode.EMAIL) = DebugCode.EMAIL) Then
			WriteMon("EMAIL DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt)
		End If
	End Sub

	Public Sub fDEBUG_CONDITIONS(ByVal txt As String)
		If ((gDebug And DebugCode.CONDITIONS) = DebugCode.CONDITIONS) Then
			WriteDebugLog(txt, DebugCode.CONDITIONS)
		End If
	End Sub

	Public Sub fDEBUG_STATUS_CHANGE(ByVal txt As String)

		If ((gDebug And DebugCode.STATUS_CHANGES) = DebugCode.STATUS_CHANGES) Then
			WriteMon("STATUS DEBUG", Format(Now, "hh:mm:ss:ffff") & ": " & txt)
		End If

	End Sub

	Public Sub fDEBUG_TRACE(ByVal txt As String)

		If ((gDebug And DebugCode.TRACE) = DebugCode.TRACE) Then

			WriteDebugLog(txt, DebugCode.TRACE)

		End If

	End Sub
	Public Sub fDEBUG_PI_CALLS(ByVal txt As String)
		If ((gDebug And DebugCode.PLUGINS) = DebugCode.PLUGINS) Then
			WriteDebugLog(txt, DebugCode.PLUGINS)
		End If
	End Sub
	Public Sub fDEBUG_DATABASE(ByVal txt As String)
		If ((gDebug And DebugCode.DATABASE) = DebugCode.DATABASE) Then
			WriteDebugLog(txt, DebugCode.DATABASE)
		End If
	End Sub
	Public Sub fDEBUG_SERVER(ByVal txt As String)
		If ((gDebug And DebugCode.SERVER) = DebugCode.SERVER) Then
			WriteDebugLog(txt, DebugCode.SERVER)
		End If
	End Sub
	Public Sub fDEBUG_VR(ByVal txt As String)
		If ((gDebug And DebugCode.VR) = DebugCode.VR) Then
			WriteDebugLog(txt, DebugCode.VR)
		End If
	End Sub

End Module
End Namespace
