Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler

Namespace SyvoNia
''' <summary>
''' Holds the updater's shared state and helpers. The worker thread waits on MREV_StartDownloading,
''' then for each DownloadPart calls DownloadUpdate to fetch the zip and UpdateSingleComponent to
''' stage it, unzip it and run InstallFiles on it. Parts whose download failed are put back in the
''' queue. GetUpdatesFile fetches the updates list into UpdaterData, and LoadUpdatesFile parses it
''' into comma-separated lines whose field order is given by Part_Entry.
''' </summary>
Module UpdaterUtils

    ''' <summary>
    ''' Each flag is a distinct power of two and is tested with And against the numeric mode field
    ''' of install.txt copy commands; InstallFiles reads PROD_WINDOWS and PROD_LINUX this way. The
    ''' same mode field is also tested against the raw values 1, 2, 4, 8 and 64, so these constants
    ''' share bits with those tests.
    ''' </summary>
    Public Const PROD_STANDARD As Integer = 1
    Public Const PROD_PROSW As Integer = 2
    Public Const PROD_PROHW As Integer = 4
    Public Const PROD_HOMETROLLER As Integer = 8
    Public Const PROD_WINDOWS As Integer = 16
    Public Const PROD_LINUX As Integer = 32

    ''' <summary>
    ''' These codes are compared as strings with field 9 (Part_Entry.Update_Type) of an update line.
    ''' UpdateSingleComponent records a version in ScriptVersions.txt only for PART_TYPE_SCRIPT and
    ''' PART_TYPE_OTHER.
    ''' </summary>
    Public Const PART_TYPE_EXE As String = "1"
    Public Const PART_TYPE_INSTALLER As String = "2"
    Public Const PART_TYPE_SCRIPT As String = "3"
    Public Const PART_TYPE_PLUGIN As String = "4"
    Public Const PART_TYPE_OTHER As String = "5"

    ''' <summary>
    ''' These are field positions in the first line of the updates list. NeedNewNotices compares
    ''' field UPDATE_NOTICES of the current list and the previous list to decide whether the notices
    ''' changed.
    ''' </summary>
    Public Const UPDATE_NAME As Short = 0
    Public Const UPDATE_UPDATER_VERSION As Short = 1
    Public Const UPDATE_SERIAL_NUMBER As Short = 2
    Public Const UPDATE_NOTICES As Short = 3

    ''' <summary>
    ''' These values go straight to the Win32 calls below. AddNewFont uses HKEY_LOCAL_MACHINE with
    ''' REG_SZ to record a font file, and HWND_BROADCAST with WM_FONTCHANGE to announce it to
    ''' top-level windows.
    ''' </summary>
    Private Const HWND_BROADCAST As Long = 65535
    Private Const WM_FONTCHANGE As Integer = 29
    Private Const MAX_PATH As Integer = 260
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const REG_SZ As Integer = 1

    ''' <summary>
    ''' The Alias names select the ANSI entry points, so String arguments are marshalled as ANSI
    ''' text rather than UTF-16.
    ''' </summary>
    Public Declare Function SetupCopyOEMInf Lib "setupapi.dll" Alias "SetupCopyOEMInfA" (ByVal SourceInfFileName As String, ByVal OEMSourceMediaLocation As String, ByVal OEMSourceMediaType As Integer, ByVal CopyStyle As Integer, ByVal DestinationInfFileName As String, ByVal DestinationInfFileNameSize As Integer, ByRef RequiredSize As Integer, ByVal DestinationInfFileNameComponent As String) As Integer
    Private Declare Function AddFontResource Lib "gdi32" Alias "AddFontResourceA" (ByVal lpFilename As String) As Integer
    Private Declare Function GetLastError Lib "kernel32" () As Integer
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As Object, ByVal cbData As Integer) As Integer
    Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer

    ''' <summary>
    ''' UpdaterStartDownloads and the worker set this at the start of a pass, and CancelDownload and
    ''' the end of a pass clear it. The worker reads it only before each part, so a cancel takes
    ''' effect between parts.
    ''' </summary>
    Public DownloadInProgress As Boolean
    ''' <summary>
    ''' This is a manual-reset event that the worker thread blocks on. It stays signaled until
    ''' Reset, so a Set issued before the worker reaches WaitOne still starts a pass.
    ''' </summary>
    Public MREV_StartDownloading As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Each entry is a line whose first comma field is a part name. IsPendingInstall matches
    ''' against that field without regard to case.
    ''' </summary>
    Public PendingParts As New List(Of String)
    ''' <summary>
    ''' This is the worker's queue. Each pass walks the whole list, then rebuilds it from the parts
    ''' whose download failed. The worker holds DownloadPartsLock while it enumerates and rebuilds
    ''' the list, and changing a List during For Each throws, so code that adds entries needs the
    ''' same lock.
    ''' </summary>
    Public DownloadParts As New List(Of DownloadPart)
    Public DownloadPartsLock As New Object()
    ''' <summary>
    ''' This is the single worker running UpdaterDownloadProc. InitUpdater replaces it only when it
    ''' is absent or has ended.
    ''' </summary>
    Private UpdaterThread As Threading.Thread
    ''' <summary>
    ''' Holds the raw text of the last successful GetUpdatesFile download, which always ends in
    ''' CRLF. LoadUpdatesFile parses this text when it is given no local file name.
    ''' </summary>
    Private UpdaterData As String = ""
    Public NewNotices As Boolean = False
    ''' <summary>
    ''' UpdatesFileLines is the current parsed list and LastUpdatesFileLines is the earlier list it
    ''' is compared with. Either can be Nothing, and NeedNewNotices treats that as changed notices.
    ''' </summary>
    Public UpdatesFileLines() As String
    Public LastUpdatesFileLines() As String
    Public Function FixMessage(mess As String) As String
        ' Every backslash is doubled, for example "C:\a\b" becomes "C:\\a\\b".
        Return Replace(mess, "\", "\\")
    End Function
    ' =============================
    ' Function: Download_and_Load_Control_File
    ' Purpose: download and setup the updates.txt file
    ' =============================
    Public Function Download_and_Load_Control_File() As String
        ' Receives the error text from GetUpdatesFile. An empty value means the list text now sits
        ' in UpdaterData.
        Dim SR As String = ""
        Dim FileToUse As String
        Try

            ' The download always runs first, even when an override file exists. A failed download
            ' therefore returns its error before the override is ever looked at.
            SR = GetUpdatesFile(gExePath)
            ' Not binds more loosely than =, so this reads Not (IsNullOrEmpty = True). It returns
            ' the download error whenever SR has any text.
            If Not StringIsNullOrEmpty(SR) = True Then Return SR
            'if there is an updater override file, then setup the fname to that for loading next
            If My.Computer.FileSystem.FileExists(FixPath(gExePath & "\updater_override.txt")) Then
                FileToUse = "\updater_override.txt"
                WriteMon(ELogType.Warning, "Domotix Updater", "Using updater override file: updater_override.txt for updates!")
            Else
                FileToUse = ""
            End If
            ' Get_Remote_Updates is False here, so lines starting with "@" are not fetched and
            ' stay in UpdatesFileLines unchanged. The empty SingleLine selects whole-text parsing,
            ' and the empty update_name selects the generic unavailable message.
            LoadUpdatesFile(FileToUse, UpdatesFileLines, False, "", "")

        Catch ex As Exception
            WriteMon(ELogType.Error, "Domotix Updater", "Processing updates: " & ex.Message)

            ' Failures come back as text rather than as exceptions, and an empty string means
            ' success.
            Return "Exception in Download and Loading of Control File: " & ex.Message
        End Try
        Return "" 'success
    End Function

    ''' <summary>
    ''' Maps the host edition to a label. Only EPROFESSIONAL gives "Professional"; every other
    ''' value, including ones not listed, gives "Standard".
    ''' </summary>
    Friend Function Edition() As String
        Select Case clsRegister.GetHSEdition
            Case clsRegister.editions.EPROFESSIONAL
                Return "Professional"
            Case clsRegister.editions.EMEDIACENTER, clsRegister.editions.ESTANDARD
                Return "Standard"
            Case Else
                Return "Standard"
        End Select
    End Function

    ''' <summary>
    ''' Reports whether the notices marker differs between the previous and the current updates
    ''' list. It returns True whenever the answer cannot be worked out.
    ''' </summary>
    Public Function NeedNewNotices() As Boolean

        ' Or evaluates both sides here, which does no harm because neither test can throw.
        If UpdatesFileLines Is Nothing Or LastUpdatesFileLines Is Nothing Then Return True
        Try

            Dim llA() As String
            Dim pieces() As String
            ' Only the first line of each list is read, and field 3 (UPDATE_NOTICES) holds the
            ' marker. For example, "A,B,C,17" against "A,B,C,18" gives True, while " 17 " against
            ' "17" gives False because both sides are trimmed.
            llA = Split(LastUpdatesFileLines(0), ",")
            pieces = Split(UpdatesFileLines(0), ",")

            ' A first line with fewer than four fields counts as changed, and so does any
            ' exception raised while reading the lines.
            If UBound(llA) < 3 Or UBound(pieces) < 3 Then Return True

            If pieces(UPDATE_NOTICES).Trim = llA(UPDATE_NOTICES).Trim Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Parses updates-list text into FileLines, one entry per kept line, with each field trimmed.
    ''' The source is SingleLine if it is not empty, otherwise the file gExePath &amp; fname,
    ''' otherwise UpdaterData. When Get_Remote_Updates is True, each "@" line is replaced by the
    ''' text fetched from its URL, or by a placeholder entry if the fetch fails. The function always
    ''' returns True; an error on one line is logged and that line is dropped.
    ''' </summary>
    Friend Function LoadUpdatesFile(ByVal fname As String, ByRef FileLines() As String, ByRef Get_Remote_Updates As Boolean, ByVal SingleLine As String, ByVal update_name As String) As Boolean
        Dim line As String = ""
        Dim tempstr As String = ""
        Dim part_total As Integer = 0
        Dim lines_processed As Integer = 0
        Dim i As Int16
        Dim parms() As String
        Dim remote_uri As Uri = Nothing
        Dim filename As String = ""
        Dim segments() As String = Nothing
        ' Replace swaps the single "for " in this text. With update_name "X" the message reads
        ' "Plug-in information X is temporarily unavailable"; with an empty name it reads "Plug-in
        ' information is temporarily unavailable".
        Dim updater_unavailable_message As String = "Plug-in information for is temporarily unavailable"
        Dim fileData As String()

        ' The array starts with one empty slot. Each kept line grows it by one and is written to
        ' the slot before the last, so it always ends with an unused Nothing entry. For example,
        ' three kept lines give FileLines(0..3) with FileLines(3) Nothing, and code that loops to
        ' UBound meets that entry.
        ReDim FileLines(0)

        If update_name <> "" Then
            updater_unavailable_message = updater_unavailable_message.Replace("for ", update_name & " ")
        Else
            updater_unavailable_message = updater_unavailable_message.Replace("for ", "")
        End If

        If SingleLine = "" Then
            If fname <> "" Then
                ' Splitting on CR alone leaves the LF at the start of the next element, and the
                ' Trim at the top of the loop removes it. A file that uses LF-only line endings
                ' comes out as one element.
                fileData = My.Computer.FileSystem.ReadAllText(FixPath(gExePath & fname)).Split(Chr(13))
            Else
                ' This splits on CR or LF and drops empty pieces, so blank lines in downloaded
                ' text never reach the loop.
                fileData = UpdaterData.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            End If
        Else
            ' In SingleLine mode exactly one caller-supplied line goes through the same
            ' processing, including "@" expansion.
            ReDim fileData(0)
            fileData(0) = SingleLine
        End If
        For lines_processed = 0 To UBound(fileData)
            line = fileData(lines_processed)

            Try
                ' Tabs are removed anywhere in the line, and surrounding whitespace is trimmed,
                ' before any prefix test runs.
                line = Replace(line, Chr(9), "").Trim

                'if a remote update is needed, and the target line is the remote commmand, load in the remote stuff...
                If line.StartsWith("@") And Get_Remote_Updates = True Then

                    ' Everything after the "@" is the URL. The tags U1, U2 and U3 in the
                    ' placeholders show which stage failed: an unparsable URL, an error response,
                    ' or an exception during the fetch.
                    Dim remote_url As String = line.Trim.Substring(1)
                    Try
                        Try
                            remote_uri = New Uri(remote_url)
                        Catch exd2 As Exception
                            remote_uri = Nothing
                            ' The placeholder keeps the comma layout of a normal entry so that
                            ' later field indexing still works. Its last field names
                            ' remoteserverunavailable.htm.
                            line = "(U1) " & updater_unavailable_message & ",," & _
                               ",XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,," & _
                               "remoteserverunavailable.htm"
                        End Try
                        If remote_uri IsNot Nothing Then
                            ' The last path segment supplies the file name for the message. For a
                            ' path /a/b.txt the segments are "/", "a/" and "b.txt", so filename
                            ' becomes "b.txt"; a URL that ends in "/" gives "/".
                            segments = remote_uri.Segments
                            filename = ""
                            If segments IsNot Nothing AndAlso segments.Length > 0 Then
                                filename = segments(segments.Length - 1)
                                If filename Is Nothing Then filename = ""
                            End If
                            If remote_uri.Scheme = Uri.UriSchemeHttp OrElse remote_uri.Scheme = Uri.UriSchemeHttps Then
                                ' gRemoteTimeout is global, so its value is saved, set to 5 for
                                ' this one request and then restored.
                                Dim old_timeout As Integer = gRemoteTimeout
                                gRemoteTimeout = 5
                                tempstr = New hswebrequest().URLAction(remote_url, "GET", "", "", True)
                                gRemoteTimeout = old_timeout
                                ' The response text is the only sign of failure. A response counts
                                ' as failed, ignoring case, if it starts with "unable" or "error"
                                ' or contains "404" or "timed out" anywhere, and any such text is
                                ' replaced by the U2 placeholder.
                                If tempstr.Trim.ToLower.StartsWith("unable") Or tempstr.Trim.ToLower.StartsWith("error") Or tempstr.Trim.ToLower.Contains("404") Or tempstr.Trim.ToLower.Contains("timed out") Then
                                    line = "(U2) " & updater_unavailable_message
                                    If String.IsNullOrEmpty(filename.Trim) Then
                                        line = line & " (from " & remote_uri.Host & _
                                          "),,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,," & _
                                          "remoteserverunavailable.htm"
                                    Else
                                        ' When the URL names a file, the message gets a line break
                                        ' plus the file and host in parentheses; otherwise only
                                        ' the host is added.
                                        line = line & ".<br>" & vbCrLf & _
                                            "(" & filename & " from " & remote_uri.Host & _
                                            "),,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,," & _
                                            "remoteserverunavailable.htm"
                                    End If
                                    ' Each failure is reported to both the log and the web status
                                    ' area. The second argument to AddStatusText is the display
                                    ' colour.
                                    WriteMon(ELogType.Error, "Domotix Updater", "An item in the Updater is temporarily unavailable: " & tempstr & " Item: " & remote_url)
                                    WebUIInterfaces.AddStatusText("An item in the Updater is temporarily unavailable: " & tempstr, "#000080")
                                Else
                                    ' A successful response replaces the "@" line. Responses
                                    ' starting with "%" or "'%" become empty, and the kept-line
                                    ' test below then drops them.
                                    line = tempstr.Trim
                                    If line.StartsWith("%") Or (line.StartsWith("'%")) Then
                                        line = ""
                                    End If
                                End If
                            ElseIf remote_uri.Scheme = Uri.UriSchemeFtp Then
                                WriteMon(ELogType.Error, "Domotix Updater", "FTP is not supported for remote updates")
                                WebUIInterfaces.AddStatusText("FTP is not supported for remote updates", "#000080")
                                line = ""
                            Else
                                WriteMon(ELogType.Error, "Domotix Updater", "Error accessing remote update, unknown protocol: " & line)
                                WebUIInterfaces.AddStatusText("Error accessing remote update, unknown protocol: " & line, "#FF0000")
                                line = ""
                            End If
                        End If
                    Catch ex As Exception
                        line = "(U3) " & updater_unavailable_message & ",," & _
                           ",XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,," & _
                           "remoteserverunavailable.htm"
                    End Try
                End If

                ' A leading apostrophe normally marks a comment line. A line starting "'%<HS "
                ' loses its apostrophe so it is kept as an entry.
                If Left(line, 6) = "'%<HS " Then
                    line = Mid(line, 2)
                End If
                ' And binds tighter than Or. A line is therefore kept when it is non-empty and
                ' does not start with an apostrophe, or when it starts with two apostrophes: "''x"
                ' is kept and "'x" is dropped.
                If line <> "" And line.StartsWith("'") = False Or line.StartsWith("''") Then
                    part_total = part_total + 1
                    ReDim Preserve FileLines(part_total)
                    ' Fields are trimmed one by one only when there is more than one field, so "a
                    ' , b" becomes "a,b". Split takes every comma as a separator, so no field can
                    ' contain a comma.
                    parms = Split(line.Replace(vbTab, ""), ",")
                    If UBound(parms) > 0 Then
                        For i = 0 To UBound(parms)
                            parms(i) = parms(i).Trim
                        Next
                        line = Join(parms, ",")
                    End If
                    FileLines(part_total - 1) = line
                End If
            Catch ex As Exception
                WriteMon(ELogType.Error, "Domotix Updater", "Error accessing remote update: " & line & ", " & ex.Message)
                WebUIInterfaces.AddStatusText("Error accessing remote update: " & line & ", " & ex.Message, "#FF0000")
            End Try
        Next
        Return True
    End Function
    ' =============================
    ' Function: IsPendingInstall
    ' Purpose: check if specified part is pending install
    ' =============================
    Friend Function IsPendingInstall(ByVal pname As String) As Boolean
        ' An empty name never matches. A Nothing list is replaced with an empty one so that later
        ' code can add to it.
        If StringIsNullOrEmpty(pname) Then Return False
        If PendingParts Is Nothing Then PendingParts = New List(Of String)
        If PendingParts.Count < 1 Then Return False
        For Each pline As String In PendingParts
            Dim pieces() As String
            If Not StringIsNullOrEmpty(pline) Then
                pieces = Split(pline, ",")
                Try
                    ' Both sides are trimmed and lowercased, so " Foo" matches the line "foo,1.0".
                    ' An error on one entry skips only that entry.
                    If pieces(0).Trim.ToLower = pname.Trim.ToLower Then
                        Return True
                    End If
                Catch ex As Exception
                End Try
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Looks up a version recorded by UpdateScriptsVersion. The gExePath parameter hides the
    ''' module-wide value, so the caller chooses the base folder.
    ''' </summary>
    Friend Function GetScriptsVersion(ByVal gExePath As String, ByVal sName As String) As String
        Dim sInfo As String = ""
        Dim sVers() As String
        Dim i As Int16
        Dim itmp() As String

        ' Because of On Error Resume Next, an unreadable file or a malformed line does not raise
        ' an error, and the function ends with "".
        On Error Resume Next
        sInfo = GetFile(gExePath & "\Updates3\ScriptVersions.txt")
        If sInfo = "" Then
            GetScriptsVersion = ""
        Else
            ' Each line has the form name||version. The name must equal sName exactly, including
            ' case, although the line itself is trimmed: "MyScript||1.4" with sName "MyScript"
            ' returns "1.4". Lines without "||" are ignored.
            sVers = Split(sInfo, vbCrLf)
            For i = 0 To UBound(sVers)
                If sVers(i).Trim <> "" Then
                    If InStr(sVers(i), "||") > 0 Then
                        itmp = Split(sVers(i).Trim, "||")
                        If itmp(0) = sName Then
                            Return itmp(1)
                        End If
                    End If
                End If
            Next
        End If
        Return ""
    End Function
    Friend Function GetFileVersion(ByVal fname As String) As String
        Dim vertext As String = ""
        Dim MyFileVers As FileVersionInfo

        If fname = "" Then Return ""

        Try
            If System.IO.File.Exists(fname) Then
                MyFileVers = FileVersionInfo.GetVersionInfo(fname)
                vertext = MyFileVers.FileMajorPart & "." & MyFileVers.FileMinorPart & _
                        "." & MyFileVers.FileBuildPart & "." & MyFileVers.FilePrivatePart
            End If
        Catch ex As Exception
        End Try
        Return vertext
    End Function

    'this_file_version is the file being compared
    'installed_ver is the version of the currently installed version of that same file.
    ' function will return true if this_file_version is any older than the installed_ver
    Friend Function OlderVersion(ByVal this_Ver As String, ByVal installed_Ver As String) As Boolean
        Dim ThisVer() As String
        Dim InstalledVer() As String
        Dim i As Int16
        On Error Resume Next

        ' Either string empty gives False. Different part counts also give False, so "1.2" against
        ' "1.2.0" never counts as older.
        If Len(this_Ver) = 0 Or Len(installed_Ver) = 0 Then
            OlderVersion = False
            Exit Function
        End If
        ThisVer = Split(this_Ver, ".")
        InstalledVer = Split((installed_Ver), ".")
        If UBound(ThisVer) <> UBound(InstalledVer) Then
            OlderVersion = False
            Exit Function
        End If
        ' Each part is compared with Val first, so "10" beats "9". When the numbers are equal, the
        ' parts are compared as text padded to ten characters, which orders suffixes: "1a" and
        ' "1b" both give Val 1, but "000000001a" sorts before "000000001b", so "1a" is older. If
        ' every part is equal, the result is False.
        For i = 0 To UBound(InstalledVer)
            If Val(ThisVer(i)) > Val(InstalledVer(i)) Then
                Return False
            ElseIf Val(ThisVer(i)) < Val(InstalledVer(i)) Then
                Return True
            End If
            If ThisVer(i).PadLeft(10, "0") > InstalledVer(i).PadLeft(10, "0") Then
                Return False
            ElseIf ThisVer(i).PadLeft(10, "0") < InstalledVer(i).PadLeft(10, "0") Then
                Return True
            End If
        Next
        Return False
    End Function

    'takes an html file, and produces a link that will open that html file in a popup window
    Friend Function Updater_Hyperlink_Window(ByRef HTMLFile As String, ByVal LinkText As String) As String

        ' Empty HTMLFile gives "". HTMLFile is placed inside a single-quoted JavaScript string in
        ' the onClick handler, so a single quote in it would end that string early. LinkText is
        ' inserted between the anchor tags as given.
        If StringIsNullOrEmpty(HTMLFile) Then Return ""
        If StringIsNullOrEmpty(LinkText) Then LinkText = ""

        ' The result is returned by assigning to the function name. The trailing CRLF separates
        ' links that are concatenated together.
        Updater_Hyperlink_Window = "<style=""font-size:8pt;"">" &
            "<a onClick=""window.open('" & HTMLFile & "', '_blank', 'width=550,height=400,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');"" href=""javascript://"">" & _
            LinkText & "</a>" & vbCrLf

    End Function

    Friend Function Updater_Hyperlink(ByRef URL As String, ByVal LinkText As String, _
        ByVal ImageFile As String, ByVal ImageWidth As Integer, ByVal ImageHeight As Integer, _
        ByVal ImageBorder As Integer) As String

        ' Builds an anchor that opens URL in one fixed named browser window, so repeated clicks
        ' reuse that window. Text and an optional image both sit inside the link, and with neither
        ' the anchor is empty. Empty URL gives "".
        If StringIsNullOrEmpty(URL) Then Return ""
        If StringIsNullOrEmpty(LinkText) Then LinkText = ""

        Dim str As String = "<a href='"

        str = str & URL & "' target='DomotixStore'>"

        If StringIsNullOrEmpty(LinkText) = False Then
            str = str & LinkText
        End If
        If StringIsNullOrEmpty(ImageFile) = False Then
            ' Width, height and border are written as attributes from the integer arguments.
            ' LinkText, when present, comes before the image.
            str = str & "<img src='" & ImageFile & "' width='" & ImageWidth.ToString & "' height='" & ImageHeight.ToString & "'"
            str = str & " border='" & ImageBorder.ToString & "'>"
        End If
        str = str + "</a>" & vbCrLf
        Return str

    End Function

    ' =============================
    ' Function: IsDownloadPending
    ' Purpose: check if specified part is pending the download of it
    ' =============================
    Friend Function IsDownloadPending(ByVal pname As String) As Boolean
        ' Unlike IsPendingInstall, matching here is case-sensitive and skips entries without a
        ' comma. It reads DownloadParts without taking DownloadPartsLock; ResetDownloadPendings
        ' calls it while the worker holds that lock.
        If StringIsNullOrEmpty(pname) Then Return False
        If DownloadParts Is Nothing Then
            Return False
        ElseIf DownloadParts.Count < 1 Then
            Return False
        End If
        For Each tDL As DownloadPart In DownloadParts
            Dim pieces() As String
            If Not StringIsNullOrEmpty(tDL.update) Then
                If tDL.update.Contains(",") Then
                    pieces = Split(tDL.update, ",")
                    Try
                        If pieces(0).Trim = pname.Trim Then
                            Return True
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next
        Return False
    End Function

    ' =============================
    ' Function: UpdaterPrepForUpdates
    ' Purpose: setup for updating process
    ' =============================
    Friend Sub UpdaterPrepForUpdates()
        'check for subdirs
        If Dir(FixPath(gExePath & "\Updates3"), FileAttribute.Directory) = "" Then
            ' Updates3 and Updates3\Zips are created only when missing, and creation errors are
            ' ignored. Without Zips, WebClient.DownloadFile in DownloadUpdate fails, and the
            ' worker then requeues the part.
            Try
                MkDir(FixPath(gExePath & "\Updates3"))
            Catch ex As Exception
            End Try
        End If
        If Dir(FixPath(gExePath & "\Updates3\Zips"), FileAttribute.Directory) = "" Then
            Try
                MkDir(FixPath(gExePath & "\Updates3\Zips"))
            Catch ex As Exception
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The flag is raised before the signal so that the worker's per-part check passes. If no
    ''' worker is running yet, the event stays set and a worker started later by InitUpdater runs
    ''' the pass at once.
    ''' </summary>
    Public Sub UpdaterStartDownloads()
        DownloadInProgress = True
        MREV_StartDownloading.Set()
    End Sub
    ''' <summary>
    ''' No thread is stopped. Only the flag is cleared, and the worker reads it between parts.
    ''' </summary>
    Friend Sub UpdaterStopDownloading()
        CancelDownload()
    End Sub

    ''' <summary>
    ''' A new worker is started only when none exists or the previous one has ended. Otherwise the
    ''' call does nothing.
    ''' </summary>
    Public Sub InitUpdater()
        Dim restartThread As Boolean = False
        If UpdaterThread Is Nothing Then
            restartThread = True
        Else
            If Not UpdaterThread.IsAlive Then
                restartThread = True
            End If
        End If
        If restartThread Then
            UpdaterThread = New Thread(AddressOf UpdaterDownloadProc)
            UpdaterThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Updater Download"

            ' A background thread does not keep the process alive, so a pass can be cut short
            ' mid-download when the host exits.
            UpdaterThread.IsBackground = True
            UpdaterThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' The worker checks DownloadInProgress only before each part, so the part being downloaded or
    ''' installed finishes first. That is the delay the message warns about.
    ''' </summary>
    Public Sub CancelDownload()
        DownloadInProgress = False
        WriteMon(ELogType.Error, "Domotix Updater", "Cancelling the download process, this may take a moment to complete.")
        WebUIInterfaces.AddStatusText("Cancelling the download process, this may take a moment to complete.", "#008000")
    End Sub

    ' =============================
    ' Function: Updater_Download_Proc
    ' BACKGROUND THREAD
    ' Purpose: Download the files in the list
    '   updates are stored in the DownloadParts list.
    '   any entries that cannot be completed are added to this list again.
    ' =============================
    Public Sub UpdaterDownloadProc()


        Dim template_line() As String
        ' Collects the parts whose download failed during a pass, and they become the new
        ' DownloadParts afterwards. It is emptied after being copied back, so each pass starts
        ' with it empty.
        Dim tempDownloadParts As New List(Of DownloadPart)
        Dim i As Integer = 0
        ' The loop never ends. Each turn waits for a start signal, processes each queued part
        ' once, then rebuilds the queue.
        Do
            MREV_StartDownloading.WaitOne()
            ' The event is reset right after waking, so a Set that arrives during this pass causes
            ' one more pass instead of being lost.
            MREV_StartDownloading.Reset()
            DownloadInProgress = True
            WebUIInterfaces.AddStatusText("Starting download and install of updates", "#008000")
            WriteMon(ELogType.Info, "Domotix Updater", "Starting download of updates")

            Dim unplanned_reboot As Boolean
            Dim uline As Scheduler.Web_UI_Util.clsUpdaterLine
            ' Progress is set before each part to (100 / numParts) * currentPart. Four parts show
            ' 25, 50, 75 and 100. A single part would show 100 before any work was done, so
            ' numParts is raised to 2 and it shows 50.
            Dim numParts As Integer = DownloadParts.Count
            If numParts = 1 Then numParts = 2
            Dim currentPart As Integer = 1
            Try 'while downloading, the list should be locked, and then after download, updated with any failures.
                ' The lock is held for the whole pass, downloads and installs included. Any other
                ' code that takes DownloadPartsLock waits until the pass ends.
                SyncLock DownloadPartsLock
                    For Each dPart As DownloadPart In DownloadParts

                        WebUIInterfaces.ProgressBarValue = (100 / numParts) * currentPart
                        WebUIInterfaces.ProgressBarValueValid = True

                        unplanned_reboot = False

                        If Not DownloadInProgress Then
                            WriteMon(ELogType.Warning, "Domotix Updater", "Downloading of updates has been cancelled")
                            Exit For
                        End If

                        'load the currently running update into a template for comparison when loading the next line
                        If dPart.update.Trim <> "" Then

                            ' Index 12 is Part_Entry.Reg_Name, used here as the plugin's interface
                            ' name. A line with fewer than thirteen fields throws, and the Catch
                            ' below ends the pass.
                            template_line = Split(dPart.update, ",")

                            If template_line(12).Trim = "" Then
                                WriteMon(ELogType.Warning, "Domotix Updater", "Update is not configured properly in updater.txt file, missing interface name.")
                            End If

                            ' A loaded plugin is shut down and disabled before its files are
                            ' replaced. unplanned_reboot records that it must be initialised again
                            ' after the interface rescan.
                            If gHSPI.PluginIsLoaded(template_line(12).Trim, "") Then
                                WriteMon(ELogType.Warning, "Domotix Updater", "Plugin is loaded, unloading before updating.")
                                gHSPI.ShutdownPluginAndDisable(template_line(12).Trim, "")
                                unplanned_reboot = True
                            End If

                            WriteMon(ELogType.Info, "Domotix Updater", "Downloading update: " & template_line(0).Trim)
                            ' Only a failed download puts the part back in the queue. A part that
                            ' downloads but fails to install is logged and then leaves the queue.
                            If DownloadUpdate(dPart.update) = True Then
                                i += 1
                                WriteMon(ELogType.Info, "Domotix Updater", "Installing package " & template_line(0).Trim)
                                If UpdateSingleComponent(dPart.update) = False Then
                                    WriteMon(ELogType.Error, "Domotix Updater", "Install/Update of package " & template_line(0).Trim & " failed.")
                                Else
                                    WriteMon(ELogType.Info, "Domotix Updater", "Install/Update of package " & template_line(0).Trim & " was successful.")
                                End If
                                uline = WebUIInterfaces.colUpdaterLines(dPart.ULineKey)

                            Else
                                tempDownloadParts.Add(dPart)
                            End If
                            ' Interfaces are rescanned after every part, whether or not it
                            ' succeeded, so a newly installed plugin is found before the unloaded
                            ' one is initialised again.
                            gHSPI.FindInterfaces(True)
                            If unplanned_reboot Then
                                WriteMon(ELogType.Info, "Domotix Updater", "Re-initializing plugin after update.")
                                gHSPI.InitSingleIOPlugin(template_line(12).Trim, "")
                            End If

                        End If
                        currentPart += 1
                    Next
                End SyncLock
            Catch ex As Exception
                WriteMon(ELogType.Warning, "Domotix Updater", "When attemtping to download and unstall updates, you may re-try the operation. " & ex.Message)
            End Try

            SyncLock DownloadPartsLock
                ' take those that failed to install, and mark them as pending again.
                If tempDownloadParts.Count < 1 Then
                    DownloadParts.Clear()
                    ResetDownloadPendings(True)
                Else
                    DownloadParts.Clear()
                    Try
                        For Each dPart As DownloadPart In tempDownloadParts
                            If Not StringIsNullOrEmpty(dPart.update) Then
                                dPart.update = dPart.update.Replace(vbCrLf, "").Replace(vbTab, "")
                                DownloadParts.Add(dPart)
                            End If
                        Next
                    Catch
                    End Try
                    tempDownloadParts.Clear()
                    ResetDownloadPendings(False)
                End If
            End SyncLock

            ' Cleared once the pass is over. A cancel made during the pass ends in the same state.
            DownloadInProgress = False
        Loop
    End Sub
    ''' <summary>
    ''' The worker calls this while holding DownloadPartsLock. With AllFalse, every line's pending
    ''' flag is cleared; otherwise each line is marked again by passing its first source field, the
    ''' part name, to IsDownloadPending.
    ''' </summary>
    Private Sub ResetDownloadPendings(ByVal AllFalse As Boolean)
        Dim uline As Scheduler.Web_UI_Util.clsUpdaterLine = Nothing
        If WebUIInterfaces.colUpdaterLines Is Nothing Then Exit Sub
        If WebUIInterfaces.colUpdaterLines.Count < 1 Then Exit Sub
        For x = 0 To WebUIInterfaces.colUpdaterLines.Count - 1
            uline = WebUIInterfaces.colUpdaterLines.GetByIndex(x)
            If uline Is Nothing Then Continue For

            If AllFalse Then
                uline.IsDownloadPending = False
            Else
                ' A line with no source, no key or no name keeps the flag it already has.
                If uline.LineSource Is Nothing OrElse StringIsNullOrEmpty(uline.Key) OrElse StringIsNullOrEmpty(uline.LineSource(0)) Then Continue For
                uline.IsDownloadPending = IsDownloadPending(uline.LineSource(0))
            End If
        Next
    End Sub


    ' =============================
    ' Function: DownloadUpdate
    ' Purpose: download the zip file for the update item
    ' Returns: false if failed, true if downloaded or local file
    '  used by download_proc.
    '  make sure updates3\zips folder has been already made!
    ' =============================
    Friend Function DownloadUpdate(ByVal item As String) As Boolean
        Dim downloaded_file As String = ""
        DownloadUpdate = False
        ' Fields used: 1 for messages, and 6, 7 and 8 as host, path and file (see Part_Entry). A
        ' host of "local" returns True without downloading, so UpdateSingleComponent will find
        ' that zip in Updates3\Zips only if it was placed there beforehand.
        Dim parts() As String = Split(item, ",")
        If parts(6) = "local" Then
            WriteMon(ELogType.Warning, "Domotix Updater", "Using local file: " & parts(8))
            WebUIInterfaces.AddStatusText("Using local file: " & parts(8), "#FF0000")
            Return True
        End If
        ' download the file
        Dim url As String = GetDownloadURL(parts(8).Trim, parts(6).Trim, parts(7).Trim)

        ' local file to save    
        Dim localFileName As String = ""
        ' =============================
        ' Set up the local filename to download to
        ' =============================
        If parts(8).Trim.StartsWith("/") Or _
            parts(8).Trim.StartsWith("\") Then
            ' A leading slash or backslash is dropped, so "/p.zip" is saved as Zips\p.zip. A name
            ' starting "http:" keeps only its last segment. Any other name is used as given,
            ' including any subfolders.
            localFileName = gExePath & "\Updates3\Zips\" & Mid(parts(8).Trim, 2)
        ElseIf parts(8).ToLower.StartsWith("http:") Then
            localFileName = gExePath & "\Updates3\Zips\" & Path.GetFileName(parts(8).Trim)
        Else
            localFileName = gExePath & "\Updates3\Zips\" & parts(8).Trim
        End If
        Try
            ' The download is synchronous. Any exception, whether the transfer failed or was
            ' interrupted, marks this download as failed.
            Dim m_WebClient As New WebClient()
            m_WebClient.DownloadFile(url, FixPath(localFileName))
        Catch ex As Exception
            'if we cancel, then expect a WebClient exception
            WriteMon(ELogType.Error, "Domotix Updater", "Error downloading package " & parts(1).Trim & ":" & ex.Message)
            ' downloaded_file serves only as a marker: "" means success and "error" means failure.
            ' The failure message prints this marker.
            downloaded_file = "error"
        End Try
        If downloaded_file = "" Then
            WriteMon(ELogType.Info, "Domotix Updater", "Update " & parts(1).Trim & " downloaded successfully")
            WebUIInterfaces.AddStatusText("Update " & parts(1).Trim & " downloaded successfully", "#008000")
        Else
            WriteMon(ELogType.Error, "Domotix Updater", "Error saving the downloaded file: " & downloaded_file)
            WebUIInterfaces.AddStatusText("Error saving the downloaded file: " & downloaded_file, "#FF0000")
            Return False 'failed! add back to list
        End If

        Return True ' success
    End Function
    ' =============================
    ' Function: Download_Updates_File
    ' Returns: error message, or empty string on success
    ' =============================
    Friend Function GetUpdatesFile(ByVal save_path As String) As String
        ' Fetches the updates list. Both attempts read the same updatesurl and updatesfilename
        ' settings, so the HTTPS and HTTP defaults differ only when no updatesurl setting exists.
        Dim data As String = ""
        Dim m_WebClient As New System.Net.WebClient()
        Dim UpdatesFileName As String = GetSettingWithFile("", "Settings", "updatesfilename", "updater.txt", "")
        Try
            ' The license id and the executable version are appended to the request after the file
            ' name.
            data = m_WebClient.DownloadString(GetSettingWithFile("", "Settings", "updatesurl", "https://updatercontrol.domotix.example/updates3/", "") & UpdatesFileName & "?lic=" & clsRegister.GetLicenseID("valbedex").ToString & "ver=" & EXEVersion)

        Catch ex As Exception
            data = ""
        End Try
        ' An empty first response, or one that lacks the expected marker text, causes a second
        ' attempt with the HTTP default. The second response is not checked for the marker.
        If data = "" Or data.Contains("Domotix Updates File") = False Then
            Try
                data = m_WebClient.DownloadString(GetSettingWithFile("", "Settings", "updatesurl", "http://updatercontrol.domotix.example/updates3/", "") & UpdatesFileName & "?lic=" & clsRegister.GetLicenseID("valbedex").ToString & "ver=" & EXEVersion)

            Catch ex As Exception
                data = ""
            End Try

        End If
        ' Three outcomes are possible. "" means success and UpdaterData has been replaced. "Unable
        ' to access server" means nothing came back. Text starting with "ERROR" is the server's
        ' own message and is returned as is.
        If data = "" Then
            Return "Unable to access server"
        ElseIf Left(data, 5) = "ERROR" Then
            Return data
        Else
            UpdaterData = data
            ' A trailing CRLF is added when missing, so the last line ends like all the others.
            If Right(UpdaterData, 2) <> vbCrLf Then UpdaterData = UpdaterData & vbCrLf
            Return "" 'success!
        End If
    End Function
    ' =============================
    ' Function: SaveToFile
    ' Purpose: saves the specified file to disk
    ' =============================
    Private Function SaveToFile(ByVal fname As String, ByVal data As String) As String
        ' Clearing the attributes first lets a read-only file be overwritten. WriteAllText
        ' replaces the whole content. A failure returns the exception message, and "" means
        ' success.
        Try
            fname = FixPath(fname)
            If File.Exists(fname) Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If
            File.WriteAllText(fname, data)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "" 'success!
    End Function
    ' =============================
    ' Function: SaveToFileByte
    ' Purpose: saves the specified file to disk, from a byte array
    ' =============================
    Private Function SaveToFileByte(ByVal fname As String, ByVal data() As Byte) As String
        ' Same contract as SaveToFile, but the bytes are written through a VB file number opened
        ' in Binary mode.
        fname = FixPath(fname)
        Try
            Dim fnum As Integer

            fnum = FreeFile()

            If My.Computer.FileSystem.FileExists(fname) Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If
            FileOpen(fnum, fname, OpenMode.Binary, OpenAccess.Write)


            FilePut(fnum, data)
            FileClose(fnum)

        Catch ex As Exception
            Return ex.Message
        End Try
        Return "" 'success!
    End Function
    ' =============================
    ' Function: AppendToFile
    ' Purpose: appends info to the file fname
    ' =============================
    Public Function AppendToFile(ByVal fname As String, ByVal data As String) As String
        ' Print writes data without adding a newline, so callers begin each entry with CRLF. The
        ' path is used as given, without FixPath, and the file number is also closed when writing
        ' fails.
        Dim fnum As Integer
        Try
            fnum = FreeFile()
            If My.Computer.FileSystem.FileExists(fname) Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If
            FileOpen(fnum, fname, OpenMode.Append)
            Print(fnum, data)
            FileClose(fnum)
        Catch ex As Exception
            FileClose(fnum)
            Return ex.Message
        End Try
        Return "" 'success!
    End Function
    ' =============================
    ' Function: GetDownloadURL
    ' Purpose: find the hostname and filename parms, return a modified url prefix.
    ' =============================
    Public Function GetDownloadURL(ByVal fname As String, ByVal fhost As String, ByVal fpath As String) As String
        ' Joins the host, path and file fields of an update line into a download URL, and only
        ' values starting "http:" count as complete URLs. A complete URL in fname is returned
        ' unchanged. A complete URL in fhost is joined with the path and file. Otherwise fhost is
        ' treated as a bare host name.
        Dim url As String
        Dim tpath As String

        ' check if it's a full url
        On Error Resume Next

        url = fname.ToLower
        If url.StartsWith("http:") Then Return fname
        url = fhost.ToLower
        If url.StartsWith("http:") Then
            ' its a full url, append the filename, return it.
            If fpath.Trim = "" Then 'path not specified
                ' no path, appent filename.    
                If fhost.Trim.EndsWith("\") Or fhost.Trim.EndsWith("/") Then
                    If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                        Return fhost.Trim & Mid(fname.Trim, 2)
                    Else
                        Return fhost.Trim & fname.Trim
                    End If
                Else
                    If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                        Return fhost.Trim & fname.Trim
                    Else
                        Return fhost.Trim & "/" & fname.Trim
                    End If
                End If
            Else
                ' has a path, get the path and filename together.
                tpath = fhost.Trim & fpath.Trim & fname.Trim
                tpath = Replace(tpath, "//", "/") ' taking out double slashes making sure the host is accessed right
                ' Replace with a start position returns only the text from that position onward,
                ' so the first character is added back in front. A leading "\\" therefore survives
                ' while later doubled backslashes shrink: "\\s\\d" becomes "\\s\d".
                tpath = Left(tpath, 1) & Replace(tpath, "\\", "\", 2) ' leaving in first set for UNC paths \\myserver\myshare\dir1
                ' Mixed pairs "\/" and "/\" both become a single backslash.
                tpath = Replace(tpath, "\/", "\")
                tpath = Replace(tpath, "/\", "\")
                Return tpath
            End If
        Else
            ' make sure hostname is set
            If fhost.Trim.Length > 0 Then
                fhost = "http://" & fhost
            Else
                fhost = "http://updater.domotix.example"
            End If

            If fpath.Trim.Length > 0 Then
                If fpath.Trim.StartsWith("/") Or fpath.Trim.StartsWith("\") Then
                    If fhost.Trim.Length > 0 Then
                        If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then
                            fpath = Mid(fpath.Trim, 2)
                        End If
                    End If
                Else ' append a / to the host.
                    If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then
                    Else
                        fhost = fhost.Trim & "/"
                    End If
                End If
            End If

            If fname.Trim.Length > 0 Then
                If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                    If fpath.Trim.Length > 0 Then
                        If fpath.Trim.EndsWith("/") Or fpath.Trim.EndsWith("\") Then
                            fname = Mid(fname.Trim, 2)
                        End If
                    End If

                Else ' append a / to the path
                    If fpath.Trim.Length > 0 Then
                        If fpath.Trim.EndsWith("/") Or fpath.Trim.EndsWith("\") Then

                        Else
                            fpath = fpath.Trim & "/"
                        End If
                    Else
                        ' With no path, the separator goes between the host and the file instead.
                        If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then

                        Else
                            fhost = fhost.Trim & "/"
                        End If
                    End If
                End If
            End If
            Return fhost.Trim & fpath.Trim & fname.Trim
        End If

    End Function
    ' =============================
    ' Function: MyMkDir
    ' Returns true if dir exists, false if not. use for error checking on file functions
    ' =============================
    Public Function MyMkDir(ByVal destdir As String) As Boolean
        ' Any destdir is rooted under gExePath. A matching gExePath prefix is removed
        ' (case-insensitive), a leading separator is dropped, and the rest is appended to
        ' gExePath. gExePath & "\Html\x", "\Html\x" and "Html\x" all become gExePath & "\Html\x".
        Dim dname2 As String = FixPath(destdir)
        Dim gExePath2 = FixPath(gExePath)
        If dname2.StartsWith(gExePath2, StringComparison.OrdinalIgnoreCase) Then
            dname2 = dname2.Substring(gExePath2.Length)
        End If
        If dname2.StartsWith("\") OrElse dname2.StartsWith("/") Then
            dname2 = dname2.Substring(1)
        End If
        dname2 = FixPath(gExePath & "\" & dname2)

        ' True when the folder already exists or was created. False, after logging, when creation
        ' throws.
        If Not Directory.Exists(dname2) Then
            Try
                Directory.CreateDirectory(dname2)
                Return True
            Catch ex As Exception
                WriteMon(ELogType.Error, "Domotix Updater", "Unable to create directory " & dname2 & " :" & ex.Message)
                WebUIInterfaces.AddStatusText("Error, unable to create directory " & dname2 & " :" & ex.Message, "#FF0000")
                Return False
            End Try
        End If
        Return True
    End Function
    ' =============================
    ' Function: UpdateSingleComponenet
    ' Purpose: updates any non-install.txt components
    '   zip handle, copy files, run installers, extract resources, etc.
    ' Parameters: package - identifying line item which was downloaded
    ' Returns: True if success, False on failure
    ' =============================
    Public Function UpdateSingleComponent(ByVal update_item As String) As Boolean

        ' Installs one downloaded part. The zip is staged in Updates3\<name><version>, built from
        ' fields 0 and 3 with no separator, so "Foo" and "1.2" give Updates3\Foo1.2. The zip is
        ' then unzipped there, and InstallFiles runs the package's install.txt from that folder.
        Dim part_name As String = ""
        Dim part_file As String = ""
        Dim parts() As String = Split(update_item, ",")

        part_file = parts(8).Trim
        part_name = gExePath & "\Updates3\" & parts(0).Trim & parts(3).Trim

        'make the folder we are installing to first.
        'The path given can be a subfolder path under HSPath. If the folder doesn't exist, then make it.
        If Not Directory.Exists(FixPath(gExePath & "\Updates3\" & parts(0).Trim & parts(3).Trim)) Then
            Try
                Directory.CreateDirectory(FixPath(gExePath & "\Updates3\" & parts(0).Trim & parts(3).Trim))
            Catch ex As Exception
                WriteMon(ELogType.Error, "Domotix Updater", "Unable to create directory: " & part_name & " :" & ex.Message)
                WebUIInterfaces.AddStatusText("Unable to create directory: " & part_name & " :" & ex.Message, "#FF0000")
                Return False
            End Try
        End If


        Try

            ' delete the part if it already exists...
            If My.Computer.FileSystem.FileExists(FixPath(part_name & "\" & part_file)) Then
                File.Delete(FixPath(part_name & "\" & part_file))
            End If
            ' copy the zip file to the package folder and erase it.
            If Not My.Computer.FileSystem.FileExists(FixPath(gExePath & "\Updates3\Zips\" & part_file)) Then
                WriteMon(ELogType.Error, "Domotix Updater", "Installation of package " & parts(0).Trim & " failed.  The installation file '" & part_file & "' does not exist.  Please retry download.")
                WebUIInterfaces.AddStatusText("Installation of package " & parts(0).Trim & " failed.  The installation file '" & part_file & "' does not exist.  Please retry download.", "#FF0000")
                Return False
            End If
            FileCopy((FixPath(gExePath & "\Updates3\Zips\" & part_file)), FixPath(part_name & "\" & part_file))
        Catch ex As Exception
            WriteMon(ELogType.Error, "Domotix Updater", "Unable to copy ZIP file " & part_file & " :" & ex.Message)
            WebUIInterfaces.AddStatusText("Unable to copy ZIP file " & part_file & " :" & ex.Message, "#FF0000")
            Return False
        End Try
        ' Extraction goes into the staging folder. If it fails, the install ends before
        ' install.txt is read.
        Try
            'unzips most zips.  if it's a zip with an exe inside for install, it'll auto-start
            Zip.Updater_UnZipFile(FixPath(part_name & "\" & part_file), "", True, True, "")
        Catch ex As Exception
            WriteMon(ELogType.Error, "Domotix Updater", "Unzipping package: " & part_file & " :" & ex.Message)
            WebUIInterfaces.AddStatusText("Unzipping package: " & part_file & " :" & ex.Message, "#FF0000")
            Return False
        End Try

        ' InstallFiles returns "" on success and error text otherwise. On failure both zip copies
        ' are left where they are.
        If Not String.IsNullOrEmpty(InstallFiles(part_name)) Then
            WriteMon(ELogType.Error, "Domotix Updater", "Installation of package " & parts(0).Trim & " failed. Try disabling the plugin first, then re-try the update.")
            WebUIInterfaces.AddStatusText("Installation of package " & parts(0).Trim & " failed. Try disabling the plugin first, then re-try the update.", "#D58000")
            Return False
        End If

        ' Errors during cleanup are ignored, since the install has already succeeded.
        Try
            System.IO.File.Delete(FixPath(gExePath & "\Updates3\Zips\" & part_file))
            System.IO.File.Delete(FixPath(part_name & "\" & part_file))
        Catch ex As Exception
        End Try
        ' Only script and other types get a version record, and field 3 is used as the version.
        If parts(9).Trim = PART_TYPE_SCRIPT Or parts(9).Trim = PART_TYPE_OTHER Then
            UpdateScriptsVersion(parts(0).Trim, parts(3).Trim)
        End If
        Return True
    End Function

    ' =============================
    ' Function: UpdateScriptsVersion
    ' Purpose: save away the script's version info
    '   sName must not have spaces in it (will all be replaced by underscores)
    ' =============================
    Private Sub UpdateScriptsVersion(ByVal sName As String, ByVal sVer As String)
        ' Rewrites ScriptVersions.txt in full. The old file is deleted, and each name||version
        ' line is appended back with the matching entry's version replaced; an entry for sName is
        ' added if none matched. Lines without "||" are not carried over. Every append starts with
        ' CRLF, so the file begins with a blank line, which GetScriptsVersion skips.
        Dim sInfo As String = ""
        Dim sVers() As String
        Dim i As Int16
        Dim itmp() As String
        Dim bFound As Boolean = False
        On Error Resume Next

        sInfo = GetFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"))

        If sInfo = "" Then
            'first then
            AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & sName & "||" & sVer)
        Else
            File.Delete(FixPath(gExePath & "\Updates3\ScriptVersions.txt"))
            sVers = Split(sInfo, vbCrLf)
            For i = 0 To UBound(sVers)
                If sVers(i).Trim <> "" Then
                    If InStr(sVers(i), "||") > 0 Then
                        itmp = Split(sVers(i).Trim, "||")
                        If itmp(0) = sName Then
                            AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & itmp(0) & "||" & sVer)
                            bFound = True
                        Else
                            AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & sVers(i))
                        End If
                    End If
                End If
            Next
            If bFound = False Then
                AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbCrLf & sName & "||" & sVer)
            End If
        End If
    End Sub

    ' =============================
    ' Function: InstallFiles
    ' Purpose: do the install.txt processing for a downloaded/unzipped file
    ' =============================
    Public Function InstallFiles(ByRef wdir As String) As String
        ' Carries out install.txt in wdir line by line, keeping only lines that contain a comma or
        ' start with ":". A command line reads "<field0>,<command>[\<relative
        ' path>],<field2>[,...]". Text after the first backslash in the command becomes dest_path,
        ' and field 2 goes through Val to give the mode bits idx. Returns "" on success or the
        ' error text. Any exception, such as a line with fewer than three fields, ends processing
        ' and names the line that caused it.
        Dim tokens As New Microsoft.VisualBasic.Collection
        ' install command parms
        Dim dest_path As String
        Dim dest_file As String
        Dim source_path As String
        Dim reg_file As String = ""
        Dim iArr() As String
        Dim i As Int16
        Dim p As Int16
        Dim p2 As Int16
        Dim idx As Integer
        Dim backup_dir As String = ""
        Dim sTmp As String = ""
        Dim ConfirmfileExists As Boolean
        Dim attr As Int16
        Dim infOS As String = ""
        Dim sRestOfLine As String = ""
        Dim tempstr As String = ""
        Dim ini_file As String = ""
        Dim file_x_lines() As String
        Dim localcopy_nonfatal As Boolean = False
        Dim lastparm As String = ""
        ' While tmode is set, commands are skipped until a label whose name equals infOS.
        Dim tmode As Boolean

        Try

            ' =============================
            'look for the install.txt file, find out what product this is
            ' =============================
            Dim fdata As String = GetFile(FixPath(wdir & "\install.txt"))
            If fdata = "" Then
                tempstr = "Unable to open install.txt file for update " & wdir
                WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                Return tempstr
            End If
            ' Only CRLF separates lines here, so a file with LF-only endings becomes one token.
            file_x_lines = Split(fdata, vbCrLf)

            For i = 0 To UBound(file_x_lines)
                If InStr(file_x_lines(i), ",") > 0 Or file_x_lines(i).Trim.StartsWith(":") Then
                    tokens.Add(file_x_lines(i), Nothing, Nothing, Nothing)
                End If
            Next
            'first, run through the install.txt a line at a time and process each command.
            Dim inf_path As String = ""
            Dim inf_file As String = ""
            ' The VB Collection is 1-based, so the loop runs from 1 to Count.
            For i = 1 To tokens.Count
                lastparm = tokens.Item(i)
                iArr = Split(tokens(i), ",")

                ' check for a label
                If Left(CStr(iArr(0)), 1) = ":" Then
                    If tmode = True Then
                        If infOS.Trim.ToUpper = Mid(iArr(0).Trim, 2).ToUpper Then
                            tmode = False
                        End If
                    End If
                Else  ' its not a label, if not a label process command.
                    If Not tmode Then ' go until you hit a label so commands can be skipped.

                        ' For example, "plugin.dll,.\bin,2" gives dest_file "plugin.dll", command
                        ' ".", dest_path "bin\" and idx 2. A command with no backslash leaves
                        ' dest_path empty.
                        dest_file = iArr(0)
                        ' Reading iArr(2) here means every command line needs at least three
                        ' fields, even when its command ignores the third.
                        idx = CInt(Val(iArr(2)))
                        source_path = FixPath(wdir & "\" & dest_file)
                        p = InStr(1, iArr(1), "\")
                        If p = 0 Then
                            sTmp = iArr(1)
                            dest_path = ""
                        Else
                            sTmp = Mid(iArr(1), 1, p - 1)
                            dest_path = (Mid(iArr(1), p + 1)) & "\"
                        End If
                        Select Case sTmp
                            ' Sets whether later LOCALCOPY failures stop the install. The value
                            ' comes from field 0 when it is not blank, otherwise from field 2, and
                            ' only "TRUE" in any case turns it on. The setting lasts for the rest
                            ' of the file.
                            Case "[LOCALCOPYNONFATAL]"
                                If iArr(2) Is Nothing AndAlso UBound(iArr) >= 2 Then
                                    iArr(2) = ""
                                End If
                                If iArr(0) IsNot Nothing Then
                                    If Not iArr(0).Trim = "" Then
                                        Select Case iArr(0).Trim.ToUpper
                                            Case "TRUE"
                                                localcopy_nonfatal = True
                                            Case "FALSE"
                                                localcopy_nonfatal = False
                                            Case Else
                                                localcopy_nonfatal = False
                                        End Select
                                    Else
                                        Select Case iArr(2).Trim.ToUpper
                                            Case "TRUE"
                                                localcopy_nonfatal = True
                                            Case "FALSE"
                                                localcopy_nonfatal = False
                                            Case Else
                                                localcopy_nonfatal = False
                                        End Select
                                    End If
                                Else
                                    Select Case iArr(2).Trim.ToUpper
                                        Case "TRUE"
                                            localcopy_nonfatal = True
                                        Case "FALSE"
                                            localcopy_nonfatal = False
                                        Case Else
                                            localcopy_nonfatal = False
                                    End Select
                                End If
                            Case "[CHECKVERSION]"
                                ' =============================    
                                ' checkversion - target and version number
                                '   checkversion,valbedex.exe,main installation,1.2.3.#
                                '   <filename of target>,<path relative to hspath or an absolute path>,<version info to use>
                                ' =============================  
                                Dim cvtmp As String = ""
                                Dim fvptmp() As String
                                Dim cvptmp() As String

                                ' Two versions must be dotted with at least four parts: the one
                                ' GetVersionInfo returns for the executable in gExePath, and the
                                ' required one in field 2. Otherwise the whole install stops.
                                cvtmp = GetVersionInfo(FixPath(gExePath & "\" & "valbedex.exe"))
                                If InStr(cvtmp, ".") = 0 Then
                                    tempstr = "Domotix version is invalid - cannot proceed: " & cvtmp
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                    Return tempstr
                                End If
                                fvptmp = Split(cvtmp, ".")
                                If InStr(CStr(iArr(2)), ".") = 0 Then
                                    tempstr = "Invalid comparison version provided for CHECKVERSION (" & iArr(2) & ") Cannot continue."
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                    Return tempstr
                                End If
                                cvptmp = Split(CStr(iArr(2)), ".")
                                If UBound(fvptmp) < 3 Then
                                    tempstr = "Invalid Domotix file version information. (Less than 3 decimals)  Cannot continue."
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                    Return tempstr
                                End If
                                If UBound(cvptmp) < 3 Then
                                    tempstr = "Invalid check version information. (Less than 3 decimals)  Cannot continue."
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                    Return tempstr
                                End If

                                ' CompareFileVersion gets the required version first. A positive
                                ' result stops the install with a message naming both versions.
                                If CompareFileVersion(CStr(iArr(2)), cvtmp) > 0 Then

                                    tempstr = "This package requires version " & iArr(2) & " of Domotix, and you have version " & cvtmp & " so the installation will not continue. Please update your system through Setup, General tab."
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#D58000")
                                    Return tempstr
                                End If
                            ' No prompt is shown. The line is only logged, and an empty field 2 is
                            ' reported as invalid.
                            Case "[ASK]", "[ASKN]", "[ASKY]" ' ASK isn't supported in a hs3 or valbedex install
                                If CStr(iArr(2)).Trim.Length = 0 Then
                                    WriteMon(ELogType.Error, "Domotix Updater", "Invalid ASK statement in install.txt.")
                                    WebUIInterfaces.AddStatusText("ERROR: Invalid ASK statement in install.txt.", "#FF0000")
                                Else
                                    WriteMon(ELogType.Warning, "Domotix Updater", "[ASK] not supported in install.txt file")
                                End If

                            ' The test uses the process bitness, since IntPtr.Size is 8 in a
                            ' 64-bit process. When the test holds, field 0 names a label and every
                            ' command up to it is skipped. For example, "END64,[IS64BIT],x" in a
                            ' 64-bit process skips to ":END64". An empty field 2 skips the line
                            ' itself.
                            Case "[IS64BIT]", "[ISNOT64BIT]"
                                If CStr(iArr(2)).Trim.Length = 0 Then
                                    WriteMon(ELogType.Error, "Domotix Updater", "Invalid 64BIT statement in install.txt.")
                                    WebUIInterfaces.AddStatusText("ERROR: Invalid 64BIT statement in install.txt.", "#FF0000")
                                    Continue For
                                End If

                                ' =============================    
                                ' is64bit         - limit processing to 32 bit systems
                                ' isnot64bit      - limit processing to 64 bit systems
                                ' =============================  
                                Dim test_result As Boolean = False
                                Select Case sTmp
                                    Case "[IS64BIT]"
                                        If IntPtr.Size = 8 Then test_result = True
                                    Case "[ISNOT64BIT]"
                                        If IntPtr.Size < 8 Then test_result = True
                                End Select

                                If test_result Then
                                    infOS = iArr(0).Trim
                                    If Not String.IsNullOrEmpty(infOS) Then
                                        tmode = True
                                    Else
                                        WriteMon(ELogType.Error, "Domotix Updater", "64BIT statement in install.txt is missing a destination parameter.")
                                        WebUIInterfaces.AddStatusText("ERROR: 64BIT statement in install.txt is missing a destination parameter.", "#FF0000")
                                    End If
                                End If
                            Case "[INF]"
                                ' =============================    
                                ' inf             - install a device driver from the specified inf
                                '   inf,,<inf file location>  with <path commandline> set to the location of the driver.inf.
                                ' =============================  
                                If IsNT() Then
                                    ' Runs only when IsNT() is true. The driver folder is gExePath
                                    ' plus field 3, and the inf file name is field 2 inside that
                                    ' folder.
                                    inf_path = gExePath & iArr(3)
                                    inf_file = gExePath & iArr(3) & "\" & iArr(2)

                                    WriteMon(ELogType.Info, "Domotix Updater", "Installing driver files....")
                                    WebUIInterfaces.AddStatusText("Installing driver files....", "#008000")

                                    SetupCopyOEMInf(inf_file, inf_path, 1, 12, 0, 0, 0, 0)
                                End If
                            Case "[MSGBOX]"
                                'local msgbox/pause command
                                ' =============================    
                                ' msgbox          - no longer supported, will put message in notification area
                                '   msgbox,<message>,OK     
                                ' =============================  
                                WriteMon(ELogType.Warning, "Warning", "[MSGBOX] not supported in install.txt file")

                            Case "[ISINSTALLER]"
                                ' =============================    
                                ' isinstaller   - execute an installer and wait for completion
                                '   isinstaller,mystuff.exe,  executes installer (possibly associated with the file extension)
                                ' =============================
                                WriteMon(ELogType.Info, "Domotix Updater", "Executing installer: " & source_path)
                                ' Fixed switches are appended to the package file, and Shell
                                ' blocks until the process exits.
                                WebUIInterfaces.AddStatusText("Executing installer: " & source_path, "#000080")
                                Shell(source_path & " /s /v/qn", AppWinStyle.NormalFocus, True)

                            Case "[INSTALLER]"
                                ' =============================    
                                ' installer - executes an installer located in the package folder - waits for installer to complete.
                                '   installer,blah.exe -s -xyz,<optional command line parameters>
                                ' =============================  
                                WriteMon(ELogType.Info, "Domotix Updater", "Executing installer and waiting for it to finish: " & source_path)
                                WebUIInterfaces.AddStatusText("Executing installer and waiting for it to finish: " & source_path, "#000080")
                                ' Field 2 holds the extra arguments, and %HSPATH% in any case is
                                ' replaced by gExePath, repeating until none is left.
                                ' "/d=%hspath%\x" becomes "/d=" & gExePath & "\x". The search runs
                                ' on an upper-cased copy, and the 8 characters skipped are the
                                ' token's length.
                                sRestOfLine = iArr(2).Trim

                                If String.IsNullOrEmpty(sRestOfLine) Then
                                    sRestOfLine = ""
                                End If
                                Do While InStr(sRestOfLine.ToUpper, "%HSPATH%") > 0
                                    p2 = InStr(sRestOfLine.ToUpper, "%HSPATH%")
                                    sRestOfLine = Left(sRestOfLine, p2 - 1) & gExePath & Mid(sRestOfLine, p2 + 8)
                                Loop

                                ' An MSI package runs through msiexec with its path in quotes and
                                ' waits for exit. Any other file runs through Shell with the
                                ' arguments appended unquoted, and also waits.
                                If source_path.Trim.ToLower.EndsWith(".msi") Then
                                    ' special case for msi files, execute msiexec with appropriate command line
                                    Dim psi As New ProcessStartInfo
                                    psi.FileName = "msiexec"
                                    psi.WorkingDirectory = wdir
                                    psi.UseShellExecute = True
                                    If String.IsNullOrEmpty(sRestOfLine.Trim) Then
                                        psi.Arguments = " /package """ & source_path & """"
                                    Else
                                        psi.Arguments = " /package """ & source_path & """ " & sRestOfLine
                                    End If
                                    Process.Start(psi).WaitForExit()
                                Else
                                    ' other types of executables require no special processing, just a simple command line
                                    Shell(source_path & " " & sRestOfLine, AppWinStyle.NormalFocus, True)
                                End If
                            Case "[INSTALLER_NOWAIT]"
                                ' =============================    
                                ' installer_nowait - executes a program and returns immediately
                                '   installer_nowait,blah.exe -s -xyz   (used for launching uploader scripts)
                                ' =============================  
                                WriteMon(ELogType.Info, "Domotix Updater", "Executing installer and not waiting: " & source_path)
                                WebUIInterfaces.AddStatusText("Executing installer and not waiting: " & source_path, "#000080")
                                ' Argument expansion matches [INSTALLER]. Shell does not wait
                                ' here, so later commands run while the program is still running.
                                sRestOfLine = CStr(iArr(2)).Trim
                                Do While InStr(sRestOfLine.ToUpper, "%HSPATH%") > 0
                                    p2 = InStr(sRestOfLine.ToUpper, "%HSPATH%")
                                    sRestOfLine = Left(sRestOfLine, p2 - 1) & gExePath & Mid(sRestOfLine, p2 + 8)
                                Loop
                                'this is launching an app and not waiting
                                Shell(source_path & " " & sRestOfLine, AppWinStyle.NormalFocus, False)

                            Case "[INIADD]" 'add a new entry to the list, even if it already exists
                                ' =============================    
                                ' iniadd          -  add a value to list (INI setting group)
                                '   iniadd,<groupname>,list_name,list_value,description
                                '   iniadd,Settings,jpeglist,\music\sites.ini,title for use within hs
                                ' =============================  
                                Dim value As String, l_key As String, sect As String, e_val As String
                                ' In the INI commands, field 0 is the section, field 3 the key,
                                ' field 4 the value with %2C decoded to a comma, and optional
                                ' field 5 the settings file. Presence is tested by substring, so
                                ' "ab" counts as present in "xaby". [INIADD] appends with no
                                ' separator: "a" plus "b" gives "ab".
                                sect = iArr(0)
                                l_key = iArr(3)
                                value = Replace(iArr(4), "%2C", ",")
                                If UBound(iArr) >= 5 Then
                                    ini_file = iArr(5).Trim
                                Else
                                    ini_file = ""
                                End If
                                e_val = GetSettingWithFile("", sect, l_key, "", ini_file)
                                If InStr(1, e_val, value) = 0 Then
                                    SaveSettingWithFile("", sect, l_key, e_val & value, ini_file)
                                End If

                            Case "[INIADDPARM]" 'add a new parameter to the list, if it doesn't already exist.
                                ' =============================    
                                ' iniaddparm          -  add a value to list (INI setting group) if it doesn't already exist
                                '   iniadd,<groupname>,list_name,list_value,description
                                '   iniaddparm,Settings,jpeglist,\music\sites.ini,title for use within hs
                                ' =============================  
                                'Process: if the value exists in the list, do nothing.
                                'If the value isn't in the list, add it to the list with a comma separating it from other items.
                                Dim value As String, l_key As String, sect As String, e_val As String
                                ' [INIADDPARM] differs only by inserting a comma: "a" plus "b"
                                ' gives "a,b", and an empty setting becomes just "b".
                                sect = iArr(0)
                                l_key = iArr(3)
                                value = Replace(iArr(4), "%2C", ",")
                                If UBound(iArr) >= 5 Then
                                    ini_file = iArr(5).Trim
                                Else
                                    ini_file = ""
                                End If
                                e_val = GetSettingWithFile("", sect, l_key, "", ini_file)
                                If InStr(1, e_val, value) = 0 Then
                                    If e_val.Trim.Length = 0 Then
                                        SaveSettingWithFile("", sect, l_key, value, ini_file)
                                    Else
                                        SaveSettingWithFile("", sect, l_key, e_val & "," & value, ini_file)
                                    End If
                                End If
                            Case "[INI]" ' Support groups
                                ' =============================    
                                '   ini       - store away a value (INI setting)
                                '   ini,<groupname>,list_name,equal_to_what,comment
                                '   ini,<groupname>,list_name,equal_to_what
                                '   ini,Settings,jpeglist,\music\sites.ini,title for use within hs
                                ' =============================  
                                Dim value As String, l_key As String, sect As String
                                ' [INI] overwrites the setting every time, with no presence test.
                                sect = iArr(0)
                                l_key = iArr(3)
                                value = Replace(iArr(4), "%2C", ",")
                                If UBound(iArr) >= 5 Then
                                    SaveSettingWithFile("", sect, l_key, value, iArr(5).Trim)
                                Else
                                    SaveSettingWithFile("", sect, l_key, value, "")
                                End If
                            Case "[DELFILES]"
                                ' =============================    
                                ' delfiles        - delete files in a directory - run 3 times because unloaded DLL's stick for a while after unloading
                                '   delfiles,,<path>  with <path commandline> set to a relative or abolute path to clear.
                                ' =============================  
                                'The destination path comes from the environment either as an abolute path or
                                ' a path relative to the HS directory
                                Try
                                    ' Resolution shared by DELFILES, DELALL and UNZIP. Without a
                                    ' path on the command, field 2 names the folder, relative or
                                    ' absolute, and gets a trailing backslash. With a path, that
                                    ' path is taken as relative to gExePath. A result that does
                                    ' not contain gExePath anywhere (case-insensitive) is then
                                    ' prefixed with gExePath.
                                    If dest_path = "" Then
                                        dest_path = iArr(2)
                                        If Right(dest_path, 1) <> "\" Then
                                            dest_path = dest_path & "\"
                                        End If
                                    Else
                                        dest_path = gExePath & "\" & dest_path
                                    End If
                                    If InStr(LCase(dest_path), LCase(gExePath)) = 0 Then dest_path = gExePath & "\" & dest_path
                                    dest_path = FixPath(dest_path) ' fix the path up
                                    If Directory.Exists(FixPath(dest_path)) = True Then
                                        ' Only top-level files are deleted and subfolders stay.
                                        ' Each file gets up to three attempts five seconds apart;
                                        ' a file that still cannot be deleted is left, and
                                        ' processing continues.
                                        For Each foundFile As String In My.Computer.FileSystem.GetFiles(FixPath(dest_path), FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                                            For retries As Integer = 0 To 2
                                                Try
                                                    System.IO.File.Delete(FixPath(foundFile))
                                                    Exit For
                                                Catch ex As Exception
                                                    WriteMon(ELogType.Warning, "Domotix Updater", "Unable to delete the destination file: " & foundFile & ", waiting then will retry")
                                                    System.Threading.Thread.Sleep(5000)
                                                End Try
                                            Next
                                        Next 'foundfile
                                    End If
                                Catch ex As Exception
                                    ' Errors here go only to the console and do not stop the
                                    ' install.
                                    Console.WriteLine("Error, processing DELEFILES: " & ex.Message)
                                End Try
                            Case "[DELALL]"
                                ' =============================    
                                ' delall - delete all files and folders in a directory (no wildcard support, directory level only!
                                '   delall,,<path>  with <path commandline> set to a relative or absolute path ie ".\CAM"
                                ' =============================  
                                Dim di As IO.DirectoryInfo
                                If dest_path = "" Then
                                    dest_path = iArr(2)
                                    If Right(dest_path, 1) <> "\" Then
                                        dest_path = dest_path & "\"
                                    End If
                                Else
                                    dest_path = gExePath & "\" & dest_path
                                End If
                                If InStr(LCase(dest_path), LCase(gExePath)) = 0 Then dest_path = gExePath & "\" & dest_path
                                If Directory.Exists(FixPath(dest_path)) = True Then
                                    di = New IO.DirectoryInfo(FixPath(dest_path))
                                    ' Deletes the resolved folder itself along with everything
                                    ' under it, not just its contents.
                                    di.Delete(True)
                                End If
                            Case "[UNZIP]"
                                ' =============================  
                                ' unzip - extract files into a subdirectory where the .zip file is
                                '   unzip,<name of zip file>,docopy,<relative path>   unzip into specified location
                                '   unzip,<name of zip file>,docopy,nopathstored   unzip into specified location, discarding any internal paths
                                ' =============================  
                                If InStr(dest_file.ToLower, ".zip") = 0 Then
                                    tempstr = "Error unzipping file: " & dest_file & ".  It does not appear to be a zip archive."
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                    Err.Clear()
                                    Return tempstr
                                End If
                                source_path = FixPath(wdir & "\" & dest_file)

                                If dest_path = "" Then
                                    dest_path = iArr(2)
                                    If Not (dest_path.EndsWith("\")) Then
                                        dest_path = dest_path & "\"
                                    End If
                                Else
                                    dest_path = gExePath & "\" & dest_path
                                End If
                                ' A leading ".\" is removed before the gExePath test, so ".\CAM"
                                ' resolves to gExePath & "\CAM\".
                                If dest_path.StartsWith(".\") Then
                                    dest_path = dest_path.Substring(2)
                                End If
                                If InStr(dest_path.ToLower, gExePath.ToLower) = 0 Then dest_path = gExePath & "\" & dest_path ' Needs to include full HS path for the rest of this to work
                                If Not Directory.Exists(FixPath(dest_path)) Then
                                    Try
                                        ' A failure to create the folder is only logged, and
                                        ' extraction is still attempted.
                                        Directory.CreateDirectory(FixPath(dest_path))

                                    Catch ex As Exception
                                        WriteMon(ELogType.Error, "Domotix Updater", "Installing package, problem creating directory: " & ex.Message)
                                    End Try
                                End If
                                WriteMon(ELogType.Info, "Domotix Updater", "Extracting files from zip file: " & FixPath(wdir & "\" & dest_file) & " Destination: " & FixPath(dest_path))
                                WebUIInterfaces.AddStatusText("Extracting files from zip file: " & dest_file, "#000080")
                                Zip.Updater_UnZipFile(FixPath(wdir & "\" & dest_file), FixPath(dest_path), False, False, "")
                                WriteMon(ELogType.Info, "Domotix Updater", "Extraction Complete.")
                                WebUIInterfaces.AddStatusText("Extraction Complete.", "#000080")
                            ' Unlike [UNZIP], a folder that cannot be created stops the install,
                            ' and the fourth Updater_UnZipFile argument is True instead of False.
                            Case "[UNZIPOVER]"
                                ' =============================  
                                ' unzipover - extract files into a subdirectory, overwriting versions of the pluginn
                                '   unzip,<name of zip file>,docopy,<relative path>   unzip into specified location
                                '   unzip,<name of zip file>,docopy,nopathstored   unzip into specified location, discarding any internal paths
                                ' =============================  
                                If InStr(LCase(dest_file), ".zip") = 0 Then
                                    tempstr = "Error unzipping file: " & dest_file & ".  It does not appear to be a zip archive."
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                    Return tempstr
                                End If
                                source_path = FixPath(wdir & "\" & dest_file)

                                If dest_path = "" Then
                                    dest_path = iArr(2)
                                    If Not Right(dest_path, 1) = "\" Then
                                        dest_path = dest_path & "\"
                                    End If
                                Else
                                    dest_path = gExePath & "\" & dest_path
                                End If
                                If InStr(dest_path.ToLower, gExePath.ToLower) = 0 Then dest_path = gExePath & "\" & dest_path ' Needs to include full HS path for the rest of this to work
                                If Dir(FixPath(dest_path), FileAttribute.Directory) = "" Then
                                    If Not MyMkDir(FixPath(dest_path)) Then
                                        tempstr = ("Error creating directory " & FixPath(dest_path))
                                        WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                        WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                        Return tempstr
                                    End If
                                End If
                                WriteMon(ELogType.Info, "Domotix Updater", "Extracting files from zip file: " & dest_file)
                                WebUIInterfaces.AddStatusText("Extracting files from zip file: " & dest_file, "#000080")
                                Zip.Updater_UnZipFile(FixPath(wdir & "\" & dest_file), FixPath(dest_path), False, True, "")
                                WriteMon(ELogType.Info, "Domotix Updater", "Extraction Complete.")
                                WebUIInterfaces.AddStatusText("Extraction Complete.", "#000080")
                            Case "."
                                ' =============================  
                                ' .         - copy files (intra-template paths allowed, .ocx and .dll files automatically registered)
                                ' .,<file name>,<path>,<mode value>,<extra info>
                                ' =============================  
                                reg_file = gExePath & "\" & dest_path & dest_file
                                If (idx And 64) Then
                                    Dim dest_info As FileVersionInfo = FileVersionInfo.GetVersionInfo(reg_file)
                                    Dim source_info As FileVersionInfo = FileVersionInfo.GetVersionInfo(source_path)
                                    If dest_info IsNot Nothing And source_info IsNot Nothing Then
                                        If CompareFileVersion(source_info.FileVersion, dest_info.FileVersion) <= 0 Then Continue For
                                    End If
                                End If
                                ConfirmfileExists = False
                                If Dir(FixPath(reg_file)) <> "" Then
                                    ConfirmfileExists = True
                                End If
                                ' With PROD_LINUX in the mode, an existing target is deleted and
                                ' nothing is copied. With PROD_WINDOWS, an existing target is
                                ' kept. And with a Boolean uses -1 for True and 0 for False, so
                                ' that test is non-zero only when bit 16 is set and the file
                                ' exists.
                                If (idx And PROD_LINUX) Then
                                    ' this isn't windows generally, just make sure it's not there anymore.
                                    If ConfirmfileExists Then
                                        WriteMon(ELogType.Info, "Domotix Updater", "Deleting file: " & reg_file)
                                        WebUIInterfaces.AddStatusText("Deleting file: " & reg_file, "#000080")
                                        Kill(FixPath(reg_file))
                                    End If
                                ElseIf idx And PROD_WINDOWS And ConfirmfileExists Then ' overwrite option not set.
                                    WriteMon(ELogType.Warning, "Domotix Updater", "File exists, not overwriting: " & reg_file)
                                    WebUIInterfaces.AddStatusText("File exists, not overwriting: " & reg_file, "#D58000")
                                Else
                                    ' =============================  
                                    ' copy windows file -
                                    ' overwrites are allowed.
                                    ' =============================  
                                    If Dir(FixPath(gExePath & "\" & dest_path), FileAttribute.Directory) = "" Then
                                        WriteMon(ELogType.Info, "Domotix Updater", "Making dir: " & FixPath(gExePath & "\" & dest_path))
                                        WebUIInterfaces.AddStatusText("Making dir: " & FixPath(gExePath & "\" & dest_path), "#000080")
                                        ' MyMkDir roots the relative dest_path under gExePath, so
                                        ' it creates the same folder that the Dir test above
                                        ' checked.
                                        If Not MyMkDir(FixPath(dest_path)) Then
                                            tempstr = ("Error creating directory " & FixPath(dest_path))
                                            Return tempstr
                                        End If
                                    End If

                                    ' Mode bit 4 calls RegisterActiveX with True on the target
                                    ' before it is replaced. Bits 2 and 1 call it with False after
                                    ' the copy, and bit 8 runs InstallScript on the file name.
                                    If (idx And 4) Then RegisterActiveX(reg_file, True)
                                    WriteMon(ELogType.Info, "Domotix Updater", "Copying file: " & FixPath(reg_file))
                                    WebUIInterfaces.AddStatusText("Copying file: " & FixPath(reg_file), "#000080")
                                    If Not File.Exists(source_path) Then
                                        tempstr = "Package file not found: " & FixPath(source_path)
                                        WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                        WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                        Return tempstr
                                    End If
                                    attr = CShort(GetAttr(source_path))
                                    If (attr And 222) > 0 Then ' hidden, system or dir.
                                        tempstr = "File " & source_path & " is hidden, system, or a directory and cannot be copied."
                                        WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                        WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                        WriteMon(ELogType.Error, "Domotix Updater", "Installation aborted.")
                                        WebUIInterfaces.AddStatusText("Installation aborted.", "#FF0000")
                                        Return tempstr
                                    End If

                                    If File.Exists(reg_file) Then
                                        attr = CShort(GetAttr(reg_file))
                                        If (attr And 222) > 0 Then ' hidden, system or dir.
                                            tempstr = "File " & reg_file & " is hidden, system, or a directory and cannot be over-written."
                                            WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                            WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                            WriteMon(ELogType.Error, "Domotix Updater", "Installation aborted.")
                                            WebUIInterfaces.AddStatusText("Installation aborted.", "#FF0000")
                                            Err.Clear()
                                            Return tempstr
                                        Else
                                            ' A read-only target (attribute bit 1) is set back to
                                            ' normal so that the delete and copy below can replace
                                            ' it.
                                            If (attr And 1) = 1 Then
                                                File.SetAttributes(FixPath(reg_file), FileAttributes.Normal)
                                            End If
                                        End If
                                    End If

                                    ' Delete errors are ignored. If the old file is still there,
                                    ' FileCopy gets one retry after the attributes are reset, and
                                    ' a second failure stops the install.
                                    Try
                                        If File.Exists(FixPath(reg_file)) Then Kill(FixPath(reg_file)) 'exists and not hidden, do it
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        FileCopy(FixPath(source_path), FixPath(reg_file))
                                    Catch ex As Exception
                                        Try
                                            File.SetAttributes(FixPath(reg_file), FileAttributes.Normal)
                                            FileCopy(FixPath(source_path), FixPath(reg_file))
                                        Catch ex2 As Exception
                                            tempstr = "Error while copying source to " & FixPath(reg_file) & ", detailed error: " & ex.Message

                                            WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                            WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                            Return tempstr
                                        End Try
                                    End Try

                                    If (idx And 2) Then RegisterActiveX(reg_file, False)

                                    If (idx And 8) Then
                                        WriteMon(ELogType.Info, "Domotix Updater", "Running script install, please wait...")
                                        WebUIInterfaces.AddStatusText("Running script install, please wait...", "#000080")
                                        hsiface.InstallScript(dest_file, "")
                                    End If
                                    If (idx And 1) Then RegisterActiveX(reg_file, False)
                                End If
                            Case "[LOCALCOPY]"
                                ' =============================  
                                ' copy file (absolute paths allowed, i.e. use a full hs path)
                                ' localcopy, <absolute latest file>, <absolute location to copy to>, <mode>
                                ' =============================  

                                source_path = FixPath(gExePath & "\" & iArr(0))
                                reg_file = FixPath(gExePath & "\" & iArr(2))
                                idx = CInt(Val(iArr(3).Trim))

                                ConfirmfileExists = My.Computer.FileSystem.FileExists(reg_file)

                                If idx And PROD_WINDOWS And ConfirmfileExists Then
                                    WriteMon(ELogType.Warning, "Domotix Updater", "File exists, not overwriting: " & reg_file)
                                    WebUIInterfaces.AddStatusText("File exists, not overwriting: " & reg_file, "#D58000")
                                Else
                                    ' split up the path to determine if directory is there.
                                    Dim found_slash As Boolean = False
                                    ' The target is split at its last slash into folder and file.
                                    ' gExePath & "\x\y.dll" gives folder gExePath & "\x" and file
                                    ' "y.dll", and a target with no slash stops the install.
                                    For idx2 As Int16 = reg_file.Length To 1 Step -1
                                        'find last backslash
                                        If (Mid(reg_file, idx2, 1) = "\") Or (Mid(reg_file, idx2, 1) = "/") Then
                                            found_slash = True
                                            dest_path = reg_file.Substring(0, idx2 - 1)
                                            dest_file = Mid(reg_file, idx2 + 1)
                                            Exit For
                                        End If
                                    Next
                                    If Not found_slash Then
                                        tempstr = "Destination apparently did not include a filename."
                                        WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                        WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                        Return tempstr
                                    End If

                                    If Dir(FixPath(dest_path), FileAttribute.Directory) = "" Then
                                        WriteMon(ELogType.Info, "Domotix Updater", "Making dir: " & FixPath(dest_path))
                                        WebUIInterfaces.AddStatusText("Making dir: " & FixPath(dest_path), "#000080")
                                        If Not MyMkDir(FixPath(dest_path)) Then
                                            tempstr = ("Error creating directory " & FixPath(dest_path))
                                            Return tempstr
                                        End If
                                    End If
                                    If (idx And 4) Then RegisterActiveX(reg_file, True)
                                    WriteMon(ELogType.Info, "Domotix Updater", "Copying file: " & source_path & " to " & reg_file)
                                    WebUIInterfaces.AddStatusText("Copying file: " & source_path & " to " & reg_file, "#000080")
                                    attr = CShort(GetAttr(source_path))
                                    If (attr And 222) > 0 Then ' hidden, system or dir.
                                        If localcopy_nonfatal Then
                                            tempstr = "File " & source_path & " is hidden, system, or a directory and cannot be copied."
                                            WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                            WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                            WriteMon(ELogType.Error, "Domotix Updater", "Package Installation aborted.")
                                            WebUIInterfaces.AddStatusText("Package Installation aborted.", "#FF0000")
                                            Return tempstr
                                        End If
                                    End If

                                    If File.Exists(reg_file) Then
                                        attr = CShort(GetAttr(reg_file))
                                        If (attr And 222) > 0 Then ' hidden, system or dir.
                                            If localcopy_nonfatal Then
                                                tempstr = "File " & reg_file & " is hidden, system, or a directory and cannot be over-written."
                                                WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                                WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                                WriteMon(ELogType.Error, "Domotix Updater", "Installation aborted.")
                                                WebUIInterfaces.AddStatusText("Installation aborted.", "#FF0000")
                                                Return tempstr
                                            End If
                                        End If

                                        If (attr And 1) = 1 Then
                                            File.SetAttributes(reg_file, FileAttributes.Normal)
                                        End If
                                    End If

                                    ' A missing source is only logged, as a warning or an error
                                    ' depending on LOCALCOPYNONFATAL, and never stops the install.
                                    ' Other errors get one retry after the target's attributes are
                                    ' reset. A second failure stops the install unless
                                    ' LOCALCOPYNONFATAL is on.
                                    Try

                                        FileCopy(FixPath(source_path), FixPath(reg_file))
                                    Catch ex As FileNotFoundException
                                        tempstr = "File is missing: " & source_path
                                        If localcopy_nonfatal Then
                                            WriteMon(ELogType.Warning, "Domotix Updater", tempstr)
                                            WebUIInterfaces.AddStatusText(tempstr, "#D58000")
                                        Else
                                            WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                            WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                        End If
                                    Catch ex As Exception
                                        File.SetAttributes(FixPath(reg_file), FileAttributes.Normal)
                                        Err.Clear()
                                        Try
                                            FileCopy(FixPath(source_path), FixPath(reg_file))
                                        Catch ex2 As Exception
                                            If localcopy_nonfatal Then
                                                tempstr = "Copying file to " & reg_file & ", encountered error: " & Err.Description
                                                WriteMon(ELogType.Warning, "Domotix Updater", tempstr)
                                                WebUIInterfaces.AddStatusText(tempstr, "#D58000")
                                                WriteMon(ELogType.Warning, "Domotix Updater", "Localcopy non-fatal is set, installation will continue.")
                                                WebUIInterfaces.AddStatusText("Localcopy non-fatal is set, installation will continue.", "#D58000")
                                            Else
                                                tempstr = "Copying file to " & reg_file & ", Detailed error: " & Err.Description
                                                WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                                WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                                WriteMon(ELogType.Error, "Domotix Updater", "Installation aborted.")
                                                WebUIInterfaces.AddStatusText("Installation aborted.", "#FF0000")
                                                Err.Clear()
                                                Return tempstr
                                            End If
                                        End Try
                                    End Try
                                End If
                                ' These post-copy steps sit outside the If, so they also run when
                                ' an existing target was kept.
                                If (idx And 2) Then RegisterActiveX(reg_file, False)
                                If (idx And 8) Then
                                    WriteMon(ELogType.Info, "Domotix Updater", "Running script install, please wait...")
                                    WebUIInterfaces.AddStatusText("Running script install, please wait...", "#000080")
                                    hsiface.InstallScript(dest_file, "")
                                End If
                                If (idx And 1) Then RegisterActiveX(reg_file, False)
                            Case "[WINSYS]"
                                ' =============================  
                                ' install a file into the windows system directory
                                ' installs (along with <prod mode> as PROD_WINDOWS, then copies <install file name> to <copy from file name>
                                ' =============================  
                                reg_file = GetSysPath() & "\" & dest_file
                                If Dir(FixPath(reg_file)) <> "" Then
                                    FileCopy(FixPath(reg_file), FixPath(backup_dir & "\" & dest_file))
                                    ConfirmfileExists = True
                                Else
                                    ConfirmfileExists = False
                                End If
                                If idx And PROD_WINDOWS And ConfirmfileExists Then
                                    ' halt the install - DON'T copy it since it already exists                                    
                                Else
                                    Err.Clear()
                                    FileCopy(FixPath(source_path), FixPath(reg_file))
                                    If Err.Number <> 0 Then
                                        tempstr = "Error installing file: " & dest_file & " , is file open? Detailed error: " & Err.Description
                                        WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                        WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                        WriteMon(ELogType.Error, "Domotix Updater", "Installation aborted, try restarting your system and re-running the update.")
                                        WebUIInterfaces.AddStatusText("Installation aborted, try restarting your system and re-running the update.", "#FF0000")
                                        Err.Clear()
                                        Return tempstr
                                    End If
                                    If (idx And 4) Then RegisterActiveX(reg_file, True)
                                    If (idx And 2) Then RegisterActiveX(reg_file, False)
                                    If (idx And 1) Then RegisterActiveX(reg_file, False)
                                End If
                            Case "[FONT]"
                                ' =============================  
                                '  add a font to the system
                                ' =============================  
                                reg_file = GetWinFont() & "\" & dest_file
                                If My.Computer.FileSystem.FileExists(FixPath(reg_file)) Then
                                    FileCopy(FixPath(reg_file), FixPath(backup_dir & "\" & dest_file))
                                    ConfirmfileExists = True
                                Else
                                    ConfirmfileExists = False
                                End If
                                idx = CInt(Val(iArr(3)))
                                If Not ConfirmfileExists Then
                                    Err.Clear()
                                    FileCopy(FixPath(source_path), FixPath(reg_file))
                                    If Err.Number <> 0 Then
                                        tempstr = "Error installing file: " & dest_file & " , is file open? Detailed error: " & Err.Description
                                        WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                        WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                        WriteMon(ELogType.Error, "Domotix Updater", "Installation aborted, try restarting your system and re-running the update.")
                                        WebUIInterfaces.AddStatusText("Installation aborted, try restarting your system and re-running the update.", "#FF0000")
                                        Err.Clear()
                                        Return tempstr
                                    End If
                                End If
                                If My.Computer.FileSystem.FileExists(FixPath(reg_file)) Then
                                    AddNewFont(iArr(2).Trim, dest_file.Trim)
                                Else
                                    tempstr = "Error installing font file: " & dest_file & ", because the file does not seem to exist."
                                    WriteMon(ELogType.Error, "Domotix Updater", tempstr)
                                    WebUIInterfaces.AddStatusText(tempstr, "#FF0000")
                                    WriteMon(ELogType.Error, "Domotix Updater", "Installation aborted, try restarting your system and re-running the update.")
                                    WebUIInterfaces.AddStatusText("Installation aborted, try restarting your system and re-running the update.", "#FF0000")
                                    Err.Clear()
                                    Return tempstr
                                End If
                            Case Else
                                ' Unknown commands are logged and skipped, and processing
                                ' continues with the next line.
                                WriteMon(ELogType.Warning, "Domotix Updater", "Error, Unknown updater command: " & sTmp)
                        End Select

                    End If
                End If
            Next ' process next in queue...

            tempstr = ""
        Catch ex As Exception
            ' The message includes the raw install.txt line being processed and the stack trace.
            tempstr = "Error processing updater.txt on line: " & lastparm & " Error: " & ex.Message & "->" & ex.StackTrace
            WriteMon(ELogType.Error, "Domotix Updater", tempstr)
            Return tempstr
        End Try
        Return tempstr
    End Function

    ''' <summary>
    ''' Loads the font file from the fonts folder with AddFontResource and stops if that call
    ''' returns 0. Otherwise it records the file under the HKLM fonts key with the value name
    ''' "&lt;FontName&gt; &lt;FileName&gt; (TrueType)" and broadcasts WM_FONTCHANGE.
    ''' </summary>
    Public Sub AddNewFont(ByRef FontName As String, ByRef FileName As String)

        Dim retval As Integer
        Dim hKey As Integer
        Dim ErrCode As Integer
        Dim sError As String = ""
        Dim fname As String

        fname = GetWinFont() & "\" & FileName

        retval = AddFontResource(fname)
        ' GetLastError is read immediately after the call, before any other API call can overwrite
        ' the error code.
        ErrCode = GetLastError()

        sError = GetLastErrorStr(ErrCode)

        If retval = 0 Then
            WriteMon(ELogType.Error, "Domotix Updater", "Error Occured When Calling AddFontResource: " & sError)
            WebUIInterfaces.AddStatusText("Error Occured When Calling AddFontResource: " & sError, "#FF0000")
            Exit Sub
        End If

        RegOpenKey(HKEY_LOCAL_MACHINE, "software\microsoft\windows\currentversion\fonts", hKey)

        RegSetValueEx(hKey, FontName & " " & FileName & " (TrueType)", 0, REG_SZ, _
                               CObj(FileName), Len(FileName))
        RegCloseKey(hKey)

        ' Notify all top level windows of the font change so that they WILL
        ' update themselves.

        PostMessage(HWND_BROADCAST, WM_FONTCHANGE, 0, 0)

        WriteMon(ELogType.Info, "Domotix Updater", "New font " & FontName & " (" & FileName & ") added successfully.")
        WebUIInterfaces.AddStatusText("New font " & FontName & " (" & FileName & ") added successfully.", "#008000")
    End Sub
    Public Function GetLastErrorStr(ByRef dwErrCode As Integer) As String
        On Error Resume Next

        ' Static locals keep their values between calls. The buffer text is returned only when
        ' nReturnedLength is non-zero; otherwise the result is "Unknown error.", and dwErrCode is
        ' not read.
        Static lpMsgBuf As String = Space(257)
        Static nReturnedLength As Integer

        If nReturnedLength Then
            GetLastErrorStr = Left(lpMsgBuf, nReturnedLength)
            Exit Function
        End If

        GetLastErrorStr = "Unknown error."

    End Function
    ''' <summary>
    ''' One queued part. update is the comma-separated line from the updates list, and ULineKey is
    ''' the key of its row in WebUIInterfaces.colUpdaterLines.
    ''' </summary>
    Class DownloadPart
        Public update As String = ""
        Public ULineKey As String = ""
    End Class

    ''' <summary>
    ''' Field positions within an update line. Code in this module indexes fields with the matching
    ''' raw numbers, for example 8 for FTP_File and 12 for Reg_Name.
    ''' </summary>
    Public Enum Part_Entry As Integer
        Name = 0
        Filename = 1
        Path = 2
        Version = 3
        ProductType = 4
        Source = 5
        FTP_Host = 6
        FTP_Path = 7
        FTP_File = 8
        Update_Type = 9
        Cost = 10
        Provider = 11
        Reg_Name = 12
        Icon = 13
        InfoFile = 14
        SKU = 15
        More_Info = 16
    End Enum

End Module
End Namespace
