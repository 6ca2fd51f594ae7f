' Copies resources embedded in the executing assembly, looked up as "Scheduler." plus the given
' name, into a file, an ASCII string or a byte array, and loads script files whose #INCLUDE lines
' are expanded by ReadScript and ProcScriptInclude calling each other. Other helpers split thread
' names, build timestamp tokens, resolve event references, percent-escape text, break seconds into
' days, hours, minutes and seconds, drop entries from the shared Global_Vars2.CBObjList, find
' audio files under the executable folder and run one FTP command per call. Failures are logged
' through WriteMon or handed back as message strings or False rather than thrown to the caller.
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports Scheduler
Imports System.IO
Imports System.Text
Imports System.Web
Imports Scheduler.Classes.clsEventTrigger.trigFuncs
Imports Scheduler.Classes
Imports Scheduler.Modules.Scheduler


Namespace SyvoNia
Partial Module Global_Utils
	''' <summary>
	''' Returns an empty string when the resource has been written to filename, otherwise a message
	''' naming the step that failed; the target is deleted first because the stream below is opened
	''' with FileMode.CreateNew, which fails if the file is present.
	''' </summary>
	Function GetResourceToFile(ByVal resname As String, ByVal filename As String) As String
        Dim strerr As String = ""
        Dim myAssembly As Reflection.Assembly
        Dim outfile As FileStream
        Dim myBWriter As BinaryWriter
        Dim myBReader As Stream
        Dim Data() As Byte

        strerr = ""
        'Open outfile
        If File.Exists(filename) Then
            Try
                IO.File.Delete(filename)
            Catch ex As Exception
                strerr = "Deleting file " & filename & ", Error returned is " & ex.Message
                Return strerr
            End Try
        End If
        Try
            ' The folder must already exist; a missing folder gets its own message, separate from
            ' other creation errors.
            outfile = New FileStream(FixPath(filename), FileMode.CreateNew)
        Catch ex As DirectoryNotFoundException
            strerr = "Cannot create file, the containing folder does not exist: " & filename
            Return strerr
        Catch ex As Exception
            strerr = "Creating file stream for " & resname & ", Error returned is " & ex.Message
            Return strerr
        End Try
        ' The BinaryWriter is only a wrapper here; the bytes go to outfile directly, but closing
        ' the writer also closes outfile, which is how the error paths below release the file.
        myBWriter = New BinaryWriter(outfile)
        myAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Try
            ' A resname of "a.txt" is looked up as "Scheduler.a.txt"; the call returns Nothing
            ' when no such resource exists, handled just below.
            myBReader = myAssembly.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            strerr = "Creating resource file stream for " & resname & ", Error returned is " & ex.Message
            myBWriter.Close()
            Return strerr
        End Try
        If myBReader Is Nothing Then
            strerr = "Creating resource file stream for " & resname & ", the resource was not found"
            myBWriter.Close()
            Return strerr
        End If
        ' The buffer is sized to the whole stream; a zero-length resource gives ReDim Data(0 To
        ' -1), an empty array, and an empty file is written.
        ReDim Data(0 To CInt(myBReader.Length) - 1)
        Try
            myBReader.Read(Data, 0, CInt(myBReader.Length))
        Catch ex As Exception
            strerr = "Reading resource stream from " & resname & ", Error returned is " & ex.Message
            myBReader.Close()
            myBWriter.Close()
            Return strerr
        End Try
        Try
            outfile.Write(Data, 0, Data.Length)
        Catch ex As Exception
            strerr = "Writing file from stream resource " & resname & ", Error returned is " & ex.Message
            myBReader.Close()
            myBWriter.Close()
            Return strerr
        End Try
        myBReader.Close()
        myBWriter.Close()
        outfile.Close()
        Return strerr
    End Function

    ''' <summary>
    ''' Returns True with Data holding the resource decoded as ASCII, or False with Data left as ""
    ''' when the resource is missing or reading fails, so callers may test either.
    ''' </summary>
    Function GetASCIIResourceToString(ByVal resname As String, ByRef Data As String) As Boolean
        Dim myAssembly As Reflection.Assembly
        Dim myBReader As Stream
        Dim brData() As Byte

        Data = ""
        myAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Try
            myBReader = myAssembly.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            WriteMon("Error", "Creating resource file stream for " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try
        If myBReader Is Nothing Then Return False
        ' brData has Length elements, and all of them are decoded.
        ReDim brData(0 To CInt(myBReader.Length) - 1)
        Try
            myBReader.Read(brData, 0, CInt(myBReader.Length))
        Catch ex As Exception
            WriteMon("Error", "Reading resource stream from " & resname & ", Error returned is " & ex.Message)
            myBReader.Close()
            Return False
        End Try

        Try
            ' ASCII decoding turns every byte above 127 into "?", so the text is only exact for
            ' 7-bit content.
            Data &= System.Text.Encoding.ASCII.GetString(brData, 0, brData.Length)
        Catch ex As Exception
            WriteMon("Error", "Writing bytes from stream resource " & resname & ", Error returned is " & ex.Message)
            myBReader.Close()
            Return False
        End Try
        Try
            myBReader.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Byte counterpart of GetASCIIResourceToString: Data is Nothing on any False return and holds
    ''' the full resource on True.
    ''' </summary>
    Function GetBytesResource(ByVal resname As String, ByRef Data() As Byte) As Boolean
        Dim myAssembly As Reflection.Assembly
        Dim myBReader As Stream

        Data = Nothing
        myAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Try
            myBReader = myAssembly.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            WriteMon("Error", "Creating resource file stream for " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try
        If myBReader Is Nothing Then Return False
        ReDim Data(0 To CInt(myBReader.Length) - 1)
        Try
            myBReader.Read(Data, 0, CInt(myBReader.Length))
        Catch ex As Exception
            WriteMon("Error", "Reading resource stream from " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try
        Try
            myBReader.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Splits sInput of the form type_date_name into its parts; sType and sName are cleared first,
    ''' but dteDate keeps its incoming value whenever fewer than three parts are present.
    ''' </summary>
    Sub GetThreadName(ByVal sInput As String, ByRef sType As String, ByRef dteDate As Date, ByRef sName As String)
        Dim VR() As String
        Dim tsize As Integer
        Try
            sType = ""
            sName = ""
            '### sname is expected in the following format:
            '	 type_date_name	

            If InStr(sInput, "_") = 0 Then
                Exit Sub
            End If
            Dim cnt As Integer
            VR = Split(sInput, "_")
            tsize = UBound(VR)
            ' UBound below 2 means fewer than three underscore-separated parts, so there is no
            ' name to take.
            If tsize < 2 Then Exit Sub
            sType = Convert.ToString(VR(0))
            ' A date part that IsDate rejects is replaced by 1 January 1980, so callers always get
            ' a usable date once three parts exist.
            If IsDate(Convert.ToString(VR(1))) Then dteDate = CDate(Convert.ToString(VR(1))) _
                Else dteDate = New Date(1980, 1, 1)
            ' Underscores inside the name are restored: "Run_notadate_my_job" gives VR of four
            ' parts, sType "Run", dteDate 1980-01-01 and sName "my_job".
            If tsize > 2 Then
                For cnt = 2 To tsize
                    sName &= Convert.ToString(VR(cnt))
                    If cnt < tsize Then sName &= "_"
                Next
            Else
                sName = Convert.ToString(VR(2))
            End If
        Catch ex As Exception
            WriteMon("Error", "Error in GetThreadName for " & sInput & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a token of the current time to ten-thousandths of a second followed directly by a
    ''' random number from 0 to 9999 with no separator.
    ''' </summary>
    Function GTS() As String
        Dim r As Single

        ' Randomize reseeds from the system timer on each call before Rnd is drawn.
        Randomize()
        r = Rnd()

        ' With r = 0.5, CInt(4999.5) rounds to 5000 and "5000" is appended; r = 0 formats as an
        ' empty string under "####".
        GTS = Format(Now(), "dd-MMM-yyyy HH:mm:ss.ffff") & _
         Format(CInt(9999 * r), "####")
    End Function

    ''' <summary>
    ''' Returns the script text with every line ending in vbCrLf and #INCLUDE lines replaced by the
    ''' included file's text, or "" when the file is missing or any step fails.
    ''' </summary>
    Function ReadScript(ByRef fname As String, ByRef base As String) As String
        Dim VR() As String
        Dim s As String = ""
        Dim Idx As Integer
        Dim bData() As Byte
        Dim rawtext As String
        Dim encryptedscript As Boolean
        Dim sb As New StringBuilder
        Dim es As String = ""

        ' Any runtime error jumps to EarlyExit, which logs Err.Description and returns "".
        On Error GoTo EarlyExit

        'check for existence of file
        If Not File.Exists(FixPath(fname)) Then
            ReadScript = ""
            Exit Function
        End If

        'file exists
        Select Case IO.Path.GetExtension(fname).ToUpper
            ' Only these extensions are treated as encrypted; every other file is read as UTF-8
            ' text.
            Case ".VBH", ".JSH", ".ASH", ".VBEN"
                encryptedscript = True
            Case Else
                encryptedscript = False
        End Select
        rawtext = ""
        If encryptedscript Then ' try to read file as unicode
            ' Encrypted files are first decoded as UTF-16; if the text does not begin with
            ' "HSENC2" the same bytes are decoded again as Windows-1252, which is where an "ENC"
            ' header can be found.
            bData = My.Computer.FileSystem.ReadAllBytes(FixPath(fname))
            rawtext = System.Text.Encoding.Unicode.GetChars(bData)
            If rawtext IsNot Nothing AndAlso rawtext.Length > 6 Then
                If Not rawtext.StartsWith("HSENC2") Then ' unicode reading failed, read as Windows-1252
                    rawtext = Text.Encoding.GetEncoding(1252).GetChars(bData)
                End If
            End If
        Else
            'Read as UTF-8 text
            rawtext = My.Computer.FileSystem.ReadAllText(FixPath(fname), Text.Encoding.UTF8)
        End If

        If encryptedscript Then
            ' Encrypted text must carry one of the two headers, otherwise NoEncrypt logs and
            ' returns "".
            If rawtext.StartsWith("ENC") Or rawtext.StartsWith("HSENC2") Then
            Else
                GoTo NoEncrypt
            End If
            If rawtext.StartsWith("ENC") Then
                ' The "ENC" header is cut off and the rest decrypted with Global_Vars.CRYPTO_PW,
                ' while "HSENC2" text is passed whole with an empty password.
                es = Scheduler.CryptoAPI.DecryptData(rawtext.Substring(3), Scheduler.Global_Vars.CRYPTO_PW, "", "")
            Else
                es = Scheduler.CryptoAPI.DecryptData(rawtext, "", "", "")
            End If
            ' A decrypted result of two characters or fewer is logged as an invalid length and ""
            ' is returned.
            If Len(es) <= 2 Then GoTo GoBadLen
            ' Splitting on CR and then removing LF accepts both CRLF and bare CR line endings in
            ' decrypted text.
            VR = Split(es, vbCr)
            For Idx = 0 To UBound(VR)
                s = Replace(VR(Idx), vbLf, "")
                sb.Append(ProcScriptInclude(s, fname, base))
            Next
        Else
            ' Plain text is split on CRLF if any is present, otherwise on LF; a file using only CR
            ' stays a single line.
            If rawtext.Contains(vbCrLf) Then
                VR = Split(rawtext, vbCrLf)
            Else
                VR = Split(rawtext, vbLf)
            End If

            For Idx = 0 To UBound(VR)
                sb.Append(ProcScriptInclude(VR(Idx), fname, base))
            Next
        End If

        ' This Return keeps the normal path from falling through into the error labels below.
        Return sb.ToString

EarlyExit:
        WriteMon("Error", "Reading script: " & fname & " " & Err.Description)
        Return ""
NoEncrypt:
        WriteMon("Error", "Reading script: " & fname & " " & "Script does not appear to be encrypted properly.")
        Return ""
GoBadLen:
        WriteMon("Error", "Reading script: " & fname & " " & "Length of decrypted script is not valid at length of " & Convert.ToString(Len(es)))
        Return ""
    End Function

    ''' <summary>
    ''' Lines starting with #INCLUDE, in any case, are replaced by the result of ReadScript on the
    ''' named file; any other line is returned with vbCrLf appended.
    ''' </summary>
    Function ProcScriptInclude(ByRef ln As String, ByRef fname As String, ByRef base As String) As String
        Dim ifile As String
        Dim dpos As Integer
        Dim oldpos As Integer
        Dim encoff As Integer

        If InStr(1, UCase(ln), "#INCLUDE") = 1 Then
            ' The file name begins after the first space; a bare "#INCLUDE" with no space yields
            ' "", dropping the line.
            encoff = InStr(1, ln, " ")
            If encoff = 0 Then Return ""
            ifile = ln.Substring(encoff).Trim
            ifile = FindReplace(ifile, """", "", 1)
            ifile = FindReplace(ifile, """", "", 1)
            oldpos = Len(fname)
            dpos = oldpos
            ' Scans fname backwards for its last backslash; dpos ends on that position, or 0 when
            ' there is none.
            Do
                If Mid(fname, dpos, 1) = "\" Then Exit Do
                dpos = dpos - 1
            Loop While dpos > 0
            ' The include is resolved against the including file's folder: fname "C:\s\main.vb"
            ' gives dpos 5 and "lib.vb" becomes "C:\s\lib.vb".
            ifile = Mid(fname, 1, dpos) & ifile
            ' When the resolved path already begins with base, base is cut off so the
            ' concatenation below does not repeat it; with base "C:\s\" the example above reads
            ' "C:\s\lib.vb".
            If base <> "" AndAlso ifile.StartsWith(base) Then ifile = ifile.Substring(base.Length)
            ' Included files go through ReadScript again, so they may themselves contain #INCLUDE
            ' lines.
            Return ReadScript(base & ifile, base)
        Else
            Return ln & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' Accepts either a numeric reference or "group||name||reference" and returns an event
    ''' reference, or 0 when none can be derived.
    ''' </summary>
    Friend Function FindRunEventActionReference(ByRef sInput As String) As Integer
        Dim EV As EventClass = Nothing
        Dim sEvents() As String
        Dim bFound As Boolean
        Dim EL As List(Of EventClass)

        FindRunEventActionReference = 0
        If InStr(sInput, "||") = 0 Then
            ' we have either the reference or the name
            If IsNumeric(sInput) Then
                ' Val reads the numeric text; a non-numeric string without "||" gives 0.
                FindRunEventActionReference = CInt(Val(sInput))
            End If
        Else
            ' we have a group and name
            sEvents = Split(sInput, "||")
            ' Fewer than three "||"-separated parts cannot be resolved and yield 0.
            If UBound(sEvents) < 2 Then
                FindRunEventActionReference = 0
            Else
                ' Every path through this Do body ends in Exit Do, so the loop body runs exactly
                ' once.
                Do
                    Try
                        ' An exception from GetEvents ends the loop with no match found. An
                        ' exception while scanning the list only ends the scan, keeping whatever
                        ' match was already found.
                        EL = Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
                        Try
                            For Each EV In EL
                                If Not EV Is Nothing Then
                                    ' Group and event name are compared without regard to case;
                                    ' the first match wins.
                                    If EV.EvGroup.Group.ToLower = sEvents(0).ToLower And EV.Name.ToLower = sEvents(1).ToLower Then
                                        bFound = True
                                        Exit For
                                    End If
                                End If
                            Next
                        Catch ex As Exception

                        End Try
                        Exit Do
                    Catch ex As Exception
                        Exit Do
                    End Try
                Loop
                If bFound Then
                    ' Exit For leaves EV pointing at the matched event, whose evRef is returned.
                    FindRunEventActionReference = EV.evRef
                Else
                    ' Without a match the third part is used when numeric: "Lights||Dusk||42" with
                    ' no such event returns 42.
                    If IsNumeric(sEvents(2)) Then FindRunEventActionReference = CInt(Val(sEvents(2))) Else FindRunEventActionReference = 0
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps letters, digits and the characters @ * + - . / _ and writes every other character as
    ''' "%" followed by its hex code; a Nothing input is caught and gives "".
    ''' </summary>
    Public Function Escape(ByVal strInput As String) As String
        Dim strTemp As New Text.StringBuilder
        Dim i As Integer
        Dim iAsc As Integer
        Try

            For i = 0 To strInput.Length - 1

                iAsc = Asc(strInput.Substring(i, 1))

                Select Case iAsc
                    Case Asc("A") To Asc("Z")
                        strTemp.Append(strInput.Substring(i, 1))
                    Case Asc("a") To Asc("z")
                        strTemp.Append(strInput.Substring(i, 1))
                    Case Asc("0") To Asc("9")
                        strTemp.Append(strInput.Substring(i, 1))
                    Case Asc("@")
                        strTemp.Append(strInput.Substring(i, 1))
                    ' The range * to + covers just those two characters, and - to / covers "-",
                    ' "." and "/".
                    Case Asc("*") To Asc("+")
                        strTemp.Append(strInput.Substring(i, 1))
                    Case Asc("-") To Asc("/")
                        strTemp.Append(strInput.Substring(i, 1))
                    Case Asc("_")
                        strTemp.Append(strInput.Substring(i, 1))

                    Case Else
                        ' Single-digit codes are padded so a tab (9) becomes "%09", while a space
                        ' (32) becomes "%20".
                        If iAsc.ToString("X").Length = 1 Then
                            strTemp.Append("%0" & Hex(iAsc).ToString)
                        Else
                            strTemp.Append("%" & Hex(iAsc).ToString)
                        End If
                End Select
            Next
        Catch ex As Exception
            WriteMon("Error", "Error escaping text, " & ex.Message)
        End Try

        Return strTemp.ToString

    End Function

    ''' <summary>
    ''' Splits a second count into days, hours, minutes and seconds: 90061 gives 1501 minutes and 1
    ''' second, then 25 hours and 1 minute, then 1 day and 1 hour.
    ''' </summary>
    Public Function ConvertDHMS(ByVal inSeconds As Integer) As Classes.clsDHMS
        Dim Day As Integer
        Dim Hour As Integer
        Dim Minute As Integer
        Dim Second As Integer
        Dim X As Integer
        Dim DHMS As New clsDHMS

        On Error Resume Next

        X = inSeconds

        ' Each stage only carries over when its value exceeds its unit, so zero or negative input
        ' ends up entirely in iSeconds.
        If X > 59 Then
            Minute = X \ 60
            X = X Mod 60
        End If

        If Minute > 59 Then
            Hour = Minute \ 60
            Minute = Minute Mod 60
        End If

        If Hour > 23 Then
            Day = Hour \ 24
            Hour = Hour Mod 24
        End If

        DHMS.iDays = Day
        DHMS.iHours = Hour
        DHMS.iMinutes = Minute
        DHMS.iSeconds = X

        Return DHMS
    End Function

    ''' <summary>
    ''' This is a more general purpose callback removal routine. 
    ''' The original is being maintained to preserve the function 
    ''' calls that are already made in events and triggers. 
    ''' </summary>
    Public Sub RemoveAllCallbacks()
        On Error Resume Next
        ' Nothing to do when the shared callback list has not been created.
        If Global_Vars2.CBObjList Is Nothing Then Exit Sub
        If Global_Vars2.CBObjList.Count > 0 Then
            Dim dele As DictionaryEntry
            For Each dele In Global_Vars2.CBObjList
                dele.Value = Nothing
            Next
            ' Clear empties the shared list, which is what drops every registered callback.
            Global_Vars2.CBObjList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Drops callbacks whose PIName equals the name, or whose Script matches it after trimming and
    ''' ignoring case; an evType of 0 removes matches of any event type.
    ''' </summary>
    Public Sub RemoveCallbacks(ByVal PIorScriptName As String, Optional ByVal evType As Integer = 0)
        Dim dele As DictionaryEntry
        Dim ocb As objcb
        Dim cbl As New SortedList
        Dim olen As Integer
        Dim i As Integer
        ' Colons are stripped before comparing, so "Name:" and "Name" select the same entries.
        PIorScriptName = PIorScriptName.Replace(":", "")
        Try
            If Not Global_Vars2.CBObjList Is Nothing Then
                If Global_Vars2.CBObjList.Count > 0 Then
                    ' Matches are gathered into cbl first and removed afterwards, because removing
                    ' from CBObjList while enumerating it would break the enumeration.
                    For Each dele In Global_Vars2.CBObjList
                        ' Every value in CBObjList is taken to be an objcb; any other kind fails
                        ' here and the outer Catch silently ends the whole call.
                        ocb = dele.Value
                        If ocb.PIName = PIorScriptName Then
                            If evType <> 0 Then
                                If ocb.evtype = evType Then cbl.Add(dele.Key, dele.Value)  ' event callbacks are removed only if they match event types.
                            Else
                                cbl.Add(dele.Key, dele.Value)
                            End If
                        Else  ' try script name
                            If ocb.Script.Trim.ToLower = PIorScriptName.Trim.ToLower Then
                                If evType <> 0 Then
                                    If ocb.evtype = evType Then cbl.Add(dele.Key, dele.Value)  ' event callbacks are removed only if they match event types.
                                Else
                                    cbl.Add(dele.Key, dele.Value)
                                End If

                            End If
                        End If
                    Next
                End If
            End If
            ' Each removal is tried separately so one failing key is logged without stopping the
            ' rest.
            For Each dele In cbl
                Try
                    Global_Vars2.CBObjList.Remove(dele.Key)
                Catch ex As Exception
                    WriteMon("Error", "In Remove callbacks, could not remove callback " & dele.Key.ToString & ", error: " & ex.Message)
                End Try
            Next

        Catch ex As Exception

        End Try

    End Sub 

    ''' <summary>
    ''' Returns a full path to an existing audio file, or "" after logging when none is found.
    ''' </summary>
    Public Function GetWaveFilePath(ByVal fname As String) As String

        Dim FName2 As String = ""

        fname = FixPath(fname)

        ' A name containing ":\" or "\\" or starting with "/" is treated as a full path and only
        ' checked for existence.
        If InStr(fname, ":\") <> 0 Or InStr(fname, "\\") <> 0 Or fname.StartsWith("/") Then
            'looks like fname contains a full path
            FName2 = fname
            If File.Exists(fname) = False Then
                WriteMon("Error", "Cannot find wave file: " & FName2)
                Return ""
            End If
        Else

            ' Relative names are tried in the executable folder, then in its wave, scripts and
            ' Media subfolders, so "bell.wav" in both wave and Media resolves to the wave copy.
            If File.Exists(FixPath(Scheduler.Global_Vars2.gExePath & "\") & fname) Then
                GetWaveFilePath = FixPath(Scheduler.Global_Vars2.gExePath & "\") & fname
                Exit Function
            End If

            FName2 = FixPath(Scheduler.Global_Vars2.gExePath & "\wave\" & fname)
            If File.Exists(FName2) = False Then
                FName2 = FixPath(Scheduler.Global_Vars2.gExePath & "\scripts\" & fname)
                If File.Exists(FName2) = False Then
                    FName2 = FixPath(Scheduler.Global_Vars2.gExePath & "\Media\" & fname)
                    If File.Exists(FName2) = False Then
                        FName2 = FixPath(Scheduler.Global_Vars2.gExePath & "\" & fname)
                        If File.Exists(FName2) = False Then
                            WriteMon("Error", "Cannot find audio file, tried Media, scripts, and wave folders: " & fname)
                            Return ""
                        End If
                    End If
                End If
            End If
        End If
        Return FName2
    End Function

    ''' <summary>
    ''' Runs a single FTP command over port 21 and returns a message: "" for a successful DEL or
    ''' RENAME, the listing for DIR, otherwise an error text or the FTP object's last message.
    ''' </summary>
    Public Function FTPFile(ByVal host As String, ByVal username As String, ByVal password As String, ByVal command As String, ByVal Path As String, ByVal local_file As String, ByVal remote_file As String) As String
        ' commands are: RENAME, DIR, GET, PUT, DEL
        ' Return messages are strings that have a hint of the type of error and also the FTP error.
        Dim com As String = ""
        Dim fc As clsFTP = Nothing
        Dim errStr As String = ""
        If String.IsNullOrEmpty(command) Then
            Return "No command given"
        Else
            ' Only the part of command that MidString extracts is compared, without regard to
            ' case, against the command names below.
            com = MidString(command, 1, " ")
            If com = "" Then
                Return "No command given"
            End If
        End If

        Try
            fc = New clsFTP(host, Path, username, password, 21)

            ' A failed login skips all commands and falls to the end, where fc.MessageString
            ' becomes the result.
            If fc.Login() Then
                If Path <> "" Then
                    ' change to the sub-directory if any
                    If Not fc.ChangeDirectory(Path) Then
                        fc.CloseConnection()
                        Return "ERROR: Unable to change to directory: " & Path & " " & fc.MessageString
                    End If
                End If
                Select Case UCase(com)
                    Case "DIR"
                        Try
                            ' The remote listing is joined into one string with one entry per
                            ' CRLF-separated line.
                            Dim dirList As String = Join(fc.GetFileList("*"), vbCrLf)
                            fc.CloseConnection()
                            Return dirList
                        Catch
                            Dim msg As String = "DIR ERROR: Unable to get directory: " & fc.MessageString
                            fc.CloseConnection()
                            Return msg
                        End Try
                    Case "DEL"
                        If fc.DeleteFile(remote_file) Then
                            fc.CloseConnection()
                            Return "" ' no error
                        Else
                            Dim msg As String = "DEL ERROR: Unable to delete file: " & fc.MessageString
                            fc.CloseConnection()
                            Return msg
                        End If
                    Case "RENAME"
                        If fc.RenameFile(local_file, remote_file) Then
                            fc.CloseConnection()
                            Return "" ' no error
                        Else
                            Dim msg As String = "RENAME ERROR: Unable to rename file " & local_file & " : " & fc.MessageString
                            fc.CloseConnection()
                            Return msg
                        End If
                    Case "PUT"
                        Try
                            fc.SetBinaryMode(True)
                        Catch ex As Exception
                            Return "PUT (1) ERROR: " & ex.Message
                        End Try
                        ' With no remote name the upload uses the single-argument form; otherwise
                        ' the file is sent under remote_file.
                        If remote_file = "" Then
                            'two vars: local_file,remote_file
                            ' required:  a string local file path (remote is allowed)
                            Try
                                fc.UploadFile(local_file)
                            Catch ex As Exception
                                Return "PUT (2) ERROR: " & ex.Message
                            End Try
                        Else
                            'required:  a string local file, string remote file path
                            Try
                                fc.UploadFile(local_file, remote_file)
                            Catch ex As Exception
                                Return "PUT (3) ERROR: " & ex.Message
                            End Try
                        End If
                    Case "GET"
                        Try
                            ' A failure to switch to binary mode is ignored for GET, whereas PUT
                            ' returns an error for it.
                            fc.SetBinaryMode(True)
                        Catch
                        End Try
                        'required:  a string remote file path, string local file path
                        Try
                            fc.DownloadFile(remote_file, local_file)
                        Catch ex As Exception
                            Return "GET ERROR: " & ex.Message
                        End Try
                End Select
            End If
        Catch ex As Exception
            ' Errors outside the per-command handlers, including from the constructor and Login,
            ' are logged and turned into the returned message.
            WriteMon("Error", "FTP Error(" & Erl.ToString & "): " & ex.Message)
            errStr = "Error: FTP(" & Erl.ToString & "): " & ex.Message
        Finally
            ' Finally runs on every exit, including the Return statements inside the cases, and
            ' closes the connection only while fc.flag_bool is set.
            If fc IsNot Nothing AndAlso fc.flag_bool Then
                fc.CloseConnection()
            End If
        End Try
        ' A successful PUT or GET, and an unrecognised command, end here, so the caller receives
        ' whatever fc.MessageString last held rather than an empty string.
        If String.IsNullOrEmpty(errStr) AndAlso fc IsNot Nothing Then
            Return fc.MessageString
        Else
            Return errStr
        End If
    End Function
End Module
End Namespace
