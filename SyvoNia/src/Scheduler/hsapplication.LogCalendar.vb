' Exposes the host's scripting and plugin API: logging, web user checks, Windows lock, logoff,
' shutdown and reboot, sun and time zone values, calendar arithmetic, event script actions, and
' timer and counter lookups. Most members forward unchanged to module-level helpers (the *_Real
' functions, WriteMon and the g-prefixed globals), so one implementation serves the legacy
' _hsapplication and IHSApplication interfaces and, for a few members, the SDK IHsController as
' well. The three logging methods share per-thread suppression: gcolNoLog is keyed by "K" plus the
' calling thread's managed id. If anything throws while checking it, they log the error and still
' write the original message. Timer and counter lookups scan EventManager's arrays by
' case-insensitive name.
Option Strict Off
Option Explicit On

Imports Scheduler.Classes
Imports System.Threading
Imports System.Reflection
Imports Scheduler
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports SyvoNia

Namespace Scheduler
Partial Public Class hsapplication
	Inherits HSCF.Communication.ScsServices.Service.ScsService

	Implements _hsapplication
	Implements IHsController ' SDK
	Implements HomeSeerAPI.IHSApplication


    ''' <summary>
    ''' A new hswebrequest is built for every call, so no request state is shared between callers.
    ''' The last argument is always passed as False.
    ''' </summary>
    Public Function URLAction(ByVal url As String, ByVal action As String, ByVal data As String, ByVal headers As String) As String Implements _hsapplication.URLAction, IHSApplication.URLAction
        Dim HomeSeerURLAction As New hswebrequest()
        Return HomeSeerURLAction.URLAction(url, action, data, headers, False)
    End Function

    ' References to hs. not needed due to Namespace Scheduler.
	Public Function ValidateScriptLicense(ByVal LicenseID As String, ByVal ProductID As String) As Integer Implements _hsapplication.ValidateScriptLicense, IHSApplication.ValidateScriptLicense

        ' This entry point always asks for the display behaviour. ValidateScriptLicenseDisplay
        ' below calls the same helper but lets the caller choose.
        Dim bDisplay As Boolean = True

        Return SyvoNia.Global_Utils.ValidateScriptLicenseReal(LicenseID, ProductID, bDisplay)

    End Function

    Function ValidateScriptLicenseDisplay(ByVal LicenseID As String, ByVal ProductID As String, ByVal bDisplay As Boolean) As Integer Implements _hsapplication.ValidateScriptLicenseDisplay, IHSApplication.ValidateScriptLicenseDisplay

        Return SyvoNia.Global_Utils.ValidateScriptLicenseReal(LicenseID, ProductID, bDisplay)

    End Function


    Public Function Version() As String Implements IHSApplication.Version, _hsapplication.Version, IHsController.Version
        ' All three interfaces report the same EXEVersion value.
        Return EXEVersion
    End Function

    Public Sub WaitEvents() Implements _hsapplication.WaitEvents, IHSApplication.WaitEvents

        ' Any exception raised while pumping messages is swallowed, so callers never see a failure
        ' from this call.
        On Error Resume Next

        Application.DoEvents()

    End Sub

	Sub WaitSecs(ByVal secs As Double) Implements _hsapplication.WaitSecs, IHSApplication.WaitSecs

		' The seconds value goes straight to wait, so fractional values reach it unchanged.
		wait(secs)

	End Sub

    Public Function WEBCheckUserRights(ByVal rights As Integer) As Boolean Implements IHSApplication.WEBCheckUserRights, _hsapplication.WEBCheckUserRights
        Return CheckUserAccess(rights)
    End Function

	Public Function WEBLoggedInUser() As String Implements _hsapplication.WEBLoggedInUser, IHSApplication.WEBLoggedInUser

		' gCurrentUserObj must already be set when this runs; it is read with no Nothing check.
		WEBLoggedInUser = gCurrentUserObj.Username

	End Function

	''' <summary>
	''' Both get and set act on the global gPageViews, so a value written here replaces the count
	''' that every other reader sees.
	''' </summary>
	Public Property WEBStatsPageViews() As Integer Implements _hsapplication.WEBStatsPageViews, IHSApplication.WEBStatsPageViews

		Get

			WEBStatsPageViews = gPageViews

		End Get

		Set(ByVal Value As Integer)

			gPageViews = Value

		End Set

	End Property

	Public Function WEBValidateUser(ByVal username As String, ByVal password As String) As Boolean Implements _hsapplication.WEBValidateUser, IHSApplication.WEBValidateUser

		' The result simply mirrors CheckUser; no other checks are made here.
		If CheckUser(username, password) Then
			WEBValidateUser = True
		Else
			WEBValidateUser = False
		End If

	End Function

	Sub WindowsLockSystem() Implements _hsapplication.WindowsLockSystem, IHSApplication.WindowsLockSystem

		WindowsLockTheComputer()

	End Sub

	Sub WindowsLogoffSystem() Implements _hsapplication.WindowsLogoffSystem, IHSApplication.WindowsLogoffSystem

		' Unlike shutdown and reboot, logoff writes no monitor warning and does not call
		' gPISC_Ref.SignalShutdown.
		SyvoNia.Org.Mentalis.Utilities.WindowsController.ExitWindows(SyvoNia.Org.Mentalis.Utilities.RestartOptions.LogOff, True)

	End Sub

	Sub WindowsShutdownSystem() Implements _hsapplication.WindowsShutdownSystem, IHSApplication.WindowsShutdownSystem

		' The warning is written before ExitWindows so the reason is in the log while logging
		' still runs.
		Call WriteMon("Warning", "System is being shut down by external API. (script or plugin)")


		SyvoNia.Org.Mentalis.Utilities.WindowsController.ExitWindows(SyvoNia.Org.Mentalis.Utilities.RestartOptions.ShutDown, True)

		' The plugin shutdown signal goes out only after Windows has been asked to shut down.
		gPISC_Ref.SignalShutdown()

	End Sub

	Sub WindowsRebootSystem() Implements _hsapplication.WindowsRebootSystem, IHSApplication.WindowsRebootSystem

		Call WriteMon("Warning", "System is being rebooted by external API. (script or plugin)")

		SyvoNia.Org.Mentalis.Utilities.WindowsController.ExitWindows(SyvoNia.Org.Mentalis.Utilities.RestartOptions.Reboot, True)

		gPISC_Ref.SignalShutdown()

	End Sub

	Sub WriteLog(ByVal mtype As String, ByVal message As String) Implements _hsapplication.WriteLog, IHSApplication.WriteLog

		' This default instance is only a placeholder; it is replaced when the thread has an entry
		' in gcolNoLog.
		Dim clsNoLog As New Scheduler.Classes.clsNoLog

        ' Messages are labelled "Legacy-Plugin" unless the calling thread's name begins with
        ' "Script", which is how script threads are told apart from plugin calls.
        Dim xSource As String = "Legacy-Plugin"
        Try
            Dim iTheadID As Int32 = System.Threading.Thread.CurrentThread.ManagedThreadId
            If System.Threading.Thread.CurrentThread IsNot Nothing Then
                If System.Threading.Thread.CurrentThread.Name IsNot Nothing Then
                    If System.Threading.Thread.CurrentThread.Name.StartsWith("Script") Then xSource = "Script"
                End If
            End If
            ' Suppression is per thread: managed thread 17, for example, looks up "K17". Threads
            ' with no entry always log, and an entry only stops output while its bNoLog is True.
            If gcolNoLog.ContainsKey("K" & iTheadID.ToString) Then
                clsNoLog = gcolNoLog.Item("K" & iTheadID.ToString)
                If Not clsNoLog.bNoLog Then
                    Call WriteMon(mtype, message, , , xSource)
                End If
            Else
                Call WriteMon(mtype, message, , , xSource)
            End If
        Catch ex As Exception
            ' When the lookup throws, an error line is written and the original message is still
            ' logged, so an entry is never lost.
            Call WriteMon("Error", "Application WriteLog ThreadID: " & ex.Message, , , xSource)
            Call WriteMon(mtype, message, , , xSource)
        End Try
    End Sub

	''' <summary>
	''' Works like WriteLog but passes a colour through and uses a fixed source label, with no check
	''' of the thread name.
	''' </summary>
	Sub WriteLogEx(ByVal mtype As String, ByVal message As String, ByVal Color As String) Implements _hsapplication.WriteLogEx, IHSApplication.WriteLogEx

		Dim clsNoLog As New Scheduler.Classes.clsNoLog

        Try
            Dim iTheadID As Int32 = Thread.CurrentThread.ManagedThreadId
            If gcolNoLog.ContainsKey("K" & iTheadID.ToString) Then
                clsNoLog = gcolNoLog.Item("K" & iTheadID.ToString)
                If Not clsNoLog.bNoLog Then Call WriteMon(mtype, message, Color, , "Legacy-Plugin/Script")
            Else
                Call WriteMon(mtype, message, Color, , "Legacy-Plugin/Script")
            End If
        Catch ex As Exception
            Call WriteMon("Error", "Application WriteLogEX ThreadID: " & ex.Message, , , "Legacy-Plugin/script")
            ' In this fallback path the original message is labelled "Legacy-Plugin" rather than
            ' the combined label used on the normal path.
            Call WriteMon(mtype, message, Color, , "Legacy-Plugin")
        End Try

	End Sub

    ''' <summary>
    ''' Enables the writing of log entries to the system log.
    ''' </summary>
    ''' <param name="mType">Type of entry (Error | Warning | <blank>).</param>
    ''' <param name="Message">The log entry.</param>
    ''' <param name="Color">Possible values - Blue/Red/Brown/Orange/Green/Black</param>
    ''' <param name="Priority">Default = 0 | Priority = 1 and Entry = forced write.</param>
    ''' <param name="mFrom">Name (Identifier) for where the call is from (Plugin name/Script name).</param>
    ''' <param name="ErrorCode">Only included for historical reasons. Code used for the macro "error" variable.</param>
    Sub WriteLogDetail(ByVal mType As String, ByVal Message As String, ByVal Color As String, ByVal Priority As Integer, ByVal mFrom As String, Optional ByVal ErrorCode As Integer = 0) Implements _hsapplication.WriteLogDetail, IHSApplication.WriteLogDetail

        Dim clsNoLog As New Scheduler.Classes.clsNoLog

        ' A missing or whitespace-only source is replaced so every entry carries a caller name.
        If String.IsNullOrWhiteSpace(mFrom) Then mFrom = "Legacy-Plugin"

        Try
            Dim iTheadID As Int32 = Thread.CurrentThread.ManagedThreadId
            ' Priority 1 is a forced write and skips the per-thread suppression check. Any other
            ' priority, including the default 0, is subject to gcolNoLog just as in WriteLog.
            If Priority = 1 Then
                Call WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
            ElseIf gcolNoLog.ContainsKey("K" & iTheadID.ToString) Then
                clsNoLog = gcolNoLog.Item("K" & iTheadID.ToString)
                If Not clsNoLog.bNoLog Then Call WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
            Else
                Call WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
            End If
        Catch ex As Exception
            Call WriteMon("Error", "Application WriteLogEX ThreadID: " & ex.Message, , , mFrom)
            ' Like the other logging methods, the failure path logs the error and then the
            ' original entry with all its details.
            Call WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode)
        End Try

    End Sub


    ''' <summary>
    ''' The sun and time zone properties only read globals kept up to date elsewhere. The error
    ''' guard means a getter returns whatever is in the global at that moment and never throws.
    ''' </summary>
    Public ReadOnly Property SolarNoon() As Date Implements _hsapplication.SolarNoon, IHSApplication.SolarNoon, IHsController.SolarNoon
        Get
            On Error Resume Next
            Return gSolarNoon
        End Get
    End Property

    Public ReadOnly Property TimeZoneName() As String Implements _hsapplication.TimeZoneName, IHSApplication.TimeZoneName
        Get
            On Error Resume Next
            Return gTimeZone
        End Get
    End Property

    ''' <summary>
    ''' Sunrise and Sunset return string forms for the legacy interfaces. The Dt variants return
    ''' Date values and also serve as the SDK's IHsController.Sunrise and Sunset.
    ''' </summary>
    Public ReadOnly Property Sunrise() As String Implements IHSApplication.Sunrise, _hsapplication.Sunrise
        Get
            On Error Resume Next
            Return gSunrise
        End Get
    End Property

    Public ReadOnly Property SunriseDt() As Date Implements IHSApplication.SunriseDt, IHsController.Sunrise, _hsapplication.SunriseDt
        Get
            On Error Resume Next
            Return gSunriseDt
        End Get
    End Property

    Public ReadOnly Property Sunset() As String Implements IHSApplication.Sunset, _hsapplication.Sunset
        Get
            On Error Resume Next
            Return gSunset
        End Get
    End Property

    Public ReadOnly Property SunsetDt() As Date Implements IHSApplication.SunsetDt, IHsController.Sunset, _hsapplication.SunsetDt
        Get
            On Error Resume Next
            Return gSunsetDt
        End Get
    End Property

    Function LocalTimeZone() As Integer Implements _hsapplication.LocalTimeZone, IHSApplication.LocalTimeZone

        ' Returns GMT_Time.CurrentTimeZone directly as the integer result.
        Return GMT_Time.CurrentTimeZone

    End Function

    ''' <summary>
    ''' Each calendar member from here through WeekDays forwards its arguments unchanged to the
    ''' matching _Real helper and adds no logic of its own.
    ''' </summary>
    Function DaysLeftInYear() As Integer Implements _hsapplication.DaysLeftInYear, IHSApplication.DaysLeftInYear

        Return DaysLeftInYear_Real()

    End Function

    Function DaysLeftInMonth() As Integer Implements _hsapplication.DaysLeftInMonth, IHSApplication.DaysLeftInMonth

        Return DaysLeftInMonth_Real()

    End Function

    Function WeeksLeftInYear() As Integer Implements _hsapplication.WeeksLeftInYear, IHSApplication.WeeksLeftInYear

        Return WeeksLeftInYear_Real()

    End Function

    ''' <summary>
    ''' The Ex variants pass the caller's WeekMode through. The plain forms call the same helper
    ''' without it and so get the helper's default mode.
    ''' </summary>
    Function WeeksLeftInYearEx(ByVal WeekMode As Integer) As Integer Implements _hsapplication.WeeksLeftInYearEx, IHSApplication.WeeksLeftInYearEx

        Return WeeksLeftInYear_Real(WeekMode)

    End Function

    Function WeekNumber(ByVal inDate As Date) As Integer Implements _hsapplication.WeekNumber, IHSApplication.WeekNumber

        Return WeekNumber_Real(inDate)

    End Function

    Function WeekNumberEx(ByVal inDate As Date, ByVal WeekMode As Integer) As Integer Implements _hsapplication.WeekNumberEx, IHSApplication.WeekNumberEx

        Return WeekNumber_Real(inDate, WeekMode)

    End Function

    Function DaysInMonth(ByVal inDate As Date) As Integer Implements _hsapplication.DaysInMonth, IHSApplication.DaysInMonth

        Return DaysInMonth_Real(inDate)

    End Function

    Function EvenOddDay(ByVal inDate As Date) As HomeSeerAPI.CD_DAY_EvenOdd Implements _hsapplication.EvenOddDay, IHSApplication.EvenOddDay

        Return EvenOddDay_Real(inDate)

    End Function

    Function EvenOddMonth(ByVal indate As Date) As HomeSeerAPI.CD_DAY_EvenOdd Implements _hsapplication.EvenOddMonth, IHSApplication.EvenOddMonth

        Return EvenOddMonth_Real(indate)

    End Function

    ''' <summary>
    ''' ForMonth selects the month to test against, while inDate is the day checked for being that
    ''' DOW instance.
    ''' </summary>
    Function IsSpecialDay(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean Implements _hsapplication.IsSpecialDay, IHSApplication.IsSpecialDay

        Return IsSpecialDay_Real(inDate, DOW, inst, ForMonth)

    End Function


    Function GetSpecialDay(ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date, ByVal GetNext As Boolean) As Date Implements _hsapplication.GetSpecialDay, IHSApplication.GetSpecialDay

        Return GetSpecialDay_Real(DOW, inst, ForMonth, GetNext)

    End Function

    Function IsWeekend(ByVal inDate As Date) As Boolean Implements _hsapplication.IsWeekend, IHSApplication.IsWeekend

        Return IsWeekend_Real(inDate)

    End Function

    Function IsWeekday(ByVal inDate As Date) As Boolean Implements _hsapplication.IsWeekday, IHSApplication.IsWeekday

        Return IsWeekday_Real(inDate)

    End Function


    Function GetLastWeekday(ByVal ForMonth As Date) As Date Implements _hsapplication.GetLastWeekday, IHSApplication.GetLastWeekday

        Return GetLastWeekday_Real(ForMonth)

    End Function

    Public Function WeekEndDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer Implements _hsapplication.WeekEndDays, IHSApplication.WeekEndDays

        Return WeekEndDays_Real(dtStart, dtEnd)

    End Function

    Function WeekDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer Implements _hsapplication.WeekDays, IHSApplication.WeekDays

        Return WeekDays_Real(dtStart, dtEnd)

    End Function

    ''' <summary>
    ''' Not part of any interface. The helper takes the cycle as an Integer, so the Double is
    ''' narrowed on the way in and written back whole. For example, 3.6 becomes 4 (VB rounds to the
    ''' nearest integer, halves to even), and any fraction the caller passed is lost.
    ''' </summary>
    Sub Moon(ByVal dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Double, ByRef Desc As String)

        Dim CycleCount As Integer
        CycleCount = CurCycle

        Call Moon_Real(dtStart, NMoon, FMoon, CycleCount, Desc)

        CurCycle = CycleCount


    End Sub

    ''' <summary>
    ''' If the event reference is not found, the call does nothing and reports nothing.
    ''' </summary>
    Public Sub AddActionRunScript(ByVal ref As Integer, ByVal script As String, ByVal method As String, ByVal parms As String) Implements _hsapplication.AddActionRunScript, IHSApplication.AddActionRunScript, IHsController.AddActionRunScript


        Dim x As EventClass = EventManager.GetEvent(ref)
        If Not x Is Nothing Then

            Dim action As New EvACT_SCRIPT
            ' Script names are resolved under the scripts folder beside the executable; FixPath
            ' normalises the joined path.
            action.ScriptFileOnly = FixPath(gExePath & "\scripts\" & script)
            action.ScriptMethod = method
            action.ScriptParms = parms
            action.evRef = x.evRef
            action.Action_Order = 0
            action.script_single_instance = False

            ' Only conditional action group 0 is used. At most one existing script action is
            ' removed, because Exit For stops after the first match, which also ends the loop
            ' right after the collection is changed.
            If x.ConditionalActions(0).Count >= 1 Then
                'remove the existing run script action if it exists
                For Each sAction As EvAct_BASE In x.ConditionalActions(0).GetAll()
                    If Not sAction Is Nothing Then
                        If sAction.Action_Type = ACTION_TYPE.ACTION_SCRIPT Then
                            x.ConditionalActions(0).Remove(sAction.Action_Order)
                            Exit For
                        End If
                    End If
                Next
            End If
            ' The new action is added to group 0 whether or not an older script action was found
            ' and removed.
            x.ConditionalActions(0).Add(action)
        End If

    End Sub


    Function PluginLicenseMode(ByVal IfaceName As String) As HomeSeerAPI.Enums.REGISTRATION_MODES Implements _hsapplication.PluginLicenseMode, IHSApplication.PluginLicenseMode

        ' The registration status comes straight from clsRegister for the given interface name.
        Return clsRegister.GetRegistrationStatus(IfaceName)

    End Function

    Function TimerValue(ByVal TimerName As String) As System.TimeSpan Implements _hsapplication.TimerValue, IHSApplication.TimerValue

        'Find Timer
        Dim colTimers() As clsTIMER = EventManager.GetTimers
        If Not colTimers Is Nothing AndAlso colTimers.Count > 0 Then
            For Each t As clsTIMER In colTimers
                If Not t Is Nothing Then
                    ' Names are compared case-insensitively, and the first matching timer wins.
                    ' Its elapsed time is measured against the current clock.
                    If t.TimerName.ToLower = TimerName.ToLower Then
                        Return t.T_Elapsed(Now)
                    End If
                End If
            Next
        End If
        ' Returning Nothing from a TimeSpan function yields TimeSpan.Zero, so an unknown timer
        ' looks the same as one that has just started.
        Return Nothing

    End Function

    Sub TimerReset(ByVal TimerName As String) Implements _hsapplication.TimerReset, IHSApplication.TimerReset

        'Find Timer
        Dim colTimers() As clsTIMER = EventManager.GetTimers
        If Not colTimers Is Nothing AndAlso colTimers.Count > 0 Then
            For Each t As clsTIMER In colTimers
                If Not t Is Nothing Then
                    ' No early exit here: every timer whose name matches is restarted, so
                    ' duplicates are all reset together.
                    If t.TimerName.ToLower = TimerName.ToLower Then
                        t.T_Start_Restart(Now)
                    End If
                End If
            Next
        End If

    End Sub

    Function CounterValue(ByVal CounterName As String) As Double Implements _hsapplication.CounterValue, IHSApplication.CounterValue

        'Find Counter
        Dim colCounters() As clsCOUNTER = EventManager.GetCounters
        If Not colCounters Is Nothing AndAlso colCounters.Count > 0 Then
            For Each c As clsCOUNTER In colCounters
                If Not c Is Nothing Then
                    ' As with timers, the match ignores case and the first counter found supplies
                    ' the value.
                    If c.CounterName.ToLower = CounterName.ToLower Then
                        Return c.Value
                    End If
                End If
            Next
        End If
        ' Nothing converts to 0 for a Double, so a missing counter cannot be told apart from a
        ' counter whose value is 0.
        Return Nothing

    End Function

End Class
End Namespace
