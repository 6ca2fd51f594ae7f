Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections.Generic
Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports ZenmeTo.NotificationManager
Imports System.Runtime.InteropServices
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HSCF
Imports HSCF.Communication.ScsServices.Service
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.PluginUtil

Namespace SyvoNia
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsHSPI
    Inherits ScsService
    Implements HomeSeerAPI.IAppCallbackAPI

    Private Const PLUGIN_CHECK_INTERVAL As Double = 30000
    ''' <summary>
    ''' Catalogue of installed plug-ins built by FindInterfaces, keyed "PluginName:InstanceName"
    ''' with an empty instance for the base entry: plug-in Foo appears as "Foo:" and a saved
    ''' instance Kitchen as "Foo:Kitchen". Start, shutdown, kill and licence code reads file names,
    ''' IDs and access levels from here, and an entry's LastError carries start failures to
    ''' InterfaceStatus. Indexing a missing key of a SortedList returns Nothing instead of throwing,
    ''' which the lookups below rely on.
    ''' </summary>
    Public TifList As New SortedList
    ''' <summary>
    ''' Number of HSPI_*.exe files plus saved extra instances, set by FindInterfacesCount and reset
    ''' to 0 if counting throws.
    ''' </summary>
    Public gIFCount As Integer
    Public ScriptLicList As New SortedList
    Private gShutDownIOtmr_Name As String
    Public allpi As SortedList
    ''' <summary>
    ''' True while InitIOPlugins runs. CheckInterfaces still completes pending starts during that
    ''' time but skips its health pass, so it does not restart plug-ins while InitIOPlugins is
    ''' removing or starting them.
    ''' </summary>
    Public InitializingPlugins As Boolean
    Private PluginClassLoaded As Boolean
    ''' <summary>
    ''' Thread created by StartCheckTimer; it runs CheckInterfacesTH until gInShutDown is set.
    ''' </summary>
    Private CheckInterfacesThread As Thread
    ''' <summary>
    ''' Set by AddExePlugin when a plug-in connects, so the check thread runs CheckInterfaces on its
    ''' next 200 ms tick instead of waiting out the 30 second interval. The thread clears it before
    ''' each run.
    ''' </summary>
    Private ForceCheck As Boolean
    ''' <summary>
    ''' Re-entry guard for CheckInterfaces, which is called both from the check thread and directly;
    ''' a call that finds it set returns at once.
    ''' </summary>
    Private CheckInterfacesBusy As Boolean

    ''' <summary>
    ''' Returns the first TifList entry whose PluginName equals plugname exactly, case included,
    ''' scanning gHSPI's TifList in key order. The base entry "Foo:" sorts before instance entries
    ''' such as "Foo:Kitchen", so the base entry wins when it exists. An exception during the scan
    ''' gives Nothing, the same as no match.
    ''' </summary>
    Public Function GetCLSPluginByName(ByVal plugname As String) As Classes.clsPlugInfo
        Try
            Dim cls As Classes.clsPlugInfo = Nothing
            For i As Integer = 0 To gHSPI.TifList.Count - 1
                cls = gHSPI.TifList.GetByIndex(i)
                If cls.PluginName = plugname Then
                    Return cls
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a catalogue entry by executable name ignoring case, so "hspi_foo.exe" finds an
    ''' entry whose FileName is "HSPI_Foo.exe". Instance entries share their base entry's FileName,
    ''' so the first match in key order is returned. Exceptions give Nothing.
    ''' </summary>
    Public Function GetCLSPluginByEXEName(ByVal exe As String) As Classes.clsPlugInfo
        Try
            Dim cls As Classes.clsPlugInfo = Nothing
            For i As Integer = 0 To gHSPI.TifList.Count - 1
                cls = gHSPI.TifList.GetByIndex(i)
                If cls.FileName.ToLower = exe.ToLower Then
                    Return cls
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a catalogue entry by plug-in ID, comparing case-insensitively and returning the first
    ''' match in key order. Any exception during the scan ends the search with Nothing.
    ''' </summary>
    Public Function GetCLSPlugin(ByVal id As String) As Classes.clsPlugInfo
        Try
            Dim cls As Classes.clsPlugInfo = Nothing
            For i As Integer = 0 To gHSPI.TifList.Count - 1
                cls = gHSPI.TifList.GetByIndex(i)
                If cls.ID.ToLower = id.ToLower Then
                    Return cls
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Function GetCLSPlugin(ByVal id As String, ByVal version As String, ByVal Name As String, ByVal ignore_ver As Boolean) As Classes.clsPlugInfo
        Dim ok As Boolean
        Try
            Dim cls As Classes.clsPlugInfo = Nothing
            For i As Integer = 0 To gHSPI.TifList.Count - 1
                cls = gHSPI.TifList.GetByIndex(i)
                ok = False
                If id = "" And cls.PluginName = Name Then
                    ok = True
                ElseIf id <> "" AndAlso cls.ID = id Then
                    ok = True
                End If
                If ok Then
                    If ignore_ver Then
                        Return cls
                    Else
                        If cls.PlugVersion = version Then
                            Return cls
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the slot index rather than the holder, so AddExePlugin can overwrite that slot in
    ''' place. Name and instance are compared after trimming and lower-casing, so " Foo " matches
    ''' "foo". No match or an exception gives -1.
    ''' </summary>
    Public Function IOobjsPendingGetIndex(ByVal name As String, ByVal instance As String) As Integer 'For Multiple Instances In One EXE we can have a duplicat Pluginnams, do not use GetPluginHolder here!
        Try
            For i = 0 To PluginUtil.IOobjsPending.Count - 1
                Dim Ph As AbstractPluginHolder = PluginUtil.IOobjsPending(i)
                If Ph IsNot Nothing Then
                    If Ph.PluginName.Trim.ToLower = name.Trim.ToLower And Ph.InstanceName.Trim.ToLower = instance.Trim.ToLower Then Return i
                End If
            Next
        Catch
            Return -1
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Clears the first matching pending slot by setting it to Nothing instead of removing it. This
    ''' keeps indexes used by loops such as CheckInterfaces' pending pass valid, so every reader of
    ''' IOobjsPending has to skip Nothing entries. Errors are ignored.
    ''' </summary>
    Public Sub IOobjsPendingRemove(ByVal name As String, ByVal instance As String)  'For Multiple Instances In One EXE we can have a duplicat Pluginnams, do not use GetPluginHolder here!
        Try
            For i = 0 To PluginUtil.IOobjsPending.Count - 1
                Dim Ph As AbstractPluginHolder = PluginUtil.IOobjsPending(i)
                If Ph IsNot Nothing Then
                    If Ph.PluginName.Trim.ToLower = name.Trim.ToLower And Ph.InstanceName.Trim.ToLower = instance.Trim.ToLower Then
                        PluginUtil.IOobjsPending(i) = Nothing
                        Return
                    End If
                End If
            Next
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Counts the non-Nothing slots of IOobjsPending. Finished slots are nulled rather than
    ''' removed, so this is the number of starts still in progress. InitIO polls it to know when the
    ''' queued starts have been handled; an exception gives 0, which ends that wait.
    ''' </summary>
    Public Function IOobjsPendingCount() As Integer
        Try
            Dim k As Integer
            For i = 0 To PluginUtil.IOobjsPending.Count - 1
                If PluginUtil.IOobjsPending(i) IsNot Nothing Then k += 1
            Next
            Return k
        Catch
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Points the two shared setting stores at their ini sections: pluginSetting for the plug-ins
    ''' to load and pluginSettingInstances for extra instances. FindInterfaces, InitIOPlugins and
    ''' CheckInterfaces read them later through Load and PluginSetToLoad.
    ''' </summary>
    Public Sub New()
        PluginUtil.pluginSetting = New PluginUtil.clsPluginSetting()
        PluginUtil.pluginSetting.iniEntry = "io_interfaces"
        PluginUtil.pluginSettingInstances = New PluginUtil.clsPluginSetting()
        PluginUtil.pluginSettingInstances.iniEntry = "instance_interfaces"
    End Sub

    ''' <summary>
    ''' True when IOobjs holds the key "PlugName:InstanceName". Holders still waiting in
    ''' IOobjsPending are not counted as loaded.
    ''' </summary>
    Friend Function PluginIsLoaded(ByVal PlugName As String, ByVal InstanceName As String) As Boolean
        If PluginUtil.IOobjs.ContainsKey(PlugName + ":" + InstanceName) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Stops one plug-in and drops its web link, callbacks, speak-proxy registration and IOobjs
    ''' entry, but only once its executable is confirmed gone. The catalogue entry is taken out of
    ''' TifList first and put back if the process could not be stopped, so a failed shutdown leaves
    ''' the plug-in listed. An error from ShutdownIO or Disconnect marks the attempt as a problem
    ''' and skips the exit wait, which leads straight to restoring the entry.
    ''' </summary>
    Friend Sub ShutdownPluginAndDisable(ByVal PlugName As String, ByVal InstanceName As String)
        Dim cls As Classes.clsPlugInfo = Nothing
        Dim Problem As Boolean = False

        Try
            ' cls is kept because the entry is removed on the next line, yet it is still needed
            ' for the executable name and for re-adding the entry on failure.
            cls = TifList(PlugName + ":" + InstanceName)
            Try
                TifList.Remove(PlugName + ":" + InstanceName)
            Catch
            End Try
            Dim Ph As AbstractPluginHolder = GetPluginHolder(PlugName + ":" + InstanceName)
            If Ph IsNot Nothing Then
                Try
                    Ph.ShutdownIO()
                Catch ex1 As Exception
                    Problem = True
                    WriteMon("Warning", "Problem shutting down plugin Msg-A:" & PlugName & ":" & ex1.Message)
                End Try
                Try
                    Ph.client.Disconnect()
                Catch ex1 As Exception
                    Problem = True
                End Try
            End If
            ' Polls for up to 20 seconds for the executable to exit on its own; Problem stays True
            ' if it is still running when the time is up.
            If Not Problem Then
                Dim stopWatch As New Stopwatch()
                stopWatch.Start()
                Problem = True
                Do
                    If Not IsEXERunning(cls.FileName) Then
                        Problem = False
                        Exit Do
                    End If
                Loop Until stopWatch.ElapsedMilliseconds >= 20000
                ' If the executable outlived the wait, it is killed and checked once more, and
                ' only a confirmed exit clears Problem. When the wait ended with Problem True and
                ' FileName is empty, this step is skipped and the entry is restored.
                If Problem AndAlso cls.FileName <> "" Then
                    If IsEXERunning(cls.FileName) Then
                        KillUnmanagedProcess(cls.FileName)
                        If Not IsEXERunning(cls.FileName) Then
                            Problem = False
                        Else
                            Problem = True
                        End If
                    Else
                        Problem = False
                    End If
                End If
            End If
            ' Registrations are removed only on this path, so a plug-in that could not be stopped
            ' keeps its link and callbacks along with its restored catalogue entry.
            If Problem = False Then
                gWebServer.RemoveLink(PlugName, InstanceName)
                RemoveCallbacks(PlugName + ":" + InstanceName)
                UnRegisterProxySpeakPlug(PlugName, InstanceName)
                If PluginUtil.IOobjs.ContainsKey(PlugName + ":" + InstanceName) Then PluginUtil.IOobjs.Remove(PlugName + ":" + InstanceName)
            Else
                TifList.Add(PlugName + ":" + InstanceName, cls)
                WriteMon("Warning", "Problem shutting down plugin Msg-B:" & PlugName)
            End If
        Catch ex As Exception
            WriteMon("Warning", "Problem shutting down plugin " & PlugName & ":" & ex.Message & " Line:" & Err.Erl.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Removes an installed plug-in's files from the program folder: the executable and its .json
    ''' through DeletePluginEXE, the html\&lt;ID&gt; folder recursively when the plug-in has an ID,
    ''' and the .config file. Every failure is swallowed, and the text returned by DeletePluginEXE
    ''' is ignored here, so a partly removed plug-in raises no error.
    ''' </summary>
    Friend Sub UninstallPlugin(ByVal plug As Classes.clsPlugInfo)
        gHSPI.DeletePluginEXE(plug.FileName)
        If plug.ID <> "" Then
            Dim path2del As String = gExePath & "\html\" & plug.ID
            path2del = FixPath(path2del)

            If Directory.Exists(path2del) Then
                Try
                    Directory.Delete(path2del, True)
                Catch e As Exception

                End Try
            End If

        End If
        Dim cfg As String = FixPath(gExePath & "\" & plug.FileName & ".config")
        If File.Exists(cfg) Then
            Try
                File.Delete(cfg)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Deletes the executable and then its .json description. If the executable cannot be deleted,
    ''' it returns the exception message and leaves the .json in place. Otherwise it returns "",
    ''' even when deleting the .json fails.
    ''' </summary>
    Friend Function DeletePluginEXE(ByVal filename As String) As String
        Try
            File.Delete(FixPath(gExePath & "/" & filename))
        Catch ex As Exception
            Return ex.Message
        End Try
        Dim cfg As String = FixPath(gExePath & "/" & filename & ".json")
        If File.Exists(cfg) Then
            Try
                File.Delete(cfg)
            Catch ex As Exception
            End Try
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Brings the running plug-ins in line with the saved load list. With ShutdownMissing, the
    ''' first pass drops holders whose interface is gone and shuts down local plug-ins that are
    ''' loaded but no longer listed. The second pass starts, after a licence check, every listed
    ''' plug-in that is not loaded yet. IgnoreIfInited is passed through to InitIO.
    ''' </summary>
    Public Sub InitIOPlugins(ByVal IgnoreIfInited As Boolean, ByVal ShutdownMissing As Boolean)

        Dim li As List(Of PluginUtil.clsPluginSetting)
        Dim pi As String = ""
        Dim pilen As Integer
        Dim PlugInterface As AbstractPluginHolder
        Dim i1 As Integer
        Dim cls As Classes.clsPlugInfo
        Dim PLDevFound As Boolean
        Dim Port As String
        Dim ErrMsg As String

        ' Snapshot of the enabled plug-in and instance pairs; both passes compare against this one
        ' list.
        li = pluginSetting.Load("")
        InitializingPlugins = True
        Try
