' Loads, saves and resets the program's stored configuration by moving values between the settings
' store and module-level globals that the rest of the program reads. RestoreSettings runs at
' startup. It first applies a one-shot reset to defaults if one was requested. It then reads each
' key with a fallback default, converts it into its global, corrects a few values (file paths,
' coordinates, clamped limits) and writes some of them back. It ends by initialising backups and
' webhooks and raising gSettingsRestored. SaveOptionSettings writes a subset of those globals
' back, SaveReminders rewrites the reminder list in the numbered-key layout RestoreSettings reads,
' and DefaultSettings seeds a small fixed set of keys.
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Module Settings

    ''' <summary>
    ''' Writes the option globals back under the Settings section, each with True as the fourth
    ''' argument, where every other write in this module passes False. Only the keys listed here are
    ''' written; most globals that RestoreSettings loads are not saved by this method.
    ''' </summary>
    Public Sub SaveOptionSettings()
        'On Error Resume Next
        SaveConfigSetting("HomeSeer", "Settings", "EnablePowerfail", EnablePowerfail, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailHours", PowerfailHours, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailNoScripts", PowerfailNoScripts, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailDelay", PowerfailDelay, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gLatitude", gLatitude, True, "")
        ' The Boolean and numeric log globals are turned into text with ToString; the other values
        ' are passed as they are and converted implicitly by the call.
        SaveConfigSetting("HomeSeer", "Settings", "gLogEnabled", gLogEnabled.ToString, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gLogSize", gLogSize.ToString, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gAlwaysMinToTray", gAlwaysMinToTray, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", gWebSvrPort, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrLogErrorsEnabled", gWebSvrLogErrorsEnabled, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrLogLoginsEnabled", gWebSvrLogLoginsEnabled, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebPassword", gWebPassword, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebVoiceEnabled", gWebVoiceEnabled, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebVoiceDisplayDevices", gWebVoiceDisplayDevices, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gInactivityLogin", gInactivityLogin, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gSpeechPort", gSpeechPort, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gSpeakCommands", gSpeakCommands, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gUseAtt", gUseAtt, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gLogSpeech", gLogSpeech, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gAlwaysListenForCommands", gAlwaysListenForCommands, True, "")
        SaveConfigSetting("HomeSeer", "Settings", "gNewEventDisabled", gNewEventDisabled, True, "")
    End Sub

    ''' <summary>
    ''' Startup loader that fills the settings globals from the store. The order of steps matters.
    ''' The reset-to-defaults check runs before any read, so the reads see the defaults.
    ''' gFirstTimeStartup is read before the dashboards setting uses it. gSettingsRestored is set
    ''' only when every step has run. A conversion error in a read outside a Try block, such as a
    ''' non-numeric LastDevRef or gASCIIPort, propagates to the caller and skips everything after
    ''' it, including gSettingsRestored.
    ''' </summary>
    Public Sub RestoreSettings()
        Dim version As String = EXEVersion
        ' The restore flag is cleared before DefaultSettings runs, so the reset happens only once
        ' even if writing the defaults throws, which the empty handler swallows.
        If CInt(GetConfigSetting("HomeSeer", "Settings", "restore", 0)) = 1 Then
            Try
                SaveConfigSetting("HomeSeer", "Settings", "restore", 0, False, "")
                DefaultSettings()
            Catch ex As Exception

            End Try
        End If
        ' The product name read from oemsettings.ini feeds two values below: the default data file
        ' name and the default web page title.
        sOEMProduct = GetSettingWithFile("", "Settings", "product", "VALBEDEX", "oemsettings.ini")
        ' Convert.ToInt32 throws on non-numeric text, and this read has no handler, so a damaged
        ' LastDevRef value stops the whole restore at this point.
        GenDevRef_LastUsed = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "LastDevRef", "2"))
        ' A stored counter above 50,000,000 is treated as out of range and restarts at 2; for
        ' example 50000001 becomes 2, while 50000000 is kept.
        If GenDevRef_LastUsed > 50000000 Then GenDevRef_LastUsed = 2
        ' Val parses only the leading numeric part, so "3x" gives 3 and plain text gives 0 instead
        ' of throwing.
        gDebug = Val(GetConfigSetting("HomeSeer", "Settings", "gDebug", "0").Trim)
        Try
            ' Assigning the returned text to a typed global converts it implicitly; text that
            ' cannot be converted throws, and the empty handler then keeps the global's earlier
            ' value. The same pattern covers the other Try-wrapped reads below.
            gSWWatchdogEnabled = GetConfigSetting("HomeSeer", "Settings", "gSWWatchdogEnabled", "False") 'do it this way to handle type of system variable
        Catch ex As Exception

        End Try
        Try
            ' gFirstTimeRun is captured here, before it is stored as False further down, so this
            ' run still sees True on a fresh install while every later run sees False.
            gFirstTimeRun = GetConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "True") 'do it this way to handle type of system variable
        Catch ex As Exception

        End Try
        gLastRunVersion = GetConfigSetting("HomeSeer", "Settings", "gLastRunVersion", "").Trim
        Try
            ' The shutdown flag is kept in its own shutdown.ini file rather than the main store.
            gLastShutdownOK = GetSettingWithFile("", "Settings", "gLastShutdownOK", "False", "shutdown.ini") 'do it this way to handle type of system variable
        Catch ex As Exception

        End Try
        ' The flag is set to False as soon as it has been read. The next start therefore reads
        ' False unless something sets it back to True before then, and on a non-first run that
        ' triggers the warning below.
        SaveConfigSetting("HomeSeer", "Settings", "gLastShutdownOK", "False", False, "shutdown.ini")

        Try
            ' If the stored value is not a valid Boolean, the handler still writes False, so the
            ' first-run state is cleared either way.
            If Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", True)) Then SaveConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "False", False, "")
        Catch ex As Exception
            SaveConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "False", False, "")
        End Try

        Try
            gLogLocalLogins = GetConfigSetting("HomeSeer", "Settings", "gLogLocalLogins", True)
        Catch ex As Exception

        End Try

        Try
            ' Failure to create the Logs folder is ignored here, and startup continues without it.
            If Not IO.Directory.Exists(FixPath(gExePath & "\Logs")) Then IO.Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
        Catch ex As Exception

        End Try
        ' Normalises the data file name. An empty setting becomes the product name followed by
        ' "Data.json". A value containing a drive colon or a path separator is cut down to its
        ' file name. Both corrected forms are saved back to the store.
        gConfigFilename = GetConfigSetting("HomeSeer", "Settings", "gConfigFilename", "")
        If gConfigFilename = "" Then
            gConfigFilename = sOEMProduct & "Data.json"
            SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", gConfigFilename, False, "")
        ElseIf (gConfigFilename.Contains(":") Or gConfigFilename.Contains("\") Or gConfigFilename.Contains("/")) Then
            ' For example, "D:\old\My.json" becomes "My.json" and is stored that way, so a full
            ' path never survives in the setting.
            gConfigFilename = IO.Path.GetFileName(gConfigFilename)
            SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", gConfigFilename, False, "")
        End If
        ' Whatever name remains is always placed inside the Data folder under gExePath, so the
        ' data file cannot sit outside that folder.
        gConfigFilename = FixPath(gExePath & "\Data\" & gConfigFilename)
        ' The warning is written only when this is not the first run and the previous run's
        ' shutdown flag was still False.
        If gFirstTimeRun = False AndAlso gLastShutdownOK = False Then WriteMon("Warning", "HomeSeer was not shut down successfully the previous time it was started.", "", 0, "HomeSeer", 0, True, 0, 0)

        Try
            gUserListScriptAccess = GetConfigSetting("HomeSeer", "Settings", "gUserListScriptAccess", "True") 'do it this way to handle type of system variable
        Catch ex As Exception

        End Try

        Dim lBlockFailures As Integer
        Try
            IPBlock_BlockTimeMinutes = Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_BlockTimeMinutes", "10").Trim)
        Catch ex As Exception

        End Try
        Try
            lBlockFailures = Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Failures", "8").Trim)
        Catch ex As Exception

        End Try
        ' The failure count is read into a local and clamped to 1..20 before it is published, so
        ' IPBlock_Failures never holds a value outside that range. For example, "0" or non-numeric
        ' text (Val gives 0) becomes 1, and "35" becomes 20; the block time and the interval are
        ' not clamped.
        If (lBlockFailures < 1) Then lBlockFailures = 1
        If (lBlockFailures > 20) Then lBlockFailures = 20
        IPBlock_Failures = lBlockFailures
        Try
            IPBlock_Fail_IntervalSeconds = Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Fail_IntervalSeconds", "10").Trim)
        Catch ex As Exception

        End Try
        Try
            IPBlock_Enabled = GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Enabled", "False").Trim
        Catch ex As Exception

        End Try

        Try
            gWebAllowFileAccess = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gWebAllowFileAccess", "0"))
        Catch ex As Exception

        End Try
        gSelectedGroup = GetConfigSetting("HomeSeer", "Settings", "gSelectedGroup", "All Groups")

        ' On a first run the labels default to "Room" and "Floor" with location-first False, and
        ' all three are written back, fixing them for later runs. On later runs, missing keys fall
        ' back to "Location" and "Location 2" with location-first True, and nothing is written.
        If gFirstTimeRun = True Then
            gLocLabel = GetConfigSetting("HomeSeer", "Settings", "gLocLabel", "Room").Trim
            gLocLabel2 = GetConfigSetting("HomeSeer", "Settings", "gLocLabel2", "Floor").Trim
            Try
                bLocationFirst = GetConfigSetting("HomeSeer", "Settings", "bLocationFirst", "False").Trim
            Catch ex As Exception

            End Try
            SaveConfigSetting("HomeSeer", "Settings", "gLocLabel", gLocLabel, False, "")
            SaveConfigSetting("HomeSeer", "Settings", "gLocLabel2", gLocLabel2, False, "")
            SaveConfigSetting("HomeSeer", "Settings", "bLocationFirst", bLocationFirst.ToString, False, "")
        Else
            gLocLabel = GetConfigSetting("HomeSeer", "Settings", "gLocLabel", "Location").Trim
            gLocLabel2 = GetConfigSetting("HomeSeer", "Settings", "gLocLabel2", "Location 2").Trim
            Try
                bLocationFirst = GetConfigSetting("HomeSeer", "Settings", "bLocationFirst", "True").Trim
            Catch ex As Exception

            End Try
        End If

        Try
            bUseLocDrillDown = GetConfigSetting("HomeSeer", "Settings", "bUseLocDrillDown", "True").Trim
        Catch ex As Exception

        End Try

        Try
            gSecurityMode = GetConfigSetting("HomeSeer", "Settings", "gSecurityMode", "0")
            ' The offset shares a Try block with gSecurityMode, so a mode value that fails
            ' conversion also skips reading the offset.
            gSecurityOffset = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSecurityOffset", 30))
        Catch ex As Exception

        End Try

        gLatitude = GetConfigSetting("HomeSeer", "Settings", "gLatitude", "0")
        gLongitude = GetConfigSetting("HomeSeer", "Settings", "gLongitude", "0")
        ' Only the latitude is tested: a latitude of "0" replaces both coordinates with the
        ' built-in pair and saves them, even when a longitude had been stored.
        If gLatitude = "0" Then
            'got a bad lat/lon so set a default location
            gLatitude = "42.22"
            gLongitude = "71.03"
            SaveConfigSetting("HomeSeer", "Settings", "gLongitude", gLongitude, False, "")
            SaveConfigSetting("HomeSeer", "Settings", "gLatitude", gLatitude, False, "")
        End If

        ' The longitude sign is inverted in memory after loading; for example, "71.03" becomes
        ' "-71.03" and "-5.5" becomes "5.5". When the default pair was just saved above, the store
        ' holds the unflipped value.
        If gLongitude <> "" Then
            gLongitude = gLongitude.Trim
            If gLongitude.StartsWith("-") Then
                gLongitude = gLongitude.Substring(1)
            Else
                gLongitude = "-" & gLongitude
            End If
        End If
        gLocationSelection = GetConfigSetting("HomeSeer", "Settings", "gLocationSelection", "Manually Enter Longitude and Latitude")

        Try
            ' These reads share one Try block, so the first value that fails conversion skips
            ' every read after it. For example, a non-numeric gLogSizeMB leaves the energy,
            ' history and log display settings at their earlier values.
            gLogEnabled = GetConfigSetting("HomeSeer", "Settings", "gLogEnabled", "True") 'do it this way to handle type of system variable
            gLogSizeMB = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gLogSizeMB", "50"))
            gEnergySizeMB = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gEnergySizeMB", "50"))
            gLogDaysToKeep = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gLogDaysToKeep", "14"))
            gEnableHistory = GetConfigSetting("HomeSeer", "Settings", "gEnableHistory", "True")
            gHistorySizeMB = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gHistorySizeMB", "100"))
            gHistoryDaysToKeep = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gHistoryDaysToKeep", "90"))
            gHistoryMinIntervalMs = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gHistoryMinIntervalMs", "200"))
            gLogMemEnabled = GetConfigSetting("HomeSeer", "Settings", "gLogMemEnabled", "True")
            gLogOrderBottom = GetConfigSetting("HomeSeer", "Settings", "gLogOrderBottom", "False")
            gLogShortTime = GetConfigSetting("HomeSeer", "Settings", "gLogShortTime", "False")
            gNoScriptTimeout = GetConfigSetting("HomeSeer", "Settings", "gNoScriptTimeout", "0")
            gUseIEBrowser = GetConfigSetting("HomeSeer", "Settings", "gUseIEBrowser", "True")
            gLaunchWebStartup = GetConfigSetting("HomeSeer", "Settings", "gLaunchWebStartup", "True") 'do it this way to handle type of system variable
        Catch ex As Exception

        End Try

        Try
            gInactivityLogin = GetConfigSetting("HomeSeer", "Settings", "gInactivityLogin", False)
        Catch ex As Exception

        End Try

        gSMTPUserName = GetConfigSetting("HomeSeer", "Settings", "gSMTPUserName", "")
        gSMTPDomain = GetConfigSetting("HomeSeer", "Settings", "gSMTPDomain", "")
        ' The SMTP password is stored hex-encoded and encrypted. It is decoded and decrypted with
        ' CRYPTO_PW, and if that yields an empty string, the same stored text is decrypted again
        ' with the key argument left empty.
        Dim gSMTPPasswordTemp As String = GetConfigSetting("HomeSeer", "Settings", "gSMTPPassword", "") 'temp string since gSMTPPassword doesn't have a 16 char limit
        gSMTPPassword = DecryptData(DecodeHex(gSMTPPasswordTemp, Nothing), CRYPTO_PW, "", "")
        If gSMTPPassword = "" Then
            Dim gSMTPPasswordTemp2 As String = GetConfigSetting("HomeSeer", "Settings", "gSMTPPassword", "")
            gSMTPPassword = DecryptData(DecodeHex(gSMTPPasswordTemp2, Nothing), "", "", "")
        End If
        gSMTPServer = GetConfigSetting("HomeSeer", "Settings", "gSMTPServer", "")
        gSMTPTo = GetConfigSetting("HomeSeer", "Settings", "gSMTPTo", "")
        gSMTPDefSubj = GetConfigSetting("HomeSeer", "Settings", "gSMTPDefSubj", "")
        gSMTPDefMess = GetConfigSetting("HomeSeer", "Settings", "gSMTPDefMess", "")
        gSMTPFrom = GetConfigSetting("HomeSeer", "Settings", "gSMTPFrom", "")
        gPOPServer = GetConfigSetting("HomeSeer", "Settings", "gPOPServer", "")
        gPOPUsername = GetConfigSetting("HomeSeer", "Settings", "gPOPUsername", "")
        Try
            gPOPPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gPOPPort", "110"))
            Dim gPOPPasswordTemp As String = GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", "") 'temp string since gPOPPassword doesn't have a 16 char limit
            ' Unlike the SMTP password, an empty decryption result here falls back to the raw
            ' stored text, which is used as it is.
            gPOPPassword = DecryptData(DecodeHex(gPOPPasswordTemp, Nothing), CRYPTO_PW, "", "")
            If gPOPPassword = "" Then gPOPPassword = GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", "")
            gPOPCheckTime = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gPOPCheckTime", 10))
            gPOPCheckForMail = GetConfigSetting("HomeSeer", "Settings", "gPOPCheckForMail", "False") 'do it this way to handle type of system variable
            gEmailUseGmail = GetConfigSetting("HomeSeer", "Settings", "gEmailUseGmail", "False")
        Catch ex As Exception

        End Try
        gGmailUser = GetConfigSetting("HomeSeer", "Settings", "gGmailUser", "")
        Dim gGmailPassTemp As String = GetConfigSetting("HomeSeer", "Settings", "gGmailPass", "")
        ' The mail account password follows the same two-step decryption as the SMTP password
        ' above.
        gGmailPass = DecryptData(DecodeHex(gGmailPassTemp, Nothing), CRYPTO_PW, "", "")
        If gGmailPass = "" Then
            Dim gGmailPassTemp2 As String = GetConfigSetting("HomeSeer", "Settings", "gGmailPass", "")
            gGmailPass = DecryptData(DecodeHex(gGmailPassTemp2, Nothing), "", "", "")
        End If
        'HS2.5 additions for Gmail/SSL support
        Try
            gPOPUseSSL = GetConfigSetting("HomeSeer", "Settings", "gPOPUseSSL", "False") 'do it this way to handle type of system variable
            gSMTPUseSSL = GetConfigSetting("HomeSeer", "Settings", "gSMTPUseSSL", False)
            gSMTPUseTLS = GetConfigSetting("HomeSeer", "Settings", "gSMTPUseTLS", False)
            gSMTPPortNumber = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSMTPPortNumber", 25))
            gWebPostOnly = GetConfigSetting("HomeSeer", "Settings", "gWebPostOnly", False)
            Try
                ' The nested Try gives the web port a fallback of 80, so a bad port value does not
                ' skip the SSL, logging and password reads that follow in the outer block.
                gWebSvrPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gWebSvrPort", "80"))
            Catch e1 As Exception
                gWebSvrPort = 80
            End Try
            gWebSvrSSLPort = GetConfigSetting("HomeSeer", "Settings", "gWebSvrSSLPort", "443")
            gWebSvrSSLEnabled = GetConfigSetting("HomeSeer", "Settings", "gWebSvrSSLEnabled", "0")
            gWebSvrLogErrorsEnabled = GetConfigSetting("HomeSeer", "Settings", "gWebSvrLogErrorsEnabled", "1")
            gWebSvrLogLoginsEnabled = GetConfigSetting("HomeSeer", "Settings", "gWebSvrLogLoginsEnabled", "1")
            gWebPassword = GetConfigSetting("HomeSeer", "Settings", "gWebPassword", "")
        Catch e As Exception
            'ignore errors here since settings may not have been set yet
        End Try

        'Load up Users
        Try
            ' A failure while loading users is swallowed, so the remaining settings still load.
            LoadUsers()
        Catch ex As Exception

        End Try

        Try
            gCustomPageFile1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile1", "")
            gStartWithCustom = GetConfigSetting("HomeSeer", "Settings", "gStartWithCustom", 0)
            gCustomPassword = GetConfigSetting("HomeSeer", "Settings", "gCustomPassword", False)
            gNoPW192 = GetConfigSetting("HomeSeer", "Settings", "gNoPW192", True)
        Catch ex As Exception
        End Try
        ' The reads from here to the next Try have no handler; a read that throws ends the restore
        ' at that point.
        gWebSubnets = GetConfigSetting("HomeSeer", "Settings", "gWebSubnets", "")

        gWebPageTitle = GetConfigSetting("HomeSeer", "Settings", "gWebPageTitle", sOEMProduct & " Web Control")
        gSelectedGroupWeb = GetConfigSetting("HomeSeer", "Display", "gSelectedGroupWeb", "All Groups")

        BODY_OnLoad = GetConfigSetting("HomeSeer", "Settings", "BODY_OnLoad", "")

        Try
            gColShowDeviceImage = GetConfigSetting("HomeSeer", "Settings", "gColShowDeviceImage", False)
            gColLastChange = GetConfigSetting("HomeSeer", "Settings", "gColLastChange", True)
            gColType = GetConfigSetting("HomeSeer", "Settings", "gColType", False)
            gColCode = GetConfigSetting("HomeSeer", "Settings", "gColCode", False)
        Catch ex As Exception

        End Try

        ' This Boolean read sits outside any Try block, so text that cannot convert throws out of
        ' RestoreSettings and skips every later step.
        gEnableDeviceRefColumn = GetConfigSetting("HomeSeer", "Settings", "gEnableDeviceRefColumn", False)

        gCustomPageDesc1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc1", "")
        gCustomPageFile1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile1", "")
        gCustomPageDesc2 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc2", "")
        gCustomPageDesc3 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc3", "")
        gCustomPageDesc4 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc4", "")
        gCustomPageFile2 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile2", "")
        gCustomPageFile3 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile3", "")
        gCustomPageFile4 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile4", "")

        gStartupScript = GetConfigSetting("HomeSeer", "Settings", "gStartupScript", "Startup.vb")
        gShutdownScript = GetConfigSetting("HomeSeer", "Settings", "gShutdownScript", "")

        Try
            gWebVoiceEnabled = GetConfigSetting("HomeSeer", "Settings", "gWebVoiceEnabled", 0) 'do it this way to handle type of system variable
            gWebVoiceDisplayDevices = GetConfigSetting("HomeSeer", "Settings", "gWebVoiceDisplayDevices", 0)

        Catch ex As Exception

        End Try
        Try
            gSpeechPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSpeechPort", SPEECH_PORT_DEFAULT))
            gDefaultSpeakerClients = GetConfigSetting("HomeSeer", "Settings", "gDefaultSpeakerClients", "").Trim

            gAlwaysListenForCommands = GetConfigSetting("HomeSeer", "Settings", "gAlwaysListenForCommands", 0)
            gSpeakCommands = GetConfigSetting("HomeSeer", "Settings", "gSpeakCommands", 1)
            gVerifyAllCommands = GetConfigSetting("HomeSeer", "Settings", "gVerifyAllCommands", "True")
            gVerifyDateTimeCommands = GetConfigSetting("HomeSeer", "Settings", "gVerifyDateTimeCommands", "True")
            gIgnoreTimeout = GetConfigSetting("HomeSeer", "Settings", "gIgnoreTimeout", "1")
            gIgnoreTimeoutSecs = GetConfigSetting("HomeSeer", "Settings", "gIgnoreTimeoutSecs", "30")

            gUseAtt = GetConfigSetting("HomeSeer", "Settings", "gUseAtt", 1)
            gLogSpeech = GetConfigSetting("HomeSeer", "Settings", "gLogSpeech", True)
            gTTSDevice = GetConfigSetting("HomeSeer", "Settings", "gTTSDevice", "System Default")
        Catch ex As Exception

        End Try

        'Default Phrases section
        gDeviceVRInConfirm = GetConfigSetting("HomeSeer", "Settings", "gDeviceVRInConfirm", "Do you want me to {phrase}")
        ' The {phrase}, {device} and {event} markers in these defaults are stored literally;
        ' nothing in this method substitutes them.
        gDeviceVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gDeviceVRConfirm", "Please confirm {phrase}")
        gEventInVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventInVRConfirm", "Please confirm {phrase}")
        gEventVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventVRConfirm", "Do you want me to {phrase}")
        gEventInNameConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventInNameConfirm", "Please confirm {phrase}")
        gEventNameConfirm = GetConfigSetting("HomeSeer", "Settings", "gEventNameConfirm", "Do you want me to {phrase}")
        gRemindInVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemindInVRConfirm", "Please confirm {phrase}")
        gRemindVRConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemindVRConfirm", "Do you want me to {phrase}")
        gRemoveDelayDeviceEx = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayDeviceEx", "OK, removing delayed device action events for {device}")
        gRemoveDelayEventEx = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayEventEx", "OK, removing delayed action events for {event}")
        gRemoveDelayDeviceConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayDeviceConfirm", "Do you want me to {phrase}")
        gRemoveDelayEventConfirm = GetConfigSetting("HomeSeer", "Settings", "gRemoveDelayEventConfirm", "Do you want me to {phrase}")
        gDeviceVRInEx = GetConfigSetting("HomeSeer", "Settings", "gDeviceVRInEx", "OK, I will {phrase}")
        gDeviceVREx = GetConfigSetting("HomeSeer", "Settings", "gDeviceVREx", "OK, I will {phrase}")
        gEventInVREx = GetConfigSetting("HomeSeer", "Settings", "gEventInVREx", "OK, scheduling {event} to be run in the future.")
        gEventVREx = GetConfigSetting("HomeSeer", "Settings", "gEventVREx", "OK, running the event {event}")
        gEventInNameEx = GetConfigSetting("HomeSeer", "Settings", "gEventInNameEx", "OK, scheduling {event} to be run in the future.")
        gEventNameEx = GetConfigSetting("HomeSeer", "Settings", "gEventNameEx", "OK, running the event {event}")
        gRemindEx = GetConfigSetting("HomeSeer", "Settings", "gRemindEx", "OK, scheduling the reminder to")

        'Do we dial by microphone to check for voice commands (for e.g. if more than one phone connected to PC)?
        'If so, we first pick up using the handset and start talking, then we hang up.
        Try
            gDialByMicrophone = GetConfigSetting("HomeSeer", "Settings", "gDialByMicrophone", "False").Trim
        Catch ex As Exception

        End Try
        Try
            ' These four reads share one Try block, so a bad gNewEventDisabled value also leaves
            ' the date and time formats and LastWANIP unread.
            gNewEventDisabled = GetConfigSetting("HomeSeer", "Settings", "gNewEventDisabled", "False").Trim
            gTimeVarUS_EN = GetConfigSetting("HomeSeer", "Settings", "gTimeVarUS_EN", "True").Trim
            gDateVarUS_EN = GetConfigSetting("HomeSeer", "Settings", "gDateVarUS_EN", "True").Trim
            LastWANIP = GetConfigSetting("HomeSeer", "Settings", "LastWANIP", "")
        Catch ex As Exception

        End Try

        gAllowJSONRequests = GetConfigSetting("HomeSeer", "Settings", "gAllowJSONRequests", "True").Trim

        'Read stored reminder info
        Try
            Dim index, temp As Integer
            Dim s As String = ""
            index = 0
            temp = 0

            ' Reminders are stored as numbered key groups (Label_n, Type_n, Dest_n, Line_n)
            ' starting at 0. Reading stops at the first Label_n that returns the sentinel default,
            ' so the numbering must have no gaps, which SaveReminders ensures.
            s = GetConfigSetting("HomeSeer", "Reminders", "Label_" & index.ToString, "NadaZilch")
            While s <> "NadaZilch"
                Dim p As New Global_Vars2.Reminder_People
                p.Label = s
                ' Type and line go through Val, so a non-numeric value becomes 0, and the reminder
                ' type is cast from that number.
                temp = Val(GetConfigSetting("HomeSeer", "Reminders", "Type_" & index.ToString, "0"))
                p.Type = CType(temp, Reminder_Type)
                s = GetConfigSetting("HomeSeer", "Reminders", "Dest_" & index.ToString, "")
                p.Dest_Info = s
                temp = Val(GetConfigSetting("HomeSeer", "Reminders", "Line_" & index.ToString, "0"))
                p.Phone_Line = temp
                ' Entries are keyed by the trimmed, lower-cased label, so " Office Phone " is
                ' stored under "office phone". Any exception in the loop, including one raised
                ' while adding an entry, ends the loop through the handler, so later entries are
                ' not loaded.
                gReminders.Add(p.Label.Trim.ToLower, p)
                index = index + 1
                s = GetConfigSetting("HomeSeer", "Reminders", "Label_" & index.ToString, "NadaZilch")
            End While
        Catch ex As Exception
        End Try

        Try
            gUPNPDiscoverEnabled = GetConfigSetting("HomeSeer", "Settings", "gUPNPDiscoverEnabled", "False").Trim
        Catch ex As Exception

        End Try

        Try
            Dim sTemp As String = ""
            ' A one-letter format key can override the saved scale. "X" keeps gGlobalTempScaleF as
            ' stored, "F" forces Fahrenheit, and any other first letter, such as "C", forces
            ' Celsius. In both forced cases the scale is saved and the format key is blanked.
            sTemp = GetConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "X") 'F/C/X
            ' Trim and ToUpper make " f" count the same as "F".
            sTemp = Left(sTemp.Trim, 1).ToUpper
            If sTemp = "X" Then
                gGlobalTempScaleF = GetConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "True").Trim
            ElseIf sTemp = "F" Then
                gGlobalTempScaleF = True
                SaveConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "True", False, "")
                SaveConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "", False, "")
            Else
                gGlobalTempScaleF = False
                SaveConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "False", False, "")
                SaveConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "", False, "")
            End If
        Catch ex As Exception
        End Try

        Try
            '*************** Status Images Section below if width and/or height is 0, then don't outout image height/width tag (natural size)

            gStatusImageSizeWidth = Convert.ToInt32(GetConfigSetting("HomeSeer", "Display", "StatusImageSizeWidth", 32))
            gStatusImageSizeHeight = Convert.ToInt32(GetConfigSetting("HomeSeer", "Display", "StatusImageSizeHeight", 32))

            ' With the defaults of 32 and 32, the result is the attribute text ' width="32"
            ' height="32"'; a 0 in either dimension drops both attributes.
            If gStatusImageSizeWidth = 0 Or gStatusImageSizeHeight = 0 Then
                gStatusImageSize = "" 'use the natural image size
            Else
                gStatusImageSize = " width=""" & CStr(gStatusImageSizeWidth) & """ height=""" & CStr(gStatusImageSizeHeight) & """"
            End If

            'speakers
            server_cert_file = GetConfigSetting("HomeSeer", "Settings", "server_cert_file", "server.pfx")
            gCertPW = GetConfigSetting("HomeSeer", "Settings", "gCertPW", "test")
            gStartSpeakerClient = GetConfigSetting("HomeSeer", "Settings", "gStartSpeakerClient", "False").Trim

            gPhoneEnabled = GetConfigSetting("HomeSeer", "Settings", "gPhoneEnabled", "False").Trim
        Catch ex As Exception

        End Try

        Try
            ' If the rate cannot be parsed as a Double, the handler keeps the previous value.
            gEnergyRatekwh = Convert.ToDouble(GetConfigSetting("HomeSeer", "Settings", "gEnergyRatekwh", ".13"))
        Catch ex As Exception

        End Try

        '//////////EXE
        gAllowBrowserImageCaching = GetConfigSetting("HomeSeer", "Settings", "gAllowBrowserImageCaching", "False").Trim
        gEnableASCIIPort = GetConfigSetting("HomeSeer", "Settings", "gEnableASCIIPort", "False").Trim
        ' This port read and the flags around it have no handler, so a non-numeric port stops the
        ' restore here.
        gASCIIPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gASCIIPort", "11000").Trim)
        gCreateVirtDevicesForCountersTimers = GetConfigSetting("HomeSeer", "Settings", "gCreateVirtDevicesForCountersTimers", "True").Trim

        gEnableEnergy = GetConfigSetting("HomeSeer", "Settings", "gEnableEnergy", "True").Trim
        gEnableDeviceStatusPage = GetConfigSetting("HomeSeer", "Settings", "gEnableDeviceStatusPage", "False").Trim
        gEnableEventProcessing = GetConfigSetting("HomeSeer", "Settings", "gEnableEventProcessing", "True").Trim

        gStartPluginsInBackground = GetConfigSetting("HomeSeer", "Settings", "gStartPluginsInBackground", "False").Trim

        ' A legacy gUseFindService value of False forces gDisableFindService on, and the legacy
        ' key is then deleted. After that, the old key no longer affects later starts.
        Dim tempUseFindService As Boolean = GetConfigSetting("HomeSeer", "Settings", "gUseFindService", "True").Trim
        gDisableFindService = GetConfigSetting("HomeSeer", "Settings", "gDisableFindService", "False").Trim
        If tempUseFindService = False Then gDisableFindService = True
        DeleteSettingWithFile("settings", "gUseFindService", "")

        gHideFeaturesBar = GetConfigSetting("HomeSeer", "Settings", "gHideFeaturesBar", "False").Trim

        gDetailedLog = GetConfigSetting("HomeSeer", "Settings", "gDetailedLog", "False").Trim

        Try
            Dim di As IO.DirectoryInfo
            Dim diarr As IO.DirectoryInfo()
            Dim dri As IO.DirectoryInfo
            ' Searches the subfolders of the images folder for one named "status"
            ' (case-insensitive) and reads its setname.txt into gIconSet; the file name match is
            ' case-sensitive. Exit Try leaves both loops at the first match. If the folder is
            ' missing, GetDirectories throws and gIconSet keeps its earlier value.
            di = New IO.DirectoryInfo(FixPath(gExePath & "\html\images\HomeSeer\"))
            diarr = di.GetDirectories()
            For Each dri In diarr
                Dim FileName As String = IO.Path.GetFileNameWithoutExtension(dri.FullName)
                If IO.Path.GetFileNameWithoutExtension(dri.FullName).ToLower = "status" Then
                    Dim fiarr As IO.FileInfo()
                    Dim fri As IO.FileInfo
                    fiarr = dri.GetFiles()
                    For Each fri In fiarr
                        If IO.Path.GetFileName(fri.FullName) = "setname.txt" Then
                            gIconSet = IO.File.ReadAllText(fri.FullName)
                            Exit Try
                        End If
                    Next
                End If

            Next dri
        Catch ex As Exception
            'ignore errors
        End Try

        '//////////HST
        gTunnelServer = GetConfigSetting("HomeSeer", "Settings", "gTunnelServer", "Default")
        Try
            ' Convert.ToInt32 on the trimmed text throws on non-numeric input; the bare Catch
            ' keeps the previous view format.
            gDeviceViewFormat = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gDeviceViewFormat", 0).Trim)
        Catch
        End Try

        PluginDebug = GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False")

        Try
            gMaxDevicesForDisplay = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gMaxDevicesForDisplay", 500).Trim)
        Catch
        End Try


        Try
            ' These two values come from their own ini file rather than the main store. CBool
            ' throws on text that is not a Boolean, and because both reads share one Try block, a
            ' bad first value also skips the second.
            gUploadRecordings = CBool(Trim(GetSettingWithFile("", "Settings", "gUploadRecordings", "False", "hspi_HSTouch.ini"))) 'do it this way to handle type of system variable
            gFoscamDiscover = CBool(Trim(GetSettingWithFile("", "Settings", "gFoscamDiscover", "True", "hspi_HSTouch.ini")))
        Catch ex As Exception

        End Try

        Try
            gLogAutoUpdate = GetConfigSetting("HomeSeer", "Settings", "gLogAutoUpdate", "False").Trim
        Catch ex As Exception

        End Try

        Try
            gFirstTimeStartup = GetConfigSetting("HomeSeer", "Settings", "gFirstTimeStartup", "False").Trim
        Catch ex As Exception

        End Try

        Try
            gDisableWindowsUpdates = GetConfigSetting("HomeSeer", "Settings", "gDisableWindowsUpdates", "False").Trim
            ' Only a True setting calls SetWindowsUpdates; a False setting changes nothing here.
            If gDisableWindowsUpdates = True Then SetWindowsUpdates(False) 'normally this is handled when switching to Settings, but here just to make sure False state is enforced
        Catch ex As Exception

        End Try

        Try
            gShowBetaPlugins = GetConfigSetting("HomeSeer", "Settings", "gShowBetaPlugins", "False").Trim
        Catch ex As Exception

        End Try

        Try
            gAckLabsUsage = GetConfigSetting("HomeSeer", "Settings", "gAckLabsUsage", "False").Trim
        Catch ex As Exception

        End Try
        Try
            gHSTouchTTSVoice = GetConfigSetting("HomeSeer", "Settings", "gHSTouchTTSVoice", "").Trim
        Catch ex As Exception

        End Try

        Try
            gStyleSheetFile = GetConfigSetting("HomeSeer", "Settings", "gStyleSheetFile", "style.css").Trim
        Catch ex As Exception

        End Try
        Try
            gHideFeaturesWhenRootIsHidden = GetConfigSetting("HomeSeer", "Settings", "gHideFeaturesWhenRootIsHidden", "True").Trim
        Catch ex As Exception

        End Try

        Try
            gEventlistDetail = GetConfigSetting("HomeSeer", "Settings", "gEventlistDetail", "False").Trim
        Catch ex As Exception

        End Try

        Try
            NotificationsHidePromo = GetConfigSetting("HomeSeer", "Settings", "NotificationsHidePromo", "False").Trim
        Catch ex As Exception

        End Try

        Try
            NotificationsHideNews = GetConfigSetting("HomeSeer", "Settings", "NotificationsHideNews", "False").Trim
        Catch ex As Exception

        End Try

        Try
            gLogDeviceStatusChanges = GetConfigSetting("HomeSeer", "Settings", "gLogDeviceStatusChanges", "False").Trim
        Catch ex As Exception

        End Try

        Try
            gLogDeviceStatusSets = GetConfigSetting("HomeSeer", "Settings", "gLogDeviceStatusSets", "False").Trim
        Catch ex As Exception

        End Try

        Try
            gDashboardsMenuFirst = GetConfigSetting("HomeSeer", "Settings", "gDashboardsMenuFirst", "False").Trim
            ' This relies on gFirstTimeStartup having been read above. When it is True, this value
            ' is forced to True regardless of what is stored, and the forced value is not saved.
            If gFirstTimeStartup = True Then
                gDashboardsMenuFirst = True 'new installation, so set this to default to True
            End If
        Catch ex As Exception

        End Try

        Try
            gUpdateCheckDelayMinutes = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gUpdateCheckDelayMinutes", 2).Trim)
        Catch
        End Try
        Try
            gDeviceFeatureFormatForVoice = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gDeviceFeatureFormatForVoice", 2).Trim)
        Catch
        End Try
        Try
            gDeviceFeatureLocationFormatForVoice = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gDeviceFeatureLocationFormatForVoice", 3).Trim)
        Catch
        End Try
        Try
            Dim sTemp As String = GetConfigSetting("HomeSeer", "Settings", "gLogDateTimeStampFormat", "").Trim
            ' A blank setting keeps the global's existing format string rather than clearing it.
            If sTemp <> "" Then
                gLogDateTimeStampFormat = sTemp
            End If
        Catch
        End Try
        Try
            gHSTouchLogConnections = GetConfigSetting("HomeSeer", "Settings", "gHSTouchLogConnections", "False").Trim
        Catch
        End Try

        ' Backups and webhooks are initialised only after every setting has loaded, and
        ' gSettingsRestored is raised last, so the flag signals that the whole load reached its
        ' end.
        Call BackupManager.Init()
        Call WebHooksLoad()
        gSettingsRestored = True
    End Sub

    ''' <summary>
    ''' Rewrites the Reminders section from gReminders in the numbered layout RestoreSettings reads.
    ''' The section is cleared first so that keys from a longer earlier list cannot linger. For
    ''' example, after going from five reminders to three, Label_3 and Label_4 would otherwise still
    ''' be read back on the next start. A null or empty list leaves the section empty.
    ''' </summary>
    Public Sub SaveReminders()
        Try
            gSettingsINI.ClearSection("Reminders")
            If gReminders Is Nothing Then Exit Sub
            If gReminders.Count = 0 Then Exit Sub
            ' index2 counts only the entries actually written, so skipped entries leave no gap. If
            ' entry 0 has a blank label and entry 1 is valid, entry 1 is saved as Label_0, which
            ' keeps the reader's stop-at-first-missing rule intact.
            Dim index2 As Integer = 0
            For index As Integer = 0 To gReminders.Count - 1
                Dim p As New Global_Vars2.Reminder_People
                p = DirectCast(gReminders.GetByIndex(index), Global_Vars2.Reminder_People)
                ' Null entries and entries with a null or whitespace-only label are skipped,
                ' because the reader uses the label both as its stop test and as the collection
                ' key.
                If p Is Nothing Then Continue For
                If p.Label Is Nothing Then Continue For
                If p.Label.Trim = "" Then Continue For
                SaveConfigSetting("HomeSeer", "Reminders", "Label_" & index2.ToString, p.Label, False, "")
                ' The reminder type is saved as its integer value, matching the Val and CType
                ' conversion RestoreSettings applies when reading it back.
                SaveConfigSetting("HomeSeer", "Reminders", "Type_" & index2.ToString, CInt(p.Type).ToString, False, "")
                SaveConfigSetting("HomeSeer", "Reminders", "Dest_" & index2.ToString, p.Dest_Info, False, "")
                SaveConfigSetting("HomeSeer", "Reminders", "Line_" & index2.ToString, p.Phone_Line.ToString, False, "")
                index2 += 1
            Next
        Catch ex As Exception
            ' The error is logged rather than rethrown. A failure part-way through therefore
            ' leaves the section holding only the entries written so far, all still numbered
            ' without gaps.
            WriteMon("Error", "Exception saving Reminders info: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Seeds a fixed set of keys and is used by RestoreSettings when the restore flag is set. It
    ''' overwrites only these keys and leaves every other stored setting as it was, so most globals
    ''' still load whatever values were already stored.
    ''' </summary>
    Public Sub DefaultSettings()
        SaveConfigSetting("HomeSeer", "Settings", "gLogName", "HOMESEER.LOG", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebLinks", 182271, False, "")
        SaveConfigSetting("HomeSeer", "Display", "gSelectedLocationUse", "0", False, "")
        ' These group selections match the "All Groups" defaults RestoreSettings uses when the
        ' keys are missing, so a reset and a missing key give the same result.
        SaveConfigSetting("HomeSeer", "Display", "gSelectedGroupWeb", "All Groups", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gSelectedGroup", "All Groups", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "smtp_from", "user@HomeSeer", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "smtp_def_subj", "HomeSeer Event", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "gWebSubnets", "", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "ack_string", "yes sire", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "ignoreack_string", "ignoreack_string", False, "")
        SaveConfigSetting("HomeSeer", "Settings", "att_string", "computer", False, "")
    End Sub

End Module
End Namespace
