Option Strict Off
Option Explicit On

Imports Scheduler
Imports Newtonsoft.Json
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace SyvoNia
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class clsRunScriptCSharp

    Public _name As String
    Public _parm1 As Object = ""
    Public _func As String = ""
    Public _state As Scheduler.StateObject = Nothing
    Public _phone_line As Short = 0
    Public _result As Object = ""
    Public _host As String
    Public _evref As Integer

    Private _script As Object

    Private scr As String

    Public compiled As Boolean = False
    Public fpath As String
    Public file_date As Date
    Public nspace As String
    Public cached_host As Boolean = False
    Public running As Boolean
    Public abort_now As Boolean
    Public MREV_Run As New ManualResetEvent(True)
    Public MREV_Done As New ManualResetEvent(False)
    Public Shared gScriptNetEngines As Global_Vars2.ScriptNetItems()
    Public Shared gScriptNetEnginesLock As New Object
    Private Shared ScrActiveLock As New Object
    Private Shared ScrActive(40) As String

    Public Function RunHSScript() As Object

        Try

            Dim cs As StringBuilder = New StringBuilder

            If Me._name.Substring(1, 1) = "f" Then
                cs.Append("using System;" & vbCrLf)
                cs.Append("using Scheduler;" & vbCrLf)
                cs.Append("using HomeSeerAPI;" & vbCrLf)
                cs.Append("public class Script {" & vbCrLf)
                cs.Append("  hsapplication hs;" & vbCrLf)
                cs.Append("  HomeSeer.PluginSdk.IHsController valbedex;" & vbCrLf)
                cs.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _valbedex) {" & vbCrLf)
                cs.Append("    hs = _hs;" & vbCrLf)
                cs.Append("    valbedex = _valbedex;" & vbCrLf)
                cs.Append(" }" & vbCrLf)
                cs.Append(" public object run() {" & vbCrLf)
                cs.Append("     return " & Me._name.Substring(2) & vbCrLf)
                cs.Append(" }" & vbCrLf)
                cs.Append("}" & vbCrLf)

                Me._script = CSScriptLibrary.CSScript.Evaluator.LoadCode(cs.ToString)
                If Me._script IsNot Nothing Then
                    Me._result = Me._script.InitHS(Global_Vars2.hsiface, Global_Vars2.hsiface)
                    Me._result = Me._script.run()
                End If
                RunHSScript = Me._result
                Exit Function

            End If

            cs.Append("using System;" & vbCrLf)
            cs.Append("using Scheduler;" & vbCrLf)
            cs.Append("using HomeSeerAPI;" & vbCrLf)
            cs.Append("public class Script {" & vbCrLf)
            cs.Append("  hsapplication hs;" & vbCrLf)
            cs.Append("  HomeSeer.PluginSdk.IHsController valbedex;" & vbCrLf)
            cs.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _valbedex) {" & vbCrLf)
            cs.Append("    hs = _hs;" & vbCrLf)
            cs.Append("    valbedex = _valbedex;" & vbCrLf)
            cs.Append(" }" & vbCrLf)
            cs.Append(" public void run() {" & vbCrLf)
            cs.Append("   " & Me._name.Substring(2) & vbCrLf)
            cs.Append(" }" & vbCrLf)
            cs.Append("}" & vbCrLf)

            If Global_Vars.hs_legacy Is Nothing Then Global_Vars.hs_legacy = New hsapplication
            If Global_Vars.hs_valbedex Is Nothing Then Global_Vars.hs_valbedex = New hsapplication

            Me._script = CSScriptLibrary.CSScript.Evaluator.LoadCode(cs.ToString)

            If Me._script IsNot Nothing Then
                Me._script.InitHS(Global_Vars.hs_legacy, Global_Vars.hs_valbedex)
                Me._script.run()
            End If

            RunHSScript = Nothing

        Catch ex As Exception
            WriteMon("SCRIPT", Me._name.Substring(2))
            WriteMon("Error", "Running C# script statement: " & ex.Message)
        End Try

        RunHSScript = Nothing

    End Function


    Public Sub Init()

        Dim cs As StringBuilder = New StringBuilder
        Dim fname As String = ""
        Dim rpath As String = ""

        Me._name = FixPath(Me._name)

        Try


            If cached_host = True Then
                Exit Sub
            End If

            ExtractParms()

            If IO.File.Exists(FixPath(Me._name)) = True Then
                rpath = ""
            Else
                rpath = Scheduler.Global_Vars2.gExePath
                rpath &= "\scripts\"
            End If

            fpath = FixPath(rpath & Me._name)

            Try
                scr = ReadScript(fpath, rpath)
                file_date = File.GetLastWriteTime(fpath)
            Catch ex As Exception
                WriteMon("Error", "Initializing script run: " & ex.Message)
                Exit Sub
            End Try

            If scr = "" Then
                fname = "File not found: " & Me._name
                WriteMon("Error", "Loading script " & Me._name & " :" & fname)
                Exit Sub
            End If

            scnum += 1

            ' search each line until the function is found

            Dim splscr() As String = scr.Split(Chr(10))

            Dim i As Integer
            For i = 0 To splscr.Count - 1
                If splscr(i).Contains("{") Then Exit For
                If splscr(i).ToLower.Trim.Contains("//css_") Then
                    cs.Append(splscr(i) & vbCrLf)  ' copy the line to the file we are generating
                    splscr(i) = ""  ' delete from the original script
                End If
            Next

            scr = Join(splscr, vbCrLf)

            ' next look for using statements and copy them to the top of the class file

            cs.Append(vbLf)   ' add more space

            splscr = scr.Split(Chr(10))
            For i = 0 To splscr.Count - 1
                If splscr(i).Contains("{") Then Exit For
                If splscr(i).ToLower.Contains("using") Then
                    cs.Append(splscr(i) & vbCrLf)
                    splscr(i) = ""  ' delete from the original script
                End If
            Next

            scr = Join(splscr, vbCrLf)

            cs.Append(vbLf)   ' add more space

            cs.Append("using System;" & vbCrLf)
            cs.Append("using System.Linq;" & vbCrLf)
            cs.Append("using Scheduler;" & vbCrLf)
            cs.Append("using SyvoNia;" & vbCrLf)
            cs.Append("using HomeSeerAPI;" & vbCrLf)
            cs.Append("using HomeSeer.PluginSdk;" & vbCrLf)
            cs.Append("using Newtonsoft.Json;" & vbCrLf)

            ' add all assemblies specified

            Dim [imports]() As String = Split(Scheduler.GetConfigSetting("HomeSeer", "Settings", "ScriptingReferences", ""), ",")
            Dim theLine() As String
            Dim assembly As String = ""

            For i = 0 To UBound([imports])
                Try
                    If [imports](i) <> "" Then
                        If [imports](i).ToLower.Contains("newtonsoft") = True Or [imports](i).ToLower.Contains("pluginsdk") = True Then Continue For ' this is now added automatically
                        theLine = Split([imports](i), ";")
                        assembly = theLine(0)
                        cs.Append("using " & assembly & ";" & vbCrLf)
                        CSScriptLibrary.CSScript.Evaluator.ReferenceAssembly(theLine(1))
                    End If
                Catch ex As Exception
                    WriteMon("Warning", "C# scripting, could not add assembly referenced from settings.ini (item is case sensitive): " & assembly)
                End Try
            Next


            ' add classwrapper

            cs.Append("public class Script {" & vbCrLf)
            cs.Append("  hsapplication hs;" & vbCrLf)
            cs.Append("  HomeSeer.PluginSdk.IHsController valbedex;" & vbCrLf)
            cs.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _valbedex) {" & vbCrLf)
            cs.Append("    hs = _hs;" & vbCrLf)
            cs.Append("    valbedex = _valbedex;" & vbCrLf)
            cs.Append(" }" & vbCrLf)


            ' add script

            cs.Append(scr)

            ' add final entities

            cs.Append("}")


            Try
                Me._script = CSScriptLibrary.CSScript.Evaluator.LoadCode(cs.ToString)

                If Me._script Is Nothing Then Exit Sub

                Dim parms(1) As Object

                ' set the class variables

                Global_Vars.hs_legacy = New hsapplication
                parms(0) = Global_Vars.hs_legacy

                Global_Vars.hs_valbedex = New hsapplication
                parms(1) = Global_Vars.hs_valbedex

                compiled = True

            Catch ex As Exception
                WriteMon("Error", "Compiling script (3)" & Me._name & ": " & ex.Message & "->Check your scripting references in settings.ini, they are case sensitive.")
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message <> "" Then
                    WriteMon("Error", "Compiling script (3)" & Me._name & ": " & ex.InnerException.Message)
                End If
                Exit Sub
            End Try

        Catch ex As Exception
            WriteMon("Error", "Initializing script engine: " & ex.Message)
        End Try

    End Sub

    Private Sub ExtractParms()

        Dim strline As String = ""

        Dim slash As Integer = Me._name.LastIndexOf("\")

        If slash <= 0 Then slash = 0

        Dim i As Integer = Me._name.IndexOf("(", slash)

        If i >= 0 Then

            strline = Mid(Me._name, i + 1)
            Me._name = Mid(Me._name, 1, i)

            strline = strline.Replace("(", "")
            strline = strline.Replace(")", "")

            Dim i1 As Integer = strline.IndexOf("""")
            Dim i2 As Integer = strline.IndexOf("""", i1 + 1)

            Me._func = strline.Substring(i1 + 1, i2 - i1 - 1)

            i1 = strline.IndexOf("""", i2 + 1)
            i2 = strline.IndexOf("""", i1 + 1)

            Me._parm1 = strline.Substring(i1 + 1, i2 - i1 - 1)

        End If

    End Sub

    Public Sub ExecuteScript()

        Dim parm(0) As Object

        Do
        Try

            While True

                MREV_Run.WaitOne()
                MREV_Run.Reset()

                If abort_now Then Exit Sub

                running = True

                ExtractParms()

                If Global_Vars.hs_legacy IsNot Nothing Then
                    Global_Vars.hs_legacy.evref = _evref
                End If
                If Global_Vars.hs_valbedex IsNot Nothing Then
                    Global_Vars.hs_valbedex.evref = _evref
                End If

                Try
                    If _evref <> 0 Then
                        Scheduler.Global_Vars2.EventManager.GetEvent(_evref)
                    End If
                Catch ex As Exception
                End Try


                Dim emptyfound As Boolean = False
                Dim v As Integer

                ' find an active slot to put the script in so we can track what is running
                ' this is only used for better debugging as scripts can easily create their own event sync objects
                ' that can deadlock scripting but the deadlock is mostly found using this feature

                SyncLock ScrActiveLock
                    For v = 0 To 40
                        If gScrActive(v) = "" Then
                            emptyfound = True
                            Exit For
                        End If
                    Next
                    If Not emptyfound Then
                        WriteMon("Error", "Too many scripts running, cannot run script: " & _name)
                        WriteMon("Warning", "The following scripts are running: ")
                        For v = 0 To 40
                            WriteMon("Script", ScrActive(v))
                        Next
                        running = False
                        GoTo SkipOut ' just start waiting again, requeue will pick us up again soon
                    Else
                        ScrActive(v) = _name
                    End If
                End SyncLock

                If _script IsNot Nothing Then

                    parm(0) = _parm1

                    If _func.Trim = "" Then
                        ' C#, for Scheduled C# script events
                        Try

                            _result = _script.InitHS(Global_Vars.hs_legacy, Global_Vars.hs_valbedex)
                            _result = _script.Main(parm)

                        Catch ex As Exception
                            WriteMon("Error 1", "Running script " & _name & " :" & ex.Message)

                            If ex.InnerException IsNot Nothing Then
                                WriteMon("Error 1", "Running script more info: " & ex.InnerException.Message)
                            End If

                            GoTo SkipDone
                        End Try
                    Else
                        Try

                            _result = _script.InitHS(Global_Vars.hs_legacy, Global_Vars.hs_valbedex)
                            _result = CallByNameLocal(_script, _script.GetType(), _func, CallType.Method, parm)

                        Catch ex As Exception
                            WriteMon("Error 3", "Running script " & _name & " :" & ex.Message &
                                "->Does entry point " & _func & " exist in script?" & ex.StackTrace)
                        GoTo SkipDone
                        End Try
                    End If
                    cached_host = True

                End If
SkipDone:
                gScrActive(v) = ""

SkipOut:
                running = False

                Dim ThreadId As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
                ' don't log the events triggered by a script
                Try
                    If gcolNoLog.ContainsKey("K" & ThreadId.ToString) Then gcolNoLog.Remove("K" & ThreadId.ToString)
                Catch ex As Exception
                End Try


                ' see if the plug-in needs to be notified that the script ran
                Dim remote_host As HomeSeerAPI.RemoteHost = Nothing
                Try
                    remote_host = GetRemoteHost(_host)
                Catch
                    remote_host = Nothing
                End Try
                If remote_host IsNot Nothing AndAlso remote_host.valid Then
                    If remote_host.vr.gCustomCommandsActive Then
                        remote_host.vr.gCustomCommandsActive = False
                        remote_host.vr.CreateVoiceCommands()
                        remote_host.client.StartListen()
                    End If
                    remote_host = Nothing
                End If

                MREV_Done.Set()

            End While
        Catch s As Threading.ThreadAbortException
            Me.running = False
            WriteMon("Script", "Thread " & Me._name & " was aborted and has exited")
            Exit Do
        Catch ex As Exception
            Me.running = False
            WriteMon("Warning", "C# script exception(" & Erl().ToString() & "), re-starting: " & ex.Message)
        End Try
        Loop

    End Sub

End Class
End Namespace
