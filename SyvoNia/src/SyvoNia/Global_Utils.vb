' Shared helpers for the server. They add and remove entries in the global variable list held in
' Scheduler.Global_Vars2, format time spans and temperatures, serialize objects to bytes, turn
' enum values into labels, and start external programs or a browser on worker threads through
' clsLaunchApp. Win32 entry points from kernel32, user32, shell32, wsock32, urlmon and wininet are
' declared at module level. The global variable list is created on first use, and both the add and
' the remove here run under its SyncRoot lock. CodesAvailable reads the device list and
' Get_ZWave_Files reads the Config folder under gExePath.
Imports Scheduler
Imports Scheduler.Classes
Imports System.Net.Http
Imports System.Web.HttpUtility
Imports HomeSeerAPI
Imports System.IO
Imports System.Xml
Imports System.Threading

Namespace SyvoNia
Partial Module Global_Utils
    ''' <summary>
    ''' This is the nIndex value for SetWindowLong that selects the window procedure slot of a
    ''' window.
    ''' </summary>
    Public Const GWL_WNDPROC As Integer = -4
    Public HS4SentryProcessID As Integer
    Dim assemName As System.Reflection.AssemblyName
    Public CommitBusy As Boolean
    Private whth As Thread
    Public DownloadTotalBytes As Integer
    Public DownloadProgressBytes As Integer

    ''' <summary>
    ''' The caller must pass a string already padded to nSize characters, because the API writes
    ''' into that buffer; the return value is the number of characters written.
    ''' </summary>
    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    Public Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    Private Declare Function gethostname Lib "wsock32.dll" (ByVal HostName As String, ByVal namelen As Short) As Short

    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Private Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Integer

    'Returns > 0 if toggled
    Public Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Integer) As Short

    ''' <summary>
    ''' The API fills the structure passed ByRef, so the caller reads the result from that argument
    ''' rather than from the return value.
    ''' </summary>
    Public Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer

    ''' <summary>
    ''' A return value of 0 means the download succeeded; any other value is an error code, and no
    ''' progress callback is wired because lpfnCB is passed as an Integer.
    ''' </summary>
    Public Declare Function URLDownloadToFile Lib "urlmon" Alias "URLDownloadToFileA" (ByVal pCaller As Integer, ByVal szURL As String, ByVal szFileName As String, ByVal dwReserved As Integer, ByVal lpfnCB As Integer) As Integer

    ' dwProcessId = 0 if function fails
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer

    ' return = 0 if function fails
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer

    'returns >0 if success
    Public Declare Function SendMessageTimeout Lib "user32" Alias "SendMessageTimeoutA" (ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByRef lpdwResult As Integer) As Integer

    'return = 0 on error
    Private Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer

    'return = 0 on error
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    'DO NOT USE - Reboot required....
    'Deletes a URL from the internet explorer cache
    'returns 0 if failed
    Public Declare Function DeleteUrlCacheEntry Lib "wininet" Alias "DeleteUrlCacheEntryA" (ByVal lpszUrlName As String) As Integer

    'returns address of previous function or 0 if did not work...
    ' (I don't think it actually ever changes the stored function pointer) *** DO NOT USE for this...
    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    Public Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer, ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    'returns >0 if success
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByRef lParam As Integer) As Integer

    'returns >0 if success
    Public Declare Function SendMessageByLong Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' The body is empty on purpose: the DllImport attribute makes the runtime route each call to
    ''' the user32 export of the same name.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Public Function LockWorkStation() As Boolean
    End Function

    'returns <=0 on failure
    Public Declare Function GetKeyboardState Lib "user32" (ByRef pbKeyState As Byte) As Integer

    Public Sub WindowsLockTheComputer()
        ' The Boolean result is dropped, so a failed lock is not reported to the caller.
        LockWorkStation()
    End Sub

    ''' <summary>
    ''' This lock object is declared here, but none of the methods in this module take it.
    ''' </summary>
    Private loglock As New Object

    ''' <summary>
    ''' Each In_ guard flag is paired with a Last timestamp below, and every timestamp starts at
    ''' DateTime.MinValue, which is earlier than any real time.
    ''' </summary>
    Private In_PruneHSLog As Boolean = False
    Friend LastLogPrune As DateTime = DateTime.MinValue

    Private In_PruneHistory As Boolean = False
    Friend LastHistoryPrune As DateTime = DateTime.MinValue

    Private In_PruneEnergyLog As Boolean = False
    Friend LastEnergyPrune As DateTime = DateTime.MinValue

    Private ServerDataWriteLock As New Object
    Private SaveUsersLock As New Object

    ''' <summary>
    ''' The concurrent queue can be filled and drained from different threads without extra locking.
    ''' whev starts unsignaled and releases one waiting thread for each Set.
    ''' </summary>
    Public whqueue As New System.Collections.Concurrent.ConcurrentQueue(Of Integer)
    Dim whev As New AutoResetEvent(False)
    Private WebHookErrorMessageDisplayed As New Dictionary(Of String, Boolean)

    'Web browser global variables
    Private wb As Object = Nothing

    'Update class instanciation
    Public ReleaseNotesURL As String = "", ReleaseNotesURLBeta As String = "", UpdateAvailable As String = "", UpdateAvailableBeta As String = "", UpdateFile As String = "", UpdateFileBeta As String = "", UpdateFileURL As String = "", UpdateFileURLBeta As String = "", UpdateFileMD5SUM As String = "", ServerFileName As String = "", ServerFileNameBeta As String = ""

    ''' <summary>
    ''' The result is "" on success and an error text otherwise. Callers must test for an empty
    ''' string, not for the name.
    ''' </summary>
    Public Function CreateVar_Real(ByVal Name As String) As String
        Dim VarInits As Object = Nothing     'optional value

        'Takes a variable NAME and creates an empty global HS Variable. If name already exists, does nothing.
        'returns name of variable just created or error
        If Name Is Nothing Then Return "No Name Provided"
        ' A name of only spaces is rejected here; later steps use the trimmed, lower-cased name as
        ' the key.
        If String.IsNullOrEmpty(Name.Trim()) Then Return "Empty Name Provided"
        ' Replace collapses every non-overlapping "___" into "_". For example, "a____b" (four
        ' underscores) becomes "a__b", not "a_b".
        If Name.Contains("___") Then Name = Replace(Name, "___", "_")
        ' The list is created on first use as a synchronized wrapper around a plain SortedList.
        ' Later lookups go through the wrapper, and the raw list is kept in the _Sync field.
        If Scheduler.Global_Vars2.GlobalSysVariables Is Nothing Then
            Scheduler.Global_Vars2.GlobalSysVariables_Sync = New SortedList
            Scheduler.Global_Vars2.GlobalSysVariables = SortedList.Synchronized(Scheduler.Global_Vars2.GlobalSysVariables_Sync)
        End If
        ' The key is case-insensitive in effect: "Foo " and "foo" both map to "foo", so the second
        ' call returns the "Already In Use" message.
        If Scheduler.Global_Vars2.GlobalSysVariables.Count > 0 AndAlso Scheduler.Global_Vars2.GlobalSysVariables.ContainsKey(Name.Trim.ToLower()) Then Return "Name (" & Name & ") Already In Use."
        ' The duplicate check above runs outside the lock. If another thread adds the same key in
        ' between, SortedList.Add throws, and the text from the catch below is returned instead.
        Try
            SyncLock Scheduler.Global_Vars2.GlobalSysVariables.SyncRoot
                ' The value stored is VarInits, which is always Nothing here, so a new variable
                ' starts empty.
                Scheduler.Global_Vars2.GlobalSysVariables.Add(Name.Trim.ToLower, VarInits)
            End SyncLock
        Catch ex As Exception
            Return "Exception creating global variable: " & ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' A name that is not in the list is ignored without a message. Only Nothing, blank names and
    ''' exceptions during removal are written to the log.
    ''' </summary>
    Public Sub DeleteVar_Real(ByVal Name As String)
        If Name Is Nothing Then WriteMon("Error", "A call was made to delete a global variable, but the name provided was NOTHING.", "", 0, "HomeSeer", 0, True, 0, 0) : Exit Sub
        If String.IsNullOrEmpty(Name.Trim()) Then WriteMon("Error", "A call was made to delete a global variable, but the name provided was EMPTY.", "", 0, "HomeSeer", 0, True, 0, 0) : Exit Sub
        If Scheduler.Global_Vars2.GlobalSysVariables IsNot Nothing AndAlso Scheduler.Global_Vars2.GlobalSysVariables.Count > 0 AndAlso Scheduler.Global_Vars2.GlobalSysVariables.ContainsKey(Name.Trim.ToLower()) Then
            ' The existence check above and the Remove run separately, so a concurrent delete of
            ' the same key can happen between them. The Try inside the lock keeps any resulting
            ' exception out of the caller.
            SyncLock Scheduler.Global_Vars2.GlobalSysVariables.SyncRoot()
                Try
                    Scheduler.Global_Vars2.GlobalSysVariables.Remove(Name.Trim.ToLower)
                Catch ex As Exception
                    WriteMon("Error", "A call was made to delete a global variable (" & Name & ") which generated an exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
            End SyncLock
        End If
    End Sub

    Public Function VBTimer() As Integer
        'Returns 0-86399 (number of seconds since midnight)
        Try
            ' The span from today's midnight to now is returned as TotalSeconds, and the implicit
            ' conversion to Integer rounds it to the nearest second. For example, 01:00:30.4 gives
            ' 3630.
            Return Now.Subtract(New Date(Now.Year, Now.Month, Now.Day)).TotalSeconds
        Catch ex As Exception
            ' The fallback is only the seconds component of the current time (0 to 59), not the
            ' count since midnight.
            Return Now.Second
        End Try
    End Function

    Public Function FormatTimeSpanNoMS(ByVal TS As TimeSpan) As String
        Try
            ' Days are unpadded and fractions of a second are dropped: 1 day 2 h 3 m 4.7 s gives
            ' "1.02:03:04". A format error makes the method return "".
            Return TS.ToString("d\.hh\:mm\:ss")
        Catch ex As Exception
            'ignore
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Each unit is written only once a larger unit has been written or its own value is non-zero,
    ''' and IncludedHigherScale tracks that. Example: 1 d 2 h 3 m 4 s with short scales gives "1d,
    ''' 2h, 3m, 4s", and without scales gives "1.2:03:04". A zero span gives "0" (no scales), "0s"
    ''' (short scales) or "" when seconds are excluded.
    ''' </summary>
    Public Function FormatTimeSpan(ByVal TS As TimeSpan, ByVal IncludeSeconds As Boolean, ByVal Scales As Boolean, ByVal LongScales As Boolean) As String
        'Uses proper time formatting to display the time span TS
        '   if IncludeSeconds, then minutes and seconds are split by a colon. Otherwise, displayed as only minutes.
        '   if Scales, the numbers are followed by y,d,h,m,s to indicate Years,Days,Hours,Minutes,Seconds.  Scale seperator is a space rather than a colon.  Scales overrides IncludeSeconds.
        '       if LongScales, then scale letters replaced with Year, Day, Hour, minute, Second.
        '   If could not include the correct formatting, then falls to default of simply displaying the seconds as a complete number.
        '   output looks like 
        '      (no scales) n.hh:nn:ss
        '      (no scales, iSeconds=false)  n.hh:nn   
        '      (scales)  n[y] n[d],[h] n[m],n[s]
        '      (scales, short) nh nm ns     (scales, short, no seconds)  nh nm
        'examples, no scales,  15.02:12:21,   (no scales, iSeconds=false)  15.02:21     (scales, long)  15 Days, 02 Hours, 21 Minutes, 54 Seconds 
        '(scales, short)   15d 02h 21m 54s    (scales, short, no seconds)  15d 02h 21m
        With TS
            'Scales overrides IncludeSeconds
            Dim OutStr As String = ""
            ' Once this flag is set, every smaller unit is written even when it is zero. So 1 day
            ' exactly with short scales gives "1d, 0h, 0m, 0s".
            Dim IncludedHigherScale As Boolean = False
            If .Days > 0 Then   'Include Years
                ' Years are whole multiples of 365.25 days: 1000 days gives Int(2.7378) = 2.
                Dim Years As Integer = Int(TS.Days / 365.25)
                If Years > 0 Then
                    ' Include Days
                    IncludedHigherScale = True
                    ' The Mod result is a Double that is rounded when assigned to Integer. 1000
                    ' Mod 365.25 = 269.5, which rounds to 270, so 1000 days reads "2y, 270d".
                    Dim Days As Integer = TS.Days Mod 365.25   '1000d = 2y 270.7d
                    OutStr = Years.ToString
                    If Scales Then
                        If LongScales Then
                            If Years = 1 Then OutStr &= " Year" Else OutStr &= " Years" 'add scale
                        Else
                            OutStr &= "y"
                        End If
                    Else
                        ' Without scales, years are separated from days by "-", so 1000 days
                        ' starts "2-270.".
                        OutStr &= "-"
                    End If

                    If IncludedHigherScale Or Days > 0 Then
                        If Scales Then
                            OutStr &= IIf(IncludedHigherScale, ", ", "") & Days.ToString & IIf(LongScales, IIf(Days = 1, " Day", " Days"), "d")
                            IncludedHigherScale = True
                        Else
                            If IncludedHigherScale Then
                                OutStr &= Days.ToString("00") & "."
                            Else
                                IncludedHigherScale = True
                                OutStr &= Days.ToString & "."
                            End If
                        End If
                    End If

                Else

                    ' This branch handles spans under a year. Days is written unpadded, and the
                    ' flag then forces hours, minutes and seconds to follow.
                    If IncludedHigherScale Or .Days > 0 Then
                        If Scales Then
                            OutStr &= IIf(IncludedHigherScale, ", ", "") & .Days.ToString & IIf(LongScales, IIf(.Days = 1, " Day", " Days"), "d")
                            IncludedHigherScale = True
                        Else
                            If IncludedHigherScale Then
                                OutStr &= .Days.ToString("00") & "."
                            Else
                                IncludedHigherScale = True
                                OutStr &= .Days.ToString & "."
                            End If
                        End If
                    End If

                End If
            End If
            'Include Hours
            If IncludedHigherScale Or .Hours > 0 Then
                If Scales Then
                    OutStr &= IIf(IncludedHigherScale, ", ", "") & .Hours.ToString & IIf(LongScales, IIf(.Hours = 1, " Hour", " Hours"), "h")
                    IncludedHigherScale = True
                Else
                    ' Hours are appended without zero padding and are always followed by ":". So
                    ' with IncludeSeconds off, 2 h 5 m gives "2:05".
                    OutStr &= .Hours.ToString & ":"
                    IncludedHigherScale = True
                End If
            End If
            'Include Minutes
            If IncludedHigherScale Or .Minutes > 0 Then
                If Scales Then
                    OutStr &= IIf(IncludedHigherScale, ", ", "") & .Minutes.ToString & IIf(LongScales, IIf(.Minutes = 1, " Minute", " Minutes"), "m")
                    IncludedHigherScale = True
                Else
                    If IncludedHigherScale Then
                        ' When seconds are excluded, no separator is added after minutes, so the
                        ' string ends at the minute digits.
                        OutStr &= .Minutes.ToString("00") & IIf(IncludeSeconds, ":", "")
                    Else
                        IncludedHigherScale = True
                        OutStr &= .Minutes.ToString & IIf(IncludeSeconds, ":", "")
                    End If
                End If
            End If
            ' Seconds are written only when IncludeSeconds is set, even with scales on. With
            ' IncludeSeconds off, a span under one minute returns "".
            If IncludeSeconds Then
                If Scales Then
                    OutStr &= IIf(IncludedHigherScale, ", ", "") & .Seconds.ToString & IIf(LongScales, IIf(.Seconds = 1, " Second", " Seconds"), "s")
                    IncludedHigherScale = True
                Else
                    If IncludedHigherScale Then
                        OutStr &= .Seconds.ToString("00")
                    Else
                        OutStr &= .Seconds.ToString
                    End If
                End If
            End If
            Return OutStr
        End With
    End Function

    ''' <summary>
    ''' The result comes back through bteOut, and the Boolean reports success. Nothing input returns
    ''' False without logging, while a serialization failure, such as a non-serializable type, is
    ''' logged and also returns False.
    ''' </summary>
    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False

        Dim MStr As New System.IO.MemoryStream
        Dim binaryFmtr As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Try
            binaryFmtr.Serialize(MStr, ObjIn)
            ' ReDim sizes the array to the stream length, but the next line replaces it with the
            ' array that ToArray returns.
            ReDim bteOut(CInt(MStr.Length - 1))
            bteOut = MStr.ToArray
            Return True
        Catch ex As Exception
            WriteMon("Error", " Serializing object " & ObjIn.ToString & " :" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            fDEBUG_SERVER("Exception serializing object: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Trigger types not listed here map to "", so a caller cannot tell an unlisted type from a
    ''' missing one. Relative is labelled "Absolute Time" as written.
    ''' </summary>
    Public Function trigger_type_name(ByVal trigger_type As Scheduler.Classes.TRIGGER_TYPE) As String
        Select Case trigger_type
            Case TRIGGER_TYPE.Manual
                Return ("Manual")
            Case TRIGGER_TYPE.Phone
                Return ("Phone")
            Case TRIGGER_TYPE.Plug_In
                Return ("Plug-In")
            Case TRIGGER_TYPE.Received_Email
                Return ("Received email")
            Case TRIGGER_TYPE.Recurring
                Return ("Recurring")
            Case TRIGGER_TYPE.Relative
                Return ("Absolute Time")
            Case TRIGGER_TYPE.State_Change
                Return ("Device Value Change")
            Case Else
                Return ("")
        End Select
    End Function

    ''' <summary>
    ''' Flags without a label here fall back to the enum member name from ToString. A combined flag
    ''' value therefore shows whatever ToString produces for it.
    ''' </summary>
    Friend Function dvMISCName(ByVal Misc As HomeSeerAPI.Enums.dvMISC) As String
        Select Case Misc
            Case HomeSeerAPI.Enums.dvMISC.AUDIO : Return "Generate Voice Command"
            Case HomeSeerAPI.Enums.dvMISC.POPUP : Return "Control Pop-Up"
            Case HomeSeerAPI.Enums.dvMISC.NO_GD : Return "No Graphics Display"
            Case HomeSeerAPI.Enums.dvMISC.HIDDEN : Return "Hidden"
            Case HomeSeerAPI.Enums.dvMISC.PFAIL : Return "Include in Powerfail Recovery"
            Case HomeSeerAPI.Enums.dvMISC.NO_LOG : Return "Do Not Log"
            Case HomeSeerAPI.Enums.dvMISC.NO_TRIGGER : Return "No Status Trigger"
            Case HomeSeerAPI.Enums.dvMISC.SHOW_VALUES : Return "Show Values"
            Case HomeSeerAPI.Enums.dvMISC.STATUS_ONLY : Return "Status Only"
            Case HomeSeerAPI.Enums.dvMISC.VOICE_CONTROL : Return "Confirm Voice Command"
            Case Else : Return Misc.ToString
        End Select
    End Function

    Public Function Convert_F_to_C(ByVal F As Double, ByRef ScaleText As String) As Double
        Try
            ' The formula is (F - 32) / 9 * 5. For example, 212 gives 180 / 9 = 20, then 20 * 5 =
            ' 100, and ScaleText becomes "C".
            Convert_F_to_C = (F - 32)
            Convert_F_to_C /= 9
            Convert_F_to_C *= 5
            ScaleText = "C"
        Catch ex As Exception
            ' If an exception occurs, the input is returned unchanged with ScaleText "F", so the
            ' caller still gets a matching value and unit.
            Convert_F_to_C = F
            ScaleText = "F"
        End Try
    End Function

    Public Function Convert_C_to_F(ByVal C As Double, ByRef ScaleText As String) As Double
        Try
            ' The formula is 1.8 * C + 32. For example, 100 gives 180 + 32 = 212, and ScaleText
            ' becomes "F".
            Convert_C_to_F = 1.8 * C
            Convert_C_to_F += 32
            ScaleText = "F"
        Catch ex As Exception
            Convert_C_to_F = C
            ScaleText = "C"
        End Try
    End Function

    ''' <summary>
    ''' The window handle only locates the owning process; the whole process is terminated with exit
    ''' code 0. hwnd is declared ByRef but is not changed.
    ''' </summary>
    Public Sub KillProcess(ByRef hwnd As Integer)
        'Kills (destroys) the process hwnd
        Dim pid As Integer
        ' If the handle is not a valid window, pid stays 0, and OpenProcess then returns 0.
        GetWindowThreadProcessId(hwnd, pid) ' get the process ID from the window handle hwnd
        Dim hProc As Integer = OpenProcess(&H1F0FFF, 0, pid)
        TerminateProcess(hProc, 0)
        ' The handle is closed only when OpenProcess succeeded. The log entry below is written
        ' whether or not termination worked.
        If hProc <> 0 Then CloseHandle(hProc)
        WriteMon("System", "Killed HomeSeer Phone process", "", 0, "HomeSeer", 0, True, 0, 0)
    End Sub

    ''' <summary>
    ''' Each byte becomes two upper-case hex digits joined by "-". For example, {&amp;H0A, &amp;HFF}
    ''' gives "0A-FF". Nothing or an empty array gives "".
    ''' </summary>
    Public Function BytesToDebugString(ByVal bte() As Byte) As String
        If bte Is Nothing Then Return ""
        Dim outstr As String = ""
        Dim thisv As String = ""
        If bte.Length < 1 Then Return ""
        For BtOut = 0 To UBound(bte)
            thisv = Hex(bte(BtOut))
            thisv = thisv.PadLeft(2, "0"c)
            ' The first byte is detected by the output still being blank; a hex pair is never
            ' blank, so only the first iteration matches.
            If outstr.Trim = "" Then
                outstr = thisv
            Else
                outstr &= "-" & thisv
            End If
        Next
        Return outstr
    End Function

    Public Sub ResetServer()
    End Sub

    ''' <summary>
    ''' Names and full paths come from the Config folder under gExePath. A list with no .ZWave files
    ''' still returns one pair with empty Name and Value, so callers always get at least one
    ''' element.
    ''' </summary>
    Friend Function Get_ZWave_Files() As HomeSeerAPI.Pair()
        'Returns a list of pairs (filename,path) for any compiled ZWave device files
        Dim direinfo As New System.IO.DirectoryInfo(FixPath(Scheduler.Global_Vars2.gExePath & "\Config"))
        Dim filelist() As System.IO.FileInfo = direinfo.GetFiles("*.ZWave")
        Dim inc As Integer = 0
        Dim outlist() As HomeSeerAPI.Pair
        If filelist.Length = 0 Then
            ReDim outlist(0)
            outlist(0).Name = ""
            outlist(0).Value = ""
        Else
            ' With files present, the array has exactly one slot per .ZWave file, and inc ends
            ' equal to that count.
            ReDim outlist(filelist.Length - 1)
        End If
        For Each thisfi As System.IO.FileInfo In filelist
            outlist(inc).Name = thisfi.Name
            outlist(inc).Value = FixPath(Scheduler.Global_Vars2.gExePath & "\Config\" & thisfi.Name)
            inc = inc + 1
        Next

        filelist = direinfo.GetFiles("zwave_nodes.txt")
        If filelist.Length > 0 Then
            ' This extends the array by one slot at index inc. With no .ZWave files, inc is 0, so
            ' the blank placeholder is overwritten. With 2 .ZWave files, the array grows to 3 and
            ' the text file goes at index 2.
            ReDim Preserve outlist(inc)
            For Each thisfi As System.IO.FileInfo In filelist
                outlist(inc).Name = thisfi.Name
                outlist(inc).Value = FixPath(Scheduler.Global_Vars2.gExePath & "\Config\" & thisfi.Name)
                inc = inc + 1
            Next
        End If

        Return outlist
    End Function

    ''' <summary>
    ''' The path is the default value of the App Paths registry key for IEXPLORE.EXE. A missing key
    ''' makes OpenSubKey return Nothing, and the resulting exception is caught, so the caller gets
    ''' "".
    ''' </summary>
    Public Function IEPath() As String
        Dim retstr As String

        'Find IE path
        Dim regkey As String
        regkey = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\IEXPLORE.EXE"
        Try
            retstr = CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(regkey, False).GetValue(""))
        Catch ex As Exception
            retstr = ""
        End Try
        Return retstr

    End Function

    ''' <summary>
    ''' The path found is cached in gIEAppPath. Because a failed lookup stores "", the registry is
    ''' queried again on each call until a path is found.
    ''' </summary>
    Public Sub HyperJump(ByVal url As String)
        'Jumps to the specified url with IE (preferable) otherwise default path
        If Global_Vars2.gIEAppPath = "" Then Global_Vars2.gIEAppPath = IEPath()

        If Global_Vars.gUseIEBrowser Then
            If Global_Vars2.gIEAppPath <> "" Then
                ' open new launch IE with no backup binary
                LaunchApp( _
                  Global_Vars2.gIEAppPath, _
                  "-new " & url, _
                  , _
                  ProcessPriorityClass.Normal _
                )
            Else
                ' With no path found, the url itself is passed as the file to launch.
                LaunchApp(url, , , ProcessPriorityClass.Normal)
            End If
        Else
            LaunchApp(url, , , ProcessPriorityClass.Normal)
        End If
    End Sub

    ''' <summary>
    ''' The method returns as soon as the thread starts, so the launch itself may fail or block
    ''' without the caller knowing. The thread is named "Launch_" &amp; GTS() &amp; "_" &amp; file
    ''' for identification.
    ''' </summary>
    Public Function LaunchApp(ByVal file As String, Optional ByVal params As String = "", Optional ByVal directory As String = "", Optional ByVal DefPri As ProcessPriorityClass = ProcessPriorityClass.BelowNormal) As Integer
        'Launches file as an application in a separate thread
        'notes: HOMESEER.EXE (using homeseer power control) causes highest cpu spkie, 
        ' app4.exe, wavemake, dbbuilder less cpu spkie than 3 above
        Try
            ' Only "speaker.exe", in any letter case, gets a default working directory, which is
            ' the program folder gExePath.
            If file.ToLower = "speaker.exe" Then
                If directory Is Nothing OrElse directory = "" Then directory = Scheduler.Global_Vars2.gExePath
            End If
            Dim clsLaunch As New clsLaunchApp
            ' This local variable shadows the module-level whth field, so that field is not set by
            ' this method.
            Dim whth As New Thread(AddressOf clsLaunch.LaunchAppThread)
            ' All fields are assigned before Start, so the worker thread sees the complete
            ' settings.
            clsLaunch.DefPri = DefPri
            clsLaunch.file = file
            clsLaunch.params = params
            clsLaunch.directory = directory
            whth.Name = "Launch_" & GTS() & "_" & file
            whth.Start()
        Catch ex As Exception
            WriteMon("Error", "Launching application: " & file & "->" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try


    End Function

    ''' <summary>
    ''' A code is reported as available (True) unless a device's HSCode uses it. Index 0 in either
    ''' dimension is never set and stays False. If the device list is missing or empty, every code
    ''' from A1 to Z999 is True.
    ''' </summary>
    Friend Function CodesAvailable() As Boolean(,)
        'Returns a two-dimensional boolean array that indicates the availability of a XA10 codes
        'A1 is array(1,1)  A2 is array(1,2)  B1 is array(2,1),etc

        Dim outarray(26, 999) As Boolean
        Dim inc, inc2 As Integer
        For inc = 1 To 26
            For inc2 = 1 To 999
                outarray(inc, inc2) = True
            Next
        Next

        If Scheduler.Global_Lists.DeviceListSync Is Nothing Then Return outarray
        If Scheduler.Global_Lists.DeviceListSync.Count < 1 Then Return outarray

        Dim MyDevices As clsDeviceEnumeration = Nothing
        ' Devices are read through the enumeration from DV_Request and walked until Finished, with
        ' Nothing entries skipped.
        MyDevices = Scheduler.Global_Utils.DV_Request(DeviceList_Request.Get_All_Devices, "")
        If MyDevices Is Nothing Then Return outarray
        Dim MyDevice As DeviceClass = Nothing
        Dim charindex, codenum As Integer
        Dim thiscode As String
        Do Until MyDevices.Finished
            MyDevice = MyDevices.GetNext()
            If MyDevice Is Nothing Then Continue Do
            If MyDevice.HSCode Is Nothing OrElse String.IsNullOrEmpty(MyDevice.HSCode.Trim()) Then Continue Do
            thiscode = MyDevice.HSCode.Trim.ToUpper
            ' Only a first letter from A to Z counts (Asc 65 to 90 after ToUpper); the letter is
            ' mapped to 1 to 26. For example, "b12" becomes "B12", and B (66) maps to 2.
            charindex = Asc(thiscode.Substring(0, 1))
            If charindex < 65 OrElse charindex > 90 Then Continue Do
            charindex -= 64
            Try
                ' Val reads the leading number and stops at the first non-digit, so "A5x" gives 5.
                ' An empty remainder gives 0, which the range check below skips.
                codenum = CInt(Val(thiscode.Substring(1).Trim))
            Catch ex As Exception
                Continue Do
            End Try
            If codenum < 1 OrElse codenum > 999 Then Continue Do
            Try
                ' For "B12", this clears outarray(2, 12). A code already cleared by another device
                ' stays False.
                outarray(charindex, codenum) = False
            Catch ex As Exception
                Continue Do
            End Try
        Loop

        Return outarray
    End Function

End Module
End Namespace
