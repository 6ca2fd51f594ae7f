Imports System.Globalization
Imports HomeSeerAPI


Public Module Global_Vars

#Region "Settings.INI"
    Public Const REG_LOC As String = "HomeSeer"
    Public gUserListScriptAccess As Boolean
    Public gStartingUp As Boolean

    Public gParentChildFixEnable As Boolean


#End Region

    ''' <summary>
    ''' This starts at the time the module is first used, not at a real device add, until something
    ''' sets it.
    ''' </summary>
    Public gTimeLastDeviceAdded As Date = Date.Now
    Public gTimeLastDeviceRemoved As Date = Date.Now

    Public bLocationFirst As Boolean = True ' these are to tell which location name or which location2 name to show first on the event line
    Public bUseLocation2 As Boolean = True ' do we show location2 too?

    Public SpeakerClientsConnected As List(Of Classes.clsSpeakerClientInfo)
    Public gSecurityOffset As Integer
    Public gPauseSystem As Boolean

    Public EXEVersion As String

    Public HE2 As HSCompWebTable

    Public gIsHomeTroller As Boolean

    Public gHSTouchPlug As PluginHolder = Nothing

    Public gTimeVarUS_EN As Boolean = True
    Public gDateVarUS_EN As Boolean = True

    ''' <summary>
    ''' The US English culture object
    ''' </summary>
    Public ReadOnly en_US As CultureInfo = New CultureInfo("en-US")

    ''' <summary>
    ''' This is in seconds.
    ''' </summary>
    Public gRemoteTimeout As Integer = 60  ' number of seconds to wait for reponse. 

    ' high security encryption keys
    Public s1 As String = "<KEY_PART_1>"
    Public s2 As String = "<KEY_PART_2>"
    Public s3 As String = "<KEY_PART_3>"
    Public s4 As String = "<KEY_PART_4>"
    Public s5 As String = "<KEY_PART_5>"
    Public s6 As String = "<KEY_PART_6>"
    Public s7 As String = "<KEY_PART_7>"
    Public s8 As String = "<KEY_PART_8>"
    Public s9 As String = "<KEY_PART_9>"

    Public CRYPTO_PW As String = "<CRYPTO_PASSWORD>"


    Public regserver As String = "myhs.homeseer.com"

    Private _UI_Sync_Table() As Byte = {1, 27, 94, 18, 89, 83, 11, 49, 51, 67, 101, 62, 76, 84, 58, 69,
                                        75, 61, 113, 111, 119, 77, 31, 107, 21, 101, 43, 104, 89, 6, 28, 60,
                                        13, 3, 35, 63, 83, 119, 37, 36, 6, 94, 21, 11, 81, 23, 49, 123,
                                        73, 117, 107, 110, 42, 69, 69, 40, 81, 119, 82, 47, 76, 108, 93, 109,
                                        13, 90, 42, 100, 54, 91, 83, 7, 20, 20, 81, 54, 43, 1, 25, 90,
                                        105, 91, 95, 31, 123, 44, 121, 70, 58, 108, 100, 44, 65, 83, 92, 87,
                                        29, 66, 43, 60}

    Private _UI_Sync_Row() As Byte = {31, 75, 1, 14, 81, 91, 121, 64, 4, 10, 64, 28, 3, 120, 78, 123,
                                      101, 105, 79, 37, 5, 92, 35, 66, 8, 100, 124, 125, 24, 11, 42, 59,
                                      52, 89, 111, 111, 34, 10, 16, 31, 1, 71, 106, 115, 119, 33, 61, 121,
                                      14, 15, 9, 118, 21, 29, 18, 102, 67, 52, 2, 21, 96, 8, 42, 85,
                                      23, 28, 100, 94, 106, 112, 25, 70, 69, 77, 91, 23, 46, 40, 47, 13,
                                      22, 50, 106, 111, 78, 1, 54, 13, 26, 85, 48, 80, 92, 14, 47, 125,
                                      109, 37, 36, 15}

    Private _UI_Sync_Column() As Byte = {14, 101, 25, 41, 117, 48, 88, 55, 8, 97, 42, 40, 35, 102, 56, 68}

    ''' <summary>
    ''' Returns three strings of 100, 100 and 16 characters, matching the lengths of the three
    ''' tables above.
    ''' </summary>
    Friend Function _UI_Sync_Array(ByVal ptr As Double) As String()
        Dim gg As Double
        Dim data() As String
        Dim gppos As Integer
        Dim sk1 As Random

        Try
            gg = Math.Sqrt(ptr)
        Catch ex As Exception
            gg = 0
        End Try

        ' Only an input of exactly 35319249 (5943 squared) returns the stored tables. A negative
        ' input gives NaN, which never equals 5943, so it falls through to the random filler.
        If gg = 5943 Then
            ' user is revealing the easter egg
            Dim rt(2) As String
            rt(0) = ""
            rt(1) = ""
            rt(2) = ""
            ' These bounds read the tables by fixed length, so each table must keep at least 100,
            ' 100 and 16 entries or this throws.
            For i As Integer = 0 To 99
                rt(0) &= Convert.ToChar(Chr(_UI_Sync_Table(i)), en_US)
                rt(1) &= Convert.ToChar(Chr(_UI_Sync_Row(i)), en_US)
            Next
            For i As Integer = 0 To 15
                rt(2) &= Convert.ToChar(Chr(_UI_Sync_Column(i)), en_US)
            Next
            Return rt
        End If

        gppos = 0

        ReDim data(2)
        Dim d As DateTime = Now
        ' The seed is the whole number of seconds since midnight (0 to 86400), so calls within the
        ' same second return identical filler.
        sk1 = New Random(Convert.ToInt32(d.TimeOfDay.TotalSeconds))
        data(0) = ""
        data(1) = ""
        data(2) = ""
        ' The 216 characters split 100/100/16. The switch comes after the append, so characters 0
        ' to 99 fill data(0), 100 to 199 fill data(1) and 200 to 215 fill data(2).
        For i As Integer = 0 To 215
            ' The upper bound of Next is exclusive, so characters fall in the range 1 to 126.
            data(gppos) &= Chr(sk1.Next(1, 127))
            If i = 99 Then gppos += 1
            If i = 199 Then gppos += 1
        Next

        Return data

    End Function

