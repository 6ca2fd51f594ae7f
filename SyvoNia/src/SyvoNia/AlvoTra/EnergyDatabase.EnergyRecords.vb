' Reads and writes device energy metadata in the SQLite table Energy, and measurement rows in
' EnergyData. Each database call takes DBLock, opens its own connection through
' GetConnectionADODB, and closes and disposes it in Finally, so no connection is shared between
' calls. AddUpdateEnergy asks EnergyExistsInDB whether a row exists, then passes the record to
' AddEnergyRecord or UpdateEnergyRecord. AddDataRecords writes a batch of measurements in one
' transaction. When gEnergySizeMB is 0, the write paths skip the database and still report
' success. The readers return Nothing, not an empty list, when they find no rows or the read
' fails.
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports Scheduler
Imports System.Text

Namespace SyvoNia.AlvoTra
Partial Class EnergyDatabase

	''' <summary>
	''' Columns are matched by lower-cased name, so column order does not matter and unknown columns
	''' are ignored. The result is Nothing when the connection is unavailable, the table is empty,
	''' or any exception occurs, so callers must check for Nothing as well as for an empty list.
	''' </summary>
	Public Function GetAllEnergy() As List(Of EnergyMod.Energy)

		Dim EnergyRec As New EnergyMod.Energy
		Dim I As Integer
		Dim cn As SQLiteConnection = Nothing
		Dim cmd As SQLiteCommand = Nothing
		Dim r As SQLiteDataReader = Nothing

		Dim retEnergy As New List(Of EnergyMod.Energy)

		' The lock is held across opening the connection, reading and closing, so no other DBLock
		' user can touch the database in between.
		SyncLock (DBLock)
			cn = GetConnectionADODB(DBOpenMode.Read)
			If cn Is Nothing Then
				Return Nothing
			End If

			Try
				cmd = cn.CreateCommand
				cmd.CommandText = "SELECT * FROM [Energy]"
				r = cmd.ExecuteReader()
				If r.HasRows = True Then
					Do While r.Read()

						For I = 0 To r.FieldCount - 1

							Select Case r.GetName(I).ToLower
								Case "dvref"
									ReadDB(EnergyRec.dvRef, r, I)
								Case "name"
									ReadDB(EnergyRec.Name, r, I)
								Case "location"
									ReadDB(EnergyRec.Location, r, I)
								Case "location2"
									ReadDB(EnergyRec.Location2, r, I)
								Case "dateadded"
									ReadDB(EnergyRec.DateAdded, r, I)
								' EnergyType is read into an Integer first and then assigned,
								' which converts the stored number to the property's type.
								Case "energytype"
									Dim tmp As Integer
									ReadDB(tmp, r, I)
									EnergyRec.EnergyType = tmp
								Case Else
							End Select

						Next

						' The list keeps a reference to EnergyRec, so a new instance is needed for
						' the next row; otherwise every entry would be the same object holding the
						' last row's values.
						retEnergy.Add(EnergyRec)

						EnergyRec = New EnergyMod.Energy
					Loop
					r.Close()
					Return retEnergy
				Else
					' nothing found
					r.Close()
					Return Nothing
				End If
			Catch ex As Exception
				WriteMon("Error", "Failed to retrieve ALL Energy records: " + ex.Message)
				Return Nothing
			Finally
				' Finally also runs after the Return statements above, so the connection is
				' released on every path.
				cmd.Dispose()
				cn.Close()
				cn.Dispose()
			End Try

		End SyncLock

	End Function

	''' <summary>
	''' Builds a single record for the given device reference with the same column mapping as
	''' GetAllEnergy; LIMIT 1 means the loop runs at most once. Returns Nothing when there is no row
	''' or the read fails.
	''' </summary>
	Public Function GetEnergy_Ref(ByVal dvRef As Integer) As EnergyMod.Energy

		Dim EnergyRec As New EnergyMod.Energy
		Dim I As Integer
		Dim cn As SQLiteConnection = Nothing
		Dim cmd As SQLiteCommand = Nothing
		Dim r As SQLiteDataReader = Nothing

		SyncLock (DBLock)
			cn = GetConnectionADODB(DBOpenMode.Read)
			If cn Is Nothing Then
				Return Nothing
			End If

			Try
				cmd = cn.CreateCommand
				cmd.CommandText = "SELECT * FROM [Energy] WHERE [dvRef] = " & dvRef.ToString(P) & " LIMIT 1"
				r = cmd.ExecuteReader()
				If r.HasRows = True Then
					Do While r.Read()

						For I = 0 To r.FieldCount - 1

							Select Case r.GetName(I).ToLower
								Case "dvref"
									ReadDB(EnergyRec.dvRef, r, I)
								Case "name"
									ReadDB(EnergyRec.Name, r, I)
								Case "location"
									ReadDB(EnergyRec.Location, r, I)
								Case "location2"
									ReadDB(EnergyRec.Location2, r, I)
								Case "dateadded"
									ReadDB(EnergyRec.DateAdded, r, I)
								Case "energytype"
									Dim tmp As Integer
									ReadDB(tmp, r, I)
									EnergyRec.EnergyType = tmp
								Case Else
							End Select

						Next
					Loop
					r.Close()
					Return EnergyRec
				Else
					' no energy exists
					r.Close()
					Return Nothing
				End If
			Catch ex As Exception
				WriteMon("Error", "Failed to retrieve Energy record for device with reference ID=" & _
				  dvRef.ToString & " : " & ex.Message)
				Return Nothing
			Finally
				cmd.Dispose()
				cn.Close()
				cn.Dispose()
			End Try

		End SyncLock

	End Function

	''' <summary>
	''' Returns the distinct device references that have rows in EnergyData, optionally limited to a
	''' time window, or Nothing when there are none or the query fails.
	''' </summary>
	Public Function GetEnergy_Refs(Optional ByVal StartDate As String = "", Optional ByVal EndDate As String = "") As List(Of Integer)

		Dim cn As SQLiteConnection = Nothing
		Dim cmd As SQLiteCommand = Nothing
		Dim r As SQLiteDataReader = Nothing
		Dim criteria As String = ""
		Dim ret As List(Of Integer) = Nothing

		' EndDate is applied only when StartDate is given. Both bounds are strict, so rows
		' starting exactly at StartDate or ending exactly at EndDate are excluded. CDate runs
		' outside the Try, so an unparsable date string throws to the caller.
		If StartDate <> "" Then
			' The dates are compared as text. In the invariant yyyy-MM-dd HH:mm:ss form, text
			' order matches time order.
			criteria = " WHERE [Amount_Start] > '" & CDate(StartDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
			If EndDate <> "" Then
				criteria &= " AND [Amount_End] < '" & CDate(EndDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
			End If
		End If

		cn = GetConnectionADODB(DBOpenMode.Read)
		If cn Is Nothing Then Return Nothing

		SyncLock DBLock

			Try
				' SELECT Distinct(dvRef) FROM [EnergyData] WHERE [Amount_Start] > '2024-01-01 00:00:00' AND [Amount_End] < '2024-09-10 23:59:59'

				cmd = cn.CreateCommand
				cmd.CommandText = "SELECT Distinct(dvRef) FROM [EnergyData]" & criteria
				r = cmd.ExecuteReader()
				If r.HasRows Then
					' The list is created only when rows exist, so ret stays Nothing for an empty
					' result or an error.
					ret = New List(Of Integer)

					Do While r.Read()
						ret.Add(CInt(r("dvRef")))
					Loop

					r.Close()

				Else
					r.Close()
				End If

			Catch ex As Exception
				WriteMon("Error", "Failed to retrieve EnergyData Ref IDs : " & ex.Message)
			Finally
				cmd.Dispose()
				cn.Close()
				cn.Dispose()
			End Try
		End SyncLock

		Return ret

	End Function

	''' <summary>
	''' Returns True without writing when the energy database is sized to 0. Any failure to
	''' determine whether the row exists returns False, so nothing is inserted or updated on an
	''' unknown state.
	''' </summary>
	Public Function AddUpdateEnergy(ByRef E As EnergyMod.Energy) As Boolean

		If E Is Nothing Then Return False
		If gEnergySizeMB = 0 Then
			fDEBUG_DATABASE("AddUpdateEnergy called for dvRef=" & E.dvRef.ToString & ", but the energy database size is set to 0 by the user - nothing to do.")
			Return True
		End If

		fDEBUG_DATABASE("AddUpdateEnergy called with dvRef=" & E.dvRef.ToString)

		Dim RetCode As enumExistsDB
		Try
			' An exception here is mapped to Error_Occurred, which falls into the final Else
			' branch.
			RetCode = EnergyExistsInDB(E.dvRef)
		Catch ex As Exception
			RetCode = enumExistsDB.Error_Occurred
		End Try

		If RetCode = enumExistsDB.No Then
			fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef.ToString & ") CALLING ADD")
			Return AddEnergyRecord(E)
		ElseIf RetCode = enumExistsDB.Yes Then
			fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef.ToString & ") CALLING UPDATE")
			Return UpdateEnergyRecord(E)
		Else
			fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef.ToString & ") ERROR GETTING STATUS OF ENERGY RECORD IN THE DATABASE")
			Return False
		End If

	End Function

	''' <summary>
	''' The answer has three states, so a failed query is not mistaken for a missing row. Mistaking
	''' it that way would lead AddUpdateEnergy to insert a row that may already exist.
	''' </summary>
	Public Function EnergyExistsInDB(ref As Integer) As enumExistsDB

		fDEBUG_DATABASE("EnergyExistsInDB(Ref=" & ref.ToString & ")")
		Dim cn As SQLiteConnection = Nothing
		Dim cmd As SQLiteCommand = Nothing
		Dim r As SQLiteDataReader = Nothing

		SyncLock (DBLock)
			cn = GetConnectionADODB(DBOpenMode.Read)
			If cn Is Nothing Then
				Return enumExistsDB.Error_Occurred
			End If

			Try

				cmd = cn.CreateCommand
				cmd.CommandText = "SELECT * from Energy WHERE dvRef = " & ref.ToString(P) & " LIMIT 1"
				r = cmd.ExecuteReader()
				If r.HasRows = True Then
					r.Close()
					Return enumExistsDB.Yes
				Else
					r.Close()
					Return enumExistsDB.No
				End If

			Catch ex As Exception
				fDEBUG_DATABASE("Exception in EnergyExistsInDB (Ref=" & ref.ToString & "): " & ex.Message)
				Return enumExistsDB.Error_Occurred
			Finally
				cmd.Dispose()
				cn.Close()
				cn.Dispose()
			End Try

		End SyncLock

	End Function

	''' <summary>
	''' Inserts the device's Energy row. When the device has a parent, it also inserts a row for the
	''' parent with type 98, ParentRef 0 and DateAdded set to the current time. The parent insert
	''' uses INSERT OR IGNORE, so an existing parent row is left unchanged.
	''' </summary>
	Private Function AddEnergyRecord(ByRef E As EnergyMod.Energy) As Boolean

		If E Is Nothing Then Return False

		If gEnergySizeMB = 0 Then
			fDEBUG_DATABASE("AddEnergyRecord for device " & DeviceName(E.dvRef) & ", but the energy database is disabled by the user.")
			Return True
		End If

		fDEBUG_DATABASE("AddEnergyRecord for device " & DeviceName(E.dvRef))
		Dim cn As SQLiteConnection = Nothing
		Dim cmd As SQLiteCommand = Nothing

		' The parent lookup happens before the lock is taken. ParentRef stays "0" when there is no
		' parent, which skips the second insert.
		Dim dvParent As Classes.DeviceClass = GetDeviceByRef(E.dvRef).HSGetParent
		Dim ParentRef As String = "0"
		If dvParent IsNot Nothing Then ParentRef = dvParent.Ref(Nothing)

		SyncLock (DBLock)
			cn = GetConnectionADODB(DBOpenMode.ReadWrite)
			If cn Is Nothing Then Return False

			Dim tr As SQLiteTransaction = Nothing
			Dim strSQL As String = ""

			Try

				cmd = cn.CreateCommand

				Dim t As String = ""
				t = "INSERT INTO [Energy] ("
				t &= "[dvRef],"
				t &= "[Name],"
				t &= "[Location],"
				t &= "[Location2],"
				t &= "[DateAdded],"
				t &= "[EnergyType],"
				t &= "[ParentRef]"
				t &= ") VALUES ("
				Dim sb As New Text.StringBuilder
				sb.Append(t)
				sb.Append(E.dvRef.ToString(P) & ",")
				sb.Append(DBTextQ(E.Name) & ",")
				sb.Append(DBTextQ(E.Location) & ",")
				sb.Append(DBTextQ(E.Location2) & ",")
				sb.Append(DBDateQ(E.DateAdded) & ",")
				Dim lNum As Integer = CInt(E.EnergyType)
				sb.Append(lNum.ToString(P) & ",")
				sb.Append(ParentRef)
				sb.Append(");")
				strSQL = sb.ToString
				cmd.CommandText = strSQL
				cmd.ExecuteNonQuery()

				' ParentRef is text, so it is converted to a number to test it. "0" (no parent)
				' skips this block.
				If CDbl(ParentRef) > 0 Then
					' energy device - when added through API
					' create enery device child - REAL

					t = "INSERT OR IGNORE INTO [Energy] ("
					t &= "[dvRef],"
					t &= "[Name],"
					t &= "[Location],"
					t &= "[Location2],"
					t &= "[DateAdded],"
					t &= "[EnergyType],"
					t &= "[ParentRef]"
					t &= ") VALUES ("
					Dim sb2 As New Text.StringBuilder
					sb2.Append(t)
					sb2.Append(dvParent.Ref(Nothing) & ",")
					sb2.Append(DBTextQ(dvParent.Name(Nothing)) & ",")
					sb2.Append(DBTextQ(dvParent.Location(Nothing)) & ",")
					sb2.Append(DBTextQ(dvParent.Location2(Nothing)) & ",")
					sb2.Append(DBDateQ(Now) & ",")
					sb2.Append(CInt(98).ToString(P) & ",")
					sb2.Append("0")
					sb2.Append(") ;")
					' The second statement runs on a fresh command from the same connection.
					cmd.Dispose()
					cmd = cn.CreateCommand
					strSQL = sb2.ToString
					cmd.CommandText = strSQL
					cmd.ExecuteNonQuery()

				End If

				Return True

			Catch SQLexc As SQLiteException
				' The logged message includes the SQL text that failed, so the bad values can be
				' seen in the log.
				WriteMon("Error", "SQL Exception adding energy record to the ENERGY database(" & Erl() & "): " & SQLexc.Message & ", Code=" & SQLexc.ErrorCode.ToString & " SQL=" & strSQL)
				Return False
			Catch ex As Exception
				WriteMon("Error", "Exception adding energy record to the ENERGY database(" & Erl() & "): " & ex.Message & " SQL=" & strSQL)
				Return False
			Finally
				If tr IsNot Nothing Then tr.Dispose()
				cmd.Dispose()
				cn.Close()
				cn.Dispose()
			End Try

		End SyncLock

	End Function

	''' <summary>
	''' Inserts a batch of EnergyData rows. An empty list, a paused system or a disabled database
	''' returns True without writing, while a null list returns False. The configured rate (default
	''' .13) is read first and used for entries whose Rate is unset.
	''' </summary>
	Friend Function AddDataRecords(ByRef colEntries As List(Of EnergyAPIModule.EnergyData)) As Boolean

		Dim Rate As Double = Convert.ToDouble(GetConfigSetting("", "Settings", "gEnergyRatekwh", ToDouble(".13")))

		If colEntries Is Nothing Then Return False
		If colEntries.Count = 0 Then Return True
		If gPauseSystem Then Return True

		If gEnergySizeMB = 0 Then
			fDEBUG_DATABASE("AddDataRecords to the Energy Database, but the energy database is disabled by the user, nothing to do.")
			Return True
		End If

		fDEBUG_DATABASE("AddDataRecords for the Energy Database, collection count = " & colEntries.Count.ToString)

		Dim cn As SQLiteConnection = Nothing
		Dim cmd As SQLiteCommand = Nothing
		Dim trc As SQLiteTransaction = Nothing
		Dim Duration As TimeSpan

		SyncLock (DBLock)
			cn = GetConnectionADODB(DBOpenMode.ReadWrite)
			If cn Is Nothing Then Return False

			Dim strSQL As String = ""

			Try

				cmd = cn.CreateCommand
				' All inserts share one transaction. If any insert throws, Commit is never
				' reached, and disposing the uncommitted transaction in Finally rolls back the
				' whole batch.
				trc = cn.BeginTransaction

				' sb holds the column list and VALUES prefix that every row reuses; only the
				' values differ per entry.
				Dim sb As String = ""
				Dim sbf As String = ""
				sb = "INSERT INTO [EnergyData] ("
				sb &= "[dvRef],"
				sb &= "[Direction],"
				sb &= "[Amount],"
				sb &= "[Amount_Start],"
				sb &= "[Amount_End],"
				sb &= "[Duration],"
				sb &= "[Rate],"
				sb &= "[UserCode]"
				sb &= ") VALUES ("

				For Each E As EnergyAPIModule.EnergyData In colEntries

					' Null entries are skipped without failing the batch.
					If E IsNot Nothing Then
						' calculate Duration seconds if not set
						If E.Duration = 0 Then
							Try
								' Duration is derived only when both times are set and neither is
								' MaxValue. For example, a start at 10:00:00 and an end at
								' 10:15:30 give 930 seconds. Any exception leaves Duration at 0.
								If E.Amount_Start <> Nothing AndAlso E.Amount_Start <> DateTime.MaxValue AndAlso E.Amount_End <> Nothing AndAlso E.Amount_End <> DateTime.MaxValue Then
									Duration = E.Amount_End.Subtract(E.Amount_Start)
									E.Duration = CLng(Duration.TotalSeconds)
								End If
							Catch ex As Exception

							End Try
						End If

						Dim sb2 As New Text.StringBuilder
						sb2.Append(sb)
						sb2.Append(E.dvRef.ToString(P) & ",")
						sb2.Append(CInt(E.Direction).ToString(P) & ",")
						sb2.Append(E.Amount.ToString(P) & ",")
						sb2.Append(DBDateQ(E.Amount_Start) & ",")
						sb2.Append(DBDateQ(E.Amount_End) & ",")
						sb2.Append(E.Duration.ToString(P) & ",")
						' A Rate of 1.0 or 0 counts as unset and is replaced by the configured
						' rate. This also changes the caller's entry object.
						If E.Rate = 1.0F Or E.Rate = 0 Then E.Rate = CSng(Rate)
						' hotfix for translations - NumberFormat = "#,##0.0#####"
						sbf = E.Rate.ToString(P)
						' In cultures that use a decimal comma, the rate text can contain a comma
						' that would split the VALUES list. Replacing it turns "0,13" into "0.13".
						sb2.Append(sbf.Replace(",", ".") & ",")
						sb2.Append(E.UserCode.ToString(P))
						sb2.Append(");")
						strSQL = sb2.ToString
						cmd.CommandText = strSQL
						cmd.ExecuteNonQuery()
					End If

				Next

				trc.Commit()

				Return True

			Catch SQLexc As SQLiteException
				WriteMon("Error", "SQL Exception adding record(s) to the ENERGY database(" & Erl() & "): " & SQLexc.Message & ", Code=" & SQLexc.ErrorCode.ToString & " SQL=" & strSQL)
				Return False
			Catch ex As Exception
				WriteMon("Error", "Exception adding record(s) to the ENERGY database(" & Erl() & "): " & ex.Message & " SQL=" & strSQL)
				Return False
			Finally
				If trc IsNot Nothing Then trc.Dispose()
				cmd.Dispose()
				cn.Close()
				cn.Dispose()
			End Try

		End SyncLock

	End Function


End Class
End Namespace
