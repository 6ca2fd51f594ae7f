' Finds CAPI controls on a device by use, label or value, prepares the energy database and its
' in-memory list at startup, and commits pending device state while firing the notifications that
' go with it. Each device in DeviceListSync holds pending fields (NewDevValue, NewDevString,
' NEW_InvalidValue) beside its current fields (HSdevValue, HSdevString, InvalidValue).
' CommitDeviceStatusNow copies pending into current under the list's SyncRoot, then raises
' triggers, logs, scripts, webhooks, change-queue entries and history records.
' ChangeDeviceStatus_NoTrigger copies value and string without any of that. Small helpers map
' values to status codes and measure minutes since a device last changed.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Math
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports DB = SyvoNia.AlvoTra.EnergyDatabase
Imports Scheduler
Imports Scheduler.Classes
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Web.HttpUtility
Imports System.Collections
Imports System.Runtime.CompilerServices
Imports System.Net.Mail
Imports System.Security
Imports System.Security.Cryptography
Imports System.Web
Imports HomeSeer.Jui.Types
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeer.BackupInstallController
Imports System.Web.UI.WebControls
Imports HomeSeer.Jui.Views
Imports System.Management
Imports System.Xml.Serialization
Imports HSCF.Communication.Scs.Communication
Imports Newtonsoft.Json
Imports HomeSeer.Jui
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports Scriban.Runtime
Imports System.Data.SqlClient
Imports HomeSeer.PluginSdk.Devices

Imports SyvoNia.CodeBridge
Imports System.Linq
Imports System.Net.Http
Imports HomeSeer.Jui.Views.Builder
Imports SyvoNia.AlvoTra
Imports Scheduler.hs
Imports DeviceChangeEventArgs = HomeSeer.Core.Events.DeviceChangeEventArgs
Imports StringChangeEventArgs = HomeSeer.Core.Events.StringChangeEventArgs


Imports System.Data.SQLite
Imports HomeSeer.Core

