Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI.Interop
Imports HomeSeerAPI
Imports System.Management
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports HomeSeer.DeviceFilterCore.Filtering

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' Returns a formatted string for suitable for displaying the available codes on the device
    ''' </summary>
    ''' <param name="Codes">The boolean array holding the codes</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CodesAvailableFormat(ByRef Codes(,) As Boolean) As String
        If Codes Is Nothing Then Return "Error, Codes passed to the format function were NOTHING"
        If UBound(Codes, 1) < Scheduler.Classes.Device_Constants.dv_Letter_MAX Then Return "Error, the letter code index to the codes array passed to the format function was < " & Scheduler.Classes.Device_Constants.dv_Letter_MAX
        If UBound(Codes, 2) < Scheduler.Classes.Device_Constants.dv_Unit_MAX Then Return "Error, the device code index to the codes array passed to the format function was < " & Scheduler.Classes.Device_Constants.dv_Unit_MAX.ToString
        Dim temp As New StringBuilder
        Dim CodeLength As Integer = 0
        Dim c As Integer = 0
        Dim first As Boolean = False

        Dim ranges As Integer = 0
        Dim RangeStart As Boolean = True
        Dim lastCode As Integer = 1

        ' Letters and codes are always walked up to 26 and 999 whatever the constants checked
        ' above say, so the array must reach at least both of those bounds.
        For x = 1 To 26
            lastCode = 1
            CodeLength = 0
            first = True
            ranges = 1

            ' Chr(x + 64) maps 1..26 to A..Z; for example, 3 gives "C".
            temp.Append("<b>" & Chr(x + 64) & "</b>")
            temp.Append(AddNBSP(4))

            For c = 1 To 999
                '## Display letters on new lines
                If c = 1 Then
                    first = True
                End If

                If c = 999 Then
                    first = True
                    '## Allow code 999 (#MODERef) to start on a new line so the comma separator from code 888 (#USERRef) doesn't appear broken to the end-user
                    If Codes(x, c) = True AndAlso CodeLength > 0 Then
                        If RangeStart And lastCode <> ranges Then temp.Append("-" & ranges.ToString)
                        RangeStart = False
                        temp.Append("<br>" & vbCrLf & AddNBSP(4))
                        CodeLength = 0
                    End If
                End If

                If Codes(x, c) = True Then
                    If first = True Then
                        If Codes(x, c) = True And c <> 1 Then
                            ' The end of a contiguous run is written when the next run begins
                            ' (code 999 and the end of the letter also close it): a dash and the
                            ' previous run's last code, held in ranges, go out before the comma
                            ' and the new code.
                            If RangeStart And lastCode = ranges Then
                                RangeStart = False
                            End If

                            If RangeStart Then
                                '## If this is the first code, do not print a comma, just show it with a dash between it and the largest
                                temp.Append("-")
                                CodeLength += 1
                                RangeStart = False
                            End If

                            If c <> 999 AndAlso lastCode <> ranges Then
                                temp.Append(ranges.ToString)
                                CodeLength += ranges.ToString.Length

                            End If
                        End If

                        ' CodeLength is 0 only before the first item of a letter, so that item gets
                        ' no leading comma; code 999 is also kept free of a comma here.
                        ' lastCode holds the first code of the current item.
                        If CodeLength > 0 AndAlso c <> 999 Then
                            temp.Append("," & AddNBSP(1))
                            CodeLength += 2
                            lastCode = c
                        Else
                            lastCode = c
                        End If

                        '## If this code series becomes too long, wrap lines 
                        If CodeLength > 100 Then
                            ' After more than 100 counted characters for this letter, the next
                            ' item starts a new line indented by four spaces. CodeLength counts
                            ' visible text, so ", " adds 2 even though its HTML is longer.
                            temp.Append("<br>" & vbCrLf & AddNBSP(4))
                            CodeLength = 0
                        End If

                        '## Display these codes
                        temp.Append(c.ToString)
                        CodeLength += c.ToString.Length

                        If c <> 999 Then RangeStart = True


                        ranges = c
                        first = False
                    Else
                        ' Inside a run only the latest set code is kept; it becomes the range end
                        ' written when the run closes.
                        ranges = c
                    End If
                Else
                    first = True
                End If

                ' Forces the next set code to be treated as a new item, so the wrap check above
                ' gets a chance to run.
                If CodeLength > 100 Then first = True
            Next
            If RangeStart And lastCode <> ranges Then temp.Append("-" & ranges.ToString)
            temp.Append("<br>" & vbCrLf)
            '## Display letters on new lines
        Next x

        Return temp.ToString
    End Function

    ''' <summary>
    ''' Dumps information to the monitor log of all running HomeSeer Processes
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DumpProcesses(Optional ByVal ReturnString As Boolean = False) As String()
        Dim i As Integer
        Dim x As Integer
        Dim sInfo As String = ""
        Dim p As System.Diagnostics.Process = Nothing
        Dim myPT As System.Diagnostics.ProcessThread
        Dim cic As Integer
        Dim myPM As System.Diagnostics.ProcessModule
        Dim myTH As Threading.Thread
        '## Additional variables to dump all managed threads
        Dim final_managedThreadCollection As New Collections.SortedList
        '## This includes threads that have been created and may not have started yet, or are scheduled to start soon.
        Dim myFinalThread As Threading.Thread = Nothing
        Dim myPMC As ProcessModuleCollection

        Dim data As New List(Of String)

        Try
            '## Get information about all running threads up front
            '## Here we collect all running threads so we can display a complete list of running processes later.

            '## Collect all running managed threads first.

            myFinalThread = gPISC_Ref.StartThread

            ' SortedList keys by thread name. A duplicate name or an unset (Nothing) name makes
            ' Add throw, and the catch below then skips every thread after it. The dump is ordered
            ' by name, not by start.
            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            myFinalThread = HTTPServerThread

            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            myFinalThread = Scheduler.Trigger.SchedulerThread

            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            myFinalThread = gSendEmail.gSendMailThread

            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            myFinalThread = gLogThread

            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            myFinalThread = gPOPMail.PopThread

            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            myFinalThread = gExecThread

            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            myFinalThread = ThreadCheckThread

            If myFinalThread IsNot Nothing Then final_managedThreadCollection.Add(myFinalThread.Name(), myFinalThread)

            i = 0
            ' The lock is held for the whole walk, so the count and the indexes read stay
            ' consistent with each other.
            SyncLock gEventThreadsLock
                While i < gEventThreads.Count()
                    myTH = gEventThreads.GetByIndex(i)
                    If myTH IsNot Nothing Then final_managedThreadCollection.Add(myTH.Name(), myTH)
                    i += 1
                End While
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "DumpProcesses thread collection error " & ex.Message)
        End Try

        '## Start dumping all processes.
        Dim AllProcessCollection() As Diagnostics.Process = Process.GetProcesses

        If Not ReturnString Then WriteMon("---------", "Dumping HOMESEER process information.....")

        If UBound(AllProcessCollection) > 0 Then
            For x = 0 To UBound(AllProcessCollection)
                Try
                    sInfo = "Process ID:" & AllProcessCollection(x).Id.ToString
                    sInfo &= ", Name:" & AllProcessCollection(x).ProcessName
                    sInfo &= ", BPri:" & AllProcessCollection(x).BasePriority.ToString
                    sInfo &= ", PCls:" & AllProcessCollection(x).PriorityClass.ToString
                    sInfo &= ", Title:" & AllProcessCollection(x).MainWindowTitle
                    sInfo &= ", NP/P Mem:" & AllProcessCollection(x).NonpagedSystemMemorySize64.ToString & "/" & AllProcessCollection(x).PagedSystemMemorySize64.ToString
                    sInfo &= ", Resp:" & AllProcessCollection(x).Responding.ToString
                    sInfo &= ", Start:" & FormatDateTime(AllProcessCollection(x).StartTime, DateFormat.GeneralDate) '### Fix a time dumping issue.
                    sInfo &= ", TCount:" & AllProcessCollection(x).Threads.Count.ToString
                    sInfo &= ", TPTime(s):" & AllProcessCollection(x).TotalProcessorTime.TotalSeconds.ToString

                    ' Details are built for every process, but only processes named HOMESEER are
                    ' reported. p ends as the last such process found.
                    If AllProcessCollection(x).ProcessName.Trim.ToUpper = "HOMESEER" Then
                        If ReturnString Then
                            ' "hh" is a 12-hour clock with no AM/PM marker, and "ffff" gives four
                            ' fractional digits. For example, 14:05:09.1234 shows as
                            ' 02:05:09:1234.
                            data.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "Process" & vbTab & sInfo)
                        Else
                            WriteMon("Process", sInfo)
                        End If
                        p = AllProcessCollection(x)
                    End If
                Catch ex As Exception When Err.Number <> 5
                    ' Errors with Err.Number 5 are dropped silently by the second filter. Any
                    ' other failure is logged, and the loop moves on to the next process.
                    WriteMon("Process", "Error " & Err.Number & ", " & ex.Message)
                Catch ex As Exception When Err.Number = 5
                End Try
            Next x
        End If

        Try
            '> Dump all process modules
            If Not ReturnString Then WriteMon("---------", "Dumping HOMESEER process MODULES.....")

            ' If no HOMESEER process was found, p is Nothing. This section and the next then end
            ' silently in their catch blocks.
            myPMC = p.Modules

            For Each myPM In myPMC
                ' Only modules whose path contains HSPI_ are listed.
                If InStr(myPM.FileName.ToUpper, "HSPI_") > 0 Then
                    If ReturnString Then
                        data.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "PModule" & vbTab & myPM.ModuleName & ", " & myPM.ModuleMemorySize.ToString & ", " & myPM.FileName)
                    Else
                        WriteMon("PModule", myPM.ModuleName & ", " & myPM.ModuleMemorySize.ToString & ", " & myPM.FileName)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        Try
            '> Dump unmanaged processing threads
            If Not ReturnString Then WriteMon("---------", "Dumping HOMESEER process UNMANAGED THREADS.....")

            '> Unmanaged processing threads..
            If p.Threads.Count > 0 Then
                ' A For bound is evaluated once on entry, so reusing cic for the container count
                ' below does not change how many threads are walked.
                cic = p.Threads.Count - 1
                For i = 0 To cic
                    myPT = p.Threads.Item(i)
                    If Not myPT Is Nothing Then

                        sInfo = "ID="
                        sInfo &= myPT.Id.ToString
                        sInfo &= ", PRI="
                        sInfo &= myPT.PriorityLevel.ToString
                        sInfo &= ", ProcTime TotalSec="
                        sInfo &= myPT.TotalProcessorTime.TotalSeconds.ToString
                        sInfo &= ", Started="
                        sInfo &= myPT.StartTime.ToString
                        sInfo &= ", State="
                        sInfo &= myPT.ThreadState.ToString

                        If ReturnString Then
                            data.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "ProcThread" & vbTab & sInfo)
                        Else
                            WriteMon("ProcThread", sInfo)
                        End If

                        Try
                            ' A ProcessThread normally has no Site, so the catch turns that case
                            ' into an empty string and nothing is printed.
                            sInfo = myPT.Site.Name
                        Catch ex As Exception
                            sInfo = ""
                        End Try
                        If sInfo.Trim.Length > 0 Then
                            If ReturnString Then
                                data.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "ProcThread" & vbTab & "---- Site=" & sInfo)
                            Else
                                WriteMon("ProcThread", "---- Site=" & sInfo)
                            End If
                        End If

                        Try
                            If myPT.Container.Components.Count > 0 Then
                                cic = myPT.Container.Components.Count - 1
                                For x = 0 To cic
                                    Try
                                        sInfo = myPT.Container.Components.Item(x).Site.Name
                                    Catch ex As Exception
                                        sInfo = ""
                                    End Try
                                    If sInfo.Trim.Length > 0 Then
                                        If ReturnString Then
                                            data.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "ProcThread" & vbTab & "-------- Container " & x.ToString & ":=" & sInfo)
                                        Else
                                            WriteMon("ProcThread", "-------- Container " & x.ToString & ":=" & sInfo)
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        Try
            If Not ReturnString Then WriteMon("---------", "Dumping all managed threads (alive or recently finished).....")

            i = 0

            While i < final_managedThreadCollection.Count()
                Try
                    myFinalThread = final_managedThreadCollection.GetByIndex(i)
                Catch ex As Exception

                End Try

                ' The index advances before printing, so a failing entry cannot stall the loop. If
                ' GetByIndex failed, the previous thread is printed again.
                i += 1

                Try
                    If Not myFinalThread Is Nothing Then
                        sInfo = myFinalThread.Name()
                        If ReturnString Then
                            data.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "Managed Thread" & vbTab & sInfo & ", MTID=" & myFinalThread.ManagedThreadId.ToString() & ", State=" & myFinalThread.ThreadState.ToString())
                        Else
                            WriteMon("Managed Thread", sInfo & ", MTID=" & myFinalThread.ManagedThreadId.ToString() & ", State=" & myFinalThread.ThreadState.ToString())
                        End If
                    End If
                Catch ex As Exception

                End Try
            End While

            If Not ReturnString Then WriteMon("---------", "Dumping all managed threads (no longer alive).....")
        Catch ex As Exception
            WriteMon("Error", "Reporting of all threads error " & ex.Message)
        End Try

        For Each proc As Diagnostics.Process In AllProcessCollection
            proc.Dispose()
        Next

        If ReturnString Then
            ' Lines are returned only in string mode. Otherwise everything went to the monitor log
            ' and the result is Nothing.
            DumpProcesses = data.ToArray()
        Else
            DumpProcesses = Nothing
        End If
    End Function

    Public Function KillUnmanagedProcessByID(ByVal iProcID As Integer) As Boolean
        Dim x As Integer
        Dim p() As Diagnostics.Process
        '> Delete certain HSPI unmanaged processes before running an update.

        Try
            p = Process.GetProcesses

            If UBound(p) > 0 Then
                For x = 0 To UBound(p)
                    Try
                        If p(x).Id = iProcID Then
                            If Not p(x).HasExited Then
                                Console.WriteLine("Killing process...")
                                ' Kill does not wait for the process to end. True means only that
                                ' a running process with this ID was found and Kill was called;
                                ' not found, already exited or any exception gives False.
                                p(x).Kill()
                                p(x).Dispose()
                                Return True
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If

        Catch ex As Exception

        End Try

        Return False
    End Function

    Public Sub KillUnmanagedProcess(ByVal sProcName As String, Optional ByVal WaitMS As Integer = 0, Optional ByVal ID As Integer = 0)
        Dim x As Integer
        Dim p() As Diagnostics.Process
        '> Delete certain HSPI unmanaged processes before running an update.

        Try
            p = Process.GetProcesses
            sProcName = sProcName.ToUpper
            ' ProcessName carries no extension, so ".EXE" is stripped from the name before
            ' comparing. Every process with a matching name is handled.
            sProcName = sProcName.Replace(".EXE", "")

            If UBound(p) > 0 Then
                For x = 0 To UBound(p)
                    Try
                        If p(x).ProcessName.Trim.ToUpper = sProcName.Trim.ToUpper Then
                            ' Gives the process up to WaitMS milliseconds to exit by itself before
                            ' it is killed.
                            If WaitMS > 0 Then p(x).WaitForExit(WaitMS)
                            If Not p(x).HasExited Then
                                Console.WriteLine("Killing process...")
                                p(x).Kill()
                                p(x).Dispose()
                            End If
                        End If
                    Catch ex As Exception When Err.Number <> 5
                        '>If there was no process associated with p(x) then the compiler will throw an
                        '>'Access Denied' exception, so catch it and complete the call.
                    Catch ex As Exception When Err.Number = 5
                    End Try
                Next x
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Return the count of non null device kids that this master device has
    ''' </summary>
    ''' <param name="DV"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Kid_Count(ByRef DV As DeviceClass) As Integer
        If DV Is Nothing Then Return 0

        Kid_Count = 0
        Dim nDV As DeviceClass = Nothing

        If DV.HSAssociatedDevices Is Nothing Then Return 0
        If DV.HSAssociatedDevices.Count < 1 Then Return 0

        ' Counts only associated refs of 1 or more that resolve to a device under the key "K" &
        ' ref. A failed lookup counts as absent.
        For Each RefNum As Integer In DV.HSAssociatedDevices
            If RefNum >= 1 Then
                nDV = Nothing
                Try
                    nDV = DirectCast(DeviceListSync("K" & RefNum.ToString), DeviceClass)
                Catch ex As Exception
                    nDV = Nothing
                End Try
                If nDV IsNot Nothing Then Kid_Count += 1
            End If
        Next

    End Function

    Public Sub KillPluginProcesses()

        Dim allProcesses() As Diagnostics.Process
        Dim ProcessCount As Integer
        ' The file list is read outside the Try, so a missing or unreadable gExePath throws to the
        ' caller.
        Dim PluginExecutables As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(gExePath, FileIO.SearchOption.SearchTopLevelOnly, "*.exe")

        Try
            allProcesses = Process.GetProcesses

            If UBound(allProcesses) > 0 Then
                For ProcessCount = 0 To UBound(allProcesses)
                    Try
                        ' A process is ended only when its name starts with HSPI_ or HSPI# and an
                        ' .exe of that name sits in the top level of gExePath.
                        If allProcesses(ProcessCount).ProcessName.Length > 5 AndAlso (allProcesses(ProcessCount).ProcessName.Trim.ToUpper.StartsWith("HSPI_") Or allProcesses(ProcessCount).ProcessName.Trim.ToUpper.StartsWith("HSPI#")) Then
                            For Each PluginEXE As String In PluginExecutables
                                If PluginEXE.ToLower.Contains(allProcesses(ProcessCount).ProcessName.ToLower + ".exe") Then
                                    WriteMon("System", "Ending plug-in process " & allProcesses(ProcessCount).ProcessName)
                                    allProcesses(ProcessCount).Kill()
                                    allProcesses(ProcessCount).Dispose()
                                End If
                            Next
                        End If
                    Catch ex As Exception When Err.Number <> 5
                        '>If there was no process associated with p(x) then the compiler will throw an
                        '>'Access Denied' exception, so catch it and complete the call.
                    Catch ex As Exception When Err.Number = 5
                    End Try
                Next ProcessCount
            End If

        Catch ex As Exception
        End Try
    End Sub

    Public Sub InstallVR()
        ' Runs the Virtual Remote Installer
        LaunchApp(gExePath & "\installvr.exe", "", , ProcessPriorityClass.Normal)
    End Sub

    ''' <summary>
    ''' Simple check to see if an email address passed in is in a valid form.
    ''' </summary>
    ''' <param name="eAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ValidEmailAddress(ByRef eAddress As String) As Boolean
        Dim pattern As [String]

        '## If the form value is Nothing then exit
        If eAddress Is Nothing Then Return False
        '## If the form value length is Nothing then exit
        If String.IsNullOrEmpty(eAddress) Then Return False
        '## If the form value is Nothing after trimming the string then exit
        If String.IsNullOrEmpty(eAddress.Trim) Then Return False

        '## verify regex... [a-zA-Z]{2,9} means 2-9 acceptable characters for the TLD
        pattern = "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$"

        ' The untrimmed value is matched, so leading or trailing spaces make it fail the anchored
        ' pattern.
        If Regex.IsMatch(eAddress, pattern) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Makes sure that a RegEx pattern is valid before saving it
    ''' </summary>
    ''' <param name="Pattern">The regular expression to evaluate for validity</param>
    ''' <returns></returns>
    ''' <remarks>If pattern is invalid, False is returned. </remarks>
    Friend Function RegExPatternValid(ByRef Pattern As String) As Boolean
        If Pattern Is Nothing Then Return False
        If String.IsNullOrEmpty(Pattern) Then Return False
        If String.IsNullOrEmpty(Pattern.Trim) Then Return False

        Try
            ' Force compilation so syntax errors are found, not by the 
            ' hs object evaluating the pattern, but before it is saved in HS
            Dim re As New RegexCompilationInfo(Pattern, _
                    RegexOptions.Compiled, "RegExTest", "HomeSeer.Scheduler.Events.RegExTest", False)
            ' Array of RegexCompilationInfo
            Dim rci() As RegexCompilationInfo = {re}
            ' The assembly name is built once and then reused by every later call through the
            ' module-level field.
            If assemName Is Nothing Then assemName = New AssemblyName("HomeSeerRegexLib, Version=1.0.0.1001, Culture=neutral, PublicKeyToken=null")
            ' Compile the regular expression
            Regex.CompileToAssembly(rci, assemName)
        Catch ex As ArgumentException
            Return False
        Catch ex As Exception
            ' Any failure, including one while building the assembly rather than in the pattern
            ' itself, reports the pattern as invalid.
            Return False
        End Try
        Return True
    End Function


    Public Function DeviceIsVirtual(ByRef dv As DeviceClass) As Boolean
        DeviceIsVirtual = False
        If dv Is Nothing Then Return False
        ' The result is the inverse of DeviceIsIO: False for Nothing or for an IO device, and True
        ' otherwise.
        DeviceIsVirtual = DeviceIsIO(dv)
        If DeviceIsVirtual Then Return Not DeviceIsVirtual
        Return True
    End Function

    ''' <summary>
    ''' Returns if logging is blocked on this device
    ''' </summary>
    ''' <param name="ref">The device ref</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function OKToLog(ByVal ref As Integer) As Boolean
        ' Logging is allowed by default. False is returned only when a device is found and carries
        ' the NO_LOG flag. An empty list, a ref below 1, a missing device or any error all give
        ' True.
        If DeviceListSync.Count = 0 Then Return True
        If ref < 1 Then Return True 'Must be virtual.. assume this context has determined this info
        Dim ThisDevice As DeviceClass = Nothing
        Try
            ThisDevice = CType(DeviceListSync("K" & ref.ToString), DeviceClass)
            If ThisDevice Is Nothing Then Return True
            If ThisDevice.dvMISC_Check(Enums.dvMISC.NO_LOG) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns if logging is blocked on this device
    ''' </summary>
    ''' <param name="dv">The device object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function OKToLog(ByRef dv As DeviceClass) As Boolean
        If DeviceListSync.Count = 0 Then Return True
        If dv Is Nothing Then Return True
        Try
            If dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' Unlike the ref overload, this one writes the error to the monitor log before
            ' allowing logging.
            WriteMon("Error", "OKToLog error, " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds out what application is associated with opening an HTML file. This is then used to
    ''' launch the HTML App in a CPL window... since if there is a problem with IE and COM, it is 
    ''' always best to use an application you don't know than bounce off the IE one.  This ensures
    ''' that some other browser will be used.... as long as one is configured/set up on the host machine.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetDefaultBrowser()
        Dim tempDir As String = ""
        Dim Ret As Integer

        ' Any error skips to the next statement, so a failed lookup falls through to the result
        ' check below.
        On Error Resume Next

        ' FindExecutable writes the path into the string it is given, so space is reserved first
        ' and trimmed afterwards.
        gBrowserExec = Space(255)

        ' The lookup goes through this .htm file's association, so the file has to exist for it to
        ' succeed.
        Ret = FindExecutable(gExePath & "\html\tail.htm", tempDir, gBrowserExec)
        gBrowserExec = gBrowserExec.Trim

        ' FindExecutable signals success with a value above 32. Values of 32 or below are error
        ' codes.
        If Ret <= 32 Or IsNothing(gBrowserExec) Then
            WriteMon("System", "Could not find associated Browser")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when EventManager is missing, when the group lookup fails, or when
    ''' processing the group throws, so callers must handle Nothing.
    ''' </summary>
    Friend Function Event_Group_Info_Real(ByVal GroupRef As Integer) As HomeSeer.PluginSdk.Events.EventGroupData
        Dim g As EventGroup = Nothing

        'EventManager can be Nothing when running on a Pi platform with multiple plugins that access the EventGroupInfo API function
        If EventManager Is Nothing Then Return Nothing

        Try
            g = EventManager.GetEvGroup(GroupRef)
        Catch ex As Exception
            g = Nothing
        End Try
        If g Is Nothing Then Return Nothing
        Dim ed As HomeSeer.PluginSdk.Events.EventGroupData = Nothing
        Try
            ed = Event_Group_Process(g)
        Catch ex As Exception
            ed = Nothing
        End Try
        Return ed
    End Function
End Module
End Namespace
