' Loads, saves and resets the application's persisted configuration, moving values between
' key/value settings stores and a large set of shared global variables. RestoreSettings is the
' startup path: it can first apply DefaultSettings when a restore flag is set, then reads each
' setting into its global, normalising, clamping or migrating some values and writing corrected
' ones back. SaveOptionSettings writes a subset of those globals back, and SaveReminders and the
' reminder loop in RestoreSettings share an indexed key layout in the Reminders section.
' RestoreSettings ends by starting the backup manager and loading web hooks, which run only after
' every global has been read.
Imports System.IO
Imports System.Security.Cryptography
Imports Scheduler
Imports HomeSeerAPI
Imports System.Web
Imports System.Linq.Enumerable

Namespace SyvoNia
''' <summary>
''' Holds no state of its own; every value read or written here lives in globals declared elsewhere,
''' so the order in which RestoreSettings assigns them matters to any code that runs after it.
''' </summary>
Module Settings

    ''' <summary>
    ''' Writes the current values of a fixed set of option globals back to the Settings section of
    ''' the main settings store, covering power-fail, location, logging, web server, speech and
    ''' new-event options.
    ''' </summary>
    Sub SaveOptionSettings()

        ' Any failing write is skipped and the remaining writes still run, so one bad value cannot
        ' stop the others from being saved.
        On Error Resume Next

        'save on old settings.ini file for backward compatibility
        SaveConfigSetting("HomeSeer", "Settings", "EnablePowerfail", EnablePowerfail)
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailHours", PowerfailHours)
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailNoScripts", PowerfailNoScripts)
        SaveConfigSetting("HomeSeer", "Settings", "PowerfailDelay", PowerfailDelay)

        ' Only gLatitude is written back here; gLongitude is not, so the sign-inverted longitude
        ' that RestoreSettings keeps in memory is not saved by this routine.
        SaveConfigSetting("HomeSeer", "Settings", "gLatitude", gLatitude)
        SaveConfigSetting("HomeSeer", "Settings", "gLogEnabled", gLogEnabled.ToString)
        SaveConfigSetting("HomeSeer", "Settings", "gLogSize", 100000.ToString)
        SaveConfigSetting("HomeSeer", "Settings", "gAlwaysMinToTray", gAlwaysMinToTray)
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", gWebSvrPort)
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrLogErrorsEnabled", gWebSvrLogErrorsEnabled)
        SaveConfigSetting("HomeSeer", "Settings", "gWebSvrLogLoginsEnabled", gWebSvrLogLoginsEnabled)
        SaveConfigSetting("HomeSeer", "Settings", "gWebPassword", gWebPassword)
        SaveConfigSetting("HomeSeer", "Settings", "gWebVoiceEnabled", gWebVoiceEnabled)
        SaveConfigSetting("HomeSeer", "Settings", "gWebVoiceDisplayDevices", gWebVoiceDisplayDevices)
        SaveConfigSetting("HomeSeer", "Settings", "gInactivityLogin", gInactivityLogin)

        SaveConfigSetting("HomeSeer", "Settings", "gSpeechPort", gSpeechPort)
        SaveConfigSetting("HomeSeer", "Settings", "gSpeakCommands", gSpeakCommands)
        SaveConfigSetting("HomeSeer", "Settings", "gUseAtt", gUseAtt)
        SaveConfigSetting("HomeSeer", "Settings", "gLogSpeech", gLogSpeech)
        SaveConfigSetting("HomeSeer", "Settings", "gAlwaysListenForCommands", gAlwaysListenForCommands)

        SaveConfigSetting("HomeSeer", "Settings", "gNewEventDisabled", gNewEventDisabled)
    End Sub

    ''' <summary>
    ''' Reads every persisted setting into its global at startup, supplying a default for each
    ''' missing key, and writes back values it corrects or migrates. Most reads sit in their own Try
    ''' block, so a value that fails to convert leaves that global unchanged and loading carries on
    ''' with the next setting.
    ''' </summary>
    Sub RestoreSettings()
        Dim s As String = ""
        Dim dbVer As Integer
        Dim gCurExeVer As String

        ' gCurExeVer is assigned here but is not read again in this routine.
        gCurExeVer = EXEVersion

        ' The restore flag defaults to 0; a stored value of 1 asks for the defaults to be
        ' rewritten before any other setting is read.
        dbVer = CInt(GetConfigSetting("HomeSeer", "Settings", "restore", 0))
        If dbVer = 1 Then
            Try
                ' The flag is cleared before DefaultSettings runs, so if writing the defaults
                ' throws, the reset does not happen again on every later start.
                SaveConfigSetting("HomeSeer", "Settings", "restore", 0)
                ' Because the defaults are written before the reads below, the rest of this
                ' routine picks them up as stored values.
                DefaultSettings()
            Catch ex As Exception

            End Try
        End If

        ' The product string comes from a separate OEM file and is used later to build the default
        ' data file name and the default web page title, so it must be read before those steps.
        sOEMProduct = GetSettingWithFile("", "Settings", "product", "HS4", "oemsettings.ini")

        '=========================================================================================================================================================================
        'Default Registration Device Reference
        '=========================================================================================================================================================================
        GenDevRef_LastUsed = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "LastDevRef", "2"))
        ' A stored last-used reference above 50,000,000 is treated as invalid and restarts at 2,
        ' the same value used when the key is missing.
        If GenDevRef_LastUsed > 50000000 Then GenDevRef_LastUsed = 2

        '=========================================================================================================================================================================
        '=========================================================================================================================================================================

        gDebug = CInt(Val(GetConfigSetting("HomeSeer", "Settings", "gDebug", "0").Trim))

        Try
            gSWWatchdogEnabled = GetConfigSetting("HomeSeer", "Settings", "gSWWatchdogEnabled", "False")
        Catch ex As Exception

        End Try


        Try
            ' gFirstTimeRun keeps the value read here for the whole run, even though the stored
            ' key is cleared a few lines below.
            gFirstTimeRun = GetConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "True")
        Catch ex As Exception

        End Try
        gLastRunVersion = GetConfigSetting("HomeSeer", "Settings", "gLastRunVersion", "").Trim

        Try
            ' The previous run's clean-shutdown flag is read from its own shutdown file before
            ' that file is reset.
            gLastShutdownOK = GetSettingWithFile("", "Settings", "gLastShutdownOK", "False", "shutdown.ini")
        Catch ex As Exception

        End Try
        ' The stored flag is reset to False right after reading, so on the next start it reads
        ' True only if something writes True before then; the in-memory value still holds the
        ' previous run's flag.
        SaveConfigSetting("HomeSeer", "Settings", "gLastShutdownOK", "False", , "shutdown.ini")

        Try

            'Check if this is our "first time run"
            Dim bFirstTimeRun As Boolean = Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", True))
            If bFirstTimeRun Then
                SaveConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "False") 'unset this setting.
            End If

        Catch ex As Exception
            SaveConfigSetting("HomeSeer", "Settings", "gFirstTimeRun", "False") 'unset this setting.
        End Try

        Try
            gLogLocalLogins = GetConfigSetting("HomeSeer", "Settings", "gLogLocalLogins", True)
        Catch ex As Exception
        End Try

        Try
            ' Makes sure the Logs folder under the executable path exists before anything tries to
            ' write logs there; a failure here is ignored.
            If Not Directory.Exists(FixPath(gExePath & "\Logs")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
            End If
        Catch ex As Exception

        End Try

        ' The data file name is stored as a bare file name and turned into a full path under the
        ' Data folder below.
        gConfigFilename = GetConfigSetting("HomeSeer", "Settings", "gConfigFilename", "")
        If gConfigFilename = "" Then
            ' With no stored name, the product string plus "Data.json" is used and saved, so the
            ' default product string yields a name ending in Data.json under the Data folder.
            gConfigFilename = sOEMProduct & "Data.json"
            SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", gConfigFilename)
        Else
            ' Any stored name containing a drive colon or either slash is cut down to its file
            ' name and saved back, e.g. "C:\x\my.json" becomes "my.json", so the data file always
            ' resolves inside the Data folder.
            If gConfigFilename.Contains(":") Or gConfigFilename.Contains("\") Or gConfigFilename.Contains("/") Then
                'Path is not allowed!
                gConfigFilename = Path.GetFileName(gConfigFilename)
                SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", gConfigFilename)
            End If
        End If

        ' From here on gConfigFilename holds a full path, not the stored bare name.
        gConfigFilename = FixPath(gExePath & "\Data\" & gConfigFilename)

        ' The warning depends on both flags read above: it is logged only when this is not the
        ' first run and the previous run did not record a clean shutdown.
        If Not gFirstTimeRun Then
            If Not gLastShutdownOK Then
                WriteMon("Warning", "HomeSeer was not shut down successfully the previous time it was started.", "")

            End If

        End If


        Try
            gUserListScriptAccess = GetConfigSetting("HomeSeer", "Settings", "gUserListScriptAccess", True)
        Catch ex As Exception

        End Try

        ' iTemp starts at 0, so if reading the failure count throws, the clamp below still leaves
        ' it at 1.
        Dim iTemp As Integer

        Try
            IPBlock_BlockTimeMinutes = CInt(Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_BlockTimeMinutes", "10").Trim))
        Catch ex As Exception

        End Try

        Try
            iTemp = CInt(Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Failures", "8").Trim))

        Catch ex As Exception

        End Try
        ' The failure count is clamped to 1..20: a stored 0 or non-numeric value becomes 1, and 50
        ' becomes 20.
        If iTemp < 1 Then iTemp = 1
        If iTemp > 20 Then iTemp = 20

        IPBlock_Failures = iTemp

        Try
            IPBlock_Fail_IntervalSeconds = CInt(Val(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Fail_IntervalSeconds", "10").Trim))
        Catch ex As Exception

        End Try

        Try
            IPBlock_Enabled = CBool(GetConfigSetting("HomeSeer", "IPBlock", "IPBlock_Enabled", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gWebAllowFileAccess = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gWebAllowFileAccess", "0"))
        Catch ex As Exception

        End Try

        gSelectedGroup = GetConfigSetting("HomeSeer", "Settings", "gSelectedGroup", "All Groups")

        ' On a first run the location labels default to "Room" and "Floor" and the location-first
        ' flag to False, and all three are written back so later runs read these stored values
        ' instead of the non-first-run defaults.
        If gFirstTimeRun Then
            gLocLabel = GetConfigSetting("HomeSeer", "Settings", "gLocLabel", "Room").Trim
            gLocLabel2 = GetConfigSetting("HomeSeer", "Settings", "gLocLabel2", "Floor").Trim

            Try
                bLocationFirst = CBool(GetConfigSetting("HomeSeer", "Settings", "bLocationFirst", "False").Trim)
            Catch ex As Exception

            End Try

            SaveConfigSetting("HomeSeer", "Settings", "gLocLabel", gLocLabel)
            SaveConfigSetting("HomeSeer", "Settings", "gLocLabel2", gLocLabel2)
            SaveConfigSetting("HomeSeer", "Settings", "bLocationFirst", bLocationFirst.ToString)
        Else
            ' On later runs missing labels default to "Location" and "Location 2", and the
            ' location-first flag defaults to True.
            gLocLabel = GetConfigSetting("HomeSeer", "Settings", "gLocLabel", "Location").Trim
            gLocLabel2 = GetConfigSetting("HomeSeer", "Settings", "gLocLabel2", "Location 2").Trim
            Try
                bLocationFirst = CBool(GetConfigSetting("HomeSeer", "Settings", "bLocationFirst", "True").Trim)
            Catch ex As Exception

            End Try

        End If
        Try
            bUseLocDrillDown = CBool(GetConfigSetting("HomeSeer", "Settings", "bUseLocDrillDown", "True").Trim)
        Catch ex As Exception

        End Try


        Try
            gSecurityMode = GetConfigSetting("HomeSeer", "Settings", "gSecurityMode", "0")
            gSecurityOffset = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSecurityOffset", 30))
        Catch ex As Exception

        End Try


        ' A latitude of "0", which is also the default for a missing key, is taken to mean no
        ' location has been set.
        gLatitude = GetConfigSetting("HomeSeer", "Settings", "gLatitude", "0")
        gLongitude = GetConfigSetting("HomeSeer", "Settings", "gLongitude", "0")
        If gLatitude = "0" Then
            ' The fallback coordinates are saved in their stored form; the longitude sign is
            ' changed only in memory below.
            gLatitude = "42.22"
            gLongitude = "71.03"
            SaveConfigSetting("HomeSeer", "Settings", "gLongitude", gLongitude)

            SaveConfigSetting("HomeSeer", "Settings", "gLatitude", gLatitude)
        End If


        ' The in-memory longitude is the stored one with its sign inverted: "71.03" becomes
        ' "-71.03" and "-5" becomes "5". An empty longitude is left empty.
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
            gLogEnabled = GetConfigSetting("HomeSeer", "Settings", "gLogEnabled", "True")
            ' Log, energy and retention sizes share one Try block, so a bad value in any of them
            ' skips the assignments that follow it in the same block.
            gLogSizeMB = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gLogSizeMB", "50"))
            gEnergySizeMB = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gEnergySizeMB", "50"))
            gLogDaysToKeep = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gLogDaysToKeep", "14"))

            gLogMemEnabled = GetConfigSetting("HomeSeer", "Settings", "gLogMemEnabled", "True")
            gLogOrderBottom = GetConfigSetting("HomeSeer", "Settings", "gLogOrderBottom", "False")
            gLogShortTime = GetConfigSetting("HomeSeer", "Settings", "gLogShortTime", "False")

            gNoScriptTimeout = GetConfigSetting("HomeSeer", "Settings", "gNoScriptTimeout", "0")
            gUseIEBrowser = GetConfigSetting("HomeSeer", "Settings", "gUseIEBrowser", "True")
            gLaunchWebStartup = GetConfigSetting("HomeSeer", "Settings", "gLaunchWebStartup", "True")
        Catch ex As Exception

        End Try


        Try
            gInactivityLogin = GetConfigSetting("HomeSeer", "Settings", "gInactivityLogin", False)
        Catch ex As Exception

        End Try

        'v2.4
        'read from new smtp data format 
        gSMTPUserName = GetConfigSetting("HomeSeer", "Settings", "gSMTPUserName", "")
        gSMTPDomain = GetConfigSetting("HomeSeer", "Settings", "gSMTPDomain", "")
        Dim sTemp3 As String = GetConfigSetting("HomeSeer", "Settings", "gSMTPPassword", "")
        ' The stored password is hex text that is decoded and then decrypted with CRYPTO_PW.
        gSMTPPassword = CryptoAPI.DecryptData(SyvoNia.Global_Utils.DecodeHex(sTemp3), CRYPTO_PW)
        ' If that yields an empty string, the same stored value is read again and decrypted with
        ' the alternative key argument shown, so values stored with either key can be loaded.
        If gSMTPPassword = "" Then
            sTemp3 = GetConfigSetting("HomeSeer", "Settings", "gSMTPPassword", "")
            gSMTPPassword = CryptoAPI.DecryptData(SyvoNia.Global_Utils.DecodeHex(sTemp3), "")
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
            sTemp3 = GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", "")
            ' The POP password goes through the same hex-decode and decrypt step as the SMTP
            ' password.
            gPOPPassword = CryptoAPI.DecryptData(SyvoNia.Global_Utils.DecodeHex(sTemp3), CRYPTO_PW)
            ' Unlike the SMTP and Gmail passwords, an empty decryption result here falls back to
            ' the raw stored text itself rather than to a second decryption.
            If gPOPPassword = "" Then gPOPPassword = GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", "")

            gPOPCheckTime = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gPOPCheckTime", 10))

            gPOPCheckForMail = CBool(GetConfigSetting("HomeSeer", "Settings", "gPOPCheckForMail", "False"))
            gEmailUseGmail = CBool(GetConfigSetting("HomeSeer", "Settings", "gEmailUseGmail", "False"))

        Catch ex As Exception

        End Try


        gGmailUser = GetConfigSetting("HomeSeer", "Settings", "gGmailUser", "")
        sTemp3 = GetConfigSetting("HomeSeer", "Settings", "gGmailPass", "")
        ' The Gmail password uses the same two-step decryption as the SMTP password: CRYPTO_PW
        ' first, then the alternative key argument when the result is empty.
        gGmailPass = CryptoAPI.DecryptData(SyvoNia.Global_Utils.DecodeHex(sTemp3), CRYPTO_PW)
        If gGmailPass = "" Then
            sTemp3 = GetConfigSetting("HomeSeer", "Settings", "gGmailPass", "")
            gGmailPass = CryptoAPI.DecryptData(SyvoNia.Global_Utils.DecodeHex(sTemp3), "")

        End If


        Try

            gPOPUseSSL = CBool(GetConfigSetting("HomeSeer", "Settings", "gPOPUseSSL", "False"))

            gSMTPUseSSL = CBool(GetConfigSetting("HomeSeer", "Settings", "gSMTPUseSSL", False))
            gSMTPUseTLS = CBool(GetConfigSetting("HomeSeer", "Settings", "gSMTPUseTLS", False))
            gSMTPPortNumber = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSMTPPortNumber", 25))

            gWebPostOnly = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebPostOnly", False))
            ' Port values are converted with CInt inside a shared Try block, so one unconvertible
            ' value skips the remaining settings in the block, including the web password.
            gWebSvrPort = CInt(GetConfigSetting("HomeSeer", "Settings", "gWebSvrPort", "80"))
            gWebSvrSSLPort = CInt(GetConfigSetting("HomeSeer", "Settings", "gWebSvrSSLPort", "443"))


            ' CBool accepts numeric strings, so the "0" and "1" defaults used in this block
            ' convert to False and True.
            gWebSvrSSLEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebSvrSSLEnabled", "0"))

            gWebSvrLogErrorsEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebSvrLogErrorsEnabled", "1"))
            gWebSvrLogLoginsEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebSvrLogLoginsEnabled", "1"))
            gWebPassword = GetConfigSetting("HomeSeer", "Settings", "gWebPassword", "")
        Catch ex As Exception

        End Try

        Try
            'v2.4
            LoadUsers()
        Catch ex As Exception

        End Try


        Try
            gCustomPageFile1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageFile1", "")
            ' A missing setting passes the number 0 as its default, which CBool turns into False.
            gStartWithCustom = CBool(GetConfigSetting("HomeSeer", "Settings", "gStartWithCustom", 0))
            gCustomPassword = CBool(GetConfigSetting("HomeSeer", "Settings", "gCustomPassword", False))
            gNoPW192 = CBool(GetConfigSetting("HomeSeer", "Settings", "gNoPW192", True))

        Catch ex As Exception

        End Try

        gWebSubnets = GetConfigSetting("HomeSeer", "Settings", "gWebSubnets", "")
        gWebPageTitle = GetConfigSetting("HomeSeer", "Settings", "gWebPageTitle", sOEMProduct & " Web Control")

        gSelectedGroupWeb = GetConfigSetting("HomeSeer", "Display", "gSelectedGroupWeb", "All Groups")

        BODY_OnLoad = GetConfigSetting("HomeSeer", "Settings", "BODY_OnLoad", "")

        Try
            gColShowDeviceImage = CBool(GetConfigSetting("HomeSeer", "Settings", "gColShowDeviceImage", False))
            gColLastChange = CBool(GetConfigSetting("HomeSeer", "Settings", "gColLastChange", True))
            gColType = CBool(GetConfigSetting("HomeSeer", "Settings", "gColType", False))
            gColCode = CBool(GetConfigSetting("HomeSeer", "Settings", "gColCode", False))

        Catch ex As Exception

        End Try
        ' This read and the ones below it sit outside any Try block, so a value that cannot be
        ' converted ends RestoreSettings before the later settings, BackupManager.Init,
        ' WebHooksLoad and gSettingsRestored are reached.
        gEnableDeviceRefColumn = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableDeviceRefColumn", False))

        gCustomPageDesc1 = GetConfigSetting("HomeSeer", "Settings", "gCustomPageDesc1", "")
        ' gCustomPageFile1 is read a second time here with the same key and default as in the
        ' earlier Try block.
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
            gWebVoiceEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebVoiceEnabled", 0))
            gWebVoiceDisplayDevices = CBool(GetConfigSetting("HomeSeer", "Settings", "gWebVoiceDisplayDevices", 0))
        Catch ex As Exception

        End Try

        Try

            ' The speech port defaults to SPEECH_PORT_DEFAULT when no value is stored.
            gSpeechPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gSpeechPort", SPEECH_PORT_DEFAULT))
            gDefaultSpeakerClients = GetConfigSetting("HomeSeer", "Settings", "gDefaultSpeakerClients", "").Trim

            gAlwaysListenForCommands = GetConfigSetting("HomeSeer", "Settings", "gAlwaysListenForCommands", 0)

            gSpeakCommands = CBool(GetConfigSetting("HomeSeer", "Settings", "gSpeakCommands", 1))
            gVerifyAllCommands = GetConfigSetting("HomeSeer", "Settings", "gVerifyAllCommands", "True")
            gVerifyDateTimeCommands = GetConfigSetting("HomeSeer", "Settings", "gVerifyDateTimeCommands", "True")
            gIgnoreTimeout = GetConfigSetting("HomeSeer", "Settings", "gIgnoreTimeout", "1")
            gIgnoreTimeoutSecs = GetConfigSetting("HomeSeer", "Settings", "gIgnoreTimeoutSecs", "30")

            gUseAtt = CBool(GetConfigSetting("HomeSeer", "Settings", "gUseAtt", 1))
            gLogSpeech = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogSpeech", True))

            gTTSDevice = GetConfigSetting("HomeSeer", "Settings", "gTTSDevice", "System Default")

        Catch ex As Exception

        End Try

        ' The spoken confirmation and reply templates hold a {phrase}, {device} or {event}
        ' placeholder in their defaults.
        gDeviceVRInConfirm = GetConfigSetting("HomeSeer", "Settings", "gDeviceVRInConfirm", "Do you want me to {phrase}")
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

        Try

            gDialByMicrophone = CBool(GetConfigSetting("HomeSeer", "Settings", "gDialByMicrophone", "False").Trim)

        Catch ex As Exception
        End Try

        Try
            gNewEventDisabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gNewEventDisabled", "False").Trim)

            gTimeVarUS_EN = CBool(GetConfigSetting("HomeSeer", "Settings", "gTimeVarUS_EN", "True").Trim)

            gDateVarUS_EN = CBool(GetConfigSetting("HomeSeer", "Settings", "gDateVarUS_EN", "True").Trim)
            LastWANIP = GetConfigSetting("HomeSeer", "Settings", "LastWANIP", "")
        Catch ex As Exception

        End Try
        ' Read outside a Try block, so a stored value that CBool cannot convert stops the rest of
        ' the load.
        gAllowJSONRequests = CBool(GetConfigSetting("HomeSeer", "Settings", "gAllowJSONRequests", "True").Trim)


        ' Reminders are stored as numbered key groups (Label_n, Type_n, Dest_n, Line_n) starting
        ' at 0; this loop reads them in order until a label is missing.
        Try
            Dim Cnt As Integer = 0
            Dim tp As Integer = 0
            Dim tstr As String = ""
            ' A missing Label_n returns the sentinel default "NadaZilch", which ends the loop, so
            ' the indices must be contiguous: a gap at n hides every entry after it. SaveReminders
            ' writes them that way.
            tstr = GetConfigSetting("HomeSeer", "Reminders", "Label_" & Cnt.ToString, "NadaZilch")
            Do While tstr <> "NadaZilch"
                Dim rp As New Reminder_People
                rp.Label = tstr
                tp = CInt(Val(GetConfigSetting("HomeSeer", "Reminders", "Type_" & Cnt.ToString, "0")))
                rp.Type = tp
                ' tstr is reused for the destination, but the next label is read into it again at
                ' the bottom of the loop before the While test is checked.
                tstr = GetConfigSetting("HomeSeer", "Reminders", "Dest_" & Cnt.ToString, "")
                rp.Dest_Info = tstr
                tp = CInt(Val(GetConfigSetting("HomeSeer", "Reminders", "Line_" & Cnt.ToString, "0")))
                rp.Phone_Line = tp
                ' Entries are keyed by the trimmed, lower-cased label; if Add rejects a duplicate
                ' key, the exception ends the loop and the remaining reminders are not loaded.
                gReminders.Add(rp.Label.Trim.ToLower, rp)
                Cnt += 1
                tstr = GetConfigSetting("HomeSeer", "Reminders", "Label_" & Cnt.ToString, "NadaZilch")
            Loop
        Catch ex As Exception

        End Try

        Try
            gUPNPDiscoverEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gUPNPDiscoverEnabled", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            Dim tstr As String = ""
            ' HSM100FORMAT is a legacy key used to migrate the temperature scale: "X", the default
            ' for a missing key, means no legacy value, so the newer gGlobalTempScaleF setting is
            ' read.
            tstr = GetConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "X")
            ' Only the first character after trimming is compared, case-insensitively, so
            ' "fahrenheit" is treated as "F".
            tstr = Left(tstr.Trim, 1).ToUpper
            If tstr = "X" Then
                gGlobalTempScaleF = CBool(GetConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "True").Trim)
            ElseIf tstr = "F" Then
                ' A legacy "F" forces Fahrenheit; any other first character forces the other
                ' scale. Both branches save the new flag and blank the legacy key.
                gGlobalTempScaleF = True
                SaveConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "True")
                SaveConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "")
            Else
                gGlobalTempScaleF = False
                SaveConfigSetting("HomeSeer", "Settings", "gGlobalTempScaleF", "False")
                SaveConfigSetting("HomeSeer", "Settings", "HSM100FORMAT", "")
            End If
        Catch ex As Exception

        End Try

        Try
            gStatusImageSizeWidth = Convert.ToInt32(GetConfigSetting("HomeSeer", "Display", "StatusImageSizeWidth", 32))
            gStatusImageSizeHeight = Convert.ToInt32(GetConfigSetting("HomeSeer", "Display", "StatusImageSizeHeight", 32))
            ' Either dimension being 0 suppresses the attribute string entirely; otherwise 32 by
            ' 32 yields ` width="32" height="32"` with a leading space, ready to append inside an
            ' HTML tag.
            If gStatusImageSizeWidth = 0 Or gStatusImageSizeHeight = 0 Then
                gStatusImageSize = ""
            Else
                gStatusImageSize = " width=""" & gStatusImageSizeWidth.ToString & """ height=""" & gStatusImageSizeHeight.ToString & """"
            End If
            server_cert_file = GetConfigSetting("HomeSeer", "Settings", "server_cert_file", "server.pfx")
            gCertPW = GetConfigSetting("HomeSeer", "Settings", "gCertPW", "test")
            gStartSpeakerClient = CBool(GetConfigSetting("HomeSeer", "Settings", "gStartSpeakerClient", "False").Trim)
            gPhoneEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gPhoneEnabled", "False").Trim)
        Catch ex As Exception

        End Try

        Try
            gEnergyRatekwh = Convert.ToDouble(GetConfigSetting("HomeSeer", "Settings", "gEnergyRatekwh", ".13"))
        Catch ex As Exception

        End Try


        gAllowBrowserImageCaching = CBool(GetConfigSetting("HomeSeer", "Settings", "gAllowBrowserImageCaching", "False").Trim)

        gEnableASCIIPort = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableASCIIPort", "False").Trim)
        ' The port text is trimmed before conversion, and Convert.ToInt32 throws on non-numeric
        ' text; this read is not inside a Try block.
        gASCIIPort = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gASCIIPort", "11000").Trim)


        gCreateVirtDevicesForCountersTimers = CBool(GetConfigSetting("HomeSeer", "Settings", "gCreateVirtDevicesForCountersTimers", "True").Trim)

        gEnableEnergy = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableEnergy", "True").Trim)

        gEnableDeviceStatusPage = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableDeviceStatusPage", "False").Trim)

        gEnableEventProcessing = CBool(GetConfigSetting("HomeSeer", "Settings", "gEnableEventProcessing", "True").Trim)

        gStartPluginsInBackground = CBool(GetConfigSetting("HomeSeer", "Settings", "gStartPluginsInBackground", "False").Trim)


        ' The legacy positive flag gUseFindService is merged into the newer disable flag: a stored
        ' False forces gDisableFindService to True whatever that key holds.
        Dim gTempUseFindService As Boolean = CBool(GetConfigSetting("HomeSeer", "Settings", "gUseFindService", "True").Trim)
        gDisableFindService = CBool(GetConfigSetting("HomeSeer", "Settings", "gDisableFindService", "False").Trim)
        If gTempUseFindService = False Then gDisableFindService = True
        ' The legacy key is deleted after merging, so from then on only gDisableFindService
        ' controls this.
        DeleteSettingWithFile("settings", "gUseFindService")


        gHideFeaturesBar = CBool(GetConfigSetting("HomeSeer", "Settings", "gHideFeaturesBar", "False").Trim)

        gDetailedLog = CBool(GetConfigSetting("HomeSeer", "Settings", "gDetailedLog", "False").Trim)

        Try
            ' Scans the subfolders of the images folder for one named "status", compared
            ' case-insensitively, and takes the icon set name from the full text of its
            ' setname.txt.
            For Each Dr As String In Directory.GetDirectories(FixPath(gExePath & "\html\images\HomeSeer\"))
                Dim DirName As String = Path.GetFileNameWithoutExtension(Dr)
                If Path.GetFileNameWithoutExtension(Dr).ToLower = "status" Then
                    For Each FileName As String In Directory.GetFiles(Dr)
                        If Path.GetFileName(FileName) = "setname.txt" Then
                            Dim Name As String = File.ReadAllText(FileName)
                            gIconSet = Name
                            ' The jump leaves both loops as soon as the first setname.txt is
                            ' found; if none is found, gIconSet keeps its previous value.
                            GoTo gettheout
                        End If
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
gettheout:

        gTunnelServer = GetConfigSetting("HomeSeer", "Settings", "gTunnelServer", "Default")

        Try
            ' The default is the numeric value of DeviceViewFormatValues.Rich, and the result is
            ' trimmed before conversion.
            gDeviceViewFormat = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gDeviceViewFormat", DeviceViewFormatValues.Rich).Trim)
            'This threw a conversion error on initial startup
            'It seem as if a setting is being saved, without a value
        Catch ex As Exception

        End Try


        ' Read outside a Try block, so an unconvertible value stops the remaining load.
        PluginDebug = CBool(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False"))


        Try
            ' The default is passed as the number 500; the returned text is trimmed and converted.
            gMaxDevicesForDisplay = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gMaxDevicesForDisplay", 500).Trim)
        Catch ex As Exception

        End Try


        Try
            ' This value is read from velbeVan.ini, not from the main settings file.
            gUploadRecordings = Trim(GetSettingWithFile("", "Settings", "gUploadRecordings", "False", "velbeVan.ini"))
        Catch ex As Exception
        End Try

        Try
            gLogAutoUpdate = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogAutoUpdate", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            ' gFirstTimeStartup must be read before gDashboardsMenuFirst, which depends on it
            ' below.
            gFirstTimeStartup = CBool(GetConfigSetting("HomeSeer", "Settings", "gFirstTimeStartup", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            gShowBetaPlugins = CBool(GetConfigSetting("HomeSeer", "Settings", "gShowBetaPlugins", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            gAckLabsUsage = CBool(GetConfigSetting("HomeSeer", "Settings", "gAckLabsUsage", "False").Trim)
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
            gHideFeaturesWhenRootIsHidden = CBool(GetConfigSetting("HomeSeer", "Settings", "gHideFeaturesWhenRootIsHidden", "True").Trim)
        Catch ex As Exception
        End Try

        Try
            gEventlistDetail = CBool(GetConfigSetting("HomeSeer", "Settings", "gEventlistDetail", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            NotificationsHidePromo = CBool(GetConfigSetting("HomeSeer", "Settings", "NotificationsHidePromo", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            '2.0.9.1
            NotificationsHideNews = CBool(GetConfigSetting("HomeSeer", "Settings", "NotificationsHideNews", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            '7.0.0
            gLogDeviceStatusChanges = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogDeviceStatusChanges", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            '9.1.4.1
            gLogDeviceStatusSets = CBool(GetConfigSetting("HomeSeer", "Settings", "gLogDeviceStatusSets", "False").Trim)
        Catch ex As Exception
        End Try

        Try
            '9.1.4.6
            gDashboardsMenuFirst = CBool(GetConfigSetting("HomeSeer", "Settings", "gDashboardsMenuFirst", "False").Trim)
            ' On a first-time startup the dashboards menu is forced first, overriding the stored
            ' value for this run only; nothing is saved here.
            If gFirstTimeStartup = True Then
                gDashboardsMenuFirst = True
            End If
        Catch ex As Exception
        End Try

        Try
            '9.1.5.47
            gUpdateCheckDelayMinutes = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "gUpdateCheckDelayMinutes", 2).Trim)
        Catch ex As Exception
        End Try

        ' The backup manager and web hooks are started only after all globals above have been
        ' loaded.
        BackupManager.Init()
        WebHooksLoad()

        ' Set last, so it becomes True only when the whole routine completes; an unhandled
        ' exception in an unguarded read leaves it unset.
        gSettingsRestored = True


    End Sub

    ''' <summary>
    ''' Rewrites the Reminders section from gReminders using the indexed key layout that
    ''' RestoreSettings reads back.
    ''' </summary>
    Sub SaveReminders()
        Try

            ' The section is cleared first, so entries with higher indices from an earlier, longer
            ' list are removed and cannot be read back after the new list ends.
            gSettingsINI.ClearSection("Reminders")
            ' Because clearing happens first, a missing or empty reminder list leaves an empty
            ' section behind.
            If gReminders Is Nothing Then Exit Sub
            If gReminders.Count = 0 Then Exit Sub
            ' Cnt counts only written entries while Cnt2 walks the list, so skipped entries leave
            ' no gaps: with three reminders where the second has a blank label, the other two are
            ' saved as Label_0 and Label_1.
            Dim Cnt As Integer = 0
            Dim Cnt2 As Integer
            Dim rp As Reminder_People
            For Cnt2 = 0 To gReminders.Count - 1
                rp = CType(gReminders.GetByIndex(Cnt2), Reminder_People)
                ' Null entries and entries with a null or blank label are skipped, since a blank
                ' label could not be matched back to a key on load.
                If rp Is Nothing Then Continue For
                If rp.Label Is Nothing Then Continue For
                If rp.Label.Trim = "" Then Continue For
                SaveConfigSetting("HomeSeer", "Reminders", "Label_" & Cnt.ToString, rp.Label)
                ' The type is written as its integer value, matching how RestoreSettings reads it
                ' back with Val and CInt.
                SaveConfigSetting("HomeSeer", "Reminders", "Type_" & Cnt.ToString, CInt(rp.Type).ToString)
                SaveConfigSetting("HomeSeer", "Reminders", "Dest_" & Cnt.ToString, rp.Dest_Info)
                SaveConfigSetting("HomeSeer", "Reminders", "Line_" & Cnt.ToString, rp.Phone_Line.ToString)
                Cnt += 1
            Next

        Catch ex As Exception
            ' Any failure is logged instead of thrown, so the section may be left partly written.
            WriteMon("Error", "Exception saving Reminders info: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a fixed set of default values for log name, web links, display group, mail, subnet
    ''' and spoken-prompt settings. RestoreSettings calls it when the restore flag is 1, before
    ''' reading any other settings.
    ''' </summary>
    Sub DefaultSettings()

        SaveConfigSetting("HomeSeer", "Settings", "gLogName", "HOMESEER.LOG")

        SaveConfigSetting("HomeSeer", "Settings", "gWebLinks", 182271)

        SaveConfigSetting("HomeSeer", "Display", "gSelectedLocationUse", "0")

        ' The same "All Groups" default is written to both the Display and Settings sections,
        ' matching the two keys RestoreSettings reads for the web and local group selections.
        SaveConfigSetting("HomeSeer", "Display", "gSelectedGroupWeb", "All Groups")
        SaveConfigSetting("HomeSeer", "Settings", "gSelectedGroup", "All Groups")


        SaveConfigSetting("HomeSeer", "Settings", "gSMTPFrom", "user@HomeSeer")
        SaveConfigSetting("HomeSeer", "Settings", "gSMTPDefSubj", "HomeSeer Event")

        ' The web subnet list is reset to an empty string.
        SaveConfigSetting("HomeSeer", "Settings", "gWebSubnets", "")
        SaveConfigSetting("HomeSeer", "Settings", "ack_string", "yes sire")
        SaveConfigSetting("HomeSeer", "Settings", "ignoreack_string", "ignoreack_string")
        SaveConfigSetting("HomeSeer", "Settings", "att_string", "computer")


    End Sub

End Module
End Namespace