Imports HSSharedMemory
#End Region

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' Searches in two passes and returns the first hit in list order. The first pass matches
    ''' ControlUse against useType and is skipped when useType is NotSet. The second matches the
    ''' label against alternateLabel. A null device, an empty control list, no match or any
    ''' exception all give Nothing.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatchByUse(ByRef dv As DeviceClass, ByVal useType As HomeSeer.PluginSdk.Devices.Controls.EControlUse, ByVal alternateLabel As String) As CAPIControl
        Try
            Dim colCC As List(Of CAPIControl)
            If dv Is Nothing Then Return Nothing
            colCC = CAPICode.CAPIGetAllControls(dv, True)
            If colCC Is Nothing Then Return Nothing
            If colCC.Count < 1 Then Return Nothing
            If useType <> Devices.Controls.EControlUse.NotSet Then
                For Each CC As CAPIControl In colCC
                    If CC IsNot Nothing Then
                        If CC.ControlUse = useType Then
                            Return CC
                        End If
                    End If
                Next
            End If
            ' VB compares Nothing as an empty string, so a null alternateLabel fails the <> ""
            ' test and the label pass is skipped; And evaluates both sides, which is harmless
            ' here.
            If alternateLabel IsNot Nothing And alternateLabel <> "" Then
                For Each CC As CAPIControl In colCC
                    If CC IsNot Nothing Then
                        ' The comparison trims and lowercases both sides, so a label of " On "
                        ' matches an alternateLabel of "on".
                        If CC.Label.Trim.ToLower = alternateLabel.Trim.ToLower Then Return CC
                    End If
                Next
            End If
            Return Nothing
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Walks the controls in order and returns the first that is either a _Dim control whose
    ''' ControlValue equals value exactly, or has a Range that strictly contains value. If none
    ''' does, it falls back to GetDeviceCAPIControlMatch. There is no Try here, so exceptions reach
    ''' the caller.
    ''' </summary>
    Public Function GetDeviceCAPIControlDimMatch(ByRef dv As DeviceClass, ByVal value As Double) As CAPIControl
        If dv Is Nothing Then Return Nothing
        Dim colCC As List(Of CAPIControl) = CAPICode.CAPIGetAllControls(dv, False)
        If colCC Is Nothing Then Return Nothing
        If colCC.Count < 1 Then Return Nothing
        Dim CC As CAPIControl
        For Each CC In colCC
            If CC Is Nothing Then Continue For
            If CC.ControlUse = ePairControlUse._Dim And CC.ControlValue = value Then Return CC
            If CC.Range IsNot Nothing Then
                ' Between excludes both ends, so with a range of 1 to 99 a value of 1 or 99 is not
                ' matched here; such values fall through to later controls and then to the
                ' fallback lookup.
                If Between(value, CC.Range.RangeStart, CC.Range.RangeEnd) Then Return CC
            End If
        Next
        CC = GetDeviceCAPIControlMatch(dv, value)
        If CC IsNot Nothing Then Return CC
        Return Nothing
    End Function
    ''' <summary>
    ''' True only when value lies strictly between the two bounds, in either order. Between(50, 100,
    ''' 0) is True; Between(0, 0, 100) is False; equal bounds never match. Assigning False to the
    ''' function name sets the result returned when neither Return runs.
    ''' </summary>
    Public Function Between(ByVal value As Double, ByVal comparer1 As Double, ByVal comparer2 As Double) As Boolean
        Between = False
        If value > comparer1 And value < comparer2 Then
            Return True
        ElseIf value > comparer2 And value < comparer1 Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Does nothing when energy is disabled or its size setting is zero. Otherwise it builds the
    ''' synchronized list and opens the database file, creating it if needed, and applies schema
    ''' updates. It then runs the old-database migration when one is set, and finally loads each
    ''' device's energy record and its last month of data into EnergyList. A failure in the list or
    ''' database setup stops the whole startup.
    ''' </summary>
    Friend Sub StartUp_StartEnergy_Real()
        If gEnableEnergy = False Then Exit Sub 'Bypass energy init all together
        If gEnergySizeMB = 0 Then
            WriteMon("Info", "The energy database has been disabled by user setting - no energy logging will take place.")
            Exit Sub
        End If
        Try
            If EnergyList Is Nothing Then
                ' EnergyList_Sync is the plain list and EnergyList its thread-safe wrapper; both
                ' are built only when EnergyList is Nothing, so a repeated startup keeps existing
                ' entries.
                EnergyList_Sync = New SortedList
                EnergyList = SortedList.Synchronized(EnergyList_Sync)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception initializing Energy data storage: " & ex.Message)
            Exit Sub
        End Try
        Dim hadAnOldEnergyDB As Boolean = False
        Dim EnergyDBPath As String = FixPath(gExePath & "\Data\Energy\Energy.hsd")
        Dim OldEnergyPath As String = ""
        Try
            If HSDBEnergy Is Nothing Then
                HSDBEnergy = New AlvoTra.EnergyDatabase
            End If
            If Not IO.Directory.Exists(FixPath(gExePath & "\Data\Energy")) Then IO.Directory.CreateDirectory(FixPath(gExePath & "\Data\Energy"))
            HSDBEnergy.SetDB(EnergyDBPath)
            ' SetDB runs first so that DB_Is_Malformed examines this path. Or evaluates both
            ' tests, and the database is created when the file is missing or reported malformed.
            If Not FileExists(EnergyDBPath) Or HSDBEnergy.DB_Is_Malformed Then
                Dim DBReturn As Boolean = HSDBEnergy.CreateEnergyDB(EnergyDBPath)
                If DBReturn Then
                    WriteMon("Energy", "The Energy database was successfully created.")
                Else
                    WriteMon("Energy", "Error, the Energy database was not created.", "#FF0000", , "StartUp_StartEnergy")
                End If
            End If

            Try
                ' The returned string carries pipe-delimited markers, and each one found produces
                ' its own log line. A result holding both "|Altered|" and "|Added Rates|" logs two
                ' messages. A thrown exception is logged but does not stop the startup.
                Dim AlterEnergyDB As String = HSDBEnergy.AlterEnergyDB
                If AlterEnergyDB.Contains("|Altered|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Energy table was altered.")
                End If
                If AlterEnergyDB.Contains("|Control Altered|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Control table was altered.")
                End If
                If AlterEnergyDB.Contains("|Added Rates|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Rate table was added.")
                End If
                If AlterEnergyDB.Contains("|Added Graphs|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Graphs table was added.")
                End If
                If AlterEnergyDB.Contains("|Added GraphData|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: GraphData table was added.")
                End If
                If AlterEnergyDB.Contains("|Added LinkedGraphs|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: LinkedGraphs table was added.")
                End If
                If AlterEnergyDB.Contains("|Error|") Then
                    WriteMon("Energy", "An error occurred updating the Energy database: A table was not added/updated.")
                End If
            Catch ex As Exception
                WriteMon("Energy", "Error, the Energy database was not updated:" & ex.Message, "#FF0000", , "StartUp_StartEnergy")
            End Try
        Catch ex As Exception
            WriteMon("Error", "Exception initializing Energy database service: " & ex.Message)
            Exit Sub
        End Try


        ' Migration copies every device energy record first and stops at the first AddUpdateEnergy
        ' failure. Data records are copied only when all device records were posted.
        If hadAnOldEnergyDB = True AndAlso Not String.IsNullOrEmpty(OldEnergyPath.Trim) AndAlso FileExists(OldEnergyPath) Then
            Try
                WriteMon("Energy DB Warning", "Data from the old energy database (" & OldEnergyPath & ") is being converted and added to the new energy database (" & EnergyDBPath & "). Please wait...")
                Dim tempHSDataEnergy As New DB
                tempHSDataEnergy.SetDB(OldEnergyPath)
                Dim allEnergy As List(Of EnergyMod.Energy) = tempHSDataEnergy.GetAllEnergy()
                Dim allocDataForDB As Boolean = True
                If allEnergy IsNot Nothing AndAlso allEnergy.Count > 0 Then
                    'Post ALL the devices and device consumption details into the energy Database
                    Try
                        allocDataForDB = True
                        For Each EM As EnergyMod.Energy In allEnergy
                            If EM IsNot Nothing Then
                                If HSDBEnergy.AddUpdateEnergy(EM) = False Then
                                    allocDataForDB = False
                                    Exit For
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        allocDataForDB = False
                    End Try
                    If allocDataForDB Then
                        'post any consumption data records into the data table.
                        Try
                            Dim allEnergyData As List(Of EnergyAPIModule.EnergyData) = tempHSDataEnergy.GetAllEnergyData()
                            If allEnergyData IsNot Nothing AndAlso allEnergyData.Count > 0 Then
                                Try
                                    If Not HSDBEnergy.AddDataRecords(allEnergyData) Then allocDataForDB = False
                                Catch ex As Exception
                                    allocDataForDB = False
                                End Try
                                If Not allocDataForDB Then WriteMon("Energy DB Error", "Failed saving energy detail data from the old database into the new database!", )
                            End If
                        Catch ex As Exception
                            allocDataForDB = False
                        End Try
                        If allocDataForDB = False Then WriteMon("Energy DB Error", "Failed to retrieve old energy data detail from the old database.  It has NOT been moved to the new database.", )
                    End If

                End If
                ' allocDataForDB starts True, so this warning appears only when one of the copy
                ' steps above cleared it.
                If Not allocDataForDB Then WriteMon("Energy DB Warning", "Failed to get old energy records from the old database - it may have been empty.")
            Catch ex As Exception
                WriteMon("Energy DB Error", "Exception processing old energy database for conversion to the new one. Old=" & OldEnergyPath & ", Exception=" & ex.Message)
            End Try

        End If
        Try
            Dim tempDev As DeviceClass = Nothing
            Dim Mon As EnergyMod.Energy = Nothing
            ' The loading phase ends quietly when there is no database object or no devices.
            If HSDBEnergy Is Nothing Then Exit Sub
            If DeviceListSync Is Nothing Then Exit Sub
            If DeviceListSync.Count < 1 Then Exit Sub
            ' The lock is held for the whole loop, database reads included, so other code locking
            ' DeviceListSync.SyncRoot waits until every device is loaded.
            SyncLock DeviceListSync.SyncRoot
                For index = 0 To DeviceListSync.Count - 1
                    tempDev = DeviceListSync.GetByIndex(index)
                    If tempDev IsNot Nothing Then
                        Try
                            ' A failed lookup counts as "no energy record" and the device is
                            ' skipped.
                            Mon = HSDBEnergy.GetEnergy_Ref(tempDev.HSRef)
                        Catch ex As Exception
                            Mon = Nothing
                        End Try
                        If Mon IsNot Nothing Then
                            ' Entries are keyed "K" plus the device reference, so reference 123
                            ' becomes "K123". An existing key is skipped so a second load cannot
                            ' add a duplicate, and the record's dvRef must equal the device's
                            ' reference.
                            If EnergyList IsNot Nothing AndAlso EnergyList.ContainsKey("K" & Mon.dvRef.ToString) = False AndAlso Mon IsNot Nothing AndAlso Mon.dvRef = tempDev.HSRef Then
                                Try
                                    EnergyList.Add("K" & Mon.dvRef.ToString, Mon)
                                Catch ex As Exception
                                    WriteMon("Error", "Exception adding energy record for reference " & tempDev.HSRef.ToString & " to memory: " & ex.Message)
                                    Continue For
                                End Try
                                'Now load the historical data for the recent past
                                Try
                                    ' Requests data from midnight one month before today up to
                                    ' midnight today. A failure here is ignored and the record
                                    ' stays in EnergyList.
                                    Mon.GetData(Now.AddMonths(-1).Date, Now.Date)
                                Catch ex As Exception

                                End Try

                            End If
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Exception loading Energy data for devices: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the pending value and string into the current fields and clears the change flag, with
    ''' no triggers, logs, queue entries or history. InvalidValue is not copied here.
    ''' </summary>
    Friend Sub ChangeDeviceStatus_NoTrigger(ByRef dv As DeviceClass)
        If dv Is Nothing Then Exit Sub
        dv.HSdevValue = dv.NewDevValue
        dv.HSdevString = dv.NewDevString
        dv.ChangedValueORString = False
    End Sub
    ''' <summary>
    ''' Returns True when at least one device flagged with ChangedValueORString was processed.
    ''' Flagged devices go through the full path: triggers, logs, scripts, webhooks, queue and
    ''' history. Unflagged devices still have any differing pending fields copied into their current
    ''' fields, but only the change queue and history hear about it. CommitBusy is True while this
    ''' runs.
    ''' </summary>
    Public Function CommitDeviceStatusNow() As Boolean
        CommitBusy = True
        Dim NewDevValue As Double
        Dim OldDevValue As Double
        Dim NewDevString As String = ""
        Dim OldDevString As String = ""
        Dim OldDevInvalid As Boolean
        Dim InvalidStatus As Boolean
        CommitDeviceStatusNow = False

        Dim dv As DeviceClass = Nothing
        Dim CAPIstatus = New Object() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
        Try
            ' Exit Try jumps past the lock straight to clearing CommitBusy, so an empty list
            ' returns False.
            If DeviceListSync.Count = 0 Then Exit Try
            SyncLock DeviceListSync.SyncRoot
                For Each de As DictionaryEntry In DeviceListSync
                    dv = de.Value
                    If dv Is Nothing Then Continue For
                    Try
                        If dv.ChangedValueORString = True Then
                            NewDevValue = dv.NewDevValue
                            OldDevValue = dv.HSdevValue
                            NewDevString = dv.NewDevString
                            OldDevString = dv.HSdevString
                            InvalidStatus = dv.NEW_InvalidValue
                            OldDevInvalid = dv.InvalidValue
                            ' Null strings become "" so a null and an empty string compare as
                            ' equal and concatenate safely.
                            If StringIsNullOrEmpty(OldDevString) Then OldDevString = ""
                            If StringIsNullOrEmpty(NewDevString) Then NewDevString = ""

                            If (gDebug And DEBUG_STATUS_CHANGE) = DEBUG_STATUS_CHANGE Then
                                fDEBUG_STATUS_CHANGE("Status/Value change: " & DeviceName(dv) & " Invalid=" & dv.NEW_InvalidValue.ToString & ", Old value: " & OldDevValue.ToString & " New value: " & NewDevValue.ToString & " Old String: " & OldDevString & " New String: " & NewDevString)
                            End If

                            ' Current state is updated before any notification, so code reacting
                            ' to the trigger, scripts or webhooks sees the new values, while the
                            ' locals keep the old ones for comparison.
                            dv.HSdevValue = dv.NewDevValue

                            If StringIsNullOrEmpty(dv.NewDevString) Then dv.NewDevString = ""
                            dv.HSdevString = dv.NewDevString
                            dv.InvalidValue = dv.NEW_InvalidValue

                            'Specifically target this event for a value change, OR String change (Value change = trigger the string effects unless we change the string directly (vs NewDevstring))
                            Dim teo As New clsEventTriggerEval_DEVICE
                            ' The trigger record is built and queued for every flagged device,
                            ' even when nothing differs, so plain "set" operations are evaluated
                            ' by triggers too.
                            teo.dvRef = dv.HSRef
                            teo.New_Value = NewDevValue
                            teo.Old_Value = OldDevValue
                            teo.New_String = NewDevString
                            teo.Old_String = OldDevString
                            teo.Old_InvalidValue = OldDevInvalid
                            teo.New_InvalidValue = InvalidStatus
                            teo.TimeVal = Now
                            ' The elapsed time uses the previous HSLast_Change, which must be read
                            ' before the lines below overwrite it with Now.
                            dv.HSTimeSinceChange = System.DateTime.Now.Subtract(dv.HSLast_Change)
                            ' A change means any of value, string or invalid state differs.
                            ' Rewriting value 0 as 0 with the same string counts as a set and
                            ' takes the Else branch.
                            If OldDevValue <> NewDevValue Or OldDevString <> NewDevString Or OldDevInvalid <> InvalidStatus Then
                                'device was changed
                                If dv.MISC_Check(Nothing, HomeSeerAPI.Enums.dvMISC.NO_LOG) = False And gLogDeviceStatusChanges = True Then
                                    ' A value or invalid-state change logs the device's CAPI
                                    ' status text, and a string change logs its own line, so one
                                    ' commit can write both lines.
                                    If OldDevValue <> NewDevValue Or OldDevInvalid <> InvalidStatus Then
                                        Dim POut1 As String = ""
                                        Try
                                            ' If the status text cannot be read, the log line
                                            ' shows it blank.
                                            POut1 = CAPICode.CAPIGetStatus(dv.HSRef).Status
                                        Catch Ex As Exception
                                        End Try
                                        WriteMon(ELogType.Info, "HomeSeer", "Device Status Change: " & DeviceName(dv.HSRef) & "</a> changed to " & POut1 & " (" & OldDevValue.ToString & " to " & NewDevValue.ToString & ")", dv.HSRef)
                                    End If
                                    If OldDevString <> NewDevString Then
                                        WriteMon(ELogType.Info, "HomeSeer", "Device Status Change: " & DeviceName(dv.HSRef) & "</a> changed to " & NewDevString.ToString, dv.HSRef)
                                    End If
                                End If

                                dv.HSLast_Change = Now
                                Global_UtilsVALBEDEX.functions.AddDeviceToChangeQueue(dv.HSRef)
                            End If

                            ' Trigger evaluation is queued after the device fields are updated,
                            ' and before scripts, webhooks and history run.
                            Trigger.TriggerEvalEnqueue(teo)
                            If OldDevValue <> NewDevValue Or OldDevString <> NewDevString Or OldDevInvalid <> InvalidStatus Then
                                dv.HSLast_Change = Now
                                If hsapplication.gStatusChangeCBScript IsNot Nothing Then
                                    SetValueStringChangeRunScript(dv, NewDevValue, OldDevValue)
                                End If
                                SendEventWebbHookStatusValueChange(dv.HSRef)
                                ' History receives three flags: value-changed (which also covers a
                                ' change in invalid state), string-changed, and the new invalid
                                ' state.
                                If gHistoryRecorder IsNot Nothing Then gHistoryRecorder.RecordChange(dv, ((OldDevValue <> NewDevValue) Or (OldDevInvalid <> InvalidStatus)), (OldDevString <> NewDevString), InvalidStatus)

                                'Translate the Value change into the event trigger and run scripts
                                If OldDevValue <> NewDevValue Then

                                    If (gDebug And 16384) = 16384 Then
                                        WriteMon(ELogType.Debug, "HomeSeer", "Device change detected for device: " & dv.HSRef.ToString & " Old: " & OldDevValue.ToString & " New: " & NewDevValue.ToString)
                                    End If

                                    SetValueChange(dv, NewDevValue, OldDevValue)
                                    gPISC_Ref.MYHS_ReportDeviceChange(dv, NewDevValue, OldDevValue)
                                    If gPISC_Ref.alink IsNot Nothing Then gPISC_Ref.alink.DeviceChange(dv, NewDevValue, OldDevValue)
                                End If
                                If OldDevString <> NewDevString Then
                                    SetStringChangeEvent(dv, NewDevString)
                                End If
                            Else
                                ' A set always raises SetValueSet. The log, last-change time,
                                ' queue and webhook follow only when the device's
                                ' SET_DOES_NOT_CHANGE_LAST_CHANGE flag is clear.
                                SetValueSet(dv, NewDevValue, OldDevValue)
                                If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE) = False Then
                                    If dv.MISC_Check(Nothing, HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                        If gLogDeviceStatusSets = True Then WriteMon(ELogType.Info, "HomeSeer", "Device Status Set: " & DeviceName(dv.HSRef) & "</a> set to " & CAPICode.CAPIGetStatus(dv.HSRef).Status & " (" & NewDevValue.ToString & ")", dv.HSRef)
                                    End If
                                    dv.HSLast_Change = Now
                                    Global_UtilsVALBEDEX.functions.AddDeviceToChangeQueue(dv.HSRef)
                                    SendEventWebbHookStatusValueChange(dv.HSRef)
                                End If
                            End If
                            CommitDeviceStatusNow = True

                            ' The flag is cleared last. If an exception occurs before this point,
                            ' the device stays flagged and goes through this branch again on the
                            ' next commit.
                            dv.ChangedValueORString = False

                        Else 'no change, simply SET the value
                            ' Unflagged path: copies each field that differs, adds the device to
                            ' the change queue at most once, and records history. It fires no
                            ' triggers or logs and does not make the function return True.
                            Dim addedToQueue As Boolean = False
                            Dim valueChanged As Boolean = False
                            Dim stringChanged As Boolean = False
                            Dim InvalidChanged As Boolean = False

                            If dv.NewDevValue <> dv.HSdevValue Then
                                dv.HSdevValue = dv.NewDevValue
                                valueChanged = True
                                Global_UtilsVALBEDEX.functions.AddDeviceToChangeQueue(dv.HSRef)
                                addedToQueue = True
                            End If

                            If StringIsNullOrEmpty(dv.NewDevString) Then dv.NewDevString = ""
                            If dv.NewDevString <> dv.HSdevString Then
                                dv.HSdevString = dv.NewDevString
                                stringChanged = True
                                If addedToQueue = False Then
                                    Global_UtilsVALBEDEX.functions.AddDeviceToChangeQueue(dv.HSRef)
                                    addedToQueue = True
                                End If
                            End If
                            If dv.NEW_InvalidValue <> dv.InvalidValue Then
                                dv.InvalidValue = dv.NEW_InvalidValue
                                InvalidChanged = True
                                If addedToQueue = False Then
                                    Global_UtilsVALBEDEX.functions.AddDeviceToChangeQueue(dv.HSRef)
                                End If
                            End If

                            If valueChanged Or stringChanged Or InvalidChanged Then
                                If gHistoryRecorder IsNot Nothing Then gHistoryRecorder.RecordChange(dv, (valueChanged Or InvalidChanged), stringChanged, dv.InvalidValue)
                            End If
                        End If
                    Catch ex As Exception
                        ' The catch is per device, so one device's exception is logged and the
                        ' loop continues with the next device.
                        WriteMon("Warning", "In CommitDeviceStatusNow-Inner Loop at line: " & ex.Message)
                    End Try
                Next
            End SyncLock
        Catch ex As Exception When Err.Number <> 5
            ' Exceptions whose Err.Number is 5 are swallowed silently by the next filter; all
            ' others are logged.
            WriteMon("Warning", "In CommitDeviceStatusNow, error enumerating devices (" & Err.Number.ToString & ") :" & ex.Message)
        Catch ex As Exception When Err.Number = 5
        End Try
        ' CommitBusy is reset after every outcome because all exceptions above are caught.
        CommitBusy = False
        Return CommitDeviceStatusNow

    End Function
    ''' <summary>
    ''' Linear search that returns True with dv set to the first device whose HSRef equals dvRef.
    ''' For a null or empty list it returns False before dv is cleared, so the caller's dv is left
    ''' as it was in that case.
    ''' </summary>
    Public Function colDVMatch(ByVal dvRef As Integer, ByRef colDV As List(Of DeviceClass), ByRef dv As DeviceClass) As Boolean
        If colDV Is Nothing Then Return False
        If colDV.Count < 1 Then Return False
        Dim DevClass As DeviceClass = Nothing
        dv = Nothing
        Try
            For Each DevClass In colDV
                If DevClass Is Nothing Then Continue For
                If DevClass.HSRef = dvRef Then
                    dv = DevClass
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Maps 0 to 3, 100 to 2 and 1 through 99 inclusive to 4. Everything else gives 17, including
    ''' fractions outside those bounds such as 0.5 and 99.5, and negative values.
    ''' </summary>
    Public Function ConvertValueToStatus(ByVal Value As Double) As Integer
        Select Case Value
            Case 0
                Return 3
            Case 100
                Return 2
            Case 1 To 99
                Return 4
            Case Else
                Return 17
        End Select
    End Function
    ''' <summary>
    ''' OLDValue is not used. Unlike the one-argument overload, 99 and 255 also map to 2 and only 1
    ''' through 98 give 4, so a value of 99 yields 2 here but 4 there.
    ''' </summary>
    Public Function ConvertValueToStatus(ByVal OLDValue As Double, ByVal NEWValue As Double) As Integer
        Select Case NEWValue
            Case 0
                Return 3
            Case 99, 100, 255
                Return 2
            Case 1 To 98
                Return 4
            Case Else
                Return 17
        End Select
    End Function
    ''' <summary>
    ''' Returns whole minutes between TimeToUse and the device's last change. A null device, or an
    ''' unset last change (the default Date value), measures from program start instead. Negative
    ''' spans, where TimeToUse is earlier, clamp to 0, and an exception in the device branch gives
    ''' 0.
    ''' </summary>
    Public Function GetDeviceTimeSinceChange(ByRef dv As DeviceClass, ByVal TimeToUse As Date) As Integer
        Dim temp As Integer
        If dv Is Nothing Then
            temp = TimeToUse.Subtract(gProgStartTime).TotalMinutes
            If temp < 0 Then temp = 0
            Return temp
        Else
            Try
                If dv.HSLast_Change = #12:00:00 AM# Then
                    temp = TimeToUse.Subtract(gProgStartTime).TotalMinutes
                Else
                    ' The Double minutes convert implicitly to Integer with VB rounding to
                    ' nearest, ties to even, so 2.5 minutes gives 2 and 3.5 gives 4.
                    temp = TimeToUse.Subtract(dv.HSLast_Change).TotalMinutes
                End If
            Catch ex As Exception
                temp = 0
            End Try
            If temp < 0 Then temp = 0
            Return temp
        End If
    End Function


End Module
End Namespace