Retry1:
            If ShutdownMissing Then   'If ShutdownMissing is set then shut down any active intrfaces not really loaded for this app (even if clspiset has no entries!)
                ' With nothing loaded there is nothing to shut down, so Exit Try jumps straight to
                ' the start pass.
                If PluginUtil.IOobjs.Count < 1 Then Exit Try
                Dim lPluginHolder As AbstractPluginHolder
                Dim st As String = ""
                cls = New Classes.clsPlugInfo
                pilen = 1
                For i1 = 0 To PluginUtil.IOobjs.Count - 1
                    Try : lPluginHolder = PluginUtil.IOobjs.Values(i1) : Catch : lPluginHolder = Nothing : End Try
                    If lPluginHolder IsNot Nothing Then
                        ' A holder without an interface has lost its plug-in, so its registrations
                        ' and IOobjs entry are removed without calling into the plug-in.
                        If lPluginHolder.HasNoInterface Then
                            Try
                                gWebServer.UnRegisterLinks(lPluginHolder.PluginName, lPluginHolder.InstanceName)
                                gWebServer.UnRegisterHelpLinks(lPluginHolder.PluginName, lPluginHolder.InstanceName)
                                hsapplication.UnregisterPages(lPluginHolder.PluginName, lPluginHolder.InstanceName)
                                RemoveCallbacks(lPluginHolder.PluginName & ":" & lPluginHolder.InstanceName)
                            Catch ex As Exception
                                WriteMon("Error", "Attempting to remove plugin: " & st & " " & ex.Message)
                            End Try
                            Try
                                If PluginUtil.IOobjs.ContainsKey(lPluginHolder.PluginName & ":" & lPluginHolder.InstanceName) Then
                                    PluginUtil.IOobjs.Remove(lPluginHolder.PluginName & ":" & lPluginHolder.InstanceName)
                                End If
                            Catch ex As Exception
                                fDEBUG_PI_CALLS("Exception trying to remove plug-in:" & st & " from the IO objects collection: " & ex.Message)
                            End Try
                            ' IOobjs has just changed under the index loop, so the scan restarts
                            ' from the top through Retry1 instead of continuing with stale
                            ' indexes.
                            GoTo Retry1
                        Else
                            ' Only base entries, or plug-ins whose instances do not share one
                            ' executable, are handled here. Remote holders, which AddExePlugin
                            ' creates for plug-ins that connect without being set to load, are
                            ' left alone.
                            If lPluginHolder.InstanceName = "" OrElse Not lPluginHolder.SupportsMultipleInstancesSingleEXE Then
                                If Not lPluginHolder.IsRemotePlugin Then
                                    Try
                                        st = lPluginHolder.Name
                                        pi = lPluginHolder.InstanceName
                                        ' A name that clsPluginSetting.CheckName rejects, or a
                                        ' holder whose Name throws, is skipped rather than shut
                                        ' down.
                                        If Not clsPluginSetting.CheckName(st) Then Continue For
                                    Catch
                                        Continue For
                                    End Try
                                    PLDevFound = False
                                    If li.Count > 0 Then
                                        For i2 As Integer = 0 To li.Count - 1
                                            If li(i2).pluginName = st And li(i2).instanceName = pi Then
                                                PLDevFound = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' The loaded plug-in is missing from the saved list, so it is
                                    ' taken down. IsShuttingDown is a flag that CheckInterfaces'
                                    ' pending pass checks in order to skip a holder, and
                                    ' IOobjsPendingRemove cancels any start still queued for the
                                    ' same name and instance.
                                    If Not PLDevFound Then
                                        lPluginHolder.IsShuttingDown = True
                                        If Not PLDevFound Then
                                            Try
                                                gWebServer.UnRegisterLinks(st, pi)
                                                gWebServer.UnRegisterHelpLinks(st, pi)
                                                hsapplication.UnregisterPages(st, pi)
                                                RemoveCallbacks(st & ":" & pi)
                                                IOobjsPendingRemove(st, pi)
                                            Catch ex As Exception
                                                WriteMon("Error", "Attempting to remove plugin: " & st & " " & ex.Message)
                                            End Try
                                        End If
                                        Console.WriteLine("Shutting down Plug-In: " & lPluginHolder.PluginName)
                                        WriteMon("Plug-In", "Shutting down Plug-In: " & lPluginHolder.PluginName)
                                        Try
                                            fDEBUG_PI_CALLS("Calling ShutDownIO: " & st)

                                            ' An instance holder gets ShutdownIO and then a 3
                                            ' second pause; it is disconnected unless several
                                            ' instances share one executable. A base holder is
                                            ' disconnected after 5 seconds if ShutdownIO
                                            ' succeeded, or after 3 seconds if it threw. A further
                                            ' 3 second pause follows in both cases, before the
                                            ' executable check.
                                            If lPluginHolder.InstanceName <> "" Then
                                                Try
                                                    lPluginHolder.ShutdownIO()
                                                Catch

                                                End Try
                                                If Not lPluginHolder.SupportsMultipleInstancesSingleEXE Then
                                                    Try
                                                        lPluginHolder.client.Disconnect()
                                                    Catch
                                                    End Try
                                                End If
                                                Thread.Sleep(3000)
                                            Else
                                                Try
                                                    lPluginHolder.ShutdownIO()
                                                    Thread.Sleep(5000)
                                                Catch
                                                    Thread.Sleep(3000)
                                                End Try
                                                Try
                                                    lPluginHolder.client.Disconnect()
                                                Catch
                                                End Try
                                            End If
                                            Console.WriteLine("Plugin " & lPluginHolder.PluginName & " shut down, killing EXE...")
                                            Thread.Sleep(3000)
                                            Dim cls2 As clsPlugInfo = Nothing
                                            ' An executable still running after those pauses is
                                            ' killed, with 3000 passed to KillUnmanagedProcess.
                                            ' Executables of plug-ins flagged
                                            ' SupportsMultipleInstances are not killed.
                                            cls2 = TifList(lPluginHolder.PluginName & ":" & lPluginHolder.InstanceName)
                                            If cls2.FileName <> "" And Not cls2.SupportsMultipleInstances Then
                                                If IsEXERunning(cls2.FileName) Then
                                                    WriteMon(ELogType.Warning, "HomeSeer", "Terminating plugin " & lPluginHolder.PluginName & " since it did not shut down on its own")
                                                    KillUnmanagedProcess(cls2.FileName, 3000)
                                                End If
                                            End If

                                        Catch ex As Exception
                                            WriteMon("Error", "Shutting down plugin: " & st & ": " & ex.Message)
                                        End Try
                                        Try
                                            UnRegisterProxySpeakPlug(lPluginHolder.PluginName, lPluginHolder.InstanceName)
                                        Catch

                                        End Try
                                        ' ClearInterface and dropping the client detach the holder
                                        ' before its IOobjs entry is removed, and
                                        ' VerifyPluginLinks runs only after the entry is gone.
                                        lPluginHolder.ClearInterface()
                                        lPluginHolder.client = Nothing
                                        Try
                                            If PluginUtil.IOobjs.ContainsKey(st & ":" & pi) Then PluginUtil.IOobjs.Remove(st & ":" & pi)
                                        Catch ex As Exception
                                            fDEBUG_PI_CALLS("Exception trying to remove plug-in:" & st & " from the IO objects collection: " & ex.Message)
                                        End Try
                                        gWebServer.VerifyPluginLinks()
                                        Console.WriteLine("Done removing plugin: " & st)
                                        ' Restarts the scan for the same reason as the
                                        ' interface-less case above.
                                        GoTo Retry1
                                    End If
                                    pilen += 1
                                End If
                            End If

                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Initializing plug-ins Phase 2 Exception: " & ex.Message)
        End Try
        Try
            ' Start pass; an empty load list means there is nothing to start.
            If li.Count = 0 Then Exit Try
            For i = 0 To li.Count - 1
                PLDevFound = False
                ' A pair already in IOobjs is left alone whether or not it is healthy; restarting
                ' dead holders is the job of CheckInterfaces.
                For i1 = 0 To PluginUtil.IOobjs.Count - 1
                    Try : PlugInterface = PluginUtil.IOobjs.Values(i1) : Catch : PlugInterface = Nothing : End Try
                    If PlugInterface IsNot Nothing Then
                        If PlugInterface.PluginName = li(i).pluginName AndAlso PlugInterface.InstanceName = li(i).instanceName Then
                            PLDevFound = True      'We already have it loaded
                            Exit For
                        End If
                    End If
                Next
                cls = Nothing
                ' A load-list entry with no catalogue entry cannot be started, so it is deleted
                ' from the saved settings and later runs stop trying it.
                cls = TifList(li(i).pluginName & ":" & li(i).instanceName)
                If cls Is Nothing Then  'Plug-in name changed (or new version has no ID)
                    WriteMon("Warning", "Plug-in " & li(i).pluginName & " is set to load but was not found, removing from settings.")
                    pluginSetting.RemovePlugin(li(i).pluginName, li(i).instanceName)
                    Continue For
                End If
                ' The file name is compared case-insensitively, so any spelling of
                ' hspi_hstouch.exe is never started from here.
                If cls.FileName.ToLower = "hspi_hstouch.exe" Then Continue For
                If Not PLDevFound Then
                    ' Registered, trial and ready-to-register plug-ins start normally. A trial
                    ' with more than 7 days left is logged at Plug-In level, and one with 7 or
                    ' fewer days as a warning. Every other status goes to the else branch, where
                    ' only access level 3 still starts.
                    Dim rm As Enums.REGISTRATION_MODES = CheckRegistrationStatus(li(i).pluginName)
                    If rm = Enums.REGISTRATION_MODES.REG_REGISTERED Or (rm = Enums.REGISTRATION_MODES.REG_TRIAL) Or (rm = Enums.REGISTRATION_MODES.REG_READY_TO_REGISTER) Then
                        If rm = Enums.REGISTRATION_MODES.REG_TRIAL Then
                            Dim PIName As String = If(cls Is Nothing, "", cls.PluginName)
                            If clsRegister.DaysLeftOnTrial(PIName) > 7 Then
                                WriteMon("Plug-In", "Interface " & li(i).pluginName & " is running as a trial, " & clsRegister.DaysLeftOnTrial(PIName).ToString & " days remaining.")
                            Else
                                WriteMon("Warning", "Interface " & li(i).pluginName & " is running as a trial, " & clsRegister.DaysLeftOnTrial(PIName).ToString & " days remaining.")
                            End If
                        End If
                        ' The port comes from the per-instance setting "COMPort_Name:Instance",
                        ' with "COM1" as the default. It is stored on the catalogue entry and
                        ' passed to InitIO together with the plug-in ID, and the ID decides which
                        ' holder type InitIO creates.
                        Port = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & li(i).pluginName & ":" & li(i).instanceName, "COM1")
                        If cls IsNot Nothing Then cls.PortName = Port
                        ErrMsg = InitIO(Port, li(i).pluginName, li(i).instanceName, IgnoreIfInited, cls.ID)
                        If ErrMsg <> "" Then
                            WriteMon("Error", "Initializing interface: " & li(i).pluginName & "->" & ErrMsg)
                            cls.LastError = "Error initializing," & ErrMsg
                        End If
                    Else
                        Dim ErrMsg2 As String = "(1) Unable to initialize interface " & li(i).pluginName & " :Either no license or trial has expired"
                        Dim ErrMsgType As String = "Error"

                        ' An unlicensed plug-in with access level 3 is still started, and the
                        ' message is then logged at Plug-In level as LITE mode instead of as an
                        ' error. LastError keeps the licence text either way.
                        If cls IsNot Nothing Then
                            cls.LastError = "Either no license or trial expired"
                            If cls.AccessLevel = 3 Then
                                Port = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & li(i).pluginName & ":" & li(i).instanceName, "COM1")
                                cls.PortName = Port
                                ErrMsg = InitIO(Port, li(i).pluginName, li(i).instanceName, IgnoreIfInited, cls.ID)
                                If ErrMsg <> "" Then
                                    WriteMon("Error", "Initializing interface: " & li(i).pluginName & "->" & ErrMsg)
                                End If
                                ErrMsg2 = "Interface " & li(i).pluginName & " is running in LITE mode, register to run in FULL mode."
                                ErrMsgType = "Plug-In"
                            End If
                        End If
                        WriteMon(ErrMsgType, ErrMsg2)
                    End If
                    WriteMon("Plug-In", "Finished initializing plug-in " & li(i).pluginName)
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Initializing plug-ins Phase 3 Exception: " & ex.Message)
        End Try
        ' Cleared after both passes, including when either pass's exception was caught.
        InitializingPlugins = False
    End Sub

    ''' <summary>
    ''' Restarts, or stops, one named plug-in; the names are trimmed first. If a loaded holder of
    ''' that name is no longer in the saved load list, it is shut down and removed, and the method
    ''' returns without starting anything. Otherwise any loaded holder for the same name and
    ''' instance is shut down and removed, and the plug-in is then started again through InitIO
    ''' after a licence check.
    ''' </summary>
    Public Sub InitSingleIOPlugin(ByVal PlugName As String, ByVal InstanceName As String)

        Dim li As List(Of PluginUtil.clsPluginSetting)
        Dim cls As Classes.clsPlugInfo
        Dim PlugInterface As AbstractPluginHolder = Nothing
        Dim st As String = ""
        Dim pi2 As String = ""
        Dim PLDevFound As Boolean
        Dim i, i1 As Integer
        Dim ErrMsg As String = ""
        Dim Port As Integer

        li = pluginSetting.Load("")
        PlugName = PlugName.Trim()
        InstanceName = InstanceName.Trim()
        Dim rm As Enums.REGISTRATION_MODES
        Try
            i1 = 1
            If PluginUtil.IOobjs.Count > 0 Then
                cls = New Classes.clsPlugInfo
                For i = 0 To PluginUtil.IOobjs.Count - 1
                    Try : PlugInterface = PluginUtil.IOobjs.Values(i) : Catch : PlugInterface = Nothing : End Try
                    If PlugInterface IsNot Nothing Then
                        st = PlugInterface.Name
                        pi2 = PlugInterface.InstanceName
                        If st = PlugName.Trim And pi2 = PlugInterface.InstanceName Then
                            PLDevFound = False
                            ' Looks for the holder's name and instance in the saved list. Finding
                            ' it means the plug-in stays enabled, and the method moves on to
                            ' restart it.
                            For i2 As Integer = 0 To li.Count - 1
                                If st = li(i2).pluginName And pi2 = li(i2).instanceName Then
                                    PLDevFound = True
                                    Exit For
                                End If
                            Next
                            If PLDevFound Then
                                Exit For
                            End If
                            ' Not in the load list: this is the disable path. The holder is
                            ' unregistered, shut down and removed, and the method leaves.
                            If Not PLDevFound Then
                                Try
                                    gWebServer.RemoveLink(st, pi2)
                                    RemoveCallbacks(st & ":" & pi2)
                                Catch ex As Exception
                                    WriteMon("Error", "Attempting to remove plugin: " & st & " " & ex.Message)
                                End Try
                            End If
                            WriteMon("Plug-In", "Shutting down generic Plug-In: " & PlugInterface.PluginName & " instance: " & PlugInterface.InstanceName)
                            fDEBUG_PI_CALLS("Calling ShutDownIO: " & st)
                            Try
                                PlugInterface.ShutdownIO()
                            Catch

                            End Try
                            Try
                                UnRegisterProxySpeakPlug(st, pi2)
                            Catch
                            End Try
                            PlugInterface.ClearInterface()
                            PluginUtil.IOobjs.Remove(st & ":" & pi2)
                            gWebServer.VerifyPluginLinks()
                            Exit Sub
                        End If
                        i1 += 1
                    End If
                Next
            End If
            ' A loaded holder with this name and instance is shut down and removed here. InitIO
            ' below does nothing when a holder with the same name and instance already exists, so
            ' this removal lets it create a fresh one.
            PLDevFound = False
            If PluginUtil.IOobjs.Count > 0 Then
                For i = 0 To PluginUtil.IOobjs.Count - 1
                    Try : PlugInterface = PluginUtil.IOobjs.Values(i) : Catch : PlugInterface = Nothing : End Try
                    If PlugInterface IsNot Nothing Then
                        If PlugInterface.PluginName = PlugName.Trim AndAlso PlugInterface.InstanceName.Trim = InstanceName Then
                            PLDevFound = True
                            Exit For
                        End If
                    End If
                Next
            End If
            If PLDevFound Then
                Try
                    gWebServer.RemoveLink(PlugName.Trim, InstanceName)
                    RemoveCallbacks(PlugName.Trim & ":" & InstanceName)
                Catch ex As Exception
                    WriteMon("Error", "Attempting to remove plugin: " & PlugName.Trim & " " & ex.Message)
                End Try
                WriteMon("Plug-In", "Shutting down generic Plug-In: " & PlugName.Trim & " Instance: " & InstanceName)
                Try
                    PlugInterface.ShutdownIO()
                Catch ex As Exception

                End Try
                Try
                    UnRegisterProxySpeakPlug(PlugInterface.PluginName, PlugInterface.InstanceName)
                Catch

                End Try
                PlugInterface.ClearInterface()
                ' The holder is found again and removed under its own PluginName:InstanceName key,
                ' so the key matches how it was stored even if the stored instance name carries
                ' surrounding spaces.
                For i = 0 To PluginUtil.IOobjs.Count - 1
                    Try : PlugInterface = PluginUtil.IOobjs.Values(i) : Catch : PlugInterface = Nothing : End Try
                    If PlugInterface IsNot Nothing Then
                        If PlugInterface.PluginName = PlugName.Trim AndAlso PlugInterface.InstanceName.Trim = InstanceName Then
                            PluginUtil.IOobjs.Remove(PlugInterface.PluginName & ":" & PlugInterface.InstanceName)
                            Exit For
                        End If
                    End If
                Next
                gWebServer.VerifyPluginLinks()
            End If
            rm = CheckRegistrationStatus(PlugName.Trim)
            If rm = Enums.REGISTRATION_MODES.REG_REGISTERED Or (rm = Enums.REGISTRATION_MODES.REG_TRIAL) Or (rm = Enums.REGISTRATION_MODES.REG_READY_TO_REGISTER) Then
                ' The licence and ID come from the base entry "Name:" rather than the instance
                ' entry, so every instance starts with the base plug-in's ID.
                Dim cls2 As Classes.clsPlugInfo = TifList(PlugName.Trim & ":")
                If rm = Enums.REGISTRATION_MODES.REG_TRIAL Then
                    If clsRegister.DaysLeftOnTrial(If(cls2 Is Nothing, "", cls2.PluginName)) > 7 Then
                        WriteMon("Plug-In", "Interface " & PlugName.Trim & " is running as a trial, " & clsRegister.DaysLeftOnTrial(If(cls2 Is Nothing, "", cls2.PluginName)).ToString & " days remaining.")
                    Else
                        WriteMon("Warning", "Interface " & PlugName.Trim & " is running as a trial, " & clsRegister.DaysLeftOnTrial(If(cls2 Is Nothing, "", cls2.PluginName)).ToString & " days remaining.")
                    End If
                End If
                ' This port setting is keyed by name only, defaults to "1" and is parsed with
                ' Convert.ToInt32. The number reaches InitIO as text, and CheckInterfaces later
                ' turns "1" into "COM1".
                Port = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "COMPort_" & PlugName.Trim, "1"))
                ErrMsg = InitIO(Port, PlugName.Trim, InstanceName, False, cls2.ID)
            Else
                WriteMon("Error", "(2) Unable to initialize interface " & PlugName.Trim & " :Either no license or trial has expired")
            End If
            If ErrMsg <> "" Then
                WriteMon("Error", "Initializing interface: " & PlugName.Trim & "->" & ErrMsg)
            End If
            WriteMon("Plug-In", "Finished initializing plug-in " & PlugName.Trim)
        Catch ex As Exception
            WriteMon("Warning", "In InitSingleIOPlugin: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the plug-in that owns a device to poll it, and turns the result into display text: a
    ''' leading space plus the value on success, or a parenthesised message otherwise. Devices
    ''' without an interface name get "". If no loaded holder matches, the text names the plug-in
    ''' that could not be found.
    ''' </summary>
    Public Function PollPluginDevice(ByVal dv As Classes.DeviceClass) As String
        Dim plug As String = ""
        Dim res As IPlugInAPI.PollResultInfo
        Dim i As Integer
        Dim ipi As AbstractPluginHolder
        Dim instance As String = ""
        plug = dv.HSInterface.Trim
        If plug Is Nothing Then Return ""
        If String.IsNullOrEmpty(plug.Trim) Then Return ""
        instance = dv.HSInterfaceInstance
        If instance Is Nothing Then instance = ""
        If PluginUtil.IOobjs IsNot Nothing Then
            i = 0
            Do While i < PluginUtil.IOobjs.Count
                Try : ipi = PluginUtil.IOobjs.Values(i) : Catch : ipi = Nothing : End Try
                If ipi IsNot Nothing Then
                    ' And binds tighter than Or, so this reads as (name and instance match) Or
                    ' (HSInterface equals the holder's PluginId), which lets newer plug-ins match
                    ' by ID alone. For example, a device with HSInterface "Foo" and instance ""
                    ' matches the holder Foo with instance "", or any holder whose PluginId is
                    ' "Foo".
                    If plug = ipi.PluginName And instance = ipi.InstanceName Or plug = ipi.PluginId Then
                        Try
                            ' Preset before the call. If PollDevice throws, the Catch replaces
                            ' Result with the communication error and Value stays 0.
                            res.Result = IPlugInAPI.enumPollResult.Polling_Task_Not_Initiated
                            res.Value = 0
                            fDEBUG_PI_CALLS("Calling PollDevice(IO): " & plug & " Instance: " & instance)
                            res = ipi.PollDevice(dv.HSRef)
                        Catch
                            res.Result = IPlugInAPI.enumPollResult.Polling_Error_Communicating_With_Plugin
                        End Try
                        ' The first matching holder decides the answer; every branch returns, so
                        ' later holders are never tried.
                        Select Case res.Result
                            Case IPlugInAPI.enumPollResult.Polling_Error_Communicating_With_Plugin
                                Return "(Could Not Communicate with Plugin)"
                            Case IPlugInAPI.enumPollResult.Polling_Error_Device_Not_Found
                                Return "(Plugin Reports Device Not Found)"
                            Case IPlugInAPI.enumPollResult.Polling_Unknown_Error
                                Return "(Plugin Reports Error Getting Status)"
                            Case IPlugInAPI.enumPollResult.Polling_Failure_Other_Reason
                                Return "(Plugin Reports Other Error)"
                            Case IPlugInAPI.enumPollResult.Polling_Success_Timed_Out
                                Return "(Plugin Reports Timeout Before Result"
                            Case IPlugInAPI.enumPollResult.Polling_Success
                                Return " " & res.Value.ToString
                            Case IPlugInAPI.enumPollResult.Polling_Task_Not_Initiated
                                Return "(Unknown Return from Plugin)"
                            Case Else
                                Return "(Result not set by Plugin)"
                        End Select
                    End If
                End If
                i += 1
            Loop
        End If
        Return "(Could Not Find Plugin " & plug & ")"
    End Function

    ''' <summary>
    ''' Counts plug-in executables and saved extra instances into gIFCount without loading any of
    ''' them. Dir is called once with the pattern and then without arguments until it returns "",
    ''' which is how the VB runtime walks a directory listing.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Sub FindInterfacesCount()

        Dim sfile As New Collection
        Dim sFilename As String
        Dim lPl As List(Of PluginUtil.clsPluginSetting)

        sFilename = ""
        Try
            sFilename = Dir(FixPath(gExePath & "\" & "HSPI_*.exe"), FileAttribute.ReadOnly)
            Do Until sFilename = ""
                sfile.Add(sFilename)
                sFilename = Dir()
            Loop
            gIFCount = sfile.Count
            ' Each saved instance counts as one more interface on top of its executable, so two
            ' executables and three saved instances give 5.
            lPl = pluginSettingInstances.Load("")
            If lPl IsNot Nothing Then
                gIFCount += lPl.Count
            End If
        Catch ex As Exception
            gIFCount = 0
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds TifList from the HSPI_*.exe files in the program folder. For each file, the
    ''' plug-in's properties come from the saved .json description when its config_version is "3",
    ''' and otherwise from loading the executable in a temporary AppDomain through PluginAttributes.
    ''' Each plug-in then gets a base entry "Name:" plus one copy per saved instance. Files that
    ''' cannot be read, have rejected names or duplicate another plug-in's name are left out, and
    ''' bSilent suppresses some of the messages.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Sub FindInterfaces(Optional ByRef bSilent As Boolean = False)
        Dim name As String = ""
        Dim iDot As Integer
        Dim sfile As New Collection
        Dim sFilename As String
        Dim sErr As String = ""
        Dim comport As Boolean
        Dim sVersion As String = ""
        Dim pn As String = ""
        Dim cls As New Classes.clsPlugInfo
        Dim hslicense_type As Enums.REGISTRATION_MODES
        Dim capabilities As Integer
        Dim supportsMultipleInstaces As Boolean
        Dim supportsMultipleInstacesSingleEXE As Boolean
        Dim accessLevel As Integer
        Dim HSOWNED As Boolean
        Dim reg_ok As Boolean
        Dim ID As String = ""

        Dim PluginAttribs As PluginAttributes

        sFilename = ""

        ' File names are collected before TifList is cleared, so the catalogue is empty or partial
        ' only from the clear until the loop ends; lookups made meanwhile see a partial list.
        sFilename = Dir(FixPath(gExePath & "\" & "HSPI_*.exe"), FileAttribute.ReadOnly)

        Do Until sFilename = ""
            sfile.Add(sFilename)
            sFilename = Dir()
        Loop

        TifList.Clear()

        Try
            FindInterfacesCount()
        Catch ex As Exception
            WriteMon("Error", "Exception in FindInterfacesCount of FindInterfaces: " & ex.Message)
        End Try

        For Each State As String In sfile
            name = State
            Try
                ' hspi_hstouch.exe is never catalogued, and names containing "vshost" are skipped,
                ' so neither can be started through TifList.
                If name.ToLower = "hspi_hstouch.exe" Then Continue For 'Dont check hstouch!
                If String.IsNullOrEmpty(name) Then Continue For
                If name.Contains("vshost") Then Continue For

                sErr = name
                cls = New Classes.clsPlugInfo
                comport = False
                reg_ok = False
                ' ProgID is the file name cut at its first dot plus ".HSPI". For "HSPI_Foo.exe"
                ' the dot is at position 9, Mid keeps the first 8 characters, and the result is
                ' "HSPI_Foo.HSPI". CreateIF turns it back into "HSPI_Foo.exe", and
                ' PluginAttributes uses it as the class name to instantiate.
                iDot = InStr(1, name, ".")
                name = Mid(name, 1, iDot - 1) & ".HSPI"
                Dim lp As List(Of PluginUtil.clsPluginSetting)
                Try
                    accessLevel = 0
                    cls.ProgID = name
                    PluginAttribs = New PluginAttributes
                    Dim pi_file As String = FixPath(gExePath & "\" & sErr & ".json")
                    ' A "<exe>.json" next to the executable skips assembly loading. With
                    ' config_version "3", its Price sets the access level ("free" in any case
                    ' gives 1, anything else 2), and its ID, plug-in name and file name are used
                    ' directly.
                    If File.Exists(pi_file) Then
                        Try
                            Dim json As UpdaterV2.clsUpdaterItem = GetSavedPluginConfig(sErr)
                            If json IsNot Nothing Then
                                If json.config_version = "3" Then
                                    If json.Price.ToLower = "free" Then
                                        PluginAttribs.accessLevel = 1
                                    Else
                                        PluginAttribs.accessLevel = 2
                                    End If

                                    PluginAttribs.filename = json.EXEFile
                                    PluginAttribs.HSOwned = False
                                    PluginAttribs.ID = json.ID
                                    PluginAttribs.plugname = json.plugin_name
                                    PluginAttribs.successful = True
                                    reg_ok = True
                                Else
                                    ' A .json with any other config_version is deleted, so the
                                    ' executable is inspected instead and the file is not read
                                    ' again on later scans.
                                    Try
                                        File.Delete(pi_file)
                                    Catch
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            WriteMon("Error", $"Error while deserializing object from plugin json file : {ex.Message}")
                        End Try

                    End If
                    ' No ID from a .json means the executable has to be inspected. Process loads
                    ' it in a throwaway AppDomain and fills the same fields, leaving successful
                    ' False on failure.
                    If PluginAttribs.ID = "" Then
                        Try
                            PluginAttribs.filename = sErr
                            PluginAttribs.classname = name
                            PluginAttribs.Process()
                        Catch ex As Exception
                            WriteMon("Error", "Checking plugin " & sErr & ":" & ex.Message)
                        End Try
                    End If
                    ' Executables that could not be inspected are skipped without the "Cannot
                    ' access" message below.
                    If PluginAttribs.successful = False Then
                        PluginAttribs = Nothing
                        Continue For 'Dont list as unable to process plug-in .EXE
                    End If

                    ' Names rejected by clsPluginSetting.CheckName are logged and left out of the
                    ' catalogue; InitIOPlugins applies the same check before shutting a plug-in
                    ' down.
                    If clsPluginSetting.CheckName(PluginAttribs.plugname) = False Then
                        WriteMon("Error", "Plug-In " & PluginAttribs.plugname & " has characters in its name that cannot be used.")
                        PluginAttribs = Nothing
                        Continue For
                    End If
                    ' Each field is copied in its own Try, so one bad value does not discard the
                    ' rest. Reaching the accessLevel read sets reg_ok, and that is what lets the
                    ' plug-in be listed.
                    Try
                        comport = PluginAttribs.comport
                    Catch ex As Exception
                        comport = False
                    End Try
                    Try
                        pn = PluginAttribs.plugname
                    Catch ex As Exception
                        WriteMon("Error", "Accessing name property of .NET plugin: " & ex.Message)
                    End Try
                    Try
                        capabilities = PluginAttribs.capabilites
                    Catch ex As Exception
                        WriteMon("Error", "Accessing capability property of .NET plugin: " & ex.Message)
                    End Try
                    Try
                        accessLevel = PluginAttribs.accessLevel
                        reg_ok = True
                    Catch ex As Exception
                        WriteMon("Error", "Accessing registration property of .NET plugin: " & ex.Message)
                    End Try
                    Try
                        supportsMultipleInstaces = PluginAttribs.supportsMultipleInstances
                        supportsMultipleInstacesSingleEXE = PluginAttribs.supportsMultipleInstancesSingleEXE
                    Catch

                    End Try
                    Try
                        HSOWNED = PluginAttribs.HSOwned
                    Catch

                    End Try
                    Try
                        ID = PluginAttribs.ID
                    Catch

                    End Try

                    PluginAttribs = Nothing
                Catch ex As Exception
                    sVersion = ex.Message
                End Try
                ' reg_ok is still False only when the outer Try failed before the access level was
                ' read. Such a file is reported, unless bSilent is set, with the exception text
                ' held in sVersion.
                If reg_ok = False Then
                    If bSilent = False Then
                        WriteMon("Error", "Cannot access plug-in (may need to be re-installed): " & name & " -> " & sVersion)
                    End If
                    Continue For
                End If

                cls.Capabilities = capabilities
                cls.AccessLevel = accessLevel
                cls.HSCOMPort = comport
                Try
                    cls.PlugVersion = Global_Utils.GetVersionInfo(FixPath(gExePath & "\" & sErr))
                Catch

                End Try
                cls.SupportsMultipleInstances = supportsMultipleInstaces
                cls.SupportsMultipleInstancesSingleEXE = supportsMultipleInstacesSingleEXE
                cls.HSOwned = HSOWNED
                cls.ID = ID
                ' Only paid access levels 2 and 3 are checked with clsRegister. The status text
                ' starts as "Unlicensed" and stays that way if the lookup throws.
                ' CheckRegistrationStatus treats free plug-ins (level 1) as registered without a
                ' lookup.
                If accessLevel = 2 Or accessLevel = 3 Then
                    cls.RegistrationStatus = "NotChecked"
                    hslicense_type = Enums.REGISTRATION_MODES.REG_UNREG
                    cls.RegistrationStatus = "Unlicensed"
                    Try
                        hslicense_type = clsRegister.GetRegistrationStatus(pn, False, False, HSOWNED, ID)
                    Catch
                    End Try
                    Select Case hslicense_type
                        Case Enums.REGISTRATION_MODES.REG_REGISTERED
                            cls.RegistrationStatus = "Licensed"
                        Case Enums.REGISTRATION_MODES.REG_TRIAL
                            cls.RegistrationStatus = "Trial"
                        Case Enums.REGISTRATION_MODES.REG_UNREG
                            cls.RegistrationStatus = "Unlicensed"
                        Case Else
                    End Select
                End If
                cls.FileName = sErr
                cls.PluginName = pn
                If bSilent = False Then
                    WriteMon("Plug-In", "Found plug-in: " & pn & ", version: " & cls.PlugVersion)
                End If

                Try
                    ' The base key is "Name:". A second executable reporting the same plug-in name
                    ' makes Add throw, which is logged, and that file stays out of the catalogue,
                    ' though its instance copies below are still attempted.
                    TifList.Add(cls.PluginName & ":", cls)
                Catch ex As Exception
                    If bSilent = False Then
                        WriteMon("Error", "Could not add " & pn & " to the plug-in list.  Is this a duplicate?  Check for two plug-ins with the same plug-in name.")
                    End If
                End Try
                ' Each saved instance gets its own entry "Name:Instance" that shares the base
                ' entry's file, version and licence data. This lets InitIOPlugins and
                ' CheckInterfaces treat instances like separate plug-ins.
                lp = pluginSettingInstances.Load(cls.PluginName)
                If lp IsNot Nothing Then
                    For i As Integer = 0 To lp.Count - 1
                        Dim clsi As New Classes.clsPlugInfo
                        clsi.Capabilities = cls.Capabilities
                        clsi.FileName = cls.FileName
                        clsi.HSCOMPort = cls.HSCOMPort
                        clsi.PluginName = cls.PluginName
                        clsi.PlugVersion = cls.PlugVersion
                        clsi.ProgID = cls.ProgID
                        clsi.AccessLevel = cls.AccessLevel
                        clsi.RegistrationStatus = cls.RegistrationStatus
                        clsi.SupportsMultipleInstances = cls.SupportsMultipleInstances
                        clsi.SupportsMultipleInstancesSingleEXE = cls.SupportsMultipleInstancesSingleEXE
                        clsi.InstanceName = lp(i).instanceName
                        TifList.Add(cls.PluginName & ":" & lp(i).instanceName, clsi)
                    Next
                End If
            Catch ex As Exception
                WriteMon("Error", "When checking plugin: " & name & "->" & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Launches the executable for a catalogue entry. InitIO has already queued a pending holder,
    ''' which AddExePlugin fills when the process connects. The executable name is derived from
    ''' ProgID, not FileName.
    ''' </summary>
    Private Sub CreateIF(ByVal Name As String, ByVal InstanceName As String, ByVal iftype As Integer)
        Dim cls As Classes.clsPlugInfo = Nothing
        Dim fn As String = ""
        Try
            cls = TifList(Name & ":" & InstanceName)
            If cls Is Nothing Then
                WriteMon("Error", "Requested plug-in does not exist on this system: " & Name)
                Exit Sub
            End If
            Dim progid As String = cls.ProgID
            Dim fn2 As String = ""
            ' The ProgID "HSPI_Foo.HSPI" becomes "HSPI_Foo.exe" in the program folder.
            fn2 = Replace(progid, ".HSPI", ".exe")
            fn = FixPath(gExePath & "\" & fn2)

            ' Disposing the Process object at End Using only releases its handle; the started
            ' plug-in keeps running.
            Using pProcess As New System.Diagnostics.Process()
                pProcess.StartInfo.UseShellExecute = False
                ' When the PluginDebug setting is true, the plug-in gets a visible console window;
                ' otherwise it runs without one. The string setting is converted to Boolean
                ' implicitly.
                If GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False") Then
                    pProcess.StartInfo.CreateNoWindow = False
                Else
                    pProcess.StartInfo.CreateNoWindow = True
                End If
                ' Process.Start takes no backslash paths under Mono (MONO_IOMAP covers file access only).
                pProcess.StartInfo.WorkingDirectory = gExePath.Replace("\", Path.DirectorySeparatorChar)

                If InstanceName <> "" Then
                    ' Instance plug-ins receive instance="<name>" on the command line, quoted so
                    ' that names with spaces stay one argument. Base plug-ins get no arguments.
                    pProcess.StartInfo.Arguments = "instance=""" & InstanceName & """"
                End If
                pProcess.StartInfo.FileName = fn.Replace("\", Path.DirectorySeparatorChar)
                pProcess.Start()
            End Using
        Catch ex As Exception
            WriteMon("Error", "Starting plug-in exe process: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Status for a plug-in identified by ID. A queued start reports INFO "Plugin start is
    ''' pending", and a loaded holder without an interface reports CRITICAL; otherwise the plug-in's
    ''' own InterfaceStatus is returned. When no loaded holder has the ID, the catalogue's LastError
    ''' from a failed start is reported as CRITICAL, and without one a WARNING asks for a refresh.
    ''' The initial FATAL is returned only when IOobjs is Nothing or an exception escapes.
    ''' </summary>
    Public Function InterfaceStatus(Id As String) As IPlugInAPI.strInterfaceStatus
        Dim ret As IPlugInAPI.strInterfaceStatus
        Dim i As Integer
        Dim ipi As AbstractPluginHolder = Nothing

        ret.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
        ret.sStatus = "ERROR retrieving Interface Status"

        If PluginUtil.IOobjsPendingGet(Id) IsNot Nothing Then
            ret.intStatus = IPlugInAPI.enumInterfaceStatus.INFO
            ret.sStatus = "Plugin start is pending"
            Return ret
        End If

        Try
            If PluginUtil.IOobjs IsNot Nothing Then
                i = 0
                Do While i < PluginUtil.IOobjs.Count
                    ipi = PluginUtil.IOobjs.Values(i)
                    If ipi IsNot Nothing Then
                        If ipi.PluginId.ToLower = Id.ToLower Then
                            Try
                                fDEBUG_PI_CALLS("Calling InterfaceStatus: " & ipi.Name)
                                If ipi.HasNoInterface() Then
                                    ret.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                                    ret.sStatus = "Plugin has disconnected."
                                    Return ret
                                End If
                                Return ipi.InterfaceStatus()
                            Catch ex As Exception
                                ret.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                                ret.sStatus = "Failed to get InterfaceStatus: " & ex.Message
                                Return ret
                            End Try
                        End If
                    End If
                    i += 1
                Loop

                Dim pcls As Classes.clsPlugInfo = GetCLSPlugin(Id)
                If pcls IsNot Nothing AndAlso pcls.LastError <> "" Then
                    ret.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                    ret.sStatus = pcls.LastError
                Else
                    ret.intStatus = IPlugInAPI.enumInterfaceStatus.WARNING
                    ret.sStatus = "Failed getting status - plugin is not loaded, the list may need to be refreshed."
                End If
                Return ret
            End If
            Return ret
        Catch ex As Exception
            ret.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
            ret.sStatus = "Exception trying to get the InterfaceStatus from " & ipi.Name & ": " & ex.Message
            Return ret
        End Try
    End Function

    ''' <summary>
    ''' Same flow by name and instance, compared ignoring case, except that an unmatched plug-in
    ''' gets the WARNING text without consulting LastError.
    ''' </summary>
    Public Function InterfaceStatus(Name As String, InstanceName As String) As IPlugInAPI.strInterfaceStatus
        Dim ipi As AbstractPluginHolder
        Dim i As Integer
        Dim ret As IPlugInAPI.strInterfaceStatus
        Dim st As String
        Dim st2 As String
        ret.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
        ret.sStatus = "ERROR retrieving Interface Status"

        If PluginUtil.IOobjsPendingGet(Name, InstanceName) IsNot Nothing Then
            ret.intStatus = IPlugInAPI.enumInterfaceStatus.INFO
            ret.sStatus = "Plugin start is pending"
            Return ret
        End If

        Try
            If PluginUtil.IOobjs IsNot Nothing Then
                i = 0
                Do While i < PluginUtil.IOobjs.Count
                    ipi = PluginUtil.IOobjs.Values(i)
                    If ipi IsNot Nothing Then
                        st = ipi.PluginName
                        st2 = ipi.InstanceName
                        If st.ToLower = Name.ToLower And st2.ToLower = InstanceName.ToLower Then
                            Try
                                fDEBUG_PI_CALLS("Calling InterfaceStatus: " & Name)
                                If ipi.HasNoInterface() Then
                                    ret.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                                    ret.sStatus = "Plugin has disconnected."
                                    Return ret
                                End If
                                Return ipi.InterfaceStatus()
                            Catch ex As Exception
                                ret.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                                ret.sStatus = "Failed to get InterfaceStatus from " & Name & ": " & ex.Message
                                Return ret
                            End Try
                        End If
                    End If
                    i += 1
                Loop
                ret.intStatus = IPlugInAPI.enumInterfaceStatus.WARNING
                ret.sStatus = "Failed getting InterfaceStatus from " & Name & " - the interface was not found in the list of active interfaces, the list may need to be refreshed."
                Return ret
            End If
            Return ret
        Catch ex As Exception
            ret.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
            ret.sStatus = "Exception trying to get the InterfaceStatus from " & Name & ": " & ex.Message
            Return ret
        End Try
    End Function

    ''' <summary>
    ''' Starts the thread that drives CheckInterfaces, named "Check Interfaces". A failure to start
    ''' it is ignored.
    ''' </summary>
    Public Sub StartCheckTimer()
        Try
            CheckInterfacesThread = New Threading.Thread(AddressOf CheckInterfacesTH)
            CheckInterfacesThread.Name = "Check Interfaces"
            CheckInterfacesThread.Start()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs until gInShutDown is set. It wakes every 200 ms and runs CheckInterfaces when 30
    ''' seconds have passed since the last run or ForceCheck is set. The stopwatch is restarted
    ''' before the check, so the next check is due 30 seconds after this one began, however long it
    ''' took. Any exception ends the thread silently.
    ''' </summary>
    Private Sub CheckInterfacesTH()
        Dim sw As New Stopwatch
        Try
            sw.Start()
            Do
                If gInShutDown Then Exit Sub
                If sw.ElapsedMilliseconds >= 30000 Or ForceCheck Then
                    sw.Restart()
                    ForceCheck = False
                    CheckInterfaces()
                End If
                Threading.Thread.Sleep(200)
            Loop
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Works in two passes. The pending pass starts every queued holder whose plug-in has
    ''' connected, moves each success into IOobjs and cleans up each failure (stop, kill the
    ''' executable, notify). The health pass, skipped while InitializingPlugins is set, restarts
    ''' loaded plug-ins that have lost their interface if they are still set to load.
    ''' </summary>
    Public Sub CheckInterfaces()
        Dim ipi As AbstractPluginHolder
        Dim MM As String = ""
        Dim i As Integer
        Dim sw As New Stopwatch

        If gInShutDown Then
            fDEBUG_PI_CALLS("Plugin CheckInterfaces Cancelled")
            Exit Sub
        End If

        ' A run already in progress makes later calls return at once; both normal exits below
        ' reset the flag.
        If CheckInterfacesBusy = True Then Exit Sub
        CheckInterfacesBusy = True

        If PluginUtil.IOobjsPending IsNot Nothing Then
            For i = 0 To PluginUtil.IOobjsPending.Count - 1
                Try : ipi = PluginUtil.IOobjsPending(i) : Catch : ipi = Nothing : End Try
                If ipi IsNot Nothing Then
                    ' Holders still waiting for their process to connect are left for a later run;
                    ' IsWaitingToConnect is set by InitIO and cleared by AddExePlugin. Holders
                    ' being shut down are also left alone.
                    If ipi.IsWaitingToConnect Or ipi.IsShuttingDown Then Continue For
                    Try
                        ' Ports are made to start with "COM": "3" becomes "COM3", and "COM3" is
                        ' left as it is.
                        If Not ipi.sPortNumber.Contains("COM") Then
                            ipi.sPortNumber = "COM" & ipi.sPortNumber
                        End If
                        sw.Restart()
                        WriteMon("Starting Plug-In", "Initializing plugin " & ipi.PluginName & " ...")
                        ' The holder's InitIO is the plug-in's own start call; an empty string
                        ' means success, and any other text is the error.
                        MM = ipi.InitIO(ipi.sPortNumber)
                        If MM = "" Then
                            ' The slot is nulled rather than removed, so the loop index stays
                            ' valid.
                            PluginUtil.IOobjsPending(i) = Nothing
                            sw.Stop()
                            WriteMon("Starting Plug-In", "Plugin " & ipi.PluginName & " started successfully in " & sw.ElapsedMilliseconds.ToString & " milliseconds")
                            ' A plug-in that does not support multiple instances is stored under
                            ' its base key "Name:", even if it was queued with an instance name.
                            If Not ipi.SupportsMultipleInstances And ipi.InstanceName <> "" Then
                                ipi.InstanceName = ""
                            End If
                            ' An older holder under the same key is removed first, so Add below
                            ' does not collide with the entry left by a previous run of the
                            ' plug-in.
                            If PluginUtil.IOobjs.ContainsKey(ipi.PluginName & ":" & ipi.InstanceName) Then
                                PluginUtil.IOobjs.Remove(ipi.PluginName & ":" & ipi.InstanceName)

                            End If
                            Dim i2 As Integer = ipi.AccessLevel
                            ' Paid plug-ins (access level 2) get a last licence check once
                            ' running. An unlicensed one is shut down and never added to IOobjs,
                            ' even though its pending slot was already cleared.
                            If ipi.AccessLevel = 2 Then
                                If clsRegister.GetRegistrationStatus(ipi.Name, False, False, False, ipi.PluginId) = Enums.REGISTRATION_MODES.REG_UNREG Then
                                    WriteMon("Error", "Plugin " & ipi.Name & " is not licensed so cannot load")
                                    ipi.ShutdownIO()
                                    Continue For
                                End If
                            End If
                            ' From here on the plug-in is visible to GetPluginHolder, HSEvent,
                            ' SetIOMulti and the health pass.
                            PluginUtil.IOobjs.Add(ipi.PluginName & ":" & ipi.InstanceName, ipi)

                            ' A modern plug-in whose interface reports HasSettings gets a JUI
                            ' "Settings" link whose link value is its PluginId. GenJUIPage later
                            ' serves that link through the WebPageDesc.
                            If TypeOf (ipi) Is ModernPluginHolder And Not ipi.HasNoInterface Then
                                If DirectCast(DirectCast(ipi, ModernPluginHolder).GetInterface(), IPlugin).HasSettings Then
                                    Dim link As New WebPageDesc With {
                                        .link = ipi.PluginId,
                                        .linktext = "Settings",
                                        .plugInName = ipi.Name,
                                        .PluginID = ipi.PluginId,
                                        .IsJUI = True,
                                        .JUIPageType = 0
                                    }
                                    gWebServer.RegisterLinkEx(link)
                                End If
                            End If

                            ' Flags the event device cache for rebuild after each successful load.
                            Global_UtilsVALBEDEX.functions.DeviceInEventsCacheNeedsRebuild = True
                        Else
                            ' Failure path: the start error is logged with the load time, and the
                            ' plug-in is asked to shut down. After 3 seconds its executable is
                            ' killed if it is still running. The error is kept in the catalogue's
                            ' LastError for InterfaceStatus, and a user notification is raised.
                            PluginUtil.IOobjsPending(i) = Nothing
                            sw.Stop()
                            WriteMon("Error", "Initializing plug-in(1): " & ipi.PluginName & " Instance:" & ipi.InstanceName & ":" & MM & " Time to load: " & sw.ElapsedMilliseconds.ToString & " milliseconds")
                            Try
                                ipi.ShutdownIO()
                            Catch

                            End Try
                            Thread.Sleep(3000)
                            Dim cls2 As clsPlugInfo = Nothing
                            cls2 = TifList(ipi.PluginName & ":" & ipi.InstanceName)
                            If cls2 IsNot Nothing Then
                                cls2.LastError = MM
                                If cls2.FileName <> "" Then
                                    If IsEXERunning(cls2.FileName) Then
                                        KillUnmanagedProcess(cls2.FileName)
                                    End If
                                End If
                            End If


                            gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Warning, "Plugin Load Error", $"The plugin {ipi.PluginName} failed to load, see log for more information.")

                        End If

                    Catch ex As Exception
                        ' An exception while starting also clears the slot, so the holder is not
                        ' retried on every run. Unlike a returned error, this path does not kill
                        ' the executable.
                        WriteMon("Error", "Initializing plug-in(2): " & ipi.PluginName & " Instance:" & ipi.InstanceName & ":" & ex.Message & "STACK:" & ex.StackTrace)
                        Try
                            PluginUtil.IOobjsPending(i) = Nothing
                        Catch

                        End Try

                        gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Warning, "Plugin Load Error", $"The plugin {ipi.PluginName} failed to load, see log for more information. More information: {ex.Message}")

                    End Try
                End If
            Next
        End If
        ' While InitIOPlugins runs, the health pass is skipped, so plug-ins that it is removing
        ' are not restarted here.
        If InitializingPlugins Then
            CheckInterfacesBusy = False
            Exit Sub
        End If
        If PluginUtil.IOobjs IsNot Nothing Then
            Dim st As String = ""

            Dim found As Boolean

            i = 0
            Do While i < PluginUtil.IOobjs.Count
                Try : ipi = PluginUtil.IOobjs.Values(i) : Catch : ipi = Nothing : End Try
                If ipi IsNot Nothing Then
                    found = False
                    Try
                        ' found means the holder is dead here: it has no interface, or reading
                        ' Name threw.
                        If ipi.HasNoInterface Then
                            found = True
                        Else
                            st = ipi.Name
                        End If
                    Catch
                        found = True
                    End Try

                    If found Then
                        ' A dead plug-in still set to load is restarted if its executable has
                        ' exited, and an instance holder is restarted in every case. A base
                        ' plug-in whose executable is still running is left for a later run.
                        If PluginUtil.pluginSetting.PluginSetToLoad(ipi.PluginName, ipi.InstanceName) Then 'Interface did not respond, try to restart it

                            Dim cls2 As Classes.clsPlugInfo = Nothing
                            cls2 = TifList(ipi.PluginName & ":" & ipi.InstanceName)
                            If cls2 IsNot Nothing Then
                                If Not IsEXERunning(cls2.FileName) Or ipi.InstanceName <> "" Then
                                    PluginUtil.IOobjs.Remove(ipi.PluginName & ":" & ipi.InstanceName)
                                    WriteMon("Warning", "I/O interface " & ipi.PluginName & " is down, executable is not running, restarting ...")
                                    MM = InitIO(ipi.sPortNumber, ipi.PluginName, ipi.InstanceName, False, cls2.ID)
                                    If MM <> "" Then
                                        WriteMon("Error", "Initializing interface " & ipi.PluginName & " Instance:" & ipi.InstanceName & ":" & MM)
                                    End If
                                    ' InitIO only queues a new pending holder, so after the
                                    ' removal the scan of IOobjs starts again from index 0 over
                                    ' the shortened collection.
                                    i = 0
                                    Continue Do
                                Else
                                    WriteMon("Warning", "Plugin " & ipi.PluginName & " is not responding but it is still running, not restarting yet.")
                                End If
                            End If
                        Else
                            ' A dead holder that is not in the load list is treated as a remote
                            ' plug-in. The warning is logged and the rest of the health pass is
                            ' abandoned for this run.
                            WriteMon("Warning", "Cannot access remote plugin " & ipi.PluginName)
                            Exit Do
                        End If
                    End If
                End If
                i += 1
            Loop
        End If


        CheckInterfacesBusy = False
        fDEBUG_TRACE("Exit Plugin CheckInterfaces")
    End Sub

    ''' <summary>
    ''' Finds a modern plug-in by ID, ignoring case, first among loaded holders and then among
    ''' pending ones, so a plug-in whose start is still queued can also be reached. The match is
    ''' cast to ModernPluginHolder, and errors in the pending scan give Nothing.
    ''' </summary>
    Public Function GetV2PluginByID(id As String) As ModernPluginHolder
        Dim i As Integer = 0
        Do While i < PluginUtil.IOobjs.Count
            Dim Ph As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
            If Ph IsNot Nothing Then
                If Ph.PluginId.ToLower = id.ToLower Then
                    Return DirectCast(Ph, ModernPluginHolder)
                End If
            End If
            i += 1
        Loop

        Try
            For i = 0 To PluginUtil.IOobjsPending.Count - 1
                Dim Ph As AbstractPluginHolder = PluginUtil.IOobjsPending(i)
                If Ph IsNot Nothing Then
                    If Ph.PluginId.ToLower = id.ToLower Then
                        Return DirectCast(Ph, ModernPluginHolder)
                    End If
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts "Name" or "Name:Instance"; a bare name becomes "Name:". So "Foo" looks for instance
    ''' "" and "Foo:Kitchen" for instance "Kitchen". Both parts are compared ignoring case, and only
    ''' loaded holders are searched.
    ''' </summary>
    Public Function GetPluginHolder(ByVal PluginName As String) As AbstractPluginHolder
        If Not PluginName.Contains(":") Then
            PluginName &= ":"
        End If
        Dim Pparts As String() = PluginName.Split(":"c)
        Dim i As Integer = 0
        Do While i < PluginUtil.IOobjs.Count
            Dim Ph As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
            If Ph IsNot Nothing Then
                If Ph.PluginName.ToLower = Pparts(0).ToLower And Ph.InstanceName.ToLower = Pparts(1).ToLower Then
                    Return Ph
                End If
            End If
            i += 1
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the page for a JUI link. For the Settings page type, guest and normal users get the
    ''' error page with "Access Denied". Other users get the plug-in's settings JSON, which is
    ''' parsed into a SettingsCollection, cached on the holder, rendered to HTML and shown through
    ''' plugwrapper.html. The default page builder then renders the result with the link's query
    ''' string. Other page types, or no plug-in with the ID (the ?. gives Nothing), return "".
    ''' </summary>
    Friend Function GenJUIPage(ByRef wpd As HomeSeerAPI.WebPageDesc, ByRef state As StateObject, lnk As String) As String
        Try
            Dim lPlugin As ModernPluginHolder = GetV2PluginByID(wpd.PluginID)
            Dim ipi As IPlugin = DirectCast(lPlugin?.GetInterface(), IPlugin)
            If ipi IsNot Nothing Then
                Select Case CType(wpd.JUIPageType, HomeSeer.Jui.Types.EPageType)
                    Case HomeSeer.Jui.Types.EPageType.Settings


                        'Check access
                        If CheckUserAccess(USER_GUEST, state.UserName) Or CheckUserAccess(USER_NORMAL, state.UserName) Then
                            state.htmlpage = "error.html"
                            Global_UtilsVALBEDEX.functions.error_page_message = "Access Denied"
                        Else
                            Dim s As SettingsCollection = SettingsCollection.FromJsonString(ipi.GetJuiSettingsPages())
                            lPlugin.SettingsCollectionCache = s

                            'Log some potential issues
                            If Scheduler.Global_Vars2.PluginDebug = True Then

                                ' Views with IDs that contain not-allowed symbols
                                For Each page As Page In s
                                    ' With PluginDebug on, every view on every page is checked,
                                    ' and views whose Id contains disallowed characters are logged
                                    ' as warnings; nothing is changed.
                                    For Each v As AbstractView In page.Views
                                        If v.IdContainsNonAllowedCharacters() Then
                                            WriteMon(ELogType.Warning, "HomeSeer", $"JUI View ID {v.Id} contains non-allowed characters. This may cause undesired behavior.")
                                        End If
                                    Next
                                Next
                            End If


                            ' The HTML and the plug-in ID reach the page template through the
                            ' shared Global_UtilsVALBEDEX.functions fields, not through state.
                            Global_UtilsVALBEDEX.functions.plugin_html = s.ToHtml()
                            Global_UtilsVALBEDEX.functions.plugwrapper_pluginid = wpd.PluginID
                            state.htmlpage = "plugwrapper.html"
                        End If
                        Dim defaultPage As clsPageBuilder = clsPageBuilder.findRegisteredPage("default")
                        defaultPage.PageUserName = state.UserName
                        state.Link = wpd.link

                        Dim subLnk As String = lnk
                        ' Only the query part is passed on: "Foo?tab=2" becomes "?tab=2", and a
                        ' link without "?" is passed whole.
                        If subLnk.Contains("?") Then
                            subLnk = subLnk.Substring(subLnk.IndexOf("?"))
                        End If
                        Return defaultPage.GetPage(state, subLnk)
                End Select
            End If
        Catch ex As Exception
            WriteMon("Error", "Getting plugin GenPage: " & ex.Message)
            Return "Error finding plugin in GenPage: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Legacy page request: gets the base holder (instance "") and calls its GenPage. With no such
    ''' plug-in, calling GetInterface on Nothing throws, and the Catch returns error text instead of
    ''' a page.
    ''' </summary>
    Friend Function GenPage(ByVal PlugInName As String, ByVal link As String) As String

        Try
            Dim iallremote As IAllRemoteAPI = PluginUtil.GetPlugin(PlugInName, "").GetInterface()
            Dim PluginObj As IPlugInAPI = iallremote
            Dim sName As String = PluginObj.Name
            Return PluginObj.GenPage(link)

        Catch ex As Exception
            WriteMon("Error", "Getting plugin GenPage: " & ex.Message)
            Return "Error finding plugin in GenPage: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Forwards posted form data to the base holder's PagePut. It returns Nothing when no such
    ''' plug-in is loaded, and error text on exceptions.
    ''' </summary>
    Friend Function PagePut(ByVal PlugInName As String, ByVal data As String) As String

        Dim Pop As AbstractPluginHolder = Nothing
        Try
            Pop = PluginUtil.GetPlugin(PlugInName, "")
            If Pop IsNot Nothing Then
                Dim PluginObj As IPlugInAPI = Pop.GetInterface()
                Return PluginObj.PagePut(data)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            WriteMon("Error", "Getting plugin in PagePut: " & ex.Message)
            Return "Error finding plugin in PagePut: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Queues a start and launches the executable when no loaded holder has this Name and instance.
    ''' The new holder is a PluginHolder for a blank ID and a ModernPluginHolder otherwise; it is
    ''' marked IsWaitingToConnect, added to IOobjsPending, and CreateIF starts the process.
    ''' AddExePlugin later attaches the connection and CheckInterfaces finishes the start. Every
    ''' path returns "", so errors appear only in the log.
    ''' </summary>
    Friend Function InitIO(ByVal port As String, ByVal Name As String, ByVal InstanceName As String, ByVal IgnoreIfInited As Boolean, ByVal ID As String) As String
        Dim i As Integer
        Dim ipi As AbstractPluginHolder = Nothing
        Dim piFound As Boolean = False

        i = 0
        Do While i < PluginUtil.IOobjs.Count
            Try : ipi = PluginUtil.IOobjs.Values(i) : Catch : ipi = Nothing : End Try
            If ipi IsNot Nothing Then
                Try
                    ' Matching uses the holder's Name call rather than PluginName, and a holder
                    ' whose Name throws counts as not matching.
                    If ipi.Name() = Name And ipi.InstanceName = InstanceName Then
                        piFound = True
                        Exit Do
                    End If
                Catch ex As Exception
                End Try
            End If
            i += 1
        Loop
        If Not piFound Then
            Try
                Dim ph As AbstractPluginHolder
                If String.IsNullOrWhiteSpace(ID) Then
                    ph = New PluginHolder()
                Else
                    ' With PluginDebug set, an ID containing anything other than letters, digits,
                    ' hyphens and dots is logged as a warning; "my plugin" is flagged because of
                    ' its space. The holder is still created.
                    If PluginDebug AndAlso Not Regex.IsMatch(ID, "^[a-zA-Z0-9\-\.]+$") Then WriteMon(ELogType.Warning, "HomeSeer", $"Plugin Id ({ID}) should not contain any special characters or spaces.")
                    ph = New ModernPluginHolder()
                End If

                ph.PluginName = Name
                ph.InstanceName = InstanceName
                ph.sPortNumber = port
                ' IsWaitingToConnect stops CheckInterfaces from calling InitIO on this holder
                ' until AddExePlugin has attached the client.
                ph.IsWaitingToConnect = True
                ph.PluginId = ID
                PluginUtil.IOobjsPending.Add(ph)

                CreateIF(Name, InstanceName, 4)
            Catch ex As Exception
                WriteMon("Error", "Error launching plugin: " & ex.Message)
                Return ""
            End Try
            Try
                ' With gStartPluginsInBackground, the call returns at once. Otherwise it polls
                ' every 100 ms until no start is pending at all, not only this one, or until 15
                ' seconds pass. With two plug-ins queued, it waits until both are handled or time
                ' runs out, and the elapsed time is logged either way.
                If gStartPluginsInBackground Then
                    Console.WriteLine("Queuing plugin " & Name & " to load...")
                Else
                    Dim stopWatch As New Stopwatch()
                    stopWatch.Start()
                    Do
                        Thread.Sleep(100)
                    Loop Until IOobjsPendingCount() <= 0 Or stopWatch.ElapsedMilliseconds >= 15000
                    WriteMon("Starting Plug-In", Name & " loaded in " & stopWatch.ElapsedMilliseconds.ToString & " milliseconds")
                End If
            Catch ex As Exception
                WriteMon("Error", "In InitIO starting plugin: " & ex.Message)
            End Try
        Else
            Return ""
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Entry point for a modern plug-in's process connecting back. After a licence gate (access
    ''' level 1 counts as registered, and level 3 passes whatever its status), it attaches the
    ''' interface and client to the holder InitIO queued under this ID. With no queued holder it
    ''' creates one: a normal holder if the plug-in is set to load, otherwise a remote holder with
    ''' the caller's address and the port setting. The wait flag is then cleared, and ForceCheck
    ''' wakes the checker to finish the start.
    ''' </summary>
    Public Sub AddExePlugin(pluginId As String, ByRef piobj As IPlugin, ByRef client As IScsServiceClient, ipaddress As String)
        Dim ipi As ModernPluginHolder = Nothing
        Dim create As Boolean
        Try
            Dim ialevel As Integer = piobj.AccessLevel
            ipi = PluginUtil.IOobjsPendingGet(pluginId)
            Dim rm As Enums.REGISTRATION_MODES
            If ialevel = 1 Then  'Plugin is free
                rm = Enums.REGISTRATION_MODES.REG_REGISTERED
            Else
                rm = CheckRegistrationStatus(piobj.Name.Trim)
            End If
            ' And is used, not AndAlso, so all four conditions are evaluated. The plug-in is
            ' refused only if it is none of registered, trial or ready to register and its access
            ' level is not 3. A refusal disconnects the client and queues nothing.
            If rm <> Enums.REGISTRATION_MODES.REG_REGISTERED And rm <> Enums.REGISTRATION_MODES.REG_TRIAL And rm <> Enums.REGISTRATION_MODES.REG_READY_TO_REGISTER And ialevel <> 3 Then
                WriteMon("Error", "Cannot load plugin " & piobj.Name & ", no license or trial expired")
                client.Disconnect()
                Exit Sub
            End If
            If ipi Is Nothing Then
                If PluginUtil.pluginSetting.PluginSetToLoad(piobj.Name, "") Then
                    ipi = New ModernPluginHolder
                    create = True
                Else
                    ipi = New ModernPluginHolder
                    ipi.IsRemotePlugin = True
                    Dim ComPort As String = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & piobj.Name, "COM1")
                    ipi.sPortNumber = ComPort
                    ' The address may arrive as host:port; only the part before the first colon is
                    ' stored.
                    If ipaddress.Contains(":") Then
                        ipi.ipaddress = ipaddress.Substring(0, ipaddress.IndexOf(":"))

                    Else
                        ipi.ipaddress = ipaddress
                    End If
                    ipi.PluginInterface = piobj
                    create = True 'Add plugin Pending
                End If
            End If
            ' Modern plug-ins are stored with instance "" whichever holder was used.
            ipi.PluginId = pluginId
            ipi.PluginName = piobj.Name
            ipi.InstanceName = ""
            ipi.PluginInterface = piobj
            ipi.client = client
            ipi.IsWaitingToConnect = False
            ' A new holder is appended to the pending list; an existing one is written back to its
            ' slot, found by name and instance "". If no slot matches, nothing is written, but the
            ' holder found earlier has already been updated in place.
            If create = True Then
                PluginUtil.IOobjsPending.Add(ipi)
            Else
                Dim idx As Integer = IOobjsPendingGetIndex(piobj.Name, "")
                If idx >= 0 Then PluginUtil.IOobjsPending.Item(idx) = ipi
            End If
            ' Makes the check thread run CheckInterfaces within about 200 ms instead of waiting
            ' for the 30 second interval.
            ForceCheck = True
        Catch ex As Exception
            WriteMon("Error", "Starting plugin: " & ex.Message)
            Exit Sub

        End Try
    End Sub

    ''' <summary>
    ''' Same flow for legacy plug-ins. They are found by name and instance instead of ID, get a
    ''' PluginHolder with the connection in obj_ref, and keep their instance name; their port
    ''' setting key includes the instance, as "COMPort_Name:Instance".
    ''' </summary>
    Public Sub AddExePlugin(piname As String, InstanceName As String, ByRef piobj As IAllRemoteAPI, ByRef client As IScsServiceClient, ipaddress As String)
        Dim ipi As PluginHolder = Nothing
        Dim create As Boolean
        Try
            Dim ialevel As Integer = piobj.AccessLevel
            ipi = PluginUtil.IOobjsPendingGet(piname, InstanceName)
            Dim rm As Enums.REGISTRATION_MODES
            If ialevel = 1 Then  'Plugin is free
                rm = Enums.REGISTRATION_MODES.REG_REGISTERED
            Else
                rm = CheckRegistrationStatus(piname.Trim)
            End If
            If rm <> Enums.REGISTRATION_MODES.REG_REGISTERED And rm <> Enums.REGISTRATION_MODES.REG_TRIAL And rm <> Enums.REGISTRATION_MODES.REG_READY_TO_REGISTER And ialevel <> 3 Then
                WriteMon("Error", "Cannot load plugin " & piname & ", no license or trial expired")
                client.Disconnect()
                Exit Sub
            End If
            If ipi Is Nothing Then
                If PluginUtil.pluginSetting.PluginSetToLoad(piname, InstanceName) Then
                    ipi = New PluginHolder
                    create = True
                Else
                    ipi = New PluginHolder
                    ipi.IsRemotePlugin = True
                    Dim ComPort As String = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & piname & ":" & InstanceName, "COM1")
                    ipi.sPortNumber = ComPort
                    If ipaddress.Contains(":") Then
                        ipi.ipaddress = ipaddress.Substring(0, ipaddress.IndexOf(":"))
                    Else
                        ipi.ipaddress = ipaddress
                    End If
                    create = True
                End If
            End If
            ipi.PluginId = ""  'Interface is EXE file so cannot have ID
            ipi.PluginName = piname
            ipi.InstanceName = InstanceName
            ipi.obj_ref = piobj
            ipi.client = client
            ipi.IsWaitingToConnect = False
            If create = True Then
                PluginUtil.IOobjsPending.Add(ipi)
            Else
                Dim idx As Integer = IOobjsPendingGetIndex(piname, InstanceName)
                If idx >= 0 Then PluginUtil.IOobjsPending.Item(idx) = ipi
            End If
            ForceCheck = True
        Catch ex As Exception
            WriteMon("Error", "Starting plugin: " & ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Shuts down every loaded plug-in in parallel, one thread per holder running ShutDownPITH, and
    ''' then waits against one shared 10 second deadline. Each Join gets only the time left: if the
    ''' first thread takes 7 seconds, the second gets at most 3, and once the deadline passes the
    ''' remaining threads are not waited for. IOobjs itself is not cleared here.
    ''' </summary>
    Friend Sub ShutdownIO()
        Dim ipi As AbstractPluginHolder
        Dim tasks As New List(Of Thread)()
        Dim i As Integer
        If Not PluginUtil.IOobjs Is Nothing Then
            WriteMon("Shutdown", "Shutting down all plug-ins.")
            i = 0
            Do While i < PluginUtil.IOobjs.Count
                ipi = PluginUtil.IOobjs.Values(i)
                If ipi IsNot Nothing Then
                    WriteMon("Shutdown", "Shutting down plug-in: " & ipi.PluginName)
                    Try
                        Dim t = New Thread(AddressOf ShutDownPITH)
                        t.Start(ipi)
                        tasks.Add(t)
                    Catch ex As Exception
                    End Try
                End If
                i += 1
            Loop
            Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(10000)
            Dim targetTime As Date = (DateTime.UtcNow + timeout)
            For Each t In tasks
                timeout = targetTime - DateTime.UtcNow
                If timeout <= TimeSpan.Zero Then Exit For
                t.Join(timeout)
            Next
            WriteMon(ELogType.Trace, "HomeSeer", "Finished shutting down all plug-ins.")
        End If
    End Sub

    ''' <summary>
    ''' Kills any plug-in executable that is still running, skipping plug-ins flagged
    ''' SupportsMultipleInstances. A holder whose catalogue lookup or kill throws is skipped
    ''' silently.
    ''' </summary>
    Friend Sub CheckPluginsEXETerminated()
        If PluginUtil.IOobjs Is Nothing Then Exit Sub
        WriteMon("Shutdown", "Shutting down all plug-ins.")
        Dim i As Integer = 0
        Do While i < PluginUtil.IOobjs.Count
            Dim ipi As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
            If ipi IsNot Nothing Then
                WriteMon("Shutdown", "Checking plug-in EXE: " & ipi.PluginName)
                Try

                    Dim cls2 As clsPlugInfo = Nothing
                    cls2 = TifList(ipi.PluginName & ":" & ipi.InstanceName)
                    If cls2.FileName <> "" And Not cls2.SupportsMultipleInstances Then
                        If IsEXERunning(cls2.FileName) Then
                            Console.WriteLine("Plugin " & cls2.PluginName & " did not shut down so killing EXE...")
                            KillUnmanagedProcess(cls2.FileName, 3000)
                        End If
                    End If

                Catch ex As Exception
                End Try
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Shutdown thread for one plug-in: it asks the plug-in to stop and disconnects it. For a
    ''' single-instance executable it then polls every 10 ms, for up to 10 seconds, for the process
    ''' to exit. It never kills the process; killing is left to CheckPluginsEXETerminated. Errors
    ''' are logged at trace level.
    ''' </summary>
    Private Sub ShutDownPITH(ByVal o As AbstractPluginHolder)
        Try
            If o IsNot Nothing Then
                Try
                    o.ShutdownIO()
                Catch ex As Exception
                End Try
                Try
                    o.client.Disconnect()
                Catch ex As Exception
                End Try
                Dim cls2 As clsPlugInfo = Nothing
                cls2 = TifList(o.PluginName & ":" & o.InstanceName)
                If cls2.FileName <> "" And Not cls2.SupportsMultipleInstances Then
                    Dim time As New Stopwatch
                    time.Start()
                    Do
                        Thread.Sleep(10)
                    Loop While IsEXERunning(cls2.FileName) And time.ElapsedMilliseconds < 10000
                End If

            End If
        Catch ex As Exception
            WriteMon(ELogType.Trace, "HomeSeer", $"Error while shutting down Plugin {o?.PluginId} : {ex.Message}")
        End Try


    End Sub

    ''' <summary>
    ''' Sends a batch of device control requests to plug-ins that match by name and instance, or by
    ''' PluginId. While gCatchingUp is set, the batch is first cut down to requests for
    ''' battery-operated devices. Five failed sends in a row set NoSetIO, after which the holder
    ''' receives no more batches through this method; a success resets the counter.
    ''' </summary>
    Public Sub SetIOMulti(ByVal pluginName As String, ByVal pluginInstance As String, ByVal colSend As List(Of CAPI.CAPIControl))
        Dim pi As AbstractPluginHolder
        Dim i As Integer
        Dim i2 As Integer = 1
        Dim dev As Classes.DeviceClass = Nothing
        If PluginUtil.IOobjs Is Nothing Then Exit Sub
        If colSend Is Nothing OrElse colSend.Count < 1 Then Exit Sub
        i = 0
        Do While i < PluginUtil.IOobjs.Count
            Try : pi = PluginUtil.IOobjs.Values(i) : Catch ex As Exception : pi = Nothing : End Try

            ' The filter runs on every loop pass, but after the first pass colSend already holds
            ' only battery-operated devices, so later passes keep the same list. Requests with Ref
            ' 0 or less, or for devices that are not found, are dropped.
            If gCatchingUp Then
                Dim colSend2 As New List(Of CAPI.CAPIControl)
                dev = Nothing
                For Each ctr As CAPI.CAPIControl In colSend

                    If ctr IsNot Nothing AndAlso ctr.Ref > 0 Then
                        Try
                            dev = DeviceListSync("K" & ctr.Ref.ToString)
                        Catch ex As Exception
                            dev = Nothing
                        End Try
                        If dev IsNot Nothing AndAlso dev.dvMISC_Check(Enums.dvMISC.BATTERY_OPERATED) Then
                            colSend2.Add(ctr)
                        End If
                    End If
                Next
                colSend = colSend2
            End If
            If pi IsNot Nothing Then
                ' Same precedence as in PollPluginDevice: (name and instance match) Or (name
                ' equals PluginId), and the And Not NoSetIO applies to the whole.
                If (pluginName = pi.PluginName And pluginInstance = pi.InstanceName Or pluginName = pi.PluginId) And Not pi.NoSetIO Then
                    Try
                        fDEBUG_PI_CALLS("Calling SetIOMulti:" & pi.PluginName)
                        pi.SetIOMulti(colSend)
                        pi.NoSetIOCounter = 0
                    Catch ex As Exception
                        pi.NoSetIOCounter += 1
                        If pi.NoSetIOCounter = 5 Then pi.NoSetIO = True
                    End Try
                End If
                i2 += 1
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Both location helpers call SetLocationsList with "Any" and True and differ only in the list
    ''' they return: this one returns the first list, and GetLocations2List returns the second
    ''' (Sarea). The third list is discarded.
    ''' </summary>
    Public Function GetLocationsList() As SortedList
        Dim cls As New SortedList
        Dim Sarea As New SortedList
        Dim Sloc As New SortedList
        SetLocationsList(cls, Sarea, Sloc, "Any", True)
        Return cls
    End Function

    Public Function GetLocations2List() As SortedList
        Dim cls As New SortedList
        Dim Sarea As New SortedList
        Dim Sloc As New SortedList
        SetLocationsList(cls, Sarea, Sloc, "Any", True)
        Return Sarea
    End Function

    ''' <summary>
    ''' Returns the plug-in's configuration HTML for one device. Only the first holder matching name
    ''' and instance (trimmed, ignoring case) is considered. It is called if it supports configuring
    ''' all devices, or supports ConfigDevice and owns the device, or supports adding devices and
    ''' newDevice is set. Any other case, a failed call or no match returns "".
    ''' </summary>
    Public Function GetPlugConfigDevice(ByVal pluginName As String, ByVal pluginInstance As String, ByRef dv As Classes.DeviceClass, ByVal user As String, ByVal rights As Integer, ByVal newDevice As Boolean) As String
        If pluginName Is Nothing Then Return ""
        If dv Is Nothing Then Return ""
        If user Is Nothing Then user = ""
        If String.IsNullOrEmpty(pluginName.Trim) Then Return ""

        If PluginUtil.IOobjs Is Nothing Then Return ""
        Dim i As Integer = 0

        Do While i < PluginUtil.IOobjs.Count
            Dim pi As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
            i += 1
            If pi IsNot Nothing Then
                If pi.PluginName IsNot Nothing Then
                    If pi.PluginName.Trim.ToLower = pluginName.Trim.ToLower Then
                        If pi.InstanceName.Trim.ToLower = pluginInstance.Trim.ToLower Then
                            Dim bSupportsConfigDeviceAll As Boolean

                            Try
                                bSupportsConfigDeviceAll = pi.SupportsConfigDeviceAll
                            Catch
                                bSupportsConfigDeviceAll = False
                            End Try
                            Dim bSupportsConfigDevice As Boolean
                            Dim bSupportsAddDevice As Boolean

                            ' When ConfigDeviceAll is supported, the other two flags are not read
                            ' and stay False, since they cannot change the outcome.
                            If Not bSupportsConfigDeviceAll Then
                                Try
                                    bSupportsConfigDevice = pi.SupportsConfigDevice
                                Catch
                                    bSupportsConfigDevice = False
                                End Try

                                Try
                                    bSupportsAddDevice = pi.SupportsAddDevice
                                Catch
                                    bSupportsAddDevice = False
                                End Try
                            End If

                            If bSupportsConfigDeviceAll Or (bSupportsConfigDevice And dv.HSInterface.ToLower = pluginName.ToLower And dv.HSInterfaceInstance = pluginInstance) Or (bSupportsAddDevice And newDevice) Then
                                Try
                                    ' The result is set through the function name and returned by
                                    ' Exit Function. An exception is logged instead, and Exit Do
                                    ' leads to the closing Return "".
                                    GetPlugConfigDevice = pi.ConfigDevice(dv.HSRef, user, rights, newDevice)
                                Catch ex As Exception
                                    WriteMon("Error", "Calling ConfigDevice in plugin " & pluginName & ":" & ex.Message)
                                    Exit Do
                                End Try
                                Exit Function
                            End If
                            Exit Do
                        End If
                    End If
                End If
            End If
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Forwards a posted device configuration form to the matching plug-in's ConfigDevicePost and
    ''' returns its verdict. Name and instance are compared ignoring case but are not trimmed. If a
    ''' matching holder throws, the error is logged and the scan goes on to the next holder. No
    ''' match gives ConfigDevicePostReturn.Other.
    ''' </summary>
    Public Function PluginConfigDevicePost(ByVal pluginName As String, ByVal pluginInstance As String, ByRef dv As Classes.DeviceClass, ByVal user As String, ByVal rights As Integer, ByVal data As String) As Enums.ConfigDevicePostReturn
        If pluginName Is Nothing Then Return Enums.ConfigDevicePostReturn.Other
        If String.IsNullOrEmpty(pluginName.Trim) Then Return Enums.ConfigDevicePostReturn.Other

        If PluginUtil.IOobjs IsNot Nothing Then
            Dim i As Integer = 0

            Do While i < PluginUtil.IOobjs.Count
                Dim pi As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
                i += 1
                If pi IsNot Nothing Then
                    If pi.PluginName IsNot Nothing AndAlso Not String.IsNullOrEmpty(pi.PluginName.Trim) Then
                        If pi.PluginName.ToLower = pluginName.ToLower And pi.InstanceName.ToLower = pluginInstance.ToLower Then
                            Try
                                Return pi.ConfigDevicePost(dv.HSRef, data, user, rights)
                            Catch ex As Exception
                                WriteMon("Error", "Calling PlugConfigDevicePost in plugin " & pluginName & "->" & ex.Message)
                                Continue Do
                            End Try
                        End If
                    End If
                End If
            Loop
        End If
        Return Enums.ConfigDevicePostReturn.Other
    End Function

    ''' <summary>
    ''' Replaces the data of an existing plug-in trigger in event evRef, found by TrigInfo.UID, and
    ''' saves the event. Problems come back as text, and "" means success; a UID of 0 or less
    ''' changes nothing and also returns "".
    ''' </summary>
    Public Function UpdatePlugTrigger(ByVal PlugName As String, ByVal evRef As Integer, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String
        'Check for NULL string and blank
        If PlugName Is Nothing Then Return "Sorry, the plug-in name provided was NOTHING"
        If String.IsNullOrEmpty(PlugName.Trim) Then Return "Sorry, the plug-in name provided was blank."
        Dim ev As Classes.EventClass = Nothing
        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev Is Nothing Then Return "Sorry, the event with reference ID " & evRef.ToString & " was not found."

        Dim trig As Classes.EvTrig_PLUGIN = Nothing
        Dim Found As Boolean = False
        Try

            If TrigInfo.UID > 0 Then
                For Each et As EvTrig_BASE In ev.Triggers.GetAll
                    If et IsNot Nothing Then
                        If et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                            trig = Nothing
                            Try : trig = DirectCast(et, EvTrig_PLUGIN) : Catch : trig = Nothing : End Try
                            If trig IsNot Nothing Then
                                If trig.mvarTI.UID = TrigInfo.UID Then
                                    Found = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
                If Not Found Then Return "Sorry, but event " & EventName(ev) & " does not contain a plug-in action with TriggerUID=" & TrigInfo.UID.ToString
                ' The stored data is replaced wholesale, then evRef and the plug-in name are set
                ' from this event and from the caller. Whatever evRef TrigInfo carries, the
                ' trigger stays with this event.
                trig.mvarTI = TrigInfo
                trig.mvarTI.evRef = ev.evRef
                trig.mvarPlugName = PlugName
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DBUpdateORadd, ev, ev.evRef)
                Return ""
            End If
        Catch ex As Exception
            Return "Error replacing an existing plug-in action with a new one: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Updates or adds a plug-in action in event evRef. With a UID above 0, the action with that
    ''' UID has its data replaced and the event is saved, or error text is returned if none matches.
    ''' With a UID of 0 or less, a new action is created and appended to the first conditional
    ''' action list. "" means success.
    ''' </summary>
    Public Function UpdatePlugAction(ByVal PlugName As String, ByVal evRef As Integer, ByVal ActionInfo As IPlugInAPI.strTrigActInfo) As String
        'Check for NULL string and blank
        If PlugName Is Nothing Then Return "Sorry, the plug-in name provided was NOTHING"
        If String.IsNullOrEmpty(PlugName.Trim) Then Return "Sorry, the plug-in name provided was blank."
        Dim ev As Classes.EventClass = Nothing
        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev Is Nothing Then Return "Sorry, the event with reference ID " & evRef.ToString & " was not found."

        Dim act As Classes.EvACT_PLUGIN = Nothing
        Dim Found As Boolean = False
        Try
            'See if this action already exists in the event based on UID!
            If ActionInfo.UID > 0 Then
                For Each ea As EvAct_BASE In ev.GetEventActions
                    If ea IsNot Nothing Then
                        If ea.Action_Type = ACTION_TYPE.PLUGIN_ACT Then
                            act = Nothing
                            Try
                                act = DirectCast(ea, EvACT_PLUGIN)
                            Catch
                                act = Nothing
                            End Try
                            If act IsNot Nothing Then
                                If act.mvarAI.UID = ActionInfo.UID Then
                                    Found = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
                If Not Found Then Return "Sorry, but event " & EventName(ev) & " does not contain a plug-in action with ActionUID=" & ActionInfo.UID.ToString
                ' As with triggers, evRef is reset to the event's own reference after ActionInfo
                ' is copied in.
                act.mvarAI = ActionInfo
                act.mvarAI.evRef = ev.evRef
                act.mvarPlugName = PlugName
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DBUpdateORadd, ev, ev.evRef)
                Return ""
            End If
        Catch ex As Exception
            Return "Error replacing an existing plug-in action with a new one: " & ex.Message
        End Try

        Try
            ' New actions get a UIMessage stamped with the current date and time, marking them as
            ' added by a plug-in. The event needs at least one conditional action list; otherwise
            ' Item(0) throws and the error text is returned.
            act = New Classes.EvACT_PLUGIN
            act.mvarAI = ActionInfo
            act.mvarPlugName = PlugName
            act.UIMessage = "This plug-in action was added by a plug-in on " & Now.ToLongDateString & " at " & Now.ToLongTimeString
            With ev.ConditionalActions.Item(0)
                .Add(act)
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DBUpdateORadd, ev, ev.evRef)
                Return ""
            End With
        Catch ex As Exception
            Return "Error adding a new plug-in action to the event: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Delivers a host event by PluginId when ID is given, otherwise by name and instance. Every
    ''' matching holder with a live interface gets the call, and each failure is logged without
    ''' stopping the others.
    ''' </summary>
    Public Sub HSEvent(ByVal pluginName As String, plugInInstance As String, ByVal ID As String, ByVal eventType As Integer, ByVal parms() As Object)

        Dim ipi As AbstractPluginHolder
        Dim i As Integer

        If PluginUtil.IOobjs Is Nothing Then Exit Sub

        ' Iterates over a copy of the holders, so plug-ins loading or unloading during a slow
        ' HSEvent call do not disturb the loop.
        Dim snapshot As AbstractPluginHolder() = PluginUtil.IOobjs.Values.ToArray()
            i = 0
            Do While i < snapshot.Length
                ipi = snapshot(i)
                If ipi IsNot Nothing Then
                    If ID <> "" Then
                        If ipi.PluginId = ID Then
                            Try
                                If Not ipi.HasNoInterface() Then
                                    ipi.HSEvent(eventType, parms)
                                End If
                            Catch ex As Exception
                                WriteMon("Error", "Calling HSEvent in VALBEDEX plugin " & pluginName & ", Instance " & plugInInstance & ":" & ex.Message, "", 0, "", 0, False, 0, 0)
                            End Try
                        End If
                    Else
                        If ipi.PluginName = pluginName And ipi.InstanceName = plugInInstance Then
                            Try
                                If Not ipi.HasNoInterface() Then
                                    ipi.HSEvent(eventType, parms)
                                End If
                            Catch ex As Exception
                                WriteMon("Error", "Calling HSEvent in HS3 plugin " & pluginName & ", Instance " & plugInInstance & ":" & ex.Message, "", 0, "", 0, False, 0, 0)
                            End Try
                        End If
                    End If
                End If
                i += 1
            Loop
    End Sub

    ''' <summary>
    ''' Expands replacement variables through Global_Utils.ReplacementVariables; on failure the
    ''' error text is returned in place of the result.
    ''' </summary>
    Public Function ReplaceVariables(ByVal sIn As String) As String
        Try
            Return Scheduler.Global_Utils.ReplacementVariables(sIn, False)
        Catch ex As Exception
            Return "Error in Replace Variables: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads the "&lt;exe&gt;.json" saved next to a plug-in executable and deserializes it as a
    ''' clsUpdaterItem. A missing file, an unreadable file or bad JSON all give Nothing.
    ''' </summary>
    Friend Function GetSavedPluginConfig(ByVal exefilename As String) As UpdaterV2.clsUpdaterItem
        Dim s As String
        Dim json As UpdaterV2.clsUpdaterItem

        Try
            Dim pi_file As String = FixPath(gExePath & "\" & exefilename & ".json")
            If File.Exists(pi_file) Then
                s = File.ReadAllText(pi_file)
                Dim cfg As New Newtonsoft.Json.JsonSerializerSettings
                ' TypeNameHandling.None means $type entries in the file are ignored, so only
                ' clsUpdaterItem and its declared member types are created.
                cfg.TypeNameHandling = TypeNameHandling.None
                json = Newtonsoft.Json.JsonConvert.DeserializeObject(Of UpdaterV2.clsUpdaterItem)(s, cfg)
                Return json
            End If
        Catch ex As Exception
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Decides whether the catalogued plug-in with this file name is the same install as the
    ''' updater item ui. Without a saved .json it counts as installed. Otherwise the package names
    ''' must match, both or neither must have an ID, and the beta state must agree. The install
    ''' counts as beta when any tag starts with "beta" ignoring case, so a tag "Beta2" against a
    ''' non-beta ui gives False. No catalogue entry with the file name gives False.
    ''' </summary>
    Friend Function PluginIsInstalled(ByVal plug_filename As String, ByVal ui As UpdaterV2.clsUpdaterItem) As Boolean
        Dim i As Integer
        Dim beta As Boolean
        Try
            Dim pi As clsPlugInfo = Nothing
            For i = 0 To gHSPI.TifList.Count - 1
                pi = gHSPI.TifList.GetByIndex(i)
                If pi.FileName.ToLower = plug_filename.ToLower Then
                    Dim pio As UpdaterV2.clsUpdaterItem = GetSavedPluginConfig(pi.FileName)
                    If pio IsNot Nothing Then
                        If pio.PackageName = ui.PackageName Then
                            If (String.IsNullOrEmpty(pi.ID) And Not String.IsNullOrEmpty(ui.ID)) Or (Not String.IsNullOrEmpty(pi.ID) And String.IsNullOrEmpty(ui.ID)) Then
                                Return False
                            End If
                            If pio.Tags IsNot Nothing Then
                                For Each t As String In pio.Tags
                                    If t.ToLower.StartsWith("beta") Then beta = True
                                Next
                            End If
                            If (ui.beta And Not beta) Or (Not ui.beta And beta) Then Return False
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return True   'If we are here then the plug-in is installed but the JSON file has not been converted so we will return instaleld = true
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Version of this callback API reported to plug-ins, fixed at 3.
    ''' </summary>
    Public ReadOnly Property APIVersion As Double Implements IAppCallbackAPI.APIVersion
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Returns a licence code for the base entry "piname:" and refreshes its RegistrationStatus
    ''' text. It returns 0 for an unknown plug-in or a failed lookup, and 3 for free plug-ins
    ''' (access level 1) without a lookup. Otherwise it returns 4 for ready to license, 3 for
    ''' licensed, 2 for trial, and 1 for unlicensed or any other result. Callers compare the result
    ''' against REGISTRATION_MODES values.
    ''' </summary>
    Public Function CheckRegistrationStatus(ByVal piname As String) As Integer Implements IAppCallbackAPI.CheckRegistrationStatus
        Dim rm As Enums.REGISTRATION_MODES
        Dim cls As Classes.clsPlugInfo = TifList(piname & ":")
        If cls Is Nothing Then Return 0
        If cls.AccessLevel = 1 Then Return 3
        rm = Enums.REGISTRATION_MODES.REG_UNREG
        cls.RegistrationStatus = "Unlicensed"
        Try
            rm = clsRegister.GetRegistrationStatus(cls.PluginName, False, False, cls.HSOwned, cls.ID)
        Catch ex As Exception
            Return 0
        End Try
        Select Case rm
            Case Enums.REGISTRATION_MODES.REG_READY_TO_REGISTER
                cls.RegistrationStatus = "Ready to License"
                Return 4
            Case Enums.REGISTRATION_MODES.REG_REGISTERED
                cls.RegistrationStatus = "Licensed"
                Return 3
            Case Enums.REGISTRATION_MODES.REG_TRIAL
                cls.RegistrationStatus = "Trial"
                Return 2
            Case Enums.REGISTRATION_MODES.REG_UNREG
                cls.RegistrationStatus = "Unlicensed"
                Return 1
        End Select
        Return 1
    End Function

    ''' <summary>
    ''' Adds a plug-in to the speak proxy list, looking it up first as an ID and then as a name with
    ''' instance "". gSpeakProxy is set True even when no holder is found. A second registration
    ''' under the same PIName makes SortedList.Add throw; the exception is ignored, so the first
    ''' holder stays registered.
    ''' </summary>
    Public Sub RegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterProxySpeakPlug
        If PIName Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub
        gSpeakProxy = True
        Dim ph As AbstractPluginHolder = Nothing
        ph = PluginUtil.GetPluginHolderByID(PIName)
        If ph Is Nothing Then
            ph = PluginUtil.GetPlugin(PIName, "")
        End If
        If ph IsNot Nothing Then
            If gSpeakProxyCol Is Nothing Then
                gSpeakProxyCol = New SortedList
            End If
            Try
                gSpeakProxyCol.Add(PIName, ph)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes PIName from the speak proxy list and clears gSpeakProxy once the list is empty or
    ''' was never created. A Remove on a missing list throws, and the exception is ignored.
    ''' </summary>
    Public Sub UnRegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.UnRegisterProxySpeakPlug
        Try
            gSpeakProxyCol.Remove(PIName)
        Catch ex As Exception
        End Try
        If gSpeakProxyCol Is Nothing Then
            gSpeakProxy = False
            Exit Sub
        End If
        If gSpeakProxyCol.Count < 1 Then
            gSpeakProxy = False
        End If
    End Sub

    ''' <summary>
    ''' Subscribes a plug-in to one event type; values outside Enums.HSEvent and blank names are
    ''' ignored. The key is "K" &amp; name &amp; ":" &amp; instance &amp; "_" &amp; the enum member
    ''' name, so registering the same type twice produces the same key. A duplicate key raising
    ''' ArgumentException is ignored, which keeps the first registration.
    ''' </summary>
    Public Sub RegisterEventCB(ByVal evtype As Enums.HSEvent, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterEventCB
        If Not [Enum].IsDefined(GetType(Enums.HSEvent), evtype) Then Exit Sub
        If PIName Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub
        Dim cb As New objcb
        cb.PIName = PIName
        cb.PIInstance = PIInstance
        cb.evtype = evtype
        cb.Script = ""
        Try
            CBObjList.Add("K" & cb.PIName & ":" & cb.PIInstance & "_" & evtype.ToString, cb)
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Subscription by ID: name and instance are blank, so the key becomes "K" &amp; ID &amp; ":_"
    ''' &amp; the enum member name.
    ''' </summary>
    Public Sub RegisterEventCBByID(ByVal evtype As Enums.HSEvent, ByVal ID As String)
        If Not [Enum].IsDefined(GetType(Enums.HSEvent), evtype) Then Exit Sub
        If ID Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(ID) Then Exit Sub
        Dim cb As New objcb
        cb.ID = ID
        cb.PIName = ""
        cb.PIInstance = ""
        cb.evtype = evtype
        cb.Script = ""
        Try
            CBObjList.Add("K" & cb.ID & ":" & cb.PIInstance & "_" & evtype.ToString, cb)
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Throws if the web server does not exist yet, so a plug-in that registers too early gets an
    ''' exception instead of losing the link silently.
    ''' </summary>
    Public Sub RegisterLink(ByVal cbo As WebPageDesc) Implements IAppCallbackAPI.RegisterLink
        If gWebServer Is Nothing Then
            Throw New Exception("The HomeSeer web server object is not initialized!")
        End If
        gWebServer.RegisterLinkEx(cbo)
    End Sub

    ''' <summary>
    ''' Passes "*" in the instance position to UnRegisterLinks.
    ''' </summary>
    Public Sub UnRegisterAllLinks(ByVal PIName As String) Implements IAppCallbackAPI.UnRegisterAllLinks
        gWebServer.UnRegisterLinks(PIName, "*")
    End Sub

    Public Sub RegisterConfigLink(ByVal cbo As WebPageDesc) Implements IAppCallbackAPI.RegisterConfigLink
        If gWebServer Is Nothing Then
            Throw New Exception("The HomeSeer web server object is not initialized!")
        End If
        gWebServer.RegisterConfigLink(cbo)
    End Sub

    ''' <summary>
    ''' The three generic event callbacks only delegate to their _Real helpers.
    ''' </summary>
    Public Sub RegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterGenericEventCB
        RegisterGenericEventCB_Real(GenericType, PIName, PIInstance)
    End Sub

    Public Sub UnRegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.UnRegisterGenericEventCB
        UnRegisterGenericEventCB_Real(GenericType, PIName, PIInstance)
    End Sub

    Public Sub RaiseGenericEventCB(ByVal GenericType As String, ByVal Parms() As Object, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RaiseGenericEventCB
        RaiseGenericEventCB_Real(GenericType, Parms, PIName)
    End Sub

    ''' <summary>
    ''' Lists, for Plug_Name, the main triggers of events that have a plug-in trigger whose type
    ''' equals TrigID. A SubTrig below 0 accepts any subtype; otherwise the subtype must match too.
    ''' Names are compared trimmed and ignoring case. Each match comes back as a new strTrigActInfo
    ''' copied from the stored one, with the event reference filled in. Errors are logged and end
    ''' the search with what was found so far.
    ''' </summary>
    Public Function TriggerMatches(ByVal Plug_Name As String, ByVal TrigID As Integer, ByVal SubTrig As Integer) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.TriggerMatches
        Dim col As New List(Of IPlugInAPI.strTrigActInfo)
        If Plug_Name Is Nothing Then Return col.ToArray
        If String.IsNullOrEmpty(Plug_Name.Trim) Then Return col.ToArray
        Dim evList As List(Of Classes.EventClass)
        Dim trigs() As Classes.EvTrig_BASE
        Dim trig As Classes.EvTrig_PLUGIN = Nothing
        Dim TAInfo As IPlugInAPI.strTrigActInfo
        TAInfo = New IPlugInAPI.strTrigActInfo
        ' A name containing ":" is reduced by MidString with ":" as the delimiter before
        ' comparing; this method does not check the instance.
        If Plug_Name.Contains(":") Then
            Plug_Name = MidString(Plug_Name, 1, ":")
        End If
        Try
            If EventManager.Count() < 1 Then Return col.ToArray
            evList = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.PLUGIN_TRIG)
            If evList Is Nothing Then Return col.ToArray
            If evList.Count < 1 Then Return col.ToArray
            For Each ev As Classes.EventClass In evList
                If ev IsNot Nothing Then
                    trigs = ev.Triggers.GetAllMains
                    If trigs IsNot Nothing AndAlso trigs.Count >= 1 Then
                        For Each et As Classes.EvTrig_BASE In trigs
                            If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                                trig = Nothing
                                Try : trig = DirectCast(et, EvTrig_PLUGIN) : Catch : trig = Nothing : End Try
                                If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower Then
                                    ' SubTrig below 0 is the wildcard: TrigID 2 with SubTrig -1
                                    ' matches every type 2 trigger of the plug-in, while SubTrig 1
                                    ' matches only those whose TriggerSubType is 1.
                                    If SubTrig < 0 Then
                                        If trig.PlugTriggerType = TrigID Then
                                            TAInfo = New IPlugInAPI.strTrigActInfo
                                            TAInfo.evRef = ev.evRef
                                            TAInfo.TANumber = trig.mvarTI.TANumber
                                            TAInfo.SubTANumber = trig.mvarTI.SubTANumber
                                            TAInfo.UID = trig.mvarTI.UID
                                            TAInfo.DataIn = trig.mvarTI.DataIn
                                            TAInfo.Instance = trig.mvarTI.Instance
                                            col.Add(TAInfo)
                                        End If
                                    ElseIf trig.PlugTriggerType = TrigID And trig.TriggerSubType = SubTrig Then
                                        TAInfo = New IPlugInAPI.strTrigActInfo
                                        TAInfo.evRef = ev.evRef
                                        TAInfo.TANumber = trig.mvarTI.TANumber
                                        TAInfo.SubTANumber = trig.mvarTI.SubTANumber
                                        TAInfo.UID = trig.mvarTI.UID
                                        TAInfo.DataIn = trig.mvarTI.DataIn
                                        TAInfo.Instance = trig.mvarTI.Instance
                                        col.Add(TAInfo)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Exception in TriggerMatches called from " & Plug_Name & ":" & ex.Message, "#FF0000")
        End Try
        Return col.ToArray
    End Function

    ''' <summary>
    ''' Instance-aware version of TriggerMatches: the trigger's pi_Instance must also equal
    ''' Plug_Inst (trimmed, ignoring case), and a Nothing instance is treated as "".
    ''' </summary>
    Public Function TriggerMatchesInst(ByVal Plug_Name As String, ByVal Plug_Inst As String, ByVal TrigID As Integer, ByVal SubTrig As Integer) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.TriggerMatchesInst
        Dim col As New List(Of IPlugInAPI.strTrigActInfo)
        If Plug_Name Is Nothing Then Return col.ToArray
        If String.IsNullOrEmpty(Plug_Name.Trim) Then Return col.ToArray
        If Plug_Inst Is Nothing Then Plug_Inst = ""
        Dim evList As List(Of Classes.EventClass)
        Dim trigs() As Classes.EvTrig_BASE
        Dim trig As Classes.EvTrig_PLUGIN = Nothing
        Dim TAInfo As IPlugInAPI.strTrigActInfo
        TAInfo = New IPlugInAPI.strTrigActInfo
        If Plug_Name.Contains(":") Then
            Plug_Name = MidString(Plug_Name, 1, ":")
        End If
        Try
            If EventManager.Count() < 1 Then Return col.ToArray
            evList = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.PLUGIN_TRIG)
            If evList Is Nothing Then Return col.ToArray
            If evList.Count < 1 Then Return col.ToArray
            For Each ev As Classes.EventClass In evList
                If ev IsNot Nothing Then
                    trigs = ev.Triggers.GetAllMains
                    If trigs IsNot Nothing AndAlso trigs.Count >= 1 Then
                        For Each et As Classes.EvTrig_BASE In trigs
                            If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                                trig = Nothing
                                Try : trig = DirectCast(et, EvTrig_PLUGIN) : Catch : trig = Nothing : End Try
                                If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower AndAlso trig.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                    If SubTrig < 0 Then
                                        If trig.PlugTriggerType = TrigID Then
                                            TAInfo = New IPlugInAPI.strTrigActInfo
                                            TAInfo.evRef = ev.evRef
                                            TAInfo.TANumber = trig.mvarTI.TANumber
                                            TAInfo.SubTANumber = trig.mvarTI.SubTANumber
                                            TAInfo.UID = trig.mvarTI.UID
                                            TAInfo.DataIn = trig.mvarTI.DataIn
                                            TAInfo.Instance = trig.mvarTI.Instance
                                            col.Add(TAInfo)
                                        End If
                                    ElseIf trig.PlugTriggerType = TrigID And trig.TriggerSubType = SubTrig Then
                                        TAInfo = New IPlugInAPI.strTrigActInfo
                                        TAInfo.evRef = ev.evRef
                                        TAInfo.TANumber = trig.mvarTI.TANumber
                                        TAInfo.SubTANumber = trig.mvarTI.SubTANumber
                                        TAInfo.UID = trig.mvarTI.UID
                                        TAInfo.DataIn = trig.mvarTI.DataIn
                                        TAInfo.Instance = trig.mvarTI.Instance
                                        col.Add(TAInfo)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Exception in TriggerMatchesINST called for " & Plug_Name & ", Inst=" & Plug_Inst & ":" & ex.Message, "#FF0000")
        End Try
        Return col.ToArray
    End Function

    ''' <summary>
    ''' Queues an evaluation of the plug-in's trigger, stamped with the current time, and returns
    ''' without waiting for it. Blank names are ignored.
    ''' </summary>
    Public Sub TriggerFire(ByVal Plug_Name As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) Implements IAppCallbackAPI.TriggerFire
        If Plug_Name Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Plug_Name.Trim) Then Exit Sub
        Trigger.TriggerEvalEnqueue(New Classes.clsEventTriggerEval_PLUGIN With {.PlugName = Plug_Name, .PlugTrigger = TrigInfo, .TimeVal = Now}, False)
    End Sub

    ''' <summary>
    ''' The list from GetTriggersWithCondition without its condition flags.
    ''' </summary>
    Public Function GetTriggers(ByVal PIName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetTriggers
        Dim col As New List(Of IPlugInAPI.strTrigActInfo)
        For Each kvp As KeyValuePair(Of IPlugInAPI.strTrigActInfo, Boolean) In GetTriggersWithCondition(PIName)
            col.Add(kvp.Key)
        Next
        Return col.ToArray
    End Function

    ''' <summary>
    ''' Collects the stored trigger info of every plug-in trigger that belongs to PIName, paired
    ''' with True when it works as a condition. Conditions are event triggers that are not main
    ''' triggers, conditions inside actions, and group global conditions; main triggers come back
    ''' with False. Names are compared trimmed and ignoring case, and a name containing ":" is
    ''' reduced at the colon first.
    ''' </summary>
    Public Function GetTriggersWithCondition(ByVal PIName As String) As List(Of KeyValuePair(Of IPlugInAPI.strTrigActInfo, Boolean))
        Dim col As New List(Of KeyValuePair(Of IPlugInAPI.strTrigActInfo, Boolean))
        Dim evList As List(Of Classes.EventClass)
        Dim trig As Classes.EvTrig_PLUGIN
        Dim groups() As Classes.EventGroup
        If PIName Is Nothing Then Return col
        If String.IsNullOrEmpty(PIName.Trim) Then Return col
        trig = Nothing
        Try
            evList = EventManager.GetEvents("All Groups", "All Types")
        Catch ex As Exception
            evList = Nothing
        End Try
        If PIName.Contains(":") Then
            PIName = MidString(PIName, 1, ":")
        End If
        If evList IsNot Nothing AndAlso evList.Count > 0 Then
            For Each ev As Classes.EventClass In evList
                If ev IsNot Nothing Then
                    Dim conds() As Classes.EvTrig_BASE
                    If ev.Triggers IsNot Nothing AndAlso ev.Triggers.Count > 0 Then
                        Dim mains() As Classes.EvTrig_BASE = ev.Triggers.GetAllMains
                        For Each et As Classes.EvTrig_BASE In ev.Triggers.GetAll
                            If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                                Try
                                    trig = DirectCast(et, EvTrig_PLUGIN)
                                Catch
                                    trig = Nothing
                                End Try
                                If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = PIName.Trim.ToLower Then
                                    ' A trigger is a condition unless Array.IndexOf finds it among
                                    ' GetAllMains; with no main list at all, every trigger counts
                                    ' as a condition.
                                    Dim isCondition As Boolean = mains Is Nothing OrElse Array.IndexOf(mains, et) < 0
                                    col.Add(New KeyValuePair(Of IPlugInAPI.strTrigActInfo, Boolean)(trig.mvarTI, isCondition))
                                End If
                            End If
                        Next
                    End If
                    conds = ev.GetAllActionConditions
                    If conds IsNot Nothing Then
                        For Each et As Classes.EvTrig_BASE In conds
                            If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                                Try
                                    trig = DirectCast(et, EvTrig_PLUGIN)
                                Catch
                                    trig = Nothing
                                End Try
                                If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = PIName.Trim.ToLower Then
                                    col.Add(New KeyValuePair(Of IPlugInAPI.strTrigActInfo, Boolean)(trig.mvarTI, True))
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        ' Global conditions are read per group after the event loop, so each group's conditions
        ' are added once, however many events the group holds.
        Try
            groups = EventManager.DBGetGroups
        Catch ex As Exception
            groups = Nothing
        End Try
        If groups IsNot Nothing Then
            For Each grp As Classes.EventGroup In groups
                If grp IsNot Nothing AndAlso grp.GlobalConditions IsNot Nothing Then
                    For Each et As Classes.EvTrig_BASE In grp.GlobalConditions.GetAll
                        If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                            Try
                                trig = DirectCast(et, EvTrig_PLUGIN)
                            Catch
                                trig = Nothing
                            End Try
                            If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = PIName.Trim.ToLower Then
                                col.Add(New KeyValuePair(Of IPlugInAPI.strTrigActInfo, Boolean)(trig.mvarTI, True))
                            End If
                        End If
                    Next
                End If
            Next
        End If
        Return col
    End Function

    ''' <summary>
    ''' Like GetTriggersWithCondition without the flags, but the trigger's instance must also match
    ''' Plug_Inst. A Nothing instance means "", which matches only triggers without an instance.
    ''' </summary>
    Public Function GetTriggersInst(ByVal Plug_Name As String, ByVal Plug_Inst As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetTriggersInst
        Dim col As New List(Of IPlugInAPI.strTrigActInfo)
        Dim evList As List(Of Classes.EventClass)
        Dim trig As Classes.EvTrig_PLUGIN
        Dim groups() As Classes.EventGroup
        If Plug_Name Is Nothing Then Return col.ToArray
        If String.IsNullOrEmpty(Plug_Name.Trim) Then Return col.ToArray
        If Plug_Inst Is Nothing Then Plug_Inst = ""
        trig = Nothing
        Try
            evList = EventManager.GetEvents("All Groups", "All Types")
        Catch ex As Exception
            evList = Nothing
        End Try
        If Plug_Name.Contains(":") Then
            Plug_Name = MidString(Plug_Name, 1, ":")
        End If
        If evList IsNot Nothing AndAlso evList.Count > 0 Then
            For Each ev As Classes.EventClass In evList
                If ev IsNot Nothing Then
                    Dim conds() As Classes.EvTrig_BASE
                    If ev.Triggers IsNot Nothing AndAlso ev.Triggers.Count > 0 Then
                        For Each et As Classes.EvTrig_BASE In ev.Triggers.GetAll
                            If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                                Try
                                    trig = DirectCast(et, EvTrig_PLUGIN)
                                Catch
                                    trig = Nothing
                                End Try
                                If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower AndAlso trig.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                    col.Add(trig.mvarTI)
                                End If
                            End If
                        Next
                    End If
                    conds = ev.GetAllActionConditions
                    If conds IsNot Nothing Then
                        For Each et As Classes.EvTrig_BASE In conds
                            If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                                Try
                                    trig = DirectCast(et, EvTrig_PLUGIN)
                                Catch
                                    trig = Nothing
                                End Try
                                If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower AndAlso trig.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                    col.Add(trig.mvarTI)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Try
            groups = EventManager.DBGetGroups
        Catch ex As Exception
            groups = Nothing
        End Try
        If groups IsNot Nothing Then
            For Each grp As Classes.EventGroup In groups
                If grp IsNot Nothing AndAlso grp.GlobalConditions IsNot Nothing Then
                    For Each et As Classes.EvTrig_BASE In grp.GlobalConditions.GetAll
                        If et IsNot Nothing AndAlso et.TriggerType = TRIGGER_TYPE.PLUGIN_TRIG Then
                            Try
                                trig = DirectCast(et, EvTrig_PLUGIN)
                            Catch
                                trig = Nothing
                            End Try
                            If trig IsNot Nothing AndAlso Not String.IsNullOrEmpty(trig.pi_Name.Trim) AndAlso trig.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower AndAlso trig.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                col.Add(trig.mvarTI)
                            End If
                        End If
                    Next
                End If
            Next
        End If
        Return col.ToArray
    End Function

    ''' <summary>
    ''' Lists the stored action info of every plug-in action whose mvarPlugName equals PIName
    ''' (trimmed, ignoring case), in each event's own actions and in its group's global actions.
    ''' Unlike the trigger lookups, the name is not cut at a colon.
    ''' </summary>
    Public Function GetActions(ByVal PIName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetActions
        Dim col As New List(Of IPlugInAPI.strTrigActInfo)
        Dim evList As List(Of Classes.EventClass)
        Dim ea As Classes.EvAct_BASE
        Dim act As Classes.EvACT_PLUGIN
        If PIName Is Nothing Then Return col.ToArray
        If String.IsNullOrEmpty(PIName.Trim) Then Return col.ToArray
        Try
            evList = EventManager.GetEvents("All Groups", "All Types")
        Catch ex As Exception
            evList = Nothing
        End Try
        If evList IsNot Nothing AndAlso evList.Count > 0 Then
            ea = Nothing
            act = Nothing
            For Each ev As Classes.EventClass In evList
                If ev IsNot Nothing Then
                    For Each ea In ev.GetEventActions
                        If ea IsNot Nothing AndAlso ea.Action_Type = ACTION_TYPE.PLUGIN_ACT Then
                            Try
                                act = DirectCast(ea, EvACT_PLUGIN)
                            Catch
                                act = Nothing
                            End Try
                            If act IsNot Nothing AndAlso Not String.IsNullOrEmpty(act.pi_Name.Trim) AndAlso act.mvarPlugName.Trim.ToLower = PIName.Trim.ToLower Then
                                col.Add(act.mvarAI)
                            End If
                        End If
                    Next
                    If ev.EvGroup IsNot Nothing AndAlso ev.EvGroup.GlobalActions IsNot Nothing AndAlso ev.EvGroup.GlobalActions.Count >= 1 Then
                        For Each ea In ev.EvGroup.GlobalActions.GetAll
                            If ea IsNot Nothing AndAlso ea.Action_Type = ACTION_TYPE.PLUGIN_ACT Then
                                Try
                                    act = DirectCast(ea, EvACT_PLUGIN)
                                Catch
                                    act = Nothing
                                End Try
                                If act IsNot Nothing AndAlso Not String.IsNullOrEmpty(act.pi_Name.Trim) AndAlso act.mvarPlugName.Trim.ToLower = PIName.Trim.ToLower Then
                                    col.Add(act.mvarAI)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return col.ToArray
    End Function

    ''' <summary>
    ''' Instance-aware version of GetActions. A Nothing or blank instance falls back to GetActions,
    ''' which returns the actions of all instances.
    ''' </summary>
    Public Function GetActionsInst(ByVal Plug_Name As String, ByVal Plug_Inst As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetActionsInst
        Dim col As New List(Of IPlugInAPI.strTrigActInfo)
        Dim evList As List(Of Classes.EventClass)
        Dim ea As Classes.EvAct_BASE
        Dim act As Classes.EvACT_PLUGIN
        If Plug_Name Is Nothing Then Return col.ToArray
        If String.IsNullOrEmpty(Plug_Name.Trim) Then Return col.ToArray
        If Plug_Inst Is Nothing Then Return GetActions(Plug_Name)
        If String.IsNullOrEmpty(Plug_Inst.Trim) Then Return GetActions(Plug_Name)
        Try
            evList = EventManager.GetEvents("All Groups", "All Types")
        Catch ex As Exception
            evList = Nothing
        End Try
        If evList IsNot Nothing AndAlso evList.Count > 0 Then
            ea = Nothing
            act = Nothing
            For Each ev As Classes.EventClass In evList
                If ev IsNot Nothing Then
                    For Each ea In ev.GetEventActions
                        If ea IsNot Nothing AndAlso ea.Action_Type = ACTION_TYPE.PLUGIN_ACT Then
                            Try
                                act = DirectCast(ea, EvACT_PLUGIN)
                            Catch
                                act = Nothing
                            End Try
                            If act IsNot Nothing AndAlso Not String.IsNullOrEmpty(act.pi_Name.Trim) AndAlso act.mvarPlugName.Trim.ToLower = Plug_Name.Trim.ToLower AndAlso act.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                col.Add(act.mvarAI)
                            End If
                        End If
                    Next
                    If ev.EvGroup IsNot Nothing AndAlso ev.EvGroup.GlobalActions IsNot Nothing AndAlso ev.EvGroup.GlobalActions.Count >= 1 Then
                        For Each ea In ev.EvGroup.GlobalActions.GetAll
                            If ea IsNot Nothing AndAlso ea.Action_Type = ACTION_TYPE.PLUGIN_ACT Then
                                Try
                                    act = DirectCast(ea, EvACT_PLUGIN)
                                Catch
                                    act = Nothing
                                End Try
                                If act IsNot Nothing AndAlso Not String.IsNullOrEmpty(act.pi_Name.Trim) AndAlso act.mvarPlugName.Trim.ToLower = Plug_Name.Trim.ToLower AndAlso act.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                    col.Add(act.mvarAI)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return col.ToArray
    End Function

    ''' <summary>
    ''' These three helpers let a plug-in add keyed entries to the device utility page's
    ''' pageCommands, divToUpdate and propertySet collections.
    ''' </summary>
    Public Sub ConfigPageCommandsAdd(ByVal key As String, ByVal value As String) Implements IAppCallbackAPI.ConfigPageCommandsAdd
        PageBuilderAndMenu.PageBuilderInit.DeviceUtilityPage.pageCommands.Add(key, value)
    End Sub

    Public Sub ConfigDivToUpdateAdd(ByVal key As String, ByVal value As String) Implements IAppCallbackAPI.ConfigDivToUpdateAdd
        PageBuilderAndMenu.PageBuilderInit.DeviceUtilityPage.divToUpdate.Add(key, value)
    End Sub

    Public Sub ConfigPropertySetAdd(ByVal key As String, ByVal value As String) Implements IAppCallbackAPI.ConfigPropertySetAdd
        PageBuilderAndMenu.PageBuilderInit.DeviceUtilityPage.propertySet.Add(key, value)
    End Sub

    ''' <summary>
    ''' Runs inside the temporary AppDomain created by PluginAttributes.Process. Because it derives
    ''' from MarshalByRefObject, the caller holds a proxy, so ProcessAssembly runs in that domain
    ''' and the plug-in assembly is loaded there rather than in the main domain. The public fields
    ''' are read back through the proxy afterwards.
    ''' </summary>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class Worker
        Inherits MarshalByRefObject
        Public filename As String = ""
        Public classname As String = ""
        Public plugname As String = ""
        Public comport As Boolean
        Public capabilites As Integer
        Public successful As Boolean
        Public pluginIsSerialized As Boolean
        Public accessLevel As Integer
        Public supportsMultipleInstances As Boolean
        Public supportsMultipleInstancesSingleEXE As Boolean
        ''' <summary>
        ''' Late-bound plug-in instance, whose members are read by name at run time.
        ''' </summary>
        Public plugobj As Object
        Public gpath As String = ""
        Public errorMessage As String = ""
        Public sHSOwned As String = ""
        Public ID As String = ""

        ''' <summary>
        ''' Loads the plug-in class and reads its properties, and the ID read decides the kind. If
        ''' ID can be read, the plug-in is treated as modern: capabilites is set to 4 and
        ''' multi-instance support to False. If that late-bound read throws, the legacy properties
        ''' are read instead. Name and AccessLevel are read in both cases, and HSOwned is read only
        ''' if present. successful is set only after the name and access level reads have worked.
        ''' </summary>
        Public Sub ProcessAssembly()

            plugobj = LoadClassByName(filename, classname, Nothing, pluginIsSerialized)

            If plugobj IsNot Nothing Then
                Try
                    ID = plugobj.ID
                    capabilites = 4
                    supportsMultipleInstances = False
                    supportsMultipleInstancesSingleEXE = False
                Catch ex As Exception
                    capabilites = plugobj.capabilities
                    supportsMultipleInstances = plugobj.SupportsMultipleInstances
                    supportsMultipleInstancesSingleEXE = plugobj.SupportsMultipleInstancesSingleEXE
                    comport = plugobj.HSCOMPort
                End Try
                plugname = plugobj.name
                accessLevel = plugobj.AccessLevel
                Try
                    sHSOwned = plugobj.HSOwned
                Catch ex As Exception
                End Try

                successful = True
            End If
        End Sub

        ''' <summary>
        ''' Loads the executable from a byte array into the current domain, the worker's temporary
        ''' one, and creates vstrClassName with its parameterless constructor. Each problem (missing
        ''' file, load failure, constructor exception, unknown class) appends its own message to
        ''' errorMessage and gives Nothing. IsSerialized reports whether the assembly's class named
        ''' "HSPI" is marked Serializable.
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
        Public Function LoadClassByName(ByVal vstrAssemblyName As String, ByVal vstrClassName As String, ByVal vArgs() As Object, ByRef IsSerialized As Boolean) As Object
            Dim loadedAssembly As System.Reflection.Assembly
            Dim ret As Object = Nothing
            ' Existence is checked with Dir, which returns "" when no file matches.
            If Dir(FixPath(gpath & "\" & vstrAssemblyName), FileAttribute.Normal).Equals("") Then
                errorMessage &= "Error, File not found looking for plugin file: " & vstrAssemblyName
                Return Nothing
            End If

            Try

                ' Loading from bytes with AppDomain.Load means the runtime does not keep the
                ' executable file open. FileShare.ReadWrite lets the read succeed even while
                ' another process has the file open for writing.
                Dim fStream As FileStream = New FileStream(FixPath(gpath & "\" & vstrAssemblyName), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim binaryReader As BinaryReader = New BinaryReader(fStream)
                Dim bytes As Byte() = binaryReader.ReadBytes(Convert.ToInt32(fStream.Length))
                fStream.Close()
                binaryReader.Close()
                loadedAssembly = System.AppDomain.CurrentDomain.Load(bytes)

                ' Looks for a class whose simple name is "HSPI"; if there is none, IsSerialized
                ' keeps its previous value.
                Dim t2 As Type = GetMethodAttributesForClass(loadedAssembly, "HSPI")
                If t2 IsNot Nothing Then
                    If t2.IsSerializable Then
                        IsSerialized = True
                    Else
                        IsSerialized = False
                    End If
                End If
            Catch ex As ReflectionTypeLoadException
                ' ReflectionTypeLoadException comes from GetTypes when dependent types cannot
                ' load. Each loader exception's message is appended, so the log shows which
                ' dependency failed.
                errorMessage &= "Warning, Cannot load EXE file (possibly missing dependencies) " & vstrAssemblyName & ": " & ex.Message
                Try
                    For Each ex0 As Exception In ex.LoaderExceptions
                        errorMessage &= "Warning, Error details with EXE " & vstrAssemblyName & ": " & ex0.Message
                    Next
                Catch ex1 As Exception
                End Try
                Return Nothing
            Catch ex As BadImageFormatException
                errorMessage &= "Error loading the plugin EXE: " & ex.Message
                Return Nothing
            Catch ex As Exception
                errorMessage &= "Warning, Cannot load EXE (possibly missing dependencies) " & vstrAssemblyName & ": " & ex.Message
                Return Nothing
            End Try

            'retrieve the class by its full name from the loaded assembly
            'create instance of the requested class
            Try
                ' With ignoreCase False, "HSPI_Foo.HSPI" will not find a class declared as
                ' "Hspi_Foo.HSPI".
                ret = loadedAssembly.CreateInstance(vstrClassName, False, System.Reflection.BindingFlags.CreateInstance, Nothing, vArgs, Nothing, Nothing)
            Catch ex2 As Exception
                errorMessage &= "Error, Creating plugin instance: " & vstrAssemblyName & "->" & ex2.Message & "->" & ex2.InnerException?.Message
                Return Nothing
            End Try
            If ret Is Nothing Then
                errorMessage &= "Error, Class not found in plugin EXE, maybe namespace is not correct,? Note filename is case sensitive!: " & vstrAssemblyName & " Class: " & vstrClassName & "->"
            Else
                Return ret
            End If

            Return Nothing

        End Function
        ''' <summary>
        ''' Returns the first class in the assembly whose simple Name equals class_name, ignoring
        ''' namespaces. The runtime type name of the assembly object is checked because different
        ''' runtimes use different Assembly subclasses.
        ''' </summary>
        Private Function GetMethodAttributesForClass(ByVal oObj As Object, ByVal class_name As String) As Type

            Dim asblobj As Type = Nothing
            Dim asblobjarray As Type() = Nothing
            Select Case oObj.GetType.ToString
                Case "System.Reflection.RuntimeAssembly"
                    asblobjarray = CType(oObj, Reflection.Assembly).GetTypes
                Case "System.Reflection.Assembly"
                    asblobjarray = CType(oObj, Reflection.Assembly).GetTypes
                Case "System.Reflection.MonoAssembly"
                    'MONO 2.1.4 version
                    asblobjarray = CType(oObj, Reflection.Assembly).GetTypes

                Case Else 'Error type could not be found
                    WriteMon("Error", "Checking assembly, could not find proper class, did find: " & oObj.GetType.ToString)
                    asblobjarray.SetValue(oObj, 0)
            End Select

            If asblobjarray Is Nothing Then Return Nothing
            For Each asblobj In asblobjarray
                If asblobj.IsClass Then
                    If asblobj.Name = class_name Then Return asblobj
                End If
            Next asblobj
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Holds one executable's properties. Process fills them by doing the work in a throwaway
    ''' AppDomain, so the plug-in assembly can be unloaded afterwards instead of staying in the main
    ''' domain.
    ''' </summary>
    <Serializable(), Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Private Class PluginAttributes
        Public filename As String = ""
        Public classname As String = ""
        Public plugname As String = ""
        Public comport As Boolean
        Public capabilites As Integer
        Public successful As Boolean
        Public pluginIsSerialized As Boolean
        Public accessLevel As Integer
        Public supportsMultipleInstances As Boolean
        Public supportsMultipleInstancesSingleEXE As Boolean
        Public HSOwned As Boolean
        Public ID As String = ""


        Private plugobj As Object
        Private gpath As String = ""
        Private errorMessage As String = ""

        ''' <summary>
        ''' Creates a temporary AppDomain rooted at the program folder, builds a Worker inside it,
        ''' runs ProcessAssembly there and copies the results back. Every path that created the
        ''' domain unloads it at the end, which also unloads the plug-in assembly. A
        ''' FileNotFoundException or any other error sets successful False and is logged.
        ''' </summary>
        Public Sub Process()
            Dim ad As AppDomain = Nothing
            Dim ads As New AppDomainSetup()
            Try
                gpath = FixPath(gExePath)
                ads.ApplicationBase = gpath
                ' When "<exe>.config" exists, it becomes the configuration file of the inspection
                ' domain, so the plug-in's own configuration applies while it is loaded.
                If File.Exists(FixPath(gpath & "\" & filename & ".config")) Then
                    ads.ConfigurationFile = FixPath(gpath & "\" & filename & ".config")
                End If
                ads.ApplicationName = "TemporaryAppDomain"
                ad = AppDomain.CreateDomain("TemporaryAppDomain", Nothing, ads)
                Dim worker As Worker = DirectCast(ad.CreateInstanceAndUnwrap(GetType(Worker).Assembly.FullName, GetType(Worker).FullName), Worker)
                worker.gpath = gpath
                worker.filename = filename
                worker.classname = classname
                worker.ProcessAssembly()

                comport = worker.comport
                plugname = worker.plugname
                capabilites = worker.capabilites
                accessLevel = worker.accessLevel
                supportsMultipleInstances = worker.supportsMultipleInstances
                supportsMultipleInstancesSingleEXE = worker.supportsMultipleInstancesSingleEXE
                successful = worker.successful
                errorMessage = worker.errorMessage
                ID = worker.ID
                If errorMessage <> "" Then
                    WriteMon("Error", errorMessage)
                End If
                ' HSOwned becomes True only when sHSOwned decrypts to exactly the plug-in's name,
                ' using the key concatenated from Global_Vars s1 through s9. A non-matching or
                ' empty value leaves it False.
                If worker.sHSOwned <> "" Then
                    If CryptoAPI.DecryptData(worker.sHSOwned, Scheduler.Global_Vars.s1 & Scheduler.Global_Vars.s2 & Scheduler.Global_Vars.s3 & Scheduler.Global_Vars.s4 & Scheduler.Global_Vars.s5 & Scheduler.Global_Vars.s6 & Scheduler.Global_Vars.s7 & Scheduler.Global_Vars.s8 & Scheduler.Global_Vars.s9, "", "") = plugname Then
                        HSOwned = True
                    End If
                Else
                    HSOwned = False
                End If

            Catch ex As FileNotFoundException
                successful = False
                WriteMon("Error", "Examining properties on plugin (1) " & filename & ": " & ex.Message & "->" & ex.FileName)
                ' The domain is unloaded here and set to Nothing, so the final block below does
                ' not unload it a second time.
                If ad IsNot Nothing Then
                    AppDomain.Unload(ad)
                    ad = Nothing
                End If
            Catch ex As Exception
                successful = False
                WriteMon("Error", "Examining properties on plugin (2) " & filename & ": " & ex.Message)
            End Try
            If ad IsNot Nothing Then
                ads = Nothing
                AppDomain.Unload(ad)
                ad = Nothing
            End If


        End Sub
        Public Function getval() As Integer
            Return 1234
        End Function
    End Class

    ''' <summary>
    ''' Local licence enumeration; its values 1 to 3 equal the codes CheckRegistrationStatus returns
    ''' for unlicensed, trial and registered.
    ''' </summary>
    Public Enum REGISTRATION_MODES As Integer
        REG_UNREG = 1
        REG_TRIAL = 2
        REG_REGISTERED = 3
    End Enum

End Class
End Namespace
