Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Class clsRunScript

        Public _name As String
        Public _parm1 As Object = ""
        Public _func As String = ""
        Public _state As Scheduler.StateObject = Nothing
        Public _phone_line As Short = 0
        Public _allow_ui As Boolean = False
        Public _result As Object = ""
        Public _dtmf As String
        Public _timeout As Integer
        Public _host As String
        Public _evref As Integer
        Public _Threaded As Boolean = True

        Public Sub RunScriptProc(ByVal stateInfo As Object)
            RunHSScript()
        End Sub

        Public Sub RunHSScript()
            Dim I As Short
            Dim HSScript As String
            Dim contin As Boolean
            If _name Is Nothing Then _name = ""

            Dim sLockKey As String = "Script_" & GTS() & "_" & _name

            Try
                Dim sPath As String = ""
                Dim resp As response = Nothing
                Dim req As request = Nothing
                Dim sh As Server = Nothing
                Dim res_reason As String = ""

                Dim filename As String = ""
                Dim func As String = ""
                Dim pl As String = ""
                Dim stobj As Scheduler.StateObject
                Dim parm As String

                Dim remhost As RemoteHost
                Dim callback_sid As Integer
                Dim MyScriptEngine As MSScriptControl.ScriptControl
                callback_sid = Thread.CurrentThread.ManagedThreadId

                ' get the script engine object for this thread
                MyScriptEngine = GetScriptingEngine(_name)
                If MyScriptEngine Is Nothing Then Return

                filename = _name
                parm = _parm1
                func = _func
                stobj = _state
                pl = _phone_line

                ' check to see if & was prefixed to name
                ' this indicates this is a line of vbscript to run, not a filename

                If Mid(filename, 1, 1) = "&" Then
                    ' this is a line of code to run directly
                    ' if it is enclosed in brackets then it is assumed it is calling a sub or function and can not process the result with eval()
                    Try
                        MyScriptEngine.Language = "vbscript"
                        Dim ha As New hsapplication
                        MyScriptEngine.AddObject("hs", ha, False)
                        ha.evref = _evref
                        Try
                            If _evref <> 0 Then
                                Dim ev As Scheduler.Classes.EventClass = EventManager.GetEvent(_evref)
                            End If
                        Catch ex1 As Exception
                        End Try
                        MyScriptEngine.AllowUI = _allow_ui
                        Dim idx As Integer = filename.IndexOf(" ")
                        Dim bMatch As Boolean
                        If idx <> -1 Then
                            If filename.Substring(idx).Trim().StartsWith("(") Then
                                bMatch = True
                            End If
                        Else
                            If filename.IndexOf("(") <> -1 Then
                                bMatch = True
                            End If
                        End If
                        If bMatch Then
                            Try
                                ' execute a sub or function in the script as specified
                                ' return value will not be evaluated
                                ' must enclose entire call in () brackets or parms will be interpreted
                                ' as string constants
                                _result = MyScriptEngine.Eval(Mid(filename, 2))
                            Catch ex2 As Exception
                                ' see if it is a statement and not a function
                                Try
                                    MyScriptEngine.ExecuteStatement(Mid(filename, 2))
                                    _result = ""
                                Catch ex As Exception
                                    WriteMon("Error", "Running script(1) " & filename & ", init error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                    GoTo Cleanup
                                End Try
                            End Try
                        Else
                            Try
                                ' execute the line of code after evaluating if formula is true
                                ' return value will be evaluated

                                MyScriptEngine.ExecuteStatement(Mid(filename, 2))
                                _result = ""
                            Catch ex3 As Exception
                                Try
                                    ' see if it is a function and not a statement
                                    _result = MyScriptEngine.Eval(Mid(filename, 2))
                                Catch ex As Exception
                                    WriteMon("Error", "Running script(2) " & filename & ", init error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                    GoTo Cleanup
                                End Try
                            End Try

                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Running script, init error(3) " & filename & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        GoTo Cleanup
                    End Try
                    MyScriptEngine.Reset()
                    GoTo Cleanup

                End If

                ' look for a free script slot
                contin = False
                SyncLock gScrActiveLock
                    For I = 0 To 40
                        If gScrActive(I) = "" Then
                            contin = True
                            Exit For
                        End If
                    Next
                    If contin = False Then
                        WriteMon("Error", "Too many scripts running, cannot run script: " & filename, "", 0, "HomeSeer", 0, True, 0, 0)
                        GoTo Cleanup
                    Else
                        ' take a slot that is free
                        gScrActive(I) = Path.GetFileName(filename)
                    End If
                End SyncLock

                ' got a free slot, so add script, object and run it
                Try
                    ' Setup script engine and add HomeSeer object
                    '---------------------------------------------------------------------------
                    ' Only the HomeSeer object and its members can be used
                    ' in script functions and subs

                    ' figure out what kind of script it is here
                    If InStr(1, UCase(filename), ".JS") Then
                        MyScriptEngine.Language = "jscript"
                    ElseIf InStr(1, UCase(filename), ".PL") Then
                        MyScriptEngine.Language = "perlscript"
                    ElseIf InStr(1, UCase(filename), ".RS") Then
                        MyScriptEngine.Language = "RubyScript"
                    ElseIf InStr(1, UCase(filename), ".PHP") Then
                        MyScriptEngine.Language = "PHPScript"
                    ElseIf InStr(1, UCase(filename), ".PY") Then
                        MyScriptEngine.Language = "Python"
                    ElseIf InStr(1, UCase(filename), ".VBE") Then
                        MyScriptEngine.Language = "VBScript.encode"
                    Else
                        MyScriptEngine.Language = "vbscript"
                    End If

                    Dim ha As New hsapplication
                    ha.evref = _evref
                    Try
                        If _evref <> 0 Then
                            Dim ev As Scheduler.Classes.EventClass = EventManager.GetEvent(_evref)
                        End If
                    Catch ex1 As Exception
                    End Try
                    MyScriptEngine.AddObject("hs", ha, False)
                Catch ex As Exception
                    WriteMon("Error", "Running script, cannot add script engines: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    GoTo FreeSlot
                End Try

                If Not stobj Is Nothing Then
                    Try
                        'add the http response object
                        resp = New response
                        resp.state = stobj
                        resp.Cookies.state = stobj

                        MyScriptEngine.AddObject("response", resp, False)

                        req = New request
                        gWebServer.InitReqObj(req, stobj, filename)

                        MyScriptEngine.AddObject("request", req, False)

                        sh = New Server
                        MyScriptEngine.AddObject("server", sh, False)
                    Catch ex As Exception
                        WriteMon("Error", "Running script, cannot add http server: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        GoTo FreeSlot
                    End Try
                End If

                Try
                    ' set script options
                    MyScriptEngine.Timeout = _timeout
                    MyScriptEngine.AllowUI = _allow_ui
                Catch ex As Exception
                    WriteMon("Error", "Running script, cannot set script options: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    GoTo FreeSlot
                End Try

                Try
                    ' Get the script source code
                    '---------------------------
                    If InStr(1, filename, ":") <> 0 Then
                        sPath = ""
                    Else
                        sPath = gExePath & "\scripts\"

                    End If

                    HSScript = ReadScript(sPath & filename, gExePath & "\scripts\")
                    If HSScript = "" Then
                        res_reason = "File not found: " & filename
                        WriteMon("Error", "Running script: " & res_reason, "", 0, "HomeSeer", 0, True, 0, 0)
                        GoTo FreeSlot
                    End If
                    ' save the last script path so css relative path discovery can work
                    gLastScriptPath = Path.GetDirectoryName(sPath & filename)

                Catch ex As Exception
                    WriteMon("Error", "Running script, cannot load script file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    GoTo FreeSlot
                End Try


                Try
                    ' Add the script to the script engine 
                    '-------------------------------------
                    MyScriptEngine.AddCode(HSScript)

                    ' Run the requested function, or Main
                    If func = "" Then
                        If parm = "" Then
                            _result = MyScriptEngine.Run("Main")
                        Else
                            _result = MyScriptEngine.Run("Main", parm)
                        End If
                    Else
                        If parm = "" Then
                            _result = MyScriptEngine.Run(func)
                        Else
                            _result = MyScriptEngine.Run(func, parm)
                        End If
                    End If
                Catch ex As Exception
                    res_reason = MyScriptEngine.Error.Number & ":" & MyScriptEngine.Error.Description & " in line " & MyScriptEngine.Error.Line
                    WriteMon("Error", "Running script, script run or compile error in file: " & filename & res_reason & " More info: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try

FreeSlot:
                ' mark the slot as finished, new script can take it
                Try
                    gScrActive(I) = ""
                Catch
                End Try

Cleanup:
                Try
                    ' shut down the script engine
                    '----------------------------
                    If Not MyScriptEngine Is Nothing Then
                        MyScriptEngine.Reset()
                        Marshal.ReleaseComObject(MyScriptEngine)
                        MyScriptEngine = Nothing
                    End If

                    ' if originated with http then finish the connection to user
                    If Not stobj Is Nothing AndAlso Not resp Is Nothing Then
                        resp.send(If(res_reason = "", "", "<p><i><b>Script Error:</b></i><br>" & res_reason & "</p>"))
                    End If

                    remhost = GetRemoteHost(_host)
                    If remhost.valid = True Then
                        If remhost.vr.gCustomCommandsActive = True Then
                            remhost.vr.gCustomCommandsActive = False
                            remhost.vr.CreateVoiceCommands()
                            remhost.client.StartListen()
                        End If
                        remhost = Nothing
                    End If
                Catch

                End Try

                Try
                    If gcolNoLog.ContainsKey("K" & callback_sid.ToString) Then
                        gcolNoLog.Remove("K" & callback_sid.ToString)
                    End If
                Catch
                End Try
            Catch ex As Exception
                WriteMon("Error", "Running VBScript " & _name & " :" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

        End Sub


        Public Sub New()

        End Sub

    End Class

End Namespace
