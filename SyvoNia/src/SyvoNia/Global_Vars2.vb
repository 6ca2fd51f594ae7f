' Shared state and constants for the whole program, held in one module so every part reads the
' same values. It holds the plugin interface handle, the database and logger instances, and the
' HTML fragments and colours used to build pages. It also defines debug bit flags, voice-command
' id numbers, and thread-safe queues and lock objects that the event, script and web threads
' share. Two helper classes keep their own rules. hsSortedList ignores duplicate keys.
' clsWebUserInformation hands out one per-user settings object for each trimmed, lower-cased user
' name, creating it on first request.
Imports HomeSeerAPI
Imports System.Threading
Imports HomeSeerAPI.CAPI
Imports Microsoft.VisualBasic.FileIO
Imports HomeSeerAPI.ABPanels
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
'Global variables and constants in here

Module Global_Vars2

    ''' <summary>
    ''' Assigned elsewhere. It is Nothing until then.
    ''' </summary>
    Friend gHSPI As clsHSPI
    Friend Const gLogSize As Integer = 100000

    Friend Const MAX_CONNECTIONS As Integer = 400
    Friend Const MAX_MESS_PAGE As Integer = 20
    Friend Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' A value in minutes, as its trailing note says, not in milliseconds like
    ''' DYNDNS_UPDATE_INTERVAl below.
    ''' </summary>
    Friend Const WEB_LOGIN_TIMEOUT As Integer = 10 'minutes
    Friend Const HTML_StartBold As String = "<b>"
    Friend Const HTML_EndBold As String = "</b>"
    Friend Const HTML_StartItalic As String = "<i>"
    Friend Const HTML_EndItalic As String = "</i>"
    Friend Const HTML_StartHead2 As String = "<h2>"
    Friend Const HTML_EndHead2 As String = "</h2>"
    Friend Const HTML_StartHead3 As String = "<h3>"
    Friend Const HTML_EndHead3 As String = "</h3>"
    Friend Const HTML_StartHead4 As String = "<h4>"
    Friend Const HTML_EndHead4 As String = "</h4>"
    Friend Const HTML_StartTitle As String = "<title>"
    Friend Const HTML_EndTitle As String = "</title>" & vbCrLf
    Friend Const HTML_EndFont As String = "</font>"
    Friend Const HTML_StartHead As String = "<head>" & vbCrLf
    Friend Const HTML_EndHead As String = "</head>" & vbCrLf
    Friend Const HTML_StartPage As String = "<html>" & vbCrLf
    Friend Const HTML_EndPage As String = "</html>" & vbCrLf
    Friend Const HTML_StartBody As String = "<body>" & vbCrLf
    Friend Const HTML_EndBody As String = "</body>" & vbCrLf
    Friend Const HTML_EndForm As String = "</form>" & vbCrLf
    Friend Const HTML_NewLine As String = "<br>" & vbCrLf
    Friend Const HTML_StartPara As String = "<p>"
    Friend Const HTML_EndPara As String = "</p>" & vbCrLf
    Friend Const HTML_Line As String = "<hr noshade>"
    Friend Const HTML_EndTable As String = "</table>" & vbCrLf
    Friend Const HTML_EndTableAlign As String = "</table></div>" & vbCrLf
    Friend Const HTML_EndRow As String = "</tr>" & vbCrLf
    Friend Const HTML_EndCell As String = "</td>"

    Friend Const COLOR_WHITE As String = "#FFFFFF"
    Friend Const COLOR_JALVONIA As String = "#0080C0"
    Friend Const COLOR_RED As String = "#FF0000"
    Friend Const COLOR_BLACK As String = "#000000"
    Friend Const COLOR_NAVY As String = "#000080"
    Friend Const COLOR_LT_BLUE As String = "#D9F2FF"
    Friend Const COLOR_LT_GRAY As String = "#E1E1E1"
    Friend Const COLOR_LT_PINK As String = "#FFB6C1"
    Friend Const COLOR_ORANGE As String = "#D58000"
    Friend Const COLOR_GREEN As String = "#008000"
    Friend Const COLOR_PURPLE As String = "#4B088A"
    Friend DYNDNSUPNPServerContacted As Boolean 'true if dyndns server contacted successfully
    Friend DYNDNSUPNPLastError As String
    Friend DYDNSConfigError As Boolean
    Friend gStatusImageSize As String
    Friend gStatusImageSizeWidth As Integer
    Friend gStatusImageSizeHeight As Integer
    Friend gclsComPorts As clsComPorts

    ''' <summary>
    ''' "hh" is the 12-hour clock and the pattern has no AM/PM marker, so 1 PM and 1 AM both print
    ''' as 01. "ffff" gives four fractional-second digits.
    ''' </summary>
    Friend Const TIME_STAMP As String = "hh:mm:ss:ffff"
    Friend Const DYNDNS_SERVER As String = "dnsupdate.vendor.example"
    Friend Const DYNDNS_UPDATE_INTERVAl As Integer = 10000 'ms

    Friend gInConfigSave As Boolean
    Friend gSettingsRestored As Boolean
    Friend gLegacyVR As clsVR


    ' merged sorted lists mods
    Friend scnum As Integer
    Friend DBVersion_from_DB As Integer
    Friend gAdvancedEventEdit As Boolean

    Friend gLogThread As Thread
    Friend gHSMedia As clsHSMedia
    Friend gPISC_Ref As SC_Main
    Friend MyHSIsConnected As Boolean
    Friend gSpeech As clsSpeech
    Friend gLogTempData As String
    Friend gSendEmail As SendMail
    Friend intMax As Integer
    Friend gBindIP As System.Net.IPAddress
    Friend gFTPError As String


    ''' <summary>
    ''' Unlike a plain SortedList, adding a key that is already present is a silent no-op. The first
    ''' value stays in place and no ArgumentException is thrown.
    ''' </summary>
    Friend Class hsSortedList
        Inherits SortedList
        Public Overrides Sub Add(key As Object, value As Object)
            If MyBase.ContainsKey(key) Then Return
            MyBase.Add(key, value)
        End Sub
    End Class

    Friend Structure StatusChangeItem
        Public script As String 'script name
        Public func As String 'function name in script
    End Structure


    Public Structure _evitem
        Public ev As EventClass
        Public msg As String
    End Structure

    ''' <summary>
    ''' Compared with DBVersion_from_DB, the version read back from the stored database.
    ''' </summary>
    Friend Const DBVersion As Integer = 20130227

    ''' <summary>
    ''' The JSON-backed main database. Separate log, energy and history stores follow.
    ''' </summary>
    Friend HSDB As JsonDatabase

    Friend HSDBLog As AlvoTra.LogDatabase
    Friend HSDBEnergy As AlvoTra.EnergyDatabase
    Friend HSDBHistory As AlvoTra.HistoryDatabase

    Friend gHistoryRecorder As DeviceHistoryRecorder

    Friend RM As HSResCode = Nothing

    'Scripting interface variables
    Friend Const MAX_SCRIPTS As Integer = 40
    ''' <summary>
    ''' Holds a bitmask built from the DEBUG_* flags below, so several debug areas can be on at
    ''' once.
    ''' </summary>
    Friend gDebug As Integer

    Friend Enum cFixSubnetEnums
        cSubNet_const = 0
        cNetworkPrefix_const = 1
    End Enum

    ' mod mod mod
    Friend hsiface As hsapplication
    Friend gSpeakProxy As Boolean
    Friend gCookiePairs() As Pair
    Friend gLastScriptPath As String
    Friend gIEAppPath As String
    Friend gLastCPDisplayString As String
    Friend gLastCPMessage As String
    Friend gLastCPHost As String
    Friend gLastCPScript As String
    Friend gLastLoggedInUser As String
    Friend gGuestUser As Users
    Friend gLastLoggedInRemoteIP As String

    Friend gHTTPServerRunning As Boolean

    Friend gSelectedGroup As String
    Friend gSelectedGroupWeb As String
    Friend gSelectedLocation2WebPrevPrev As String
    Friend gSelectedLocationWebPrevPrev As String
    Friend gSelectedLocation2WebPrev As String
    Friend gSelectedLocationWebPrev As String


    Friend gAdapterInfo As AdapterInfo

    Friend gHostIP As String
    Friend gHostAdapterIndex As Integer
    ''' <summary>
    ''' Starts as a class C mask until a value is assigned from the host adapter.
    ''' </summary>
    Friend gHostSubnetMask As String = "255.255.255.0"
    Friend gInShutDown As Boolean
    Friend gLogSystem As clsLogging
    Friend gStopFileLogging As Integer
    Friend gSunrise As String
    Friend gSunset As String
    Friend gTimeZone As String
    Friend gDaylightSavings As Boolean
    Friend gSolarNoon As Date
    Friend gBrowserExec As String
    Friend gAutomationEnginePaused As Boolean


    '16-Mar-2010
    Friend gMailTrigger As Integer

    Friend Const TEMP_NO_ACTION As Integer = -99
    Friend Const TEMP_OFF As Integer = 0
    Friend Const TEMP_HEAT As Integer = 1
    Friend Const TEMP_COOL As Integer = 2
    Friend Const TEMP_AUTO As Integer = 3
    Friend Const TEMP_AUX As Integer = 4
    Friend Const TEMP_MODE_NONE As Integer = 5

    Friend Const TEMP_FAN_ON As Integer = 0
    Friend Const TEMP_FAN_AUTO As Integer = 1
    Friend Const TEMP_FAN_NONE As Integer = 2

    Friend Const DEFAULT_DEVICE As Integer = 100

    ''' <summary>
    ''' Each flag is a distinct power of two, so flags combine with Or and are tested with And. For
    ''' example, DEBUG_EVENTS Or DEBUG_DATABASE gives &amp;H102, and (&amp;H102 And DEBUG_DATABASE)
    ''' &lt;&gt; 0 is True.
    ''' </summary>
    Friend Const DEBUG_SCRIPTS As Integer = &H1
    Friend Const DEBUG_EVENTS As Integer = &H2
    Friend Const DEBUG_CONDITIONS As Integer = &H4
    Friend Const DEBUG_STATUS_CHANGE As Integer = &H8
    Friend Const DEBUG_TRACE As Integer = &H10
    Friend Const DEBUG_API As Integer = &H20
    Friend Const DEBUG_THREADPOOL As Integer = &H40
    Friend Const DEBUG_PI_CALLS As Integer = &H80
    Friend Const DEBUG_DATABASE As Integer = &H100
    Friend Const DEBUG_SERVER As Integer = &H200
    Friend Const DEBUG_VR As Integer = &H400
    Friend Const DEBUG_JSON As Integer = &H800
    Friend Const DEBUG_EMAIL As Integer = &H1000
    Friend Const DEBUG_CAMERA As Integer = &H2000
    Friend Const DEBUG_MYHS As Integer = &H4000
    Friend Const DEBUG_WEBHOOK As Integer = &H8000

    ''' <summary>
    ''' The same gDebug bits under the names the fDEBUG_* routines and the web server test.
    ''' </summary>
    Friend Enum DebugCode As Integer
        SCRIPTS = DEBUG_SCRIPTS
        EVENTS = DEBUG_EVENTS
        CONDITIONS = DEBUG_CONDITIONS
        STATUS_CHANGES = DEBUG_STATUS_CHANGE
        TRACE = DEBUG_TRACE
        THREADPOOL = DEBUG_THREADPOOL
        PLUGINS = DEBUG_PI_CALLS
        DATABASE = DEBUG_DATABASE
        SERVER = DEBUG_SERVER
        VR = DEBUG_VR
        EMAIL = DEBUG_EMAIL
    End Enum
    ''' <summary>
    ''' This member and DebugType.DEBUG_IPBlock both alias DEBUG_SERVER, so they test the same bit
    ''' as DebugCode.SERVER.
    ''' </summary>
    Friend Enum DebugSwitch As Integer
        TRACE_SERVER = DEBUG_SERVER
    End Enum
    Friend Enum DebugType As Integer
        DEBUG_IPBlock = DEBUG_SERVER
    End Enum

    ''' <summary>
    ''' An upper bound on events waiting to run at once.
    ''' </summary>
    Friend Const MAX_EVENTS_TO_QUEUE As Integer = 5000 'Limit total events to avoid thrashing the CPU

    Friend Const SPEAKER_INTERFACE_VERSION As Integer = 10

    ''' <summary>
    ''' Declared as variables rather than constants, so these port numbers can be replaced at run
    ''' time before the listeners use them.
    ''' </summary>
    Friend PLUGINAPI_PORT As Integer = 10400
    Friend SPEECH_PORT_DEFAULT As Integer = 10401
    Friend CLIENT_PORT_DEFAULT As Integer = 10402

    ''for use with voice commands
    Friend Const DV_VC_BASE As Integer = 90000
    ''' <summary>
    ''' Shares its value with DV_VC_BASE, so the first voice-command id is also the on/off command.
    ''' The other ids are grouped in blocks of ten per command kind.
    ''' </summary>
    Friend Const DV_VC_ON_OFF As Integer = 90000
    Friend Const DV_VC_DIM As Integer = 90001
    Friend Const DV_VC_IN_1 As Integer = 90011
    Friend Const DV_VC_IN_2 As Integer = 90012
    Friend Const DV_VC_IN_3 As Integer = 90013
    Friend Const DV_VC_FOR_1 As Integer = 90021
    Friend Const DV_VC_FOR_2 As Integer = 90022
    Friend Const DV_VC_FOR_3 As Integer = 90023
    Friend Const DV_VC_DOW_1 As Integer = 90031
    Friend Const DV_VC_DOW_2 As Integer = 90032
    Friend Const DV_VC_DOW_3 As Integer = 90033
    Friend Const DV_VC_CAL_1 As Integer = 90041
    Friend Const DV_VC_CAL_2 As Integer = 90042
    Friend Const DV_VC_CAL_3 As Integer = 90043
    Friend Const DV_VC_ALL_1 As Integer = 90051
    Friend Const DV_VC_ALL_1B As Integer = 90052
    Friend Const DV_VC_ALL_2 As Integer = 90053
    Friend Const DV_VC_ALL_2B As Integer = 90054
    Friend Const DV_VC_ALL_12 As Integer = 90055
    Friend Const DV_VC_ALL_12B As Integer = 90056
    Friend Const DV_VC_ALL_21 As Integer = 90057
    Friend Const DV_VC_ALL_21B As Integer = 90058
    Friend Const DV_VC_STAT_1 As Integer = 90061
    Friend Const DV_VC_STAT_2 As Integer = 90062
    Friend Const DV_VC_STAT_3 As Integer = 90063

    ''for use with Voicemail
    Friend Const VC_REMINDER_1 As Integer = 91000
    Friend Const VC_REMINDER_2 As Integer = 91001
    Friend Const VC_REMINDER_3 As Integer = 91002
    Friend Const VC_REMINDER_4 As Integer = 91003

    Friend Const VC_EVENT_1 As Integer = 92001
    Friend Const VC_EVENT_2 As Integer = 92002
    Friend Const VC_EVENT_3 As Integer = 92003
    Friend Const VC_EVENT_4 As Integer = 92004
    Friend Const VC_EVENT_5 As Integer = 92005
    Friend Const VC_CANCEL_DV_1 As Integer = 93001
    Friend Const VC_CANCEL_EV_1 As Integer = 93011
    Friend Const VC_CANCEL_EV_2 As Integer = 93012
    Friend Const VC_BASE As Integer = 99999
    Friend Const VC_EXIT As Integer = 94000
    Friend Const VC_YES As Integer = 94001
    Friend Const VC_NO As Integer = 94002
    Friend Const VC_ATTENTION As Integer = 94003
    Friend Const VC_ATTENTION_plus As Integer = 94004
    Friend Const VC_MESSAGES As Integer = 100003
    Friend Const VC_HELP As Integer = 100004
    ''' <summary>
    ''' Each START/END pair bounds a block of ids. A caller that checks whether an id lies between
    ''' the two values can map one constant to a whole range of commands.
    ''' </summary>
    Friend Const VC_LEAVE_MESSAGE_START As Integer = 100100
    Friend Const VC_LEAVE_MESSAGE_END As Integer = 100999
    Friend Const VC_DIAL_START As Integer = 200000
    Friend Const VC_DIAL_START2 As Integer = 201000
    Friend Const VC_DIAL_START_B As Integer = 202000
    Friend Const VC_DIAL_START_B2 As Integer = 203000
    Friend Const VC_DIAL_START_C As Integer = 204000
    Friend Const VC_DIAL_START_C2 As Integer = 205000
    Friend Const VC_DIAL_END As Integer = 300000
    ''' <summary>
    ''' These two ids lie inside the span from VC_DIAL_START to VC_DIAL_END, so a test against that
    ''' whole span also matches them.
    ''' </summary>
    Friend Const VC_DIALRAW_START As Integer = 209990
    Friend Const VC_DIALRAW_END As Integer = 209991
    Friend Const VC_MAILBOXES_START As Integer = 301000
    Friend Const VC_MAILBOXES_END As Integer = 301999
    Friend Const VC_FROM_SCRIPT As Integer = 401000
    Friend Const VC_FROM_SCRIPT_END As Integer = 401999
    Friend Const VC_MULTI_EVENTS As Integer = 410000
    Friend Const VC_MULTI_EVENTS_END As Integer = 419999

    Friend Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF

    ''' <summary>
    ''' One script engine entry. It holds the script name, a VB.NET or C# runner, the thread running
    ''' it, and a validity flag.
    ''' </summary>
    Friend Class ScriptNetItems
        Friend sc_name As String
        Friend se As clsRunVBNetScript
        Friend sec As clsRunScriptCSharp
        Friend th As Thread
        Friend valid As Boolean
    End Class
    '**************************************************************************
    'FP3 SCRIPT NET IMPLEMENTATION
    Friend gScriptNetEngines() As ScriptNetItems
    ''' <summary>
    ''' Used as a SyncLock target around reads, adds and removes on gScriptNetEngines. Any code
    ''' touching that array should take the same lock.
    ''' </summary>
    Friend gScriptNetEnginesLock As New Object   'used to provide lock for access to engine (get, add, rem)


    ' mod mod mod
    Friend ThreadCheckThread As Thread
    Friend CallBackProcThread As Thread
    Friend StatusChangeCBScriptThread As Thread
    Friend ASPHostsCache As ASPHost.ASPRuntimeHost
    Friend glastiplogin As String
    Friend gLastPage As String
    Friend gLcnt As Integer
    Friend gThisHostName As String
    Friend DBLoaded As Boolean = False

    Friend gEventThreadsLock As New Object   'used to provide lock for access to event threads container

    ''' <summary>
    ''' A plain SortedList, which does not synchronize on its own. Access goes through
    ''' gEventThreadsLock.
    ''' </summary>
    Friend gEventThreads As New SortedList 'holds all event threads, key is threadid

    ''' <summary>
    ''' ConcurrentQueue allows several threads to enqueue and dequeue without the module's lock
    ''' objects. The second queue has the same element type and keeps a separate backlog.
    ''' </summary>
    Friend gEventTriggerEvalQueue As New Concurrent.ConcurrentQueue(Of clsEventTriggerEval_BASE) 'the device and plugin signals are queued up here for evaluation by one of the automation threads
    Friend gEventTriggerEvalCatchingUpQueue As New Concurrent.ConcurrentQueue(Of clsEventTriggerEval_BASE) 'the device and plugin signals are queued up here for evaluation by one of the automation threads

    Friend gScrActiveLock As New Object   'used to provide lock for access to gScrActive (get, add, rem)

    ''' <summary>
    ''' VB array bounds are upper indexes, so this holds MAX_SCRIPTS + 1 = 41 entries (0 to 40).
    ''' </summary>
    Friend gScrActive(MAX_SCRIPTS) As String 'event actions cause scripts to be placed in this array and only executed once, used to prevent loops

    Friend gSpeakProxyCol As New SortedList

    Friend myhs As New MYHS_Client

    Friend gStartupLog As Boolean = False
    ''' <summary>
    ''' Created unsignalled, so any thread waiting on it blocks until Set is called.
    ''' </summary>
    Friend gWaitAppStartingComplete As New ManualResetEvent(False)   'set by HSTouch when in VALBEDEX mode

    Friend gLastEventTriggered As String = ""
    Friend gLastEventTriggeredFull As String = ""
    ''' <summary>
    ''' DateTime.MinValue marks that no event has been triggered yet.
    ''' </summary>
    Friend gLastEventTriggeredTime As DateTime = DateTime.MinValue
    Friend gPRELastEventTriggered As String = ""
    Friend gPRELastEventTriggeredTime As DateTime = DateTime.MinValue

    Friend CBObjList As New SortedList
    Friend gLastCPCAPI As CAPIControl = Nothing
    Friend gLastCPTimeSpan As New TimeSpan(0)
    Friend gDVRef As DeviceClass = Nothing

    Friend gcolNoLog As New Hashtable 'Collection
    Friend gReminders As New SortedList
    Friend gRegConfLinks As New SortedList
    Friend gHelpLinks As New SortedList
    Friend HTTPServerSSLThread As Thread
    Friend gSessions As New SortedList
    Friend HTTPServerThread As Thread
    Friend UPNPThread As Thread
    Friend gTempEV As EventClass
    Friend gev As EventClass
    Friend gdv As DeviceClass
    Friend gCategories As New clsCategoryManager


    ''' <summary>
    ''' Marked Serializable so a queued database operation can be serialized. Do_What chooses the
    ''' operation, With_This carries its payload, and ref carries an integer reference.
    ''' </summary>
    <Serializable()>
    Friend Class SaveDBItem
        Friend Do_What As DBDoWhat
        Friend With_This As Object
        Friend ref As Integer
        Friend DBName As String = ""
        Friend CancelIgnore As Boolean = False

    End Class

    Friend gPOPMail As clsPOPMail


    'these are for External Page Integration JScript
    Friend gJUIHTMLFeaturePages As New Concurrent.ConcurrentDictionary(Of String, List(Of String)) 'holds html pages to support feature pages for gherings setting, t-stat housecode and more
    Friend gJUISettingsPages As New Concurrent.ConcurrentDictionary(Of String, Dictionary(Of String, String)) 'holds html pages to support setting pages for gherings setting, t-stat housecode and more
    Friend gJUIFeaturePages As New Concurrent.ConcurrentDictionary(Of String, Dictionary(Of String, String)) 'holds html pages to support Feature pages for gherings setting, t-stat housecode and more

    Friend Class JUIDevicePageDesc
        Public id As String = ""
        Public pageID As String = ""
        Public pageName As String = ""
    End Class
    ''' <summary>
    ''' Maps a key to the id, page id and page name describing a device page.
    ''' </summary>
    Friend gJUIDevicePages As New Concurrent.ConcurrentDictionary(Of String, JUIDevicePageDesc)

    Friend Class Reminder_People
        Friend Label As String = ""
        Friend Type As Reminder_Type = 0
        Friend Dest_Info As String = ""
        Friend Phone_Line As Integer = -1
    End Class

    Friend WebUserInformation As New clsWebUserInformation
    Friend Class clsWebUserInformation

        Private col As New SortedList

        ''' <summary>
        ''' Returns Nothing for a null, empty or all-blank name. Otherwise the key is the trimmed,
        ''' lower-cased name, so "Admin " and "admin" share one entry. A missing entry is created
        ''' and stored on first use, and later calls return that same object.
        ''' </summary>
        Friend Function Data(UserName As String) As clsWebUserData
            If String.IsNullOrEmpty(UserName) Then Return Nothing
            If String.IsNullOrEmpty(UserName.Trim) Then Return Nothing

            ' Recreates the list if it was set to Nothing, so lookups never fail on a null
            ' collection.
            If col Is Nothing Then col = New SortedList

            Dim c As clsWebUserData = Nothing

            If Not col.ContainsKey(UserName.Trim.ToLower) Then
                c = New clsWebUserData(UserName)
                col.Add(UserName.Trim.ToLower, c)
                Return c
            Else
                c = col(UserName.Trim.ToLower)
                Return c
            End If

        End Function

        ''' <summary>
        ''' Per-user web settings, keyed by the same normalized name that clsWebUserInformation
        ''' uses.
        ''' </summary>
        Friend Class clsWebUserData

            Private mvarUser As String = ""
            Friend ActionModeAdvanced As Boolean = False

            Friend Sub New(UserName As String)

                ' Throws instead of storing a blank user. Data filters blank names first, so the
                ' throw only fires on direct construction.
                If String.IsNullOrEmpty(UserName) Then Throw New Exception("Username must be provided when initializing this class.")
                If String.IsNullOrEmpty(UserName.Trim) Then Throw New Exception("Username must be provided when initializing this class.")

                mvarUser = UserName.Trim.ToLower

            End Sub

        End Class

    End Class

End Module
End Namespace
