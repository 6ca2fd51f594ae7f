' Holds the process-wide settings and shared objects that the rest of the program reads and writes
' directly, along with the web hook list and the two routines that store that list as JSON. Fields
' with an initializer get that value when the module is first touched; the rest start at the
' language default (False, 0 or Nothing) until other code assigns them. WebHooksLoad reads
' webhooks.json from the Config folder under gExePath and swaps in a new WebHookList, and
' WebHookSave writes the current list back to the same path. Both routines report failures on the
' console instead of throwing.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.IO

Imports System.Management
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Reflection
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Module Global_Vars

    ''' <summary>
    ''' WebHooksLoad replaces this field with a new list object, so code should read the field each
    ''' time rather than keep its own reference. List(Of T) does no locking of its own.
    ''' </summary>
    Public WebHookList As New List(Of WebHook)

    ''' <summary>
    ''' Each day has its own bit, from Monday at &amp;H40 down to Sunday at &amp;H1, so days combine
    ''' with Or. For example, Monday plus Friday is &amp;H40 Or &amp;H4 = &amp;H44 (68). The enum
    ''' has no Flags attribute, but combined values still fit in gAutoBackupDays.
    ''' </summary>
    Public Enum BACK_DAYS
        BACKUP_DAY_MON = &H40
        BACKUP_DAY_TUE = &H20
        BACKUP_DAY_WED = &H10
        BACKUP_DAY_THU = &H8
        BACKUP_DAY_FRI = &H4
        BACKUP_DAY_SAT = &H2
        BACKUP_DAY_SUN = &H1
    End Enum
        
    ' Select number of days in history log to keep
    Friend gMaxDaysToKeepRecordings As Integer = 7
    Friend gMaxDevicesForDisplay As Integer = 500
    Friend gUseOldWebUI As Boolean = False
    Friend gStartPluginsInBackground As Boolean = True
    Friend gTunnelServer As String = "Default"
    Friend gEnableEventProcessing As Boolean = True
    Friend gEnableDeviceRefColumn As Boolean = False
    Friend gEnableDeviceStatusPage As Boolean = False
    Friend gEnableEnergy As Boolean = True
    Friend gNeedToLogIn As Boolean = False
    Friend gCheckForUpdates As Boolean = True
    Friend gIconSet As String = "contemporary"

    ''' <summary>
    ''' The listener port only matters when gEnableASCIIPort is set, and that flag starts as False.
    ''' </summary>
    Friend gASCIIPort As Integer = 11000
    Friend sOEM As String = ""
    Friend sOEMProduct As String = "VALBEDEX"
    Friend gAllowJSONRequests As Boolean = True
    Friend gEnergyRatekwh As Double = 0.13
    Friend gDisplayRegistrationPage As Boolean = False
    Friend gMyHomeSeerEnabled As Boolean = True
    Friend gMyHSAutoCreateHSTouchUsers As Boolean = True
    Friend wanip As String = ""

    Friend gLocationTimeZone As String = ""

    ' wifi params
    Friend gWIFISSID As String = ""
    Friend gWIFISecurity As String = ""
    Friend gWIFIPhrase As String = ""
    Friend gWIFIIPAddress As String = ""
    Friend gWIFIIPSubnetMask As String = ""
    Friend gWIFIIPGateway As String = ""
    Friend gWIFIIPDNS As String = ""

    ' eth0 params
    Friend gIPAddress As String = ""
    Friend gIPSubnetMask As String = ""
    Friend gIPGateway As String = ""
    Friend gIPDNS As String = ""

    Friend gStartupScript As String = ""
    Friend gShutdownScript As String = ""

    ''' <summary>
    ''' The Synchronized wrapper locks each single call such as Add or Item. Enumerating the list,
    ''' or a check followed by an add, still needs a SyncLock on SyncRoot to stay consistent.
    ''' </summary>
    Friend UserMenus As SortedList = SortedList.Synchronized(New SortedList)

    Friend groupPhysical As Boolean = True
    Friend gFlashSystem As Boolean = False
    Friend gEnableHistory As Boolean = True
    Friend gNewEventDisabled As Boolean = False

    Friend gLastShutdownOK As Boolean = False

    Friend gLogDeviceStatusChanges As Boolean

    Friend gLogDeviceStatusSets As Boolean

    Friend NotificationsHidePromo As Boolean
    Friend NotificationsHideNews As Boolean

    ''' <summary>
    ''' Starts at DateTime.MinValue, so any comparison against it treats the configuration as never
    ''' saved until a save sets the time.
    ''' </summary>
    Friend gLastSaveConfigTime As DateTime = DateTime.MinValue
    Friend gDefaultSpeakerClients As String = ""

    ''' <summary>
    ''' Custom .NET format string: the month has no leading zero, the day always has two digits, and
    ''' hours use the 24-hour clock.
    ''' </summary>
    Friend gLogDateTimeStampFormat As String = "M/dd/yyyy HH:mm:ss"

    Friend gStyleSheetFile As String = "style.css"

    '' remove the option to hide features 02/23/2021
    Friend gHideFeaturesWhenRootIsHidden As Boolean = True

    Friend bUseLocDrillDown As Boolean = True


    '' dashboard manager global variable to be used by the web server
    Friend gDashboardManager As ZenmeTo.DashboardManager.DashboardManager
    Friend gNotificationManager As ZenmeTo.NotificationManager.NotificationManager

    Friend gEventlistDetail As Boolean

    Friend gWebServer As Web_Server

    Friend IPBlock_Failures As Integer = 3
    Friend IPBlock_Enabled As Boolean = True
    Friend screenpasscode As String = ""
    Friend speakeruser As String = ""
    Friend speakerpass As String = ""
    Friend weatherapikey As String = ""

    Friend gDebugHSTouch As Boolean = False
    Friend gHSTouchLogConnections As Boolean = False
    Friend gHSTouchEnabled As Boolean = True
    Friend gHSTouchShowAllDevices As Boolean = True
    Friend gHSTouchTTSVoice As String

    Friend gFoscamDiscover As Boolean = True

    Friend hres As String = ""
    Friend vres As String = ""


    Friend gAckLabsUsage As Boolean
    Friend gUpgradedTo42 As Boolean

    Friend gHideFeaturesBar As Boolean
    Friend gShowBetaPlugins As Boolean
    Friend gDisableWindowsUpdates As Boolean
    Friend gLinuxDiskSize As Long

    ''' <summary>
    ''' Typed as Object, so calls made through these fields are late-bound and resolved at run time.
    ''' </summary>
    Friend hs_legacy As Object = Nothing
    Friend hs_valbedex As Object = Nothing

    Friend gFirstTimeStartup As Boolean

    Friend gDetailedLog As Boolean

    ''' <summary>
    ''' No initializer, so the value starts at 0, which matches no day bit and selects no backup
    ''' days.
    ''' </summary>
    Friend gAutoBackupDays As BACK_DAYS
    Friend gAutoBackupFolder As String = "default"
    ''' <summary>
    ''' Sets how many automatic backups to keep; the default is 2.
    ''' </summary>
    Friend gAutoBackupMaxToKeep As Integer = 2
    ''' <summary>
    ''' DateTime.Now is read once, when the module is initialized, not each time the field is read.
    ''' </summary>
    Friend gAutoBackupStartTime As DateTime = DateTime.Now
    Friend gAutoBackup As Boolean
    Friend gAutoCloudBackup As Boolean

    Friend gLogAutoUpdate As Boolean
    Friend gKeepRecordings As Boolean
    Friend gUploadRecordings As Boolean

    ''' <summary>
    ''' These fields hold the enum values below as plain Integers. Both enums start at 1, so the
    ''' default of 0 matches no member until a value is assigned.
    ''' </summary>
    Friend gDeviceFeatureFormatForVoice As Integer
    Friend gDeviceFeatureLocationFormatForVoice As Integer
    Friend gDeviceViewFormat As DeviceViewFormatValues

    Friend gUpdateCheckDelayMinutes As Integer
    Friend gDashboardsMenuFirst As Boolean

    Friend gDisableFindService As Boolean

    Friend gEnableASCIIPort As Boolean

    Friend gAllowBrowserImageCaching As Boolean

    Friend WebUIEnergyPage As WebUIEnergyPageBuilder
    Friend WebUIJSONPage As Web_UI_JSON
    Friend WebUIBootstrapDefaultPage As Web_UI_BootstrapDefault
    Friend WebUIInterfacesPage As WebUIInterfaces

    '' ****** global config vars ******

    Friend gFrameRate As Int32 = 10

    ''' smtp ip email interface options
    Friend gSMTPServer As String = ""
    Friend gSMTPTo As String = ""
    Friend gSMTPDefSubj As String = ""
    Friend gSMTPDefMess As String = ""
    Friend gSMTPUserName As String = ""
    Friend gSMTPDomain As String = ""
    Friend gSMTPFrom As String = ""
    Friend gSMTPPassword As String = ""
    ''' <summary>
    ''' 25 and, below, 110 are the standard unencrypted ports for SMTP and POP3.
    ''' </summary>
    Friend gSMTPPortNumber As Integer = 25

    Friend gGmailUser As String = ""
    Friend gGmailPass As String = ""

    Friend gPOPServer As String = ""
    Friend gPOPUsername As String = ""
    Friend gPOPPassword As String = ""
    Friend gPOPPort As Integer = 110
    Friend LogToConsole As Boolean
    Friend gLogSizeMB As Integer
    Friend gEnergySizeMB As Integer
    Friend gLogDaysToKeep As Integer
    Friend gHistorySizeMB As Integer
    Friend gHistoryDaysToKeep As Integer
    Friend gHistoryMinIntervalMs As Integer
    Friend gUPNPDiscoverEnabled As Boolean
    Friend gWIFIDHCP As Boolean
    Friend gEthDHCP As Boolean
    Friend gGlobalTempScaleF As Boolean
    Friend LastWANIP As String

    Friend gFirstTimeRun As Boolean
    Friend gLastRunVersion As String

    Friend gConfigFilename As String

    ''' <summary>
    ''' These voice prompt templates mark their slots with braces: {phrase}, {device} or {event}.
    ''' </summary>
    Friend gDeviceVRInConfirm As String = "Do you want me to {phrase}"
    Friend gDeviceVRConfirm As String = "Please confirm {phrase}"
    Friend gEventInVRConfirm As String = "Please confirm {phrase}"
    Friend gEventVRConfirm As String = "Do you want me to {phrase}"
    Friend gEventInNameConfirm As String = "Please confirm {phrase}"
    Friend gEventNameConfirm As String = "Do you want me to {phrase}"
    Friend gRemindInVRConfirm As String = "Please confirm {phrase}"
    Friend gRemindVRConfirm As String = "Do you want me to {phrase}"
    Friend gRemoveDelayDeviceConfirm As String = "Do you want me to {phrase}"
    Friend gRemoveDelayEventConfirm As String = "Do you want me to {phrase}"

    Friend gRemoveDelayDeviceEx As String = "OK, removing delayed device action events for {device}"
    Friend gRemoveDelayEventEx As String = "OK, removing delayed action events for {event}"
    Friend gDeviceVRInEx As String = "OK"
    Friend gDeviceVREx As String = "OK"
    Friend gEventInVREx As String = "OK"
    Friend gEventVREx As String = "OK, running the event {event}"
    Friend gEventInNameEx As String = "OK, scheduling {event} to be run in the future."
    Friend gEventNameEx As String = "OK, running the event {event}"
    ''' <summary>
    ''' This template has no placeholder and ends with "to", so the reminder text has to follow it
    ''' directly.
    ''' </summary>
    Friend gRemindEx As String = "OK, scheduling the reminder to"

    Friend gDialByMicrophone As Boolean = False

    Friend gLogEnabled As Boolean = True

    Friend gSpeechPort As Integer
    Friend gHideDevices As Boolean
    Friend gWideScreen As Boolean
    Friend EnablePowerfail As Boolean
    Friend PowerfailHours As Integer
    Friend PowerfailDelay As Integer
    Friend PowerfailNoScripts As Boolean
    ''' <summary>
    ''' Holds Date.MinValue until startup code assigns it.
    ''' </summary>
    Friend gProgStartTime As Date
    Friend gSWWatchdogEnabled As Boolean
    Friend gIgnoreTimeoutSecs As Integer
    Friend gIgnoreTimeout As Integer
    Friend gCurrentVoice As String
    Friend gTTSDevice As String
    Friend gAlwaysListenForCommands As Integer
    Friend gSpeakCommands As Boolean
    Friend gVerifyAllCommands As Boolean
    Friend gVerifyDateTimeCommands As Boolean
    Friend gUseAtt As Boolean
    Friend gLogSpeech As Boolean
    Friend gWebTempCondRef As Integer
    Friend gWebPostOnly As Boolean
    Friend gWebAllowFileAccess As Integer
    Friend gWebPageTitle As String
    Friend gCustomPageFile1 As String
    Friend gCustomPageDesc1 As String
    Friend gCustomPageFile2 As String
    Friend gCustomPageDesc2 As String
    Friend gCustomPageFile3 As String
    Friend gCustomPageDesc3 As String
    Friend gCustomPageFile4 As String
    Friend gCustomPageDesc4 As String
    Friend gCustomPassword As Boolean
    Friend BODY_OnLoad As String
    Friend gColShowDeviceImage As Boolean
    Friend gColLastChange As Boolean
    Friend gColType As Boolean
    Friend gColCode As Boolean
    Friend gLocLabel As String
    Friend gLocLabel2 As String
    Friend gNoScriptTimeout As Boolean
    Friend gLaunchWebStartup As Boolean
    Friend gUseIEBrowser As Boolean
    Friend gWebPassword As String
    Friend gWebSvrPort As Integer

    Friend gWebSvrSSLPort As Integer
    Friend gWebSvrSSLEnabled As Boolean

    Friend gServerAddressBind As String

    Friend gWebVoiceEnabled As Boolean
    Friend gWebVoiceDisplayDevices As Boolean
    Friend gWebSvrLogErrorsEnabled As Boolean
    Friend gWebSvrLogLoginsEnabled As Boolean
    Friend gLogLocalLogins As Boolean
    Friend gInactivityLogin As Boolean
    Friend gCertPW As String
    Friend server_cert_file As String

    Friend gNoPW192 As Boolean
    Friend gWebSubnets As String

    Friend IPBlock_BlockTimeMinutes As Integer
    Friend IPBlock_Fail_IntervalSeconds As Integer

    Friend gSMTPUseSSL As Boolean
    Friend gSMTPUseTLS As Boolean
    Friend gEmailUseGmail As Boolean

    Friend gPOPCheckTime As Integer
    Friend gPOPCheckForMail As Boolean
    Friend gPOPUseSSL As Boolean

    Friend gAlwaysMinToTray As Boolean
    Friend gLogMemEnabled As Boolean
    Friend gLogOrderBottom As Boolean
    Friend gLogShortTime As Boolean

    Friend gLongitude As String
    Friend gLatitude As String
    Friend gLocationSelection As String

    Friend gStartSpeakerClient As Boolean
    Friend gPhoneEnabled As Boolean

    Friend gPageViews As Integer


#Region "WebHook Model"
    ''' <summary>
    ''' Json.NET serializes the public fields HookType and url under those names. url starts empty,
    ''' so a hook read from JSON without a url keeps the empty string.
    ''' </summary>
    Public Class WebHook
        Public HookType As WebHookType
        Public url As String = ""
    End Class

#End Region


    ''' <summary>
    ''' 1 is the only defined value. A hook read from JSON without HookType gets 0, which matches no
    ''' member.
    ''' </summary>
    Public Enum WebHookType
        DeviceStatusValue = 1
    End Enum
    
    ''' <summary>
    ''' Only the first member is set explicitly; the next two follow on as 2 and 3. The location
    ''' enum below works the same way.
    ''' </summary>
    Public Enum DeviceFeatureFormatForVoiceValues
        eFeatureNameOnly = 1
        eFeatureNameWithDeviceName
        eFeatureNameDeviceNameOnly
    End Enum

    Public Enum DeviceFeatureLocationFormatForVoiceValues
        eIncludeLocation1 = 1
        eIncludeLocation2
        eIncludeBothLocation1AndLocation2
    End Enum

    ''' <summary>
    ''' Writes the whole of WebHookList to the Config file and replaces what was there. Any failure,
    ''' including a missing Config folder, is caught and printed, and the list in memory stays
    ''' unchanged.
    ''' </summary>
    Public Sub WebHookSave()
        Dim fn, json As String
        Try
            fn = FixPath(gExePath & "\Config\webhooks.json")
            Dim ser As New JsonSerializerSettings()
            ' With Auto, a "$type" entry is written only where an object's runtime type differs
            ' from its declared type. WebHooksLoad uses the same setting so such entries are read
            ' back.
            ser.TypeNameHandling = TypeNameHandling.Auto
            json = JsonConvert.SerializeObject(WebHookList, ser)
            ' WriteAllText creates the file or overwrites it, but it does not create the folder.
            File.WriteAllText(fn, json)
        Catch ex As Exception
            Console.WriteLine("error saving web hook data: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the hooks saved by WebHookSave. If the file does not exist, the current WebHookList
    ''' stays as it is.
    ''' </summary>
    Public Sub WebHooksLoad()
        Dim fn, json As String
        ' Set before the Try so the variable already has a value if an exception occurs before the
        ' file is read.
        json = ""
        Try
            fn = FixPath(gExePath & "\Config\webhooks.json")
            If File.Exists(fn) Then
                Dim ser As New JsonSerializerSettings()
                ser.TypeNameHandling = TypeNameHandling.Auto
                json = File.ReadAllText(fn)
                ' Replaces the list object rather than filling it, so any reference taken to the
                ' old list before loading no longer sees the hooks. A file holding only "null" or
                ' nothing at all gives an empty list.
                Dim loaded As List(Of WebHook) = JsonConvert.DeserializeObject(Of List(Of WebHook))(json, ser)
                If loaded Is Nothing Then loaded = New List(Of WebHook)
                ' The assignment comes only after deserialization succeeds, so malformed JSON
                ' leaves the earlier list in place.
                WebHookList = loaded
            End If
        Catch ex As Exception
            ' On failure, the file that could not be read is copied beside itself with a ".bad"
            ' suffix. This overwrites any earlier copy and keeps it for inspection before a later
            ' save overwrites the original.
            Console.WriteLine("error loading web hook data: " & ex.Message)
            Try
                ' If the path was never assigned because FixPath threw, File.Exists gets Nothing
                ' and returns False, so no copy is tried. The empty inner Catch keeps a failed
                ' copy from escaping the handler.
                If File.Exists(fn) Then File.Copy(fn, fn & ".bad", True)
            Catch
            End Try
        End Try
    End Sub

End Module
End Namespace
