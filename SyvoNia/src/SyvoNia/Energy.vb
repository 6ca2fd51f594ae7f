Imports System.Threading
Imports HomeSeerAPI

Namespace SyvoNia
Module EnergyMod
	''' <summary>
	''' Computes energy and cost totals over one rolling time window, reading the EnergyData list it
	''' was handed. It keeps a reference to that list rather than a copy, so entries added later are
	''' included in the next Update.
	''' </summary>
	<Serializable()> _
	Public Class EnergyCalc
		Private mvarCol As List(Of EnergyData)
		Public ECD As EnergyCalcData = Nothing
		''' <summary>
		''' Rebuilds the totals from the whole list on every call rather than adding to them.
		''' LateDate is set to the window start so the owner can tell how far back data is still
		''' needed.
		''' </summary>
		Friend Sub Update()
			Dim eStart As DateTime
			Dim eEnd As DateTime
			' With StartBack zero the window ends at the present. Example: Range 1 day, RoundDay
			' on, run at 15:00 gives yesterday 00:00 to today 00:00. With RoundDay off it gives
			' yesterday 15:00 to now.
			If ECD.StartBack.TotalSeconds = 0 Then												'this energy data monitor starrts its range calculation using the range specified back from the current moment
				If ECD.RoundDay = True And ECD.Range.TotalDays >= 1 Then
					eStart = Now.Date.Subtract(ECD.Range)										'starting back from current moment, the start of the "range" time (period) 
					ECD.LateDate = eStart
					eEnd = Now.Date																'most current window end date/time is now
				Else
					eStart = Now.Subtract(ECD.Range)											'starting back from current moment, the start of the "range" time (period) 
					ECD.LateDate = eStart
					eEnd = Now																	'most current window end date/time is now
				End If
			Else																				'this energy data monitor starts its range calculation specified moment further back than just the range specified
				' RoundDay only applies when Range is at least one day. Example: StartBack 2 days,
				' Range 1 day, RoundDay on gives midnight two days ago to midnight yesterday.
				If ECD.RoundDay = True And ECD.Range.TotalDays >= 1 Then
					eStart = Now.Date.Subtract(ECD.StartBack)									'the most current "range" window star date/time is this start back date/time
					ECD.LateDate = eStart
					eEnd = eStart.Add(ECD.Range)												'most current window end date/time ends the "range" time (period) from when the range window started
				Else
					eStart = Now.Subtract(ECD.StartBack)										'the most current "range" window star date/time is this start back date/time
					ECD.LateDate = eStart
					eEnd = eStart.Add(ECD.Range)												'most current window end date/time ends the "range" time (period) from when the range window started
				End If
			End If
			' Totals are cleared first, so a list with no matching entries leaves both at zero.
			ECD.mvAmount = 0
			ECD.mvCost = 0
			Dim Cost As Double
			If Not (mvarCol Is Nothing) Then
				If (mvarCol.Count >= 1) Then													'if this specific device has 1 or more entries in the energy data accumulation collection
					SyncLock (mvarCol)
						For Each E As EnergyData In mvarCol											'this data accumulation collection for this device is in ascending sequence of "event end" date/time
							If Not (E Is Nothing) Then												'ignore any "null" collection entries
								' Entries whose start is after their end are skipped entirely.
								If E.Amount_Start <= E.Amount_End Then								'a non-null collection entry for this device, ensure that this entry indicates a "meter reading span" that ends after it starts
									' An entry counts if its start or its end falls inside the window,
									' or if it starts before eStart and ends after eEnd.
									If ((E.Amount_Start >= eStart) And (E.Amount_Start <= eEnd)) Or ((E.Amount_End <= eEnd) And (E.Amount_End >= eStart)) Or ((E.Amount_Start < eStart) And (E.Amount_End > eEnd)) Then
																									'this "collection entry for this device" means something if any portion of either the "start of the event that is recorded" was recorded during the most current "range" window - OR
																									'the end of this specific "individual event for this device" was recorded during the most current range window
										If ((E.Amount_Start >= eStart) And (E.Amount_End <= eEnd)) Then
																									'the entry for this device, entry affects the energy calculation COMPLETELY with respect to the most current "range" window
											Dim Amount As Double = 1 * (Cost = 0)													'the "amount of watts expended as a result of this event" is the amount of watts expended calculated inclusively every hour the event takes times the duration of the event therefore:
											' The computed duration is written back onto the shared
											' entry, so later calls reuse it.
											If E.Duration = 0 Then																	'0 is not allowed for the duration of any device energy event, calculate duration as the total seconds between the start and end of the event
												Try
													E.Duration = Convert.ToInt64(E.Amount_End.Subtract(E.Amount_Start).TotalSeconds)
												Catch exOne As Exception
												End Try																				'record the duration (event duration) only result in nothing in the case the event had not end or non-sensible start and end dates
											End If
											If E.Duration = 0 Then																	'if still no duration something is wrong
												Amount = E.Amount * E.Amount_End.Subtract(E.Amount_Start).TotalHours				'be sure not to divide by 0 calculating amount here, even if it means the event energy is 0
											Else
												' Amount is watts times hours, giving watt-hours.
												' Example: 1500 W over 1200 s gives 1500 * 1200 / 3600
												' = 500 Wh.
												Amount = E.Amount * (E.Duration / 3600)												'the energy expended during this event is the amount of watts in one hour that where expended in this event (the ratio of time that the actual event took vs the time that it would have taken had the full hour passed) times the actual reported watts in this event
											End If
											' Example: 500 Wh at Rate 0.12 gives 0.5 * 0.12 = 0.06.
											' Entries added through AddData keep a Rate of 0, so they
											' add energy but no cost.
											Cost = (Amount / 1000) * E.Rate															'the cost of watts is the kilowatts expedned during this event muliplied by the energy rate charged by the power company per kilowatt that was expended at this time
											' Zero or negative amounts are ignored. The sign of the
											' contribution comes only from Direction.
											If (Amount > 0) Then																	'if there is no "amount" for this record, then it is not seriously reporting data, skip it, and if there is an amount, and it counts postively then...
												If E.Direction = enumEnergyDirection.Consumer Then									'increase the total of the energy calculator by the energy expended and cost incurred by the device during this event
													ECD.mvAmount += Amount															'if it is a consumption direction device (default is "consumer"), increase the amount consumer in this range
													ECD.mvCost += Cost																'if is is a consumption direction device increase the amount of cost incurred by this range
												Else
													' Producer entries subtract, so the totals can go
													' below zero when production exceeds consumption.
													ECD.mvAmount -= Amount															'if it is a production (typically solar) decrease the consumer usage by what this production based device energy accumulated
													ECD.mvCost -= Cost
												End If
											End If
										Else
											If E.Duration = 0 Then																	'0 is not allowed for the duration of any device energy event, calculate duration as the total seconds between the start and end of the event
												Try
													E.Duration = Convert.ToInt64(E.Amount_End.Subtract(E.Amount_Start).TotalSeconds)
												Catch exOne As Exception
												End Try																				'record the duration (event duration) only result in nothing in the case the event had not end or non-sensible start and end dates
											End If
											' Only the part inside the window counts. Example: 1000 W,
											' starting 30 minutes before eEnd and ending after it,
											' gives 1000 * 0.5 = 500 Wh.
											If (E.Amount_Start >= eStart) And (E.Amount_End > eEnd) Then							'the indiviudal event started on or after the start of the most current range window, but did NOT end on or before the end of the most current range window (i.e., the event lasted longer than the current "range" window time frame),	therefore:
												Dim Amount As Double = 1 * (Cost = 0)												'the "amount of watts expended as a result of this event" is the amount of watts expended calculated inclusively every hour the event takes times the duration of the event therefore:
												Amount = E.Amount * eEnd.Subtract(E.Amount_Start).TotalHours						'be sure not to divide by 0 calculating amount here, even if it means the event energy is 0
												Cost = (Amount / 1000) * E.Rate														'the cost of watts is the kilowatts expedned during this event muliplied by the energy rate charged by the power company per kilowatt that was expended at this time
												If (Amount > 0) Then																'if there is no "amount" for this record, then it is not seriously reporting data, skip it, and if there is an amount, and it counts postively then...
													If E.Direction = enumEnergyDirection.Consumer Then								'increase the total of the energy calculator by the energy expended and cost incurred by the device during this event
														ECD.mvAmount += Amount														'if it is a consumption direction device (default is "consumer"), increase the amount consumer in this range
														ECD.mvCost += Cost															'if is is a consumption direction device increase the amount of cost incurred by this range
													Else
														ECD.mvAmount -= Amount														'if it is a production (typically solar) decrease the consumer usage by what this production based device energy accumulated
														ECD.mvCost -= Cost
													End If
												End If
											ElseIf (E.Amount_Start < eStart) Then						'the indiviudal event started before the start of the most current range window, and may end before, on or after the end of the most current range window (i.e., the event started in the previous window),	therefore:
												Dim Amount As Double = 1 * (Cost = 0)												'the "amount of watts expended as a result of this event" is the amount of watts expended calculated inclusively every hour the event takes times the duration of the event therefore:
												' Same clipping at the window start. Example: 1000 W
												' ending 15 minutes after eStart gives 250 Wh.
												Amount = E.Amount * (If(E.Amount_End > eEnd, eEnd, E.Amount_End)).Subtract(eStart).TotalHours						'be sure not to divide by 0 calculating amount here, even if it means the event energy is 0
												Cost = (Amount / 1000) * E.Rate														'the cost of watts is the kilowatts expedned during this event muliplied by the energy rate charged by the power company per kilowatt that was expended at this time
												If (Amount > 0) Then																'if there is no "amount" for this record, then it is not seriously reporting data, skip it, and if there is an amount, and it counts postively then...
													If E.Direction = enumEnergyDirection.Consumer Then								'increase the total of the energy calculator by the energy expended and cost incurred by the device during this event
														ECD.mvAmount += Amount														'if it is a consumption direction device (default is "consumer"), increase the amount consumer in this range
														ECD.mvCost += Cost															'if is is a consumption direction device increase the amount of cost incurred by this range
													Else
														ECD.mvAmount -= Amount														'if it is a production (typically solar) decrease the consumer usage by what this production based device energy accumulated
														ECD.mvCost -= Cost
													End If
												End If
											End If
										End If
									End If
								End If
							End If
						Next
					End SyncLock
				End If
			End If
		End Sub
		''' <summary>
		''' Throws on a null list. StartBack starts at zero, so the window ends at the present until
		''' a caller changes it.
		''' </summary>
		Public Sub New(ByRef col As List(Of EnergyData))
			If (col Is Nothing) Then Throw New Exception("Energy Calculator MUST be provided a collection of EnergyData upon initialization.")
			mvarCol = col
			ECD = New EnergyCalcData
			ECD.StartBack = New TimeSpan(0)
		End Sub
	End Class
	''' <summary>
	''' Holds the energy readings for one device (dvRef) and its named calculators. New readings are
	''' held in memory and queued for the database, and one worker thread writes, recalculates and
	''' purges them.
	''' </summary>
	<Serializable()> _
	Public Class Energy
		Public dvRef As Integer
		Private mvInstances As SortedList
		Private mvarName As String = "", mvarLocation As String = "", mvarLocation2 As String = ""
		''' <summary>
		''' Never returns Nothing, and stores the value trimmed. Location and Location2 follow the
		''' same rule.
		''' </summary>
		Public Property Name() As String
			Get
				If String.IsNullOrEmpty(mvarName) = True Then Return ""
				Return mvarName
			End Get
			Set
				If String.IsNullOrEmpty(Value) = True Then
					mvarName = ""
				Else
					mvarName = Value.Trim
				End If
			End Set
		End Property
		Public Property Location() As String
			Get
				If String.IsNullOrEmpty(mvarLocation) = True Then Return ""
				Return mvarLocation
			End Get
			Set
				If String.IsNullOrEmpty(Value) = True Then
					mvarLocation = ""
				Else
					mvarLocation = Value.Trim
				End If
			End Set
		End Property
		Public Property Location2() As String
			Get
				If String.IsNullOrEmpty(mvarLocation2) = True Then Return ""
				Return mvarLocation2
			End Get
			Set
				If String.IsNullOrEmpty(Value) = True Then
					mvarLocation2 = ""
				Else
					mvarLocation2 = Value.Trim
				End If
			End Set
		End Property
		Public EnergyType As enumEnergyDevice
		Public DateAdded As DateTime
		' This collection must be in ascending sequence of the "Amount_End" property of the EnergyData collection member
		Private mvarCol As List(Of EnergyData)
		Private mvarNotSaved As Queue
		Private mvarLastCheck As DateTime = DateTime.MinValue
		Public Energy_ARE As New AutoResetEvent(False)
		Private Energy_DataProc_Thread As Thread = Nothing
		''' <summary>
		''' A null Data returns True with nothing added. False means the queue or list add threw.
		''' Rate is left as given.
		''' </summary>
		Public Function AddData(ByVal Data As EnergyData) As Boolean
			If mvarCol Is Nothing Then mvarCol = New List(Of EnergyData)
			If (Data Is Nothing) Then Return True
			' A DateTime compared to Nothing tests against DateTime.MinValue. Unset dates and
			' MaxValue both become the current time.
			If Data.Amount_Start = Nothing Then Data.Amount_Start = Now
			If Data.Amount_Start = Date.MaxValue Then Data.Amount_Start = Now
			If Data.Amount_End = Nothing Then Data.Amount_End = Now
			If Data.Amount_End = Date.MaxValue Then Data.Amount_End = Now
			If (mvarNotSaved Is Nothing) Then mvarNotSaved = New Queue
			If mvarCol Is Nothing Then mvarCol = New List(Of EnergyData)
			Try
				SyncLock (mvarCol)
					' The same object goes into both collections. The queue feeds database writes and
					' the list feeds the calculators.
					mvarNotSaved.Enqueue(Data)															'don't add the pointer to the queue to object. It messes everything up returning bad data. Add it to the next line....
					' Add appends without sorting, so the ascending Amount_End order the list requires
					' depends on callers adding readings in time order.
					mvarCol.Add(Data)
				End SyncLock
			Catch ex As Exception																	'anytihing goes worng with the addition / enqueuing of this data report
				WriteMon("Error", "Exception adding energy data: " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)					'report a general error to the monitor
				Return False																		'indicate back to the caller that the addition was not a sucess
			End Try
			DataProcMonitor()
			Return True
		End Function
		''' <summary>
		''' Each element is handled on its own: null elements are skipped and a failing element does
		''' not stop the rest. Returns False if any element failed.
		''' </summary>
		Public Function AddDataArray(ByVal colData As EnergyData()) As Boolean						'adds an array (possibly of only one) of energy data objects
			If (mvarCol Is Nothing) Then mvarCol = New List(Of EnergyData)
			If (colData Is Nothing) Then Return True
			If (mvarNotSaved Is Nothing) Then mvarNotSaved = New Queue
			If mvarCol Is Nothing Then mvarCol = New List(Of EnergyData)
			Dim haderror As Boolean = False
			For Each Data As EnergyData In colData
				Try
					If Data Is Nothing Then Continue For
					If Data.Amount_Start = Nothing Then Data.Amount_Start = Now
					If Data.Amount_Start = Date.MaxValue Then Data.Amount_Start = Now
					If Data.Amount_End = Nothing Then Data.Amount_End = Now
					If Data.Amount_End = Date.MaxValue Then Data.Amount_End = Now
					SyncLock (mvarCol)
						' Only this path replaces a zero Rate with 1.
						If Data.Rate = 0 Then Data.Rate = 1									 			'1 is the default energy cost rate for non-specified rate devices
						mvarNotSaved.Enqueue(Data)													  	'don't add the pointer to the queue to object. It messes everything up returning bad data. Add it to the next line....
						mvarCol.Add(Data)
					End SyncLock
				Catch ex As Exception
					WriteMon("Error", "Exception adding energy data element from array: " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
					haderror = True
				End Try
			Next
			' Called once per batch, not once per element.
			DataProcMonitor()
			If (haderror = True) Then Return False												'indicates back to the caller that something went wrong with adding some of the data values
			Return True
		End Function
		Private Sub DataProcMonitor()															'This code ensures that there is ALWAYS an active enrgy data processing thread thus mimicing an array of energy data event handlers
			Try																					'if there are threads sleeping on work, wake up the thread!
				If Not gEnableEnergy Then Return												'if the energy calculating system is not enabling we won't monitor or create the monitoring thread.
				If Energy_ARE Is Nothing Then Energy_ARE = New AutoResetEvent(False)			'set this up in case somehow it has not already been setup
				' Signalling before the thread check wakes an idle worker at once. A newly started
				' worker processes the queue on its first pass without waiting.
				Energy_ARE.Set()																'there is ALWAYS an energy data event handler thread monitoring the energy data
				Dim makeThread As Boolean = False
				If (Energy_DataProc_Thread Is Nothing) Then makeThread = True
				' A worker that has exited, after an exception or the purge-time return, is
				' replaced here on the next add.
				If (makeThread = False) AndAlso (Energy_DataProc_Thread.IsAlive = False) Then makeThread = True
				If (makeThread = True) Then
					Energy_DataProc_Thread = New Thread(AddressOf DataProc)
					Energy_DataProc_Thread.Name = "EnergyDataProc_" & GTS()
					Energy_DataProc_Thread.IsBackground = True
					Energy_DataProc_Thread.Start()
				End If
			Catch ex As Exception																'chances are the exception was something happening to the thread itself while monitoring it.....
				fDEBUG_EVENTS("Exception in DataProcMonitor of the Energy class for " & Scheduler.DeviceName(dvRef) & " :=" & ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Each pass writes queued readings, recalculates every calculator and purges old data
		''' every 30 minutes. It then waits up to 30 s on Energy_ARE, so totals refresh at least
		''' that often without new data. While paused it only waits.
		''' </summary>
		Friend Sub DataProc()
			Dim errorNoted As Boolean = False
			Try
				Do
					If Scheduler.gPauseSystem = False Then
						' Reset on each active pass, so a database failure is reported once per
						' failing pass.
						errorNoted = False
						Dim EC As EnergyCalc																			'if the pause is not in effect, continue operation checking what kind of processing to be done
						' Nothing is written unless gEnergySizeMB is positive and the database
						' exists. Until then readings stay queued.
						If Not (mvarNotSaved Is Nothing) AndAlso (mvarNotSaved.Count > 0) AndAlso (gEnergySizeMB > 0) AndAlso (Not (HSDBEnergy Is Nothing)) Then
							Dim dvDEs As New List(Of EnergyData)
							Dim DE As EnergyData = Nothing
							' The whole queue is drained into one batch for a single
							' AddDataRecords call. Null entries are dropped.
							SyncLock (mvarCol)
								Do
									DE = mvarNotSaved.Dequeue
									If Not (DE Is Nothing) Then
										dvDEs.Add(DE)
									End If
								Loop Until mvarNotSaved.Count <= 0
							End SyncLock
							If HSDBEnergy.AddDataRecords(dvDEs) = False Then
								If errorNoted = False Then WriteMon("Error", "Energy data failed to be added to the energy database - see the log for possible reasons.", "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
								errorNoted = True
								SyncLock (mvarCol)
									For Each failed As EnergyData In dvDEs
										mvarNotSaved.Enqueue(failed)													'if there was any error at all trying to save this energy data to the data base, add it back onto the non-save collection
									Next
								End SyncLock
							End If
						End If
						If Not (mvInstances Is Nothing) AndAlso (mvInstances.Count >= 1) Then
							SyncLock (mvInstances.SyncRoot)
								For i As Integer = 0 To mvInstances.Count - 1												'the more energy data that is added into any data structure for this energy datafication the longer this proccess will take
									EC = mvInstances.GetByIndex(i)															'for the "calculation" that is passed update it's cost and consumption amounts with the new data
									If Not (EC Is Nothing) Then EC.Update()
								Next
							End SyncLock
							' The threshold sits just under 30 so a check landing fractionally
							' early still runs.
							If (Now.Subtract(mvarLastCheck).TotalMinutes > 29.9999) Then									'every 30 minutes check for data that can be purged from the system to keep the system from being too big on the disk (in the database)
								mvarLastCheck = Now()
								Dim earliest As DateTime = Now
								SyncLock (mvInstances.SyncRoot)															'find the oldest "start" date of any energy calulation in the program
									For i As Integer = 0 To mvInstances.Count - 1											'the more energy data that is added into any data structure for this energy datafication the longer this proccess will take
										EC = mvInstances.GetByIndex(i)
										If Not (EC Is Nothing) Then
											If EC.ECD.LateDate < earliest Then earliest = EC.ECD.LateDate						'keep track of the earliest (oldest) date that this program needs to be operating on in the instance list
										End If
									Next
								End SyncLock
								' Return leaves DataProc, ending this worker thread.
								' DataProcMonitor starts a new one on the next add.
								If Now.Subtract(earliest).TotalSeconds < 10 Then Return											'if the date is less than 10 seconds old
								' Example: if the oldest calculator window starts at 08:00,
								' readings ending before 07:00 are removed from memory and the
								' database.
								RemoveData(earliest.Subtract(New TimeSpan(1, 0, 0)))											'remove all but the the earliest data that is older than the oldest instance starting date, go back one hour to make sure that there is enough to help find the data through the archiver (archiver removal enabled values are based on hours) by backing one flat hour, we remove cleanly on an even hour from the instances
							End If
						End If
						If Not (mvarNotSaved Is Nothing) AndAlso (mvarNotSaved.Count > 0) Then					'as long as there is more energy data to write to the disk, do it before returning to the "wait for the next data to be added" thread sleep (when it get more data)
							' Skips the wait while readings remain queued, unless this pass failed
							' to write. After a failure the retry waits for the next signal or
							' timeout.
							If errorNoted = False Then Continue Do
						End If
					End If
					' The timeout makes the loop run at least every 30 s. A Set between passes is
					' kept, so data added mid-pass does not wait.
					Energy_ARE.WaitOne(30000, False)
				Loop
			Catch EXx As ThreadAbortException
			Catch ex As Exception
				WriteMon("Error", "Energy Data Processing Thread encountered an exception: " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
			End Try
		End Sub
		''' <summary>
		''' Removes readings whose Amount_End is before dteStart from memory, then from the
		''' database. Returns the database result, or -1 when there is no database or the call
		''' throws.
		''' </summary>
		Public Function RemoveData(ByVal dteStart As DateTime) As Integer
			Dim i As Integer
			Try
				SyncLock (mvarCol)
					' The index advances only when nothing is removed, so the entry that slides
					' into position i is still checked.
					While i <= mvarCol.Count - 1
						Dim dv As EnergyData = mvarCol.Item(i)
						If dv Is Nothing Then
							i += 1
						ElseIf dv.Amount_End < dteStart Then
							mvarCol.RemoveAt(i)
						Else
							i += 1
						End If
					End While
				End SyncLock
			Catch ex As Exception
			End Try
			' Errors in the in-memory purge are ignored and the database purge still runs.
			Try
				If (HSDBEnergy Is Nothing) = True Then Return -1
				Dim iReturn As Integer = HSDBEnergy.DeleteEnergyDetail(dteStart, dvRef)
				If iReturn < 0 Then
					WriteMon("Error", "Operation to remove energy data for device " & Scheduler.DeviceName(dvRef) & " failed.", "", 0, "HomeSeer", 0, True, 0, 0)
					Return iReturn
				End If
				Return iReturn
			Catch ex As Exception
				WriteMon("Error", "Exception in RemoveData (Energy) for device " & Scheduler.DeviceName(dvRef) & ": = " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
				Return -1
			End Try
		End Function
		''' <summary>
		''' Returns only entries lying entirely inside the range. The returned list is new but holds
		''' the same entry objects.
		''' </summary>
		Public Function GetData(ByVal dteStart As Date, ByVal dteEnd As Date) As List(Of EnergyData)
			GetData = New List(Of EnergyData)
			SyncLock (mvarCol)
				For Each E As EnergyData In mvarCol
					If Not (E Is Nothing) Then
						If (E.Amount_Start >= dteStart) And (E.Amount_End <= dteEnd) Then
							GetData.Add(E)
						End If
					End If
				Next
			End SyncLock
		End Function 'GetData
		''' <summary>
		''' Returns an empty list when energy is disabled. An empty dvRefs means this device only.
		''' </summary>
		Public Function GetArchiveData(ByVal dteStart As DateTime, ByVal dteEnd As DateTime, Optional ByVal dvRefs As String = "") As List(Of EnergyData)
			If gEnableEnergy = False Then Return New List(Of EnergyData)
			If dvRefs = "" Then dvRefs = dvRef.ToString
			Return HSDBEnergy.GetEnergyDataMatch_byDate(dvRefs, dteStart, dteEnd)
		End Function 'GetArchiveData
		''' <summary>
		''' Returns an empty string on success and an "Error, ..." message otherwise. The
		''' calculator's Name is its key.
		''' </summary>
		Public Function AddCalculator(ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan, Optional ByVal RoundDay As Boolean = False) As String
			If String.IsNullOrEmpty(Name) Then Return "Error, name not provided."
			If String.IsNullOrEmpty(Name.Trim) Then Return "Error, name not provided."
			' Only a zero Range is rejected here.
			If Range.TotalSeconds = 0 Then Return "Error, Range must be greater than zero."
			Dim EC As New EnergyCalc(mvarCol)													'create a new calculator, and set it up for the logged energy data for this calculator
			EC.ECD.Range = Range
			EC.ECD.StartBack = StartBack
			EC.ECD.RoundDay = RoundDay
			EC.ECD.Name = Name
			Try
				SyncLock mvInstances.SyncRoot
					' SortedList.Add throws ArgumentException for a key already present, which is
					' reported as a name in use.
					mvInstances.Add(EC.ECD.Name, EC)
				End SyncLock
			Catch ex As ArgumentException
				Return "Error, Name appears to already be in use: " & Name
			Catch ex As Exception
				Return "Error, Exception adding EnergyCalc " & Name & " to the collection: " & ex.Message
			End Try
			' Postpones the worker's next 30-minute purge, since this method trims or reloads data
			' itself.
			mvarLastCheck = Now
			Dim earliest As DateTime = Now
			Dim calc As EnergyCalc = Nothing
																							'find the oldest "start" date of any energy calulation in the program
			SyncLock (mvInstances.SyncRoot)
				For i As Integer = 0 To mvInstances.Count - 1									'the more energy data that is added into any data structure for this energy datafication the longer this proccess will take
					calc = mvInstances.GetByIndex(i)
					If Not (calc Is Nothing) Then
						calc.Update()															'UPDATE THE DATA IN THE CALCULATOR TO INCLUDE THE LATEST ENERGY VALUES POSSIBLE
						If calc.ECD.LateDate < earliest Then earliest = calc.ECD.LateDate		'keep track of the earliest (oldest) date that this program needs to be operating on in the instance list
					End If
				Next
			End SyncLock
			' When every window starts within the last 10 seconds, there is nothing to trim or
			' reload.
			If Now.Subtract(earliest).TotalSeconds < 10 Then Return ""							'if the earliest date is less than 10 seconds old, don't do anything (but then again, they are all new)
			Dim bOK As Boolean = False
			' If any reading in memory starts at or before the oldest window start, memory already
			' reaches back far enough.
			SyncLock (mvarCol)
				For Each dvData As EnergyData In mvarCol										'first, see if the earliest data "oldest date" we need is still in the current database collection
					If Not (dvData Is Nothing) AndAlso (dvData.Amount_Start <= earliest) Then
						bOK = True																 	'if so, mark it so we do not need to load data to the instances from the database
						Exit For
					End If
				Next
			End SyncLock
			If bOK = False Then																					'if need be, load data from the database table to the current collection
				If (HSDBEnergy Is Nothing) = True Then Return ""
				' Reloads from one hour before the oldest window start up to now. If the query
				' returns Nothing or no rows, memory is left unchanged.
				Dim dvDatas As List(Of EnergyData) = HSDBEnergy.GetEnergyDataMatch_byDate(dvRef.ToString, earliest.Subtract(New TimeSpan(1, 0, 0)), Now)
				If dvDatas Is Nothing Then Return ""											'If the particular device ref has no qualifying data in the time not covered in the existing collection is is still there, we are done. as the rest of the database is irrelevant becasue the "recent" (no older than the "earliest" date is already available in the collection.
				If dvDatas.Count < 1 Then Return ""
				SyncLock (mvarCol)
					mvarCol.Clear																'notice the clear has to be doen so the instances continue to point to this collection (if assigning the collection of returned data from the database query back into the collection via "=" that will not continue to be a reference to this collection which is used for all of the iastance Updates
					For Each DE As EnergyData In dvDatas										'if it is needed, add in all of the date the database returned that is needed to calculate back to the earliest date of all of the instances
						If Not (DE Is Nothing) Then mvarCol.Add(DE)
					Next
				End SyncLock
			Else
				' Memory already covers the oldest window, so anything older than one hour before
				' it is purged.
				RemoveData(earliest.Subtract(New TimeSpan(1, 0, 0)))								'If proper, remove all but the earliest data, go back one hour to make sure that tehre is enough to help find the data in the archiver (archiver removal values are based in hours, this is a flat hour)
			End If
			Return ""
		End Function
		Public Function CalcCount() As Integer
			If mvInstances Is Nothing Then Return 0
			Return mvInstances.Count
		End Function 'CalcCount
		''' <summary>
		''' Returns Nothing for a blank name, an unknown name or any lookup error.
		''' </summary>
		Public Function GetCalc(ByVal Name As String) As EnergyCalc
			If String.IsNullOrEmpty(Name) Then Return Nothing
			If String.IsNullOrEmpty(Name.Trim) Then Return Nothing
			Dim EC As EnergyCalc
			Try
				SyncLock mvInstances.SyncRoot
					EC = mvInstances(Name)
				End SyncLock
			Catch ex As Exception
				EC = Nothing
			End Try
			Return EC
		End Function
		''' <summary>
		''' Returns Nothing when Index is out of range.
		''' </summary>
		Public Function GetCalc(ByVal Index As Integer) As EnergyCalc
			Dim EC As EnergyCalc
			Try
				SyncLock mvInstances.SyncRoot
					EC = mvInstances.GetByIndex(Index)
				End SyncLock
			Catch ex As Exception
				EC = Nothing
			End Try
			Return EC
		End Function
		''' <summary>
		''' These collections are created only here. AddCalculator and the worker rely on them
		''' existing.
		''' </summary>
		Public Sub New()
			mvarCol = New List(Of EnergyData)
			mvInstances = New SortedList()
			mvarNotSaved = New Queue
		End Sub 'New
	End Class 'Energy
End Module 'EnergyMod
End Namespace