End Module

Public Module Global_Vars2
    Public HST_Server As Object
    ''' <summary>
    ''' Each level is a separate bit, so levels combined with Or stay distinguishable, for example 3
    ''' = guest plus admin.
    ''' </summary>
    Public Const USER_GUEST As Integer = 1
    Public Const USER_ADMIN As Integer = 2
    Public Const USER_LOCAL As Integer = 4
    Public Const USER_NORMAL As Integer = 8

    'Current real time debug lines.  Hashed on IP address string.
    Public TechAddress_Real As Hashtable
    'Hold tech command's edit boxes if they change hardware types.  There is no way to look up values in a list box, so use this!
    Public TechAddress As Hashtable

    ''' <summary>
    ''' The current user's object.  This is used to store permissions assigned to this user.
    ''' </summary>
    Public gCurrentUserObj As Users

    ''' <summary>
    ''' Thread-safe version of the variables list
    ''' </summary>
    Public GlobalSysVariables_Sync As System.Collections.SortedList

    ''' <summary>
    ''' Master list of system variables.
    ''' </summary>
    Public GlobalSysVariables As System.Collections.SortedList

    ' settings.ini tells what customizations to load
    Public gSettingsINI As CiniFile


    Public gMailTrigger As Integer ' 0 = none; 1 = read; 2 = subject; 3 = message
    Public gSunriseDt As DateTime
    Public gSunsetDt As DateTime

    Public gSecurityMode As Boolean ' False = none; True = normal

    Public gCatchingUp As Boolean ' this variable is to let indicate that home seer is starting and it is catching up any events

    Public gCreateVirtDevicesForCountersTimers As Boolean ' should we create virtual devices for each counter and timer created?  if so, values are writeable

    Public gStartWithCustom As Boolean ' Did we start with a custom, meaning as a strip,website, web app, or normal hs.exe ?

    Public PluginDebug As Boolean
    Public gDebug As Integer ' debug bit flags (256 database, 512 web server, 2048 JSON ...)

    ' these are to use with selecting devices, and showing them in the dropdowns
    Public gSelectors As New clsSelector
    ''' <summary>
    ''' These names are shown as dropdown choices, so a real location, group or type with the same
    ''' text could be confused with them.
    ''' </summary>
    Public Const SELECT_ALL_LOCATIONS As String = "All"
    Public Const ALL_GROUPS_NAME As String = "All Groups"
    Public Const ALL_TYPES_NAME As String = "All Types"
    Public Const UNGROUPED_NAME As String = "Not Grouped"
    Public Const UNTYPED_NAME As String = "Not Typed"
    Public Const SELECT_DEVICE_REFERENCE As String = "(Device Reference)"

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
    Friend Const HTML_EndTitle As String = "</title>" & vbNewLine
    Friend Const HTML_EndFont As String = "</font>"
    Friend Const HTML_StartHead As String = "<head>" & vbNewLine
    Friend Const HTML_EndHead As String = "</head>" & vbNewLine
    Friend Const HTML_StartPage As String = "<html>" & vbNewLine
    Friend Const HTML_EndPage As String = "</html>" & vbNewLine
    Friend Const HTML_StartBody As String = "<body>" & vbNewLine
    Friend Const HTML_EndBody As String = "</body>" & vbNewLine
    Friend Const HTML_EndForm As String = "</form>" & vbNewLine
    Friend Const HTML_NewLine As String = "<br>" & vbNewLine
    Friend Const HTML_StartPara As String = "<p>"
    Friend Const HTML_EndPara As String = "</p>" & vbNewLine
    Friend Const HTML_Line As String = "<hr noshade>"
    Friend Const HTML_EndTable As String = "</table>" & vbNewLine
    ''' <summary>
    ''' This closes a div as well as the table, so it must pair only with a table opened inside a
    ''' div.
    ''' </summary>
    Friend Const HTML_EndTableAlign As String = "</table></div>" & vbNewLine
    Friend Const HTML_EndRow As String = "</tr>" & vbNewLine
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


#Region "Events"

    Public gEventThreads As New SortedList

    Public gLastEmailReceived As String = ""       ' NOTE: if we allow multi-threading again, then this must be converted to a string array
    Friend gEventThreadsLock As New Object
    Friend gSMTPTo As String = ""
    Friend gSMTPDefSubj As String = ""
    Friend gSMTPDefMess As String = ""

#End Region
    Public gExePath As String = ""

    Public EventManager As New Classes.clsEventManager
End Module
