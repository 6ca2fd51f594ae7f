' Gathers general-purpose helpers for the module: minutes since a device changed, COM registration
' and scripting-engine creation, speaker-client string encoding, colon- and semicolon-separated
' field parsing, HTML stripping, date round-tripping, blocking waits, 16-bit signed conversion and
' cookie meta tags. MidString is the shared field splitter that FormatRelayCommand,
' RemoveRelayCommand and ConvertToSecs build on. GetScriptingEngine falls back on RegisterActiveX,
' which finds regsvr32 through GetSysPath. SCString, SCStringWithTouch and SCStringDecode form an
' encode/decode pair over host:instance[:hst]. Failures are mostly logged through WriteMon or
' turned into an empty, zero or sentinel result rather than thrown.
Option Strict Off
Option Explicit On

Imports Scheduler.HspiShared
Imports System.Web
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net

Imports System.Text
Imports System.IO
Imports System.Management
Imports System.Text.RegularExpressions
Imports Scheduler
Imports Scheduler.Classes
Imports System.Threading

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' Returns whole minutes from the device's last change to TimeToUse, measured from
    ''' gProgStartTime when the device is unknown or has never changed. Convert.ToInt32 rounds half
    ''' to even, so 90.5 minutes gives 90 and 91.5 gives 92; negative spans are clamped to 0.
    ''' </summary>
    Public Function GetDeviceTimeSinceChange(ByVal dvRef As Integer, ByVal TimeToUse As Date) As Integer
        Dim iDiff As Integer
        Dim ldv As Scheduler.Classes.DeviceClass

        ldv = Nothing
        Try
            ' Devices are keyed by "K" plus the reference number; a missing key or a throwing
            ' lookup both fall through to the program-start case.
            ldv = DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            ldv = Nothing
        End Try

        If ldv Is Nothing Then
            'this should never happen, device exists, but we are not listing it?
            iDiff = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            If iDiff < 0 Then iDiff = 0
            GetDeviceTimeSinceChange = iDiff
            Exit Function
        End If

        Try
            ' MinValue marks a device with no recorded change, so program start is the earliest
            ' moment the age can be counted from.
            If ldv.HSLast_Change = System.DateTime.MinValue Then
                iDiff = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            Else
                iDiff = Convert.ToInt32(TimeToUse.Subtract(ldv.HSLast_Change).TotalMinutes)
            End If
        Catch ex As Exception
            ' A conversion overflow or other failure here yields 0 rather than propagating.
            iDiff = 0
        End Try
        If iDiff < 0 Then iDiff = 0

        GetDeviceTimeSinceChange = iDiff

    End Function


#If False Then ' second copies of GetWindowsDirectory and GetSystemDirectory: the callers use the ones in Global_Utils.vb
    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
#End If


    ''' <summary>
    ''' Returns True only when the launcher reports 0. Other results: 99 when the file is not found,
    ''' 999 when launching throws, 9999 for an extension other than .ocx, .dll or .exe, otherwise
    ''' the launcher's own code.
    ''' </summary>
    Public Function RegisterActiveX(ByVal fname As String, Optional ByVal unregister As Boolean = False) As Boolean
        Dim retVal As Integer
        Dim sRegSvr As String = ""
        Dim sFullname As String = ""

        ' Looks for regsvr32 in the system directory first, then beside the program; if neither
        ' has it, an empty folder is passed to LaunchApp.
        If File.Exists(GetSysPath() & "\regsvr32.exe") Then
            sRegSvr = GetSysPath() & "\"
        ElseIf File.Exists(gExePath & "\regsvr32.exe") Then
            sRegSvr = gExePath & "\"
        End If

        ' A name with any slash is taken as a full path; a bare name is resolved against the
        ' program folder.
        If InStr(fname, "\") > 0 Or InStr(fname, "/") > 0 Then sFullname = fname Else sFullname = gExePath & "\" & fname
        If File.Exists(sFullname) Then
            'check type ActiveX or Stand alone?
            Try
                If unregister Then
                    WriteMon("System", "Un-registering " & fname & " with Windows", "", 0, "HomeSeer", 0, True, 0, 0)
                    ' The extension comes from fname, not the resolved path; the last four
                    ' characters are lowercased before matching.
                    Select Case Right(LCase(fname), 4)
                        Case ".ocx", ".dll" 'dll is activex here?
                            ' .ocx and .dll go through regsvr32 silently (/s), with /u added to
                            ' unregister.
                            retVal = LaunchApp("regsvr32.exe", "/s /u """ & sFullname & """", sRegSvr, ProcessPriorityClass.Normal)
                        Case ".exe"
                            ' An .exe registers itself through the /regserver and /unregserver
                            ' switches instead of regsvr32.
                            retVal = LaunchApp("""" + sFullname + """", "/unregserver", "", ProcessPriorityClass.Normal)
                        Case Else
                            retVal = 9999
                            ' Exit Try skips the two-second pause, since nothing was launched.
                            Exit Try
                    End Select

                Else
                    WriteMon("System", "Registering " & fname & " with Windows", "", 0, "HomeSeer", 0, True, 0, 0)
                    Select Case Right(LCase(fname), 4)
                        Case ".ocx", ".dll" 'dll is activex here?
                            retVal = LaunchApp("regsvr32.exe", "/s """ & sFullname & """", sRegSvr, ProcessPriorityClass.Normal)
                        Case ".exe"
                            retVal = LaunchApp("""" + sFullname + """", "/regserver", "", ProcessPriorityClass.Normal)
                        Case Else
                            retVal = 9999
                            Exit Try
                    End Select
                End If
                ' Gives the launched registration time to act before the result is reported.
                System.Threading.Thread.Sleep(2000)
            Catch ex As Exception
                retVal = 999
            End Try
        Else
            retVal = 99
        End If
        If retVal = 0 Then
            RegisterActiveX = True
        Else
            ' Only a failed registration is logged as a warning; a failed unregistration stays
            ' silent.
            If Not unregister Then WriteMon("Warning", "Unable to register " & sFullname & " with Windows", "", 0, "HomeSeer", 0, True, 0, 0)
            RegisterActiveX = False
        End If
    End Function


    ''' <summary>
    ''' Creates a ScriptControl set to VBScript by CLSID. If creation fails, it registers
    ''' msscript.ocx and tries once more, returning Nothing when that also fails; name is used only
    ''' in the error message.
    ''' </summary>
    Public Function GetScriptingEngine(Optional ByVal name As String = "") As MSScriptControl.ScriptControl
        Dim sc As MSScriptControl.ScriptControl
        Try
            'DO NOT CHANGE THE LINE BELOW.  It is tied to system registry key CLSID
            Dim t As Type = System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("0E59F1D5-1FBE-11D0-8FF2-00A0D10038BC"))
            sc = CType(Activator.CreateInstance(t), MSScriptControl.ScriptControl)
            sc.Language = "vbscript"
            GetScriptingEngine = sc
        Catch ex As Exception
            Try
                ' Registers the copy in the system directory and, when present, the one in the
                ' sysWOW64 folder beside it, so either bitness of the control can be found on the
                ' retry.
                RegisterActiveX(GetSysPath() & "\msscript.ocx", False)
                ' The parent of the system directory, so C:\Windows\System32 yields C:\Windows and
                ' the check below looks in C:\Windows\sysWOW64.
                Dim pDir As String = IO.Path.GetDirectoryName(Environment.SystemDirectory)
                If File.Exists(pDir & "\sysWOW64\msscript.ocx") Then
                    RegisterActiveX(pDir & "\sysWOW64\msscript.ocx", False)
                End If
                'DO NOT CHANGE THE LINE BELOW.  It is tied to system registry key CLSID
                Dim t As Type = System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("0E59F1D5-1FBE-11D0-8FF2-00A0D10038BC"))
                sc = CType(Activator.CreateInstance(t), MSScriptControl.ScriptControl)
                sc.Language = "vbscript"
                Return sc
            Catch exx As Exception
                WriteMon("Error", "Running script '" & name & "', cannot access the scripting engine 'msscript.ocx', scripting will not function: " & exx.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Builds "host:instance", with a blank or null part written as "*". This also writes "*" back
    ''' into the passed object for each blank part, so the caller's instance is changed; a host of
    ''' "pc1 " with no instance returns "pc1:*".
    ''' </summary>
    Friend Function SCString(ByVal SC As clsSpeakerClientInfo) As String
        If SC Is Nothing Then Return ""
        If SC.Host Is Nothing Then SC.Host = ""
        If String.IsNullOrEmpty(SC.Host.Trim) Then SC.Host = "*"
        If SC.Instance Is Nothing Then SC.Instance = ""
        If String.IsNullOrEmpty(SC.Instance.Trim) Then SC.Instance = "*"
        Return SC.Host.Trim & ":" & SC.Instance.Trim
    End Function


    ''' <summary>
    ''' Returns the speaker client as a string block of host:instance,
    ''' with :hst appended when the client is a touch client.
    ''' </summary>
    Friend Function SCStringWithTouch(ByVal sc As clsSpeakerClientInfo) As String
        ' Appends ":hst" to the SCString result for touch clients, giving for example "pc1:*:hst",
        ' which SCStringDecode reads back.
        If sc Is Nothing Then Return ""

        Dim sTemp As String = ""

        sTemp = SCString(sc)

        If String.IsNullOrEmpty(sTemp) Then Return ""
        Return sTemp & IIf(sc.HSTouch, ":hst", "")
    End Function


    ''' <summary>
    ''' Decodes a speaker client string. Accepted forms are
    ''' host, host:instance and host:instance:hst
    ''' </summary>
    Friend Function SCStringDecode(ByVal sIN As String) As clsSpeakerClientInfo
        ' Returns Nothing for null or blank input and for four or more colon-separated parts. An
        ' empty part after a colon stays empty and is not turned into "*", so "pc1:" decodes to
        ' host "pc1" with an empty instance.
        Dim ret As clsSpeakerClientInfo = Nothing

        If sIN Is Nothing Then Return ret
        If String.IsNullOrEmpty(sIN.Trim) Then Return ret

        ret = New clsSpeakerClientInfo

        ' Without a colon the whole trimmed input is the host, and every instance is matched with
        ' "*".
        If Not sIN.Contains(":") Then
            ret.Host = sIN.Trim
            ret.Instance = "*"
            ret.HSTouch = False
            Return ret
        End If

        Dim ss() As String = Split(sIN, ":")
        If ss Is Nothing Then Return Nothing
        If ss.Length = 1 Then
            ret.Host = ss(0).Trim
            ret.Instance = "*"
            ret.HSTouch = False
            Return ret
        End If

        If ss.Length = 2 Then
            ret.Host = ss(0).Trim
            ret.Instance = ss(1).Trim
            ret.HSTouch = False
            Return ret
        End If

        If ss.Length = 3 Then
            ret.Host = ss(0).Trim
            ret.Instance = ss(1).Trim
            If ss(2) Is Nothing Then ss(2) = ""
            ' The third part sets the touch flag only when it is "hst" in any letter case; any
            ' other text leaves it False.
            ret.HSTouch = IIf(ss(2).Trim.ToLower = "hst", True, False)
            Return ret
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the first three colon-separated fields as unit, point and command, so "A1:5:on"
    ''' becomes "Unit A1 Point 5 ON"; a missing field comes out as an empty string.
    ''' </summary>
    Public Function FormatRelayCommand(ByVal cmd As String) As String
        Dim st As String

        st = "Unit " & MidString(cmd, 1, ":") & " Point " & MidString(cmd, 2, ":") & " " & UCase(MidString(cmd, 3, ":"))

        FormatRelayCommand = st
    End Function

    ''' <summary>
    ''' Rebuilds a semicolon-separated list one fragment at a time. Without mark, the fragment at
    ''' the 1-based index is dropped, so "a;b;c" with index 2 gives "a;c". With mark, every fragment
    ''' is kept and the one at index is passed through the on/off rewrite. With remove, any fragment
    ''' containing "remove" is left out.
    ''' </summary>
    Public Function RemoveRelayCommand(ByVal cmd As String, ByVal index As Integer, Optional ByVal mark As Boolean = False, Optional ByVal remove As Boolean = False) As String
        Dim i As Integer
        Dim tmp As String
        Dim line As String

        tmp = ""
        line = ""
        On Error Resume Next
        i = 1
        Do
            line = MidString(cmd, i, ";")
            ' An empty fragment ends the walk, so anything after an empty segment such as ";;" is
            ' not copied.
            If line = "" Then Exit Do
            If remove And (InStr(1, line, "remove") <> 0) Then
                'just ignore it, don't copy it
            Else
                If (i = index) And (mark) Then
                    line = FindReplace(line, "on", "remove", 1)
                    line = FindReplace(line, "off", "remove", 1)
                End If
                If (i <> index) Or (mark) Then
                    If tmp = "" Then
                        tmp = line
                    Else
                        tmp = tmp & ";" & line
                    End If
                End If
            End If
            i = i + 1
        Loop
        RemoveRelayCommand = tmp
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, or the whole string when it has none. For
    ''' "C:\x\y.txt", cnt ends at 6, one past the last backslash, and Mid gives "y.txt".
    ''' </summary>
    Public Function FindName(ByVal st As String) As String
        Dim i, cnt As Integer

        On Error Resume Next
        If st = "" Then
            FindName = ""
            Exit Function
        End If
        i = 1
        i = InStr(i, st, "\")
        If i = 0 Then
            FindName = st
            Exit Function
        Else
            i = 1
            Do
                i = InStr(i, st, "\")
                If i = 0 Then Exit Do
                i = i + 1
                cnt = i
            Loop
            FindName = Mid(st, cnt)
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Swaps the low and high bytes of a 24-bit color and keeps the middle one, so &amp;H112233
    ''' becomes &amp;H332211. The division is exact because the masked value is a multiple of
    ''' &amp;H10000.
    ''' </summary>
    Public Function SwapColor(ByVal color As Integer) As Integer
        'colors have to be swapped in windows 
        SwapColor = (color And &HFF00) Or CInt((color And &HFF0000) / &H10000) Or ((color And &HFF) * &H10000)
    End Function


    ''' <summary>
    ''' Looks a display name up against Device_Command_String for each enum value, ignoring case and
    ''' surrounding spaces, and returns -1 when nothing matches. Because two values share "Any
    ''' Command", whichever comes first in GetValues order is returned for that text.
    ''' </summary>
    Public Function Device_Commmand_Code(ByVal Cmd As String) As Integer
        Dim num As Scheduler.Classes.DEVICE_COMMAND

        If StringIsNullOrEmpty(Cmd) Then Return -1
        ' Accepts "nocmd" as a spelling of the "No Cmd" display text.
        If Cmd.Trim.ToLower = "nocmd" Then Cmd = "No Cmd"
        For Each num In [Enum].GetValues(GetType(Scheduler.Classes.DEVICE_COMMAND))
            If Device_Command_String(num).Trim.ToLower = Cmd.Trim.ToLower Then Return Convert.ToInt32(num)
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Maps pair-command values, cast to DEVICE_COMMAND, to display text. Repeating_Any_Command
    ''' deliberately shares "Any Command", and unmapped values give "", which Device_Commmand_Code
    ''' never matches.
    ''' </summary>
    Public Function Device_Command_String(ByVal dc As DEVICE_COMMAND) As String
        Select Case dc
            Case CType(HomeSeerAPI.ePairCommand.Any_Command, Scheduler.Classes.DEVICE_COMMAND)
                Return "Any Command"
            Case CType(HomeSeerAPI.ePairCommand.No_Cmd, Scheduler.Classes.DEVICE_COMMAND)
                Return "No Cmd"
            Case CType(HomeSeerAPI.ePairCommand.Repeating_Any_Command, Scheduler.Classes.DEVICE_COMMAND)
                Return "Any Command"
            Case CType(HomeSeerAPI.ePairCommand.Repeating_Off, Scheduler.Classes.DEVICE_COMMAND)
                Return "Status Off"
            Case CType(HomeSeerAPI.ePairCommand.Repeating_On, Scheduler.Classes.DEVICE_COMMAND)
                Return "Status On"
            Case CType(HomeSeerAPI.ePairCommand.Single_Dim, Scheduler.Classes.DEVICE_COMMAND)
                Return "Dim"
            Case CType(HomeSeerAPI.ePairCommand.Single_Off, Scheduler.Classes.DEVICE_COMMAND)
                Return "Off"
            Case CType(HomeSeerAPI.ePairCommand.Single_On, Scheduler.Classes.DEVICE_COMMAND)
                Return "On"
            Case CType(HomeSeerAPI.ePairCommand.Value_Decrement, Scheduler.Classes.DEVICE_COMMAND)
                Return "Value Decrement"
            Case CType(HomeSeerAPI.ePairCommand.Value_Increment, Scheduler.Classes.DEVICE_COMMAND)
                Return "Value Increment"
            Case CType(HomeSeerAPI.ePairCommand.Value_Set, Scheduler.Classes.DEVICE_COMMAND)
                Return "Value Set"
            Case Else
                Return ""
        End Select
    End Function

    Public Sub SaveToFileBinary(ByVal fname As String, ByRef data As Byte())
        Dim stream As FileStream = Nothing

        Try
            ' File.Create truncates an existing file, so only data is left in it. Errors are
            ' logged, not rethrown.
            stream = File.Create(FixPath(fname))
            stream.Write(data, 0, data.Length)
            stream.Close()
        Catch ex As Exception
            WriteMon("Error", "Error in SaveToFileBinary: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        Finally
            ' Closes the stream when Write threw before the Close in the Try; calling Close on an
            ' already closed FileStream has no effect.
            If stream IsNot Nothing Then stream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The API fills a 260-character NUL buffer; the path is the text before the first NUL, and a
    ''' zero return, meaning failure, yields "".
    ''' </summary>
    Public Function GetWinPath() As String
        Dim buf As String = ""
        Dim n As Integer

        On Error Resume Next
        buf = New String(Chr(0), 260)
        n = GetWindowsDirectory(buf, 260)
        If n <> 0 Then
            GetWinPath = Left$(buf, InStr(buf, Chr(0)) - 1)
        Else
            GetWinPath = ""
        End If

    End Function

    ''' <summary>
    ''' Same buffer handling as GetWinPath, applied to the system directory; RegisterActiveX and
    ''' GetScriptingEngine build regsvr32 and msscript.ocx paths from it.
    ''' </summary>
    Public Function GetSysPath() As String
        Dim buf As String = ""
        Dim n As Integer

        On Error Resume Next
        buf = New String(Chr(0), 260)
        n = GetSystemDirectory(buf, 260)
        If n <> 0 Then
            GetSysPath = Left$(buf, InStr(buf, Chr(0)) - 1)
        Else
            GetSysPath = ""
        End If

    End Function

    ''' <summary>
    ''' Returns the Windows directory with "\fonts" appended, or "" if the directory cannot be read.
    ''' </summary>
    Public Function GetWinFont() As String
        Dim buf As String = ""
        Dim n As Integer

        On Error Resume Next
        buf = New String(Chr(0), 260)
        n = GetWindowsDirectory(buf, 260)
        If n <> 0 Then
            GetWinFont = Left$(buf, InStr(buf, Chr(0)) - 1) & "\fonts"
        Else
            GetWinFont = ""
        End If
    End Function

    '
    '** MidString
    '   This goes through a string and returns the string fragment between
    '   either the first and second "sep" or a desired index to a second index.
    Public Function MidString(ByVal st As String, ByVal index As Integer, ByVal sep As String) As String
        ' Fields are 1-based. For ("A1:5:on", 3, ":") the loop passes two separators, leaving pind
        ' at 7 and ptr at 3, and the last field "on" is returned. An index of zero or beyond the
        ' field count gives "".
        Dim place As Integer
        Dim ptr, pind As Integer
        Dim em As String = ""

        On Error Resume Next
        pind = 1
        ptr = 1
        Do
            place = InStr(pind, st, sep)
            If place Then
                If ptr = index Then
                    MidString = Mid(st, pind, place - pind)
                    Exit Function
                End If
                ptr = ptr + 1
                ' Steps past the whole separator, so separators longer than one character work.
                pind = place + Len(sep)
            Else
                Exit Do
            End If
        Loop
        ' Once no more separators are found, only the field after the last one can still match,
        ' and it runs to the end of the string.
        If ptr = index Then
            em = Mid(st, pind)
        Else
            em = ""
        End If
        MidString = em

    End Function

    '
    '* FixQuotes
    '  this goes through a string and converts all double quotes to &quot;
    '
    Public Function FixQuotes(ByVal st As String) As Object
        ' Repeats until no double quote remains, so every quote becomes &quot; however many
        ' FindReplace handles per pass.
        Do
            If InStr(1, st, """") = 0 Then Exit Do
            st = FindReplace(st, """", "&quot;", 1)
        Loop
        FixQuotes = st
    End Function

    '
    '* FindLine
    '   This finds the nth line of a data set
    '
    Public Function FindLine(ByVal st As String, ByVal lnum As Integer) As String
        ' Lines are split on vbLf only and counted from 1, so a CRLF line keeps its trailing CR.
        ' For "a", LF, "b", LF, "c" with lnum 2 the result is "b". When lnum is past the last line
        ' or below 1, the whole input is returned.
        Dim lindex, lcur, ptr, lptr As Integer

        lcur = 1
        lptr = 1
        lindex = 1
        Do
            If (lcur = lnum) Then
                ptr = InStr(lptr, st, vbLf)
                ' With no further line feed, InStr returns 0, which is below lptr, so the last
                ' line runs to the end of the string.
                If (ptr >= lptr) Then
                    FindLine = Mid$(st, lptr, ptr - lptr)
                Else
                    FindLine = Mid$(st, lptr)
                End If
                Exit Function
            End If
            lptr = InStr(lptr, st, vbLf)
            If lptr = 0 Then
                FindLine = st
                Exit Function
            End If
            lcur = lcur + 1
            lptr = lptr + 1
        Loop
    End Function

	''' <summary>
	''' Parses "h:m:s" into seconds, so "01:30:15" gives 3600 + 1800 + 15 = 5415. All three fields
	''' must be present; "1:30" returns 0. Val reads each field's leading number and ignores the
	''' rest.
	''' </summary>
	Public Function ConvertToSecs(ByVal sec_str As String) As Integer
		Dim st As String = ""
		Dim tot As Integer

		On Error Resume Next
		st = MidString(sec_str, 1, ":")
		If st = "" Then
			ConvertToSecs = 0
			Exit Function
		End If
		tot = Val(st) * 3600 ' hours
		st = MidString(sec_str, 2, ":")
		If st = "" Then
			ConvertToSecs = 0
			Exit Function
		End If
		tot = tot + (Val(st) * 60) ' minutes
		st = MidString(sec_str, 3, ":")
		If st = "" Then
			ConvertToSecs = 0
			Exit Function
		End If
		tot = tot + Val(st) ' seconds
		ConvertToSecs = tot
	End Function

	''' <summary>
	''' Returns the first "&lt;...&gt;" including its brackets, so "x&lt;b&gt;y" gives "&lt;b&gt;";
	''' no "&lt;", or no "&gt;" after it, gives "".
	''' </summary>
	Public Function ExtractTag(ByVal tagstr As String) As String
		Dim begin, fin As Integer
		Dim em As String

		begin = InStr(1, tagstr, "<")
		If begin Then
			fin = InStr(begin, tagstr, ">")
			If fin Then
				em = Mid(tagstr, begin, fin - begin + 1)
			Else
				em = ""
			End If
		Else
			em = ""
		End If
		ExtractTag = em
    End Function

    Public Function StripHTML(ByRef retbuf As String, Optional ByVal LeaveVBCrLF As Boolean = False) As String
        If StringIsNullOrEmpty(retbuf) Then Return ""
        Try
            ' Drops every span from "<" to the next ">" that contains no other bracket, then
            ' removes "&nbsp;" outright instead of turning it into a space.
            Return Regex.Replace(retbuf, "<[^<>]+>", "").Replace("&nbsp;", "")
        Catch ex As Exception
            WriteMon("Error", "Removing HTML from a string resulted in an exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            fDEBUG_SERVER("Error, removing HTML from a string resulted in an exception.  Source = " & retbuf)
            fDEBUG_SERVER("Error,   (Continued).                                      Exception = " & ex.Message)
            Return retbuf
        End Try
    End Function

    Public Function StripHTMLScript(ByRef retbuf As String, Optional ByVal LeaveVBCrLF As Boolean = False) As String
        If StringIsNullOrEmpty(retbuf) Then Return ""
        Try
            ' Removes script elements, ignoring case. The body pattern excludes ">", so only a
            ' script whose content has no ">" character matches and is removed.
            Return Regex.Replace(retbuf, "((<[\s\/]*script\b[^>]*>)([^>]*)(<\/script>))", "", RegexOptions.IgnoreCase)
        Catch ex As Exception
            WriteMon("Error", "Removing Script HTML from a string resulted in an exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            fDEBUG_SERVER("Error, removing Script HTML from a string resulted in an exception.  Source = " & retbuf)
            fDEBUG_SERVER("Error,   (Continued).                                      Exception = " & ex.Message)
            Return retbuf
        End Try
    End Function
    ''' <summary>
    ''' An insertion sort by Name, ignoring case, done on a working copy and then written back to
    ''' ValueList. Each element is moved left past every earlier one whose name is greater than or
    ''' equal to it, so equal names end up before the ones already placed.
    ''' </summary>
    Public Sub SortAscending(ByRef ValueList() As HomeSeerAPI.Pair)

        Dim str, Name As String
        Dim hi, i, x As Integer
        Dim tList(UBound(ValueList) - 1) As HomeSeerAPI.Pair
        Dim done As Boolean


        On Error Resume Next
        For i = 0 To UBound(ValueList) - 1
            tList(i).Name = ValueList(i).Name
            tList(i).Value = ValueList(i).Value
        Next i

        hi = 1
        For x = 1 To UBound(tList)
            str = tList(x).Value
            Name = tList(x).Name
            If x = 1 Then hi = 1 Else hi = x
            Do While (done = False)
                ' Walks hi down while the item to its left sorts at or after the one being placed.
                If tList(hi - 1).Name.ToLower >= Name.ToLower Then
                    hi = hi - 1
                    ' At position 0 every item to the left has been passed, so the whole run is
                    ' shifted up and the item goes first.
                    If (hi = 0) Then
                        For i = x To hi Step -1
                            If i = 0 Then Exit For
                            tList(i).Name = tList(i - 1).Name
                            tList(i).Value = tList(i - 1).Value
                        Next i
                        tList(hi).Name = Name
                        tList(hi).Value = str
                        done = True
                    End If
                Else
                    ' Shifts items hi through x-1 up by one to open position hi, overwriting slot
                    ' x, whose contents are held in str and Name.
                    For i = x To hi Step -1
                        If i = 0 Then Exit For
                        tList(i).Name = tList(i - 1).Name
                        tList(i).Value = tList(i - 1).Value
                    Next i
                    tList(hi).Value = str
                    tList(hi).Name = Name
                    done = True
                End If
            Loop
            ' Resets the flag so the inner loop runs again for the next item.
            done = False
        Next x
        For i = 0 To UBound(ValueList) - 1
            ValueList(i).Name = tList(i).Name
            ValueList(i).Value = tList(i).Value
        Next i
    End Sub
    Friend Function DateToStringHSFormat(ByVal dt As DateTime) As String
        ' Writes year-month-day-hour-minute-second with no zero padding, so five minutes is
        ' written as "5"; DateFromStringHSFormat reads this form back.
        Return dt.Year.ToString & "-" & dt.Month.ToString & "-" & dt.Day.ToString & "-" & dt.Hour.ToString & "-" & dt.Minute.ToString & "-" & dt.Second.ToString
    End Function
    ''' <summary>
    ''' Needs exactly six dash-separated fields and returns MinValue otherwise. A non-numeric field
    ''' counts as 0, which rejects the string if it falls in year, month or day, and values that do
    ''' not form a real date also give MinValue.
    ''' </summary>
    Friend Function DateFromStringHSFormat(ByVal s As String) As DateTime
        If s Is Nothing Then Return DateTime.MinValue
        If String.IsNullOrEmpty(s.Trim) Then Return DateTime.MinValue
        If Not s.Contains("-") Then Return DateTime.MinValue
        Dim ss As String() = s.Split("-")
        If ss Is Nothing Then Return DateTime.MinValue
        If ss.Length <> 6 Then Return DateTime.MinValue
        Dim ii(5) As Integer
        For k As Integer = 0 To 5
            Try
                ii(k) = Convert.ToInt32(ss(k))
            Catch ex As Exception
                ii(k) = 0
            End Try
        Next

        If ii(0) = 0 Then Return DateTime.MinValue 'at least assume a year is required
        If ii(1) = 0 Then Return DateTime.MinValue
        If ii(2) = 0 Then Return DateTime.MinValue

        Dim dt As DateTime = DateTime.MinValue
        Try
            dt = New DateTime(ii(0), ii(1), ii(2), ii(3), ii(4), ii(5))
        Catch ex As Exception
            dt = DateTime.MinValue
        End Try

        Return dt


    End Function

    ''' <summary>
    ''' Blocks the caller for secs seconds while Application.DoEvents keeps processing window
    ''' messages, so event handlers can run before this returns; Sleep(1) keeps the loop from
    ''' spinning the CPU.
    ''' </summary>
    Public Sub wait(ByVal secs As Integer) 'synchronous wait, releasing thread to gobal process
        Dim StartTime As Date = Now
        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop Until (DateDiff(DateInterval.Second, StartTime, Now) >= secs)
    End Sub
    Public Sub wait(ByVal secs As Double) 'synchronous wait, releasing thread to gobal process  
        ' Works out the end time once, so fractional seconds such as 0.25 give a 250 ms deadline.
        Dim StartTime As Date = Now.AddMilliseconds(secs * 1000.0)
        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop Until (Now >= StartTime)
    End Sub
    Public Sub waitms(ByVal ms As Integer) 'synchronous milliseconds wait, releasing thread to gobal process  
        ' Same message-pumping wait as wait, with the deadline given in milliseconds.
        Dim StartTime As Date = Now.AddMilliseconds(ms)
        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop Until (Now >= StartTime)
    End Sub
    Public Sub waitms(ByVal ms As Double) 'synchronous milliseconds wait, releasing thread to gobal process  
        Dim StartTime As Date = Now.AddMilliseconds(ms)
        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop Until (Now >= StartTime)
    End Sub


    ''' <summary>
    ''' Reads a 0 to 65535 value as a signed 16-bit number: 65535 gives -1 and 40000 gives -25536.
    ''' Anything outside that range returns 0.
    ''' </summary>
    Public Function nSigned(ByVal lUnsignedInt As Integer) As Integer
        If lUnsignedInt > 65535 Or lUnsignedInt < 0 Then Return 0
        If lUnsignedInt > 32767 Then
            Return (lUnsignedInt - 65536)
        Else
            Return lUnsignedInt
        End If
    End Function

    ''' <summary>
    ''' The inverse of nSigned: -1 gives 65535. A result outside 0 to 65535, such as 70000 or -70000
    ''' + 65536, returns 0.
    ''' </summary>
    Public Function lUnsigned(ByVal nSignedInt As Integer) As Integer
        Dim ret As Integer

        If nSignedInt < 0 Then
            ret = nSignedInt + 65536
        Else
            ret = nSignedInt
        End If
        If ret > 65535 Or ret < 0 Then
            ret = 0
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Builds a meta tag that sets a cookie, URL-encoding name and value as UTF-8 while leaving
    ''' path unencoded. Name "a b" with value "1" gives content "a+b=1; path=/;". Null or blank name
    ''' or value gives "".
    ''' </summary>
    Public Function GenCookieString_Real(ByVal Name As String, ByVal Value As String, Optional expire As String = "", Optional ByVal path As String = "/", Optional ByVal secure As Boolean = False) As String

        If Name Is Nothing Then Return ""
        If Value Is Nothing Then Return ""
        If Name.Trim = "" Then Return ""
        If Value.Trim = "" Then Return ""

        Dim bError As Boolean = False
        Dim tDate As Date = Nothing

        Try

            If expire Is Nothing Then expire = ""

            If expire.Trim <> "" Then
                'If this is not an HTML coded date, then convert it
                'Example: expire = "Tue, 15-Jan-2013 21:47:38 GMT"
                If InStr(expire.ToUpper, "GMT") = 0 Then
                    Try
                        tDate = Date.Parse(expire)
                    Catch ex As Exception
                        bError = True
                    End Try
                    If bError Then
                        expire = ""
                    Else
                        ' The "U" format gives the universal-time full date and time, so
                        ' converting back and reformatting yields the GMT wall-clock time.
                        expire = Format(tDate, "U")
                        tDate = CDate(expire)
                        expire = Format(tDate, "ddd, dd-MMM-yyyy HH:mm:ss") & " GMT"
                    End If
                End If

            End If

            'makes valid cookie strings

            Dim s As String = "<meta http-equiv=""Set-Cookie"" content="""

            s = s & System.Web.HttpUtility.UrlEncode(Name, System.Text.Encoding.UTF8) & "=" & System.Web.HttpUtility.UrlEncode(Value, System.Text.Encoding.UTF8) & ";"

            If expire.Trim <> "" Then s = s & " expires=" & expire & ";"

            s = s & " path=" & path & ";"

            If secure Then s = s & " secure;"


            s = s & """>"
            Return s

        Catch ex As Exception
            WriteMon("Error", "Exception generating cookie " & Name & " at line " & Erl.ToString & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)

        End Try
        Return ""

    End Function
End Module
End Namespace
