' Provides ASP-style request and response objects for a web request, plus a runner that compiles
' and runs VB.NET script files. The request and response objects read from, and forward to,
' gWebServer through the StateObject held in their state field, so state must be assigned before
' InitObjects, ServerVariables or any response call. clsRunVBNetScript.Init reads a script, wraps
' it in a generated VBWrapper class, compiles it in memory and passes it the shared hs objects.
' ExecuteScript then runs as a worker loop, invoking an entry point once for each signal on
' MREV_Run and setting MREV_Done after each pass, so Init must have succeeded first.
Imports Scheduler
Imports HomeSeerAPI
Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Namespace SyvoNia
''' <summary>
''' Mimics an ASP Request object for one web request. Its collections are built from the name/value
''' pairs held in state.
''' </summary>
<ComVisible(True)>
Public Class request
    Public Cookies As Cookies
    ''' <summary>
    ''' Backing field for the Form property.
    ''' </summary>
    Dim FormLocal As QueryString
    Public QueryString As QueryString

    Public rem_ip As String
    Public rem_name As String
    Public asp_path As String
    Public state As StateObject

    Public Property Form As QueryString
        Get
            Form = FormLocal
        End Get
        Set(value As QueryString)
            FormLocal = value
        End Set
    End Property

    ''' <summary>
    ''' After InitObjects this holds a dummy_Query, whose reads return an empty string.
    ''' </summary>
    Public Query As Object
    ''' <summary>
    ''' Builds new Form, QueryString and Cookies objects and fills both Form and QueryString from
    ''' the same state.tPair list, so they end up with the same content. A repeated name merges its
    ''' values with a comma: pairs a=1 then a=2 give "1,2".
    ''' </summary>
    Public Sub InitObjects()
        Dim tVal As String = ""

        Query = New dummy_Query


        Form = New QueryString
        QueryString = New QueryString

        Cookies = New Cookies

        ' From here on, an error in any statement does not stop the method; execution resumes at
        ' the next statement, and the LastError checks below decide how each pair is added.
        On Error Resume Next

        ' Cookies takes the request state only if it has none yet.
        If Cookies.state Is Nothing Then
            Cookies.state = state
        End If
        Dim x As Integer
        For x = 0 To state.lPairs - 1

            ' LastError is cleared so that only the lookup just below decides whether the name is
            ' already present.
            Form.LastError = 0
            tVal = Form(state.tPair(x).Name)
            ' A nonzero LastError or an empty collection is taken to mean the name is new, so the
            ' pair is added as it is.
            If Form.LastError <> 0 Or Form.count = 0 Then
                Form.Add(state.tPair(x).Value, state.tPair(x).Name)
            Else
                ' Handle multiple form elements with the same name
                Form.remove(state.tPair(x).Name)
                ' The old entry is removed and added again under the same name, so each name keeps
                ' one entry. For example, "1" followed by the value "2" gives "1,2".
                Form.Add(tVal + "," + state.tPair(x).Value, state.tPair(x).Name)
            End If


        Next
        ' Same merge rule as the Form loop above, applied to QueryString.
        For x = 0 To state.lPairs - 1

            QueryString.LastError = 0
            tVal = QueryString(state.tPair(x).Name)
            If QueryString.LastError <> 0 Or QueryString.count = 0 Then
                QueryString.Add(state.tPair(x).Value, state.tPair(x).Name)
            Else
                ' Handle multiple form elements with the same name
                QueryString.remove(state.tPair(x).Name)
                QueryString.Add(tVal + "," + state.tPair(x).Value, state.tPair(x).Name)

            End If
        Next

    End Sub

    Public Sub InitServerVariables()

    End Sub

    ''' <summary>
    ''' Placeholder for Query. Writes and add calls are ignored.
    ''' </summary>
    Public Class dummy_Query
        Default Public Property Item(Index As Integer) As String
            Get
                Return ""
            End Get
            Set(value As String)

            End Set
        End Property

        Sub add(data As String)

        End Sub

    End Class


    ''' <summary>
    ''' Maps a trimmed, case-insensitive variable name to a value taken from this object's fields,
    ''' state or the request headers. Unknown names return an empty string.
    ''' </summary>
    Public Function ServerVariables(Optional ByRef var As String = "") As String
        Dim name As String = ""
        Dim value As String = ""
        Dim hdr As Collection
        Dim i As String
        Dim all_heads As String

        ' Headers are fetched for this state on every call, even for names that do not use them.
        hdr = gWebServer.GetHeaders(state)

        all_heads = ""
        ServerVariables = ""
        Select Case var.Trim.ToUpper
            Case "PATH_INFO"
                ServerVariables = asp_path
            Case "REMOTE_ADDR"
                ServerVariables = rem_ip
            Case "REMOTE_HOST"
                ServerVariables = rem_name
            Case "HTTP_SERVER_SOFTWARE"
                ServerVariables = "HomeSeer"
            Case "ALL_RAW"
                ' Joins the header lines with commas and no leading comma, so "A: 1" and "B: 2"
                ' give "A: 1,B: 2".
                For Each i In hdr
                    If all_heads = "" Then
                        all_heads = all_heads & i
                    Else
                        all_heads = all_heads & "," & i
                    End If
                Next
                ServerVariables = all_heads
            Case "HTTP_SERVER_PROTOCOL"
                ServerVariables = "HTTP/1.0"
            Case "HTTP_USER_AGENT"

                For Each i In hdr
                    ' Takes the first header line that contains AGENT in any case and returns the
                    ' trimmed text after its first colon. If no header matches, the result stays
                    ' empty.
                    If InStr(1, UCase(i), "AGENT") <> 0 Then
                        GetNameVal(i, name, value)
                        ServerVariables = value
                        Exit Function
                    End If
                Next
            Case "AUTH_USER"
                Dim tname As String
                tname = state.UserName
                If tname = "" Then ServerVariables = "" Else ServerVariables = tname
                ' An empty user name is reported as "Username not set" rather than as an empty
                ' string.
                If ServerVariables = "" Then ServerVariables = "Username not set"
            Case Else
                ServerVariables = ""
        End Select
    End Function
    ''' <summary>
    ''' Splits a header line at its first colon. InStr is 1-based, so Substring(loc) starts just
    ''' after the colon and Substring(0, loc - 1) ends just before it. For "Host: a", loc is 5, Name
    ''' is "Host" and val is "a".
    ''' </summary>
    Private Sub GetNameVal(ByRef H As String, ByRef Name As String, ByRef val As String)
        Dim loc As Integer
        Dim tmp1, tmp2 As String
        tmp1 = ""
        tmp2 = ""
        loc = InStr(1, H, ":")
        tmp1 = H.Substring(loc).Trim
        val = tmp1
        loc = InStr(1, H, ":")
        tmp2 = H.Substring(0, loc - 1)
        Name = tmp2
    End Sub
End Class

''' <summary>
''' Mimics an ASP Response object. Output, redirects, content type and page termination go to
''' gWebServer for the request in state.
''' </summary>
<ComVisible(True)>
Public Class response

    Public Cookies As New Cookies

    Public state As StateObject
    ''' <summary>
    ''' The data object is passed unchanged to the binary send, and any exception from the send is
    ''' caught and ignored.
    ''' </summary>
    Public Sub BinaryWrite(ByVal data As Object)
        Dim ttt As Byte()
        Try
            ttt = CType(data, Byte())
        Catch ex As Exception
            ttt = CType(data, Byte())

        End Try
        Try
            gWebServer.tcp_start_send_binarywrite(state, data, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same as send.
    ''' </summary>
    Public Sub Write(ByRef data As Object)
        send(data)
    End Sub
    ''' <summary>
    ''' A QueryString argument is sent item by item, from index 1 to count, each converted to a
    ''' string. Any other value is sent as its string form.
    ''' </summary>
    Public Sub send(ByRef data As Object)

        On Error Resume Next
        Dim x As Short
        ' With On Error Resume Next in effect, a failing send is skipped and the rest continue.
        If TypeOf data Is QueryString Then

            Dim t As QueryString = CType(data, QueryString)
            Dim z As Object
            Dim tmax As Short
            If t.count > 0 Then
                tmax = t.count
                For x = 1 To tmax
                    z = t(x)
                    gWebServer.tcp_start_send_script(state, Convert.ToString(z), False)
                Next
            End If
            t = Nothing
        Else
            gWebServer.tcp_start_send_script(state, Convert.ToString(data), False)
        End If

    End Sub
    Public Sub redirect(ByRef page As String)

        gWebServer.SetRedirect(page, state)

    End Sub
    Public Sub end_page()
        gWebServer.TerminateASP(state)
    End Sub
    ''' <summary>
    ''' Same effect as end_page. The brackets are needed because End is a VB keyword.
    ''' </summary>
    Public Sub [end]()
        gWebServer.TerminateASP(state)
    End Sub
    ''' <summary>
    ''' The setter forwards the type to gWebServer. The getter returns an empty string whatever was
    ''' set.
    ''' </summary>
    Public Property ContentType() As String

        Get
            Return ""
        End Get

        Set(ByVal value As String)
            gWebServer.SetContentType(state, value)
        End Set

    End Property
    ''' <summary>
    ''' Values assigned to Expires are not stored, and reading it yields 0.
    ''' </summary>
    Public Property Expires() As Integer

        Get

        End Get

        Set(ByVal value As Integer)

        End Set

    End Property

End Class


    ''' <summary>
    ''' Holds one script: Init loads and compiles it, and ExecuteScript runs its entry point on
    ''' demand. The caller sets _name, and optionally _func, _parm1, _host and _evref, before these
    ''' run.
    ''' </summary>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Friend Class clsRunVBNetScript
        ''' <summary>
        ''' Script path. It may end in a call suffix such as a.vb("Go","5"), which ExtractParms
        ''' strips into _func and _parm1.
        ''' </summary>
        Public _name As String
        Public _parm1 As Object = ""
        Public _func As String = ""
        Public _state As StateObject = Nothing
        Public _phone_line As Short = 0
        ''' <summary>
        ''' Return value of the last invoked entry point.
        ''' </summary>
        Public _result As Object = ""
        Public _host As String
        Public _evref As Integer
        Dim scr As String
        ''' <summary>
        ''' Set True only after a clean compile and a successful InitHS call.
        ''' </summary>
        Public compiled As Boolean = False
        Public fpath As String
        Public file_date As Date
        Public nspace As String
        ''' <summary>
        ''' When True, Init skips all loading and compiling. ExecuteScript sets it after a run that
        ''' completes without error.
        ''' </summary>
        Public cached_host As Boolean = False
        Public running As Boolean
        Public abort_now As Boolean
        ''' <summary>
        ''' Starts signaled, so the first wait in ExecuteScript returns at once. Each later run
        ''' needs another Set.
        ''' </summary>
        Public MREV_Run As New ManualResetEvent(True)
        ''' <summary>
        ''' Set at the end of each completed pass. This file only ever sets it.
        ''' </summary>
        Public MREV_Done As New ManualResetEvent(False)

        Dim oCodeProvider As VBCodeProvider
        Dim oMethodInfo As MethodInfo
        Dim oCResults As CompilerResults
        Dim oType As Type
        Dim oExecInstance As Object = Nothing

        Sub New()

        End Sub

        ''' <summary>
        ''' Reads the script, prepends its Imports and the fixed ones, wraps the body in a class,
        ''' compiles it in memory, creates an instance and calls InitHS. Each failure is logged and
        ''' leaves compiled False.
        ''' </summary>
        Public Sub Init()

            Dim oParams As New CodeDom.Compiler.CompilerParameters()

            Dim sbCode As New System.Text.StringBuilder
            Dim err_msg As String = ""
            Dim folder As String = ""
            _name = FixPath(_name)

            Try

                If cached_host = False Then

                        ' This must run before the existence check, so that a call suffix is not
                        ' treated as part of the file name.
                        ExtractParms()
                        ' A name that exists as given is used directly. Otherwise it is looked for
                        ' in the scripts folder under gExePath.
                        If System.IO.File.Exists(FixPath(_name)) Then
                            folder = ""
                        Else
                            folder = gExePath
                            folder = folder & "\scripts\"
                        End If
                        fpath = FixPath(folder & _name)


                    Try
                        scr = ReadScript(fpath, folder)
                    file_date = System.IO.File.GetLastWriteTime(fpath)
                Catch ex As Exception
                        WriteMon("Error", "Initializing script run: " & ex.Message)
                        Exit Sub
                    End Try

                    ' Empty script text is reported as a missing file.
                    If scr = "" Then

                        err_msg = "File not found: " & _name
                        WriteMon("Error", "Loading script " & _name & " :" & err_msg)
                        Exit Sub
                    End If
                    oCodeProvider = New VBCodeProvider
                    ' The shared counter scnum gives each compile its own namespace, such as
                    ' scriptcode3, so classes from different compiles do not clash.
                    scnum = scnum + 1
                    nspace = "scriptcode" & Convert.ToString(scnum)

                Dim tmp2() As String
                Dim tmp() As String
                Dim i As Integer

                With oParams


                    ' ***************************************************************************************
                    ' This is the key section - the rest is really just more error handling stuff!
                    .ReferencedAssemblies.Add("System.dll")
                    .ReferencedAssemblies.Add("System.Core.dll")
                    .ReferencedAssemblies.Add("System.Xml.dll")
                    .ReferencedAssemblies.Add("System.Data.dll")
                    .ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
                    .ReferencedAssemblies.Add("System.Data.DataSetExtensions.dll")
                    .ReferencedAssemblies.Add("System.Data.Linq.dll")
                    .ReferencedAssemblies.Add("System.Xml.Linq.dll")
                    .ReferencedAssemblies.Add(FixPath(gExePath & "/bin/homeseer/newtonsoft_13_0_4_30916/Newtonsoft.Json.dll"))
                    .ReferencedAssemblies.Add(FixPath(gExePath & "/bin/homeseer/pluginsdk_1_5_0_0/PluginSdk.dll"))
                    .ReferencedAssemblies.Add(FixPath(gExePath & "/HSCF.dll"))
                    .ReferencedAssemblies.Add(FixPath(gExePath & "/HomeSeerAPI.dll"))
                    .ReferencedAssemblies.Add(FixPath(gExePath & "/Scheduler.dll"))
                    .ReferencedAssemblies.Add(FixPath(gExePath & "/SyvoNia.dll"))

                    ' Extra references come from the comma-separated ScriptingReferences setting.
                    ' Each item is split on semicolons and its second field is the path; an item
                    ' without a semicolon fails the index and is logged as a warning.
                    tmp2 = Split(GetConfigSetting("HomeSeer", "Settings", "ScriptingReferences"), ",")
                    Dim tfile As String = ""
                    For i = 0 To UBound(tmp2)
                        Try
                            If tmp2(i) <> "" Then
                                If tmp2(i).ToLower.Contains("newtonsoft") Or tmp2(i).ToLower.Contains("pluginsdk") Then
                                    'Don't add these here.  If an older version gets added then can get an incomatible version loaded.  These will be added manually with correct versions above.
                                    Continue For
                                End If

                                tmp = Split(tmp2(i), ";")

                                    tfile = tmp(1)

                                    ' A path that starts with "/" or contains ":" is used as it
                                    ' stands, one that contains a separator is made relative to
                                    ' gExePath, and a bare file name is passed unchanged. For
                                    ' example, "X;lib\Foo.dll" becomes gExePath\lib\Foo.dll.
                                    If tfile.StartsWith("/") Or tfile.Contains(":") Then
                                        'full path - do nothing
                                    Else
                                        If tfile.Contains("\") Or tfile.Contains("/") Then
                                            'use relative path
                                            tfile = gExePath & "\" & tfile
                                        End If
                                    End If
                                    tfile = FixPath(tfile)
                                    .ReferencedAssemblies.Add(tfile)

                            End If
                        Catch ex As Exception
                            WriteMon("Warning", "VB Net scripting, could not add assembly referenced from settings.ini (item is case sensitive): " & tfile)
                        End Try

                    Next

                    ' Builds a library assembly that is kept in memory.
                    .CompilerOptions = "/t:library"
                    .GenerateInMemory = True

                End With
                    ' These Imports are always present, so scripts can use these namespaces
                    ' without declaring them.
                    sbCode.Append("Imports System" & vbCrLf)
                    sbCode.Append("Imports System.Xml" & vbCrLf & "Imports System.Data" & vbCrLf & "Imports System.Linq" & vbCrLf & "Imports System.Data.Linq" & vbCrLf)
                    sbCode.Append("Imports Microsoft.VisualBasic" & vbCrLf)
                    sbCode.Append("Imports Scheduler" & vbCrLf)
                    sbCode.Append("Imports SyvoNia" & vbCrLf)
                    sbCode.Append("Imports HomeSeerAPI" & vbCrLf)
                    sbCode.Append("Imports HomeSeerAPI.CAPI" & vbCrLf)
                    sbCode.Append("Imports System.Collections" & vbCrLf)
                    sbCode.Append("Imports HomeSeer.PluginSdk" & vbCrLf)


                    ' Every line that starts with the Imports keyword, in any case, is moved above the
                    ' namespace, because Imports must come before declarations. The line is
                    ' blanked rather than removed, so the script keeps its line count. Splitting
                    ' on vbLf leaves any vbCr at the end of each moved line.
                    tmp = scr.Split(CType(vbLf, Char))
                    For i = 0 To tmp.Count - 1
                        If tmp(i).TrimStart.ToLower.StartsWith("imports ") OrElse tmp(i).TrimStart.ToLower.StartsWith("imports" & vbTab) Then

                            sbCode.Append(tmp(i) & vbCrLf)
                            tmp(i) = ""
                        End If
                    Next
                    ' Joining on vbLf restores the original line breaks. Moved lines remain as
                    ' empty lines.
                    scr = Join(tmp, vbLf)

                    sbCode.Append(vbCrLf)
                    ' The script body becomes members of VBWrapper in a namespace unique to this
                    ' compile, and the hs and valbedex fields are visible to every script method. The
                    ' name must match the CreateInstance call below.
                    sbCode.Append("Namespace " & nspace & vbCrLf)
                    sbCode.Append("Class VBWrapper " & vbCrLf)
                    sbCode.Append("dim hs as object" & vbCrLf)
                    sbCode.Append("dim valbedex as HomeSeer.PluginSdk.IHsController" & vbCrLf)
                    sbCode.Append("public sub InitHS(_hs as object,_valbedex as object)" & vbCrLf)
                    sbCode.Append("hs = _hs" & vbCrLf)
                    sbCode.Append("valbedex = _valbedex" & vbCrLf)
                    sbCode.Append("end sub" & vbCrLf)
                    ' The script text is inserted verbatim inside the class body.
                    sbCode.Append(scr)
                    sbCode.Append("End Class " & vbCrLf)
                    sbCode.Append("End Namespace" & vbCrLf)


                    Try
                        oCResults = oCodeProvider.CompileAssemblyFromSource(oParams, sbCode.ToString)
                        ' CompilerResults.Errors also holds warnings, so only entries that are errors
                        ' stop here and leave compiled False. ExecuteScript makes the same check.
                        If oCResults.Errors.HasErrors Then

                            Dim i2 As Integer
                            For i2 = 0 To oCResults.Errors.Count - 1
                                WriteMon("Error", "Compiling script (1)" & _name & ": " & oCResults.Errors(i2).ErrorText)
                            Next
                            Exit Sub
                        End If

                        Dim val(1) As Object
                        Dim oAsm As Assembly
                        oAsm = oCResults.CompiledAssembly
                        ' The type name must match the namespace and class written into sbCode
                        ' above.
                        oExecInstance = oAsm.CreateInstance(nspace + ".VBWrapper")
                        oType = oExecInstance.GetType
                        oMethodInfo = oType.GetMethod("InitHS")
                        ' hs_legacy and hs_valbedex are shared: each is created the first time it
                        ' is needed and then reused by later scripts. They become the script's hs
                        ' and valbedex fields.
                        If hs_legacy Is Nothing Then hs_legacy = New hsapplication
                        val(0) = hs_legacy

                        If hs_valbedex Is Nothing Then hs_valbedex = New hsapplication
                        val(1) = hs_valbedex
                        oMethodInfo.Invoke(oExecInstance, val)

                    Catch ex As Exception

                        WriteMon("Error", "Compiling script (2)" & _name & ": " & ex.Message)
                        Exit Sub

                    End Try

                    ' Reached only if no earlier step exited.
                    compiled = True

                End If

            Catch ex As Exception

                WriteMon("Error", "Initializing script engine: " & ex.Message)

            End Try


        End Sub
        ''' <summary>
        ''' Looks for the first "(" after the last backslash, or from the start if there is none,
        ''' and splits the name there. Parentheses are dropped, the first quoted string becomes
        ''' _func and the second becomes _parm1. For scripts\a.vb("Go","5") this gives the name
        ''' scripts\a.vb, _func "Go" and _parm1 "5". Without a "(", all three fields keep their
        ''' values.
        ''' </summary>
        Private Sub ExtractParms()

            Dim start As Integer
            Dim last As Integer
            Dim val As String = ""
            last = _name.LastIndexOf("\")
            If last <= 0 Then last = 0
            start = _name.IndexOf("(", last)
            If start >= 0 Then
                val = Mid(_name, start + 1)
                _name = Mid(_name, 1, start)
                val = val.Replace("(", "")
                val = val.Replace(")", "")
                start = val.IndexOf("""")
                last = val.IndexOf("""", start + 1)
                _func = val.Substring(start + 1, last - start - 1)

                start = val.IndexOf("""", last + 1)
                last = val.IndexOf("""", start + 1)
                _parm1 = val.Substring(start + 1, last - start - 1)

            End If
        End Sub

        ''' <summary>
        ''' Runs as a worker loop. Each pass waits for MREV_Run, claims a gScrActive slot, invokes
        ''' Main or _func with _parm1 as its only argument, frees the slot, restores custom voice
        ''' commands and sets MREV_Done. To stop it, set abort_now and then signal MREV_Run.
        ''' </summary>
        Public Sub ExecuteScript()
            Dim params(0) As Object


            Do

                Try
                    Do While True

                        ' Reset right after the wait, so one Set releases one pass and the next
                        ' pass waits for another Set.
                        MREV_Run.WaitOne()
                        MREV_Run.Reset()

                        ' Checked after waking, so a signal given after abort_now is set ends the
                        ' method instead of running the script.
                        If abort_now Then Exit Sub
                        running = True

                    ' Picks up any call suffix the caller put in _name since the last pass.
                    ExtractParms()

                    ' The event reference is handed to the shared hs objects before the script
                    ' runs.
                    If hs_legacy IsNot Nothing Then hs_legacy.evref = _evref
                    If hs_valbedex IsNot Nothing Then hs_valbedex.evref = _evref

                    Dim myid_t As Integer
                    myid_t = Thread.CurrentThread.ManagedThreadId

                    Dim rh1 As RemoteHost

                        Try
                            ' Compile errors end the whole worker, not just this pass, and
                            ' MREV_Done is not set in that case.
                            If oCResults.Errors.HasErrors Then
                                running = False
                                Exit Sub
                            End If
                        Catch ex2 As Exception
                        End Try


                        Dim found_slot As Boolean
                    Dim xx As Integer
                        found_slot = False
                        SyncLock (gScrActiveLock)
                            ' There are 41 slots, 0 to 40, scanned under gScrActiveLock. The first
                            ' empty one is claimed with the script name.
                            For xx = 0 To 40
                                If gScrActive(xx) = "" Then
                                    found_slot = True
                                    Exit For
                                End If
                            Next
                            If found_slot = False Then 'stop immediately if to0 many scripts
                                WriteMon("Error", "Too many scripts running, cannot run script: " & _name)
                                WriteMon("Warning", "The following scripts are running: ")
                                Dim tstr As String = "Running scripts: "
                                ' All slots are listed, and the jump to Endslot skips the run and
                                ' the slot release, since no slot was taken.
                                For xx = 0 To 40
                                    tstr = tstr & "->" & gScrActive(xx)
                                Next
                                WriteMon("Scripts", tstr)
                                running = False
                                GoTo Endslot
                            Else 'empty slot found
                                gScrActive(xx) = _name
                            End If
                        End SyncLock

                        ' _parm1 is passed as the single argument, so the entry method must take
                        ' exactly one parameter. A mismatch throws, and the exception is logged.
                        params(0) = _parm1
                        ' A blank _func means the script's Main is called.
                        If _func.Trim = "" Then
                            ' Locking on this instance keeps invocations of this script's instance
                            ' one at a time.
                            SyncLock Me
                                Try ' execute script entry point
                                    Dim stopWatch As Stopwatch
                                    ' Timing is measured only when the DEBUG_EVENTS bit is set in
                                    ' gDebug.
                                    If (gDebug And DEBUG_EVENTS) <> 0 Then
                                        fDEBUG_EVENTS("Calling Main in vb.net script " & _name)
                                        stopWatch = New Stopwatch
                                        stopWatch.Start()
                                    End If
                                    Try
                                        oMethodInfo = oType.GetMethod("Main")
                                        _result = oMethodInfo.Invoke(oExecInstance, params)
                                    Catch ex3 As Exception
                                        WriteMon("Error 0", "Running script: " & ex3.Message)
                                    End Try ' execute script entry point
                                    If (gDebug And DEBUG_EVENTS) <> 0 Then
                                        stopWatch.Stop()
                                        fDEBUG_EVENTS("Done Calling Main in vb.net script " & _name & " Runtime: " & stopWatch.ElapsedMilliseconds.ToString & " milliseconds")
                                    End If
                                Catch ex As Exception
                                    WriteMon("Error 1", "Running script " & _name & " :" & ex.Message)
                                    GoTo Endsub
                                End Try
                            End SyncLock
                            ' Skips the branch for a named entry point.
                            GoTo Endsync
                        End If
                        SyncLock Me
                            Try ' execute script entry point
                                Dim stopWatch As Stopwatch
                                If (gDebug And DEBUG_EVENTS) <> 0 Then
                                    fDEBUG_EVENTS("Calling " & _func & " in vb.net script " & _name)
                                    stopWatch = New Stopwatch
                                    stopWatch.Start()
                                End If
                                Try
                                    ' A name not found by GetMethod leaves Nothing, and the Invoke
                                    ' call then throws. The inner Catch logs this as Error 00.
                                    oMethodInfo = oType.GetMethod(_func)
                                    _result = oMethodInfo.Invoke(oExecInstance, params)
                                Catch ex03 As Exception
                                    WriteMon("Error 00", "Running script: " & ex03.Message)
                                End Try ' execute script entry point
                                If (gDebug And DEBUG_EVENTS) <> 0 Then
                                    stopWatch.Stop()
                                    fDEBUG_EVENTS("Done Calling " & _func & " in vb.net script " & _name & " Runtime: " & stopWatch.ElapsedMilliseconds.ToString & " milliseconds")
                                End If
                            Catch ex As Exception
                                WriteMon("Error 3", "Running script " & _name & " :" & ex.Message & "->Does entry point " & _func & " exist in script?" & ex.StackTrace)
                                ' Jumping to Endsub skips setting cached_host, but the slot is
                                ' still freed.
                                GoTo Endsub
                            End Try
                        End SyncLock
Endsync:

                        ' Once a run completes without error, later Init calls skip recompiling
                        ' this script.
                        cached_host = True ' for debugging

' Every pass that claimed a slot frees it here.
Endsub:
                        'Free up lurker slot here
                        gScrActive(xx) = "" 'Lurker is complete and available

Endslot:
                    ' The entry keyed "K" plus the thread id, such as K12 for thread 12, is
                    ' removed after each pass.
                    Try
                        If (gcolNoLog.ContainsKey("K" & myid_t.ToString)) Then gcolNoLog.Remove("K" & myid_t.ToString)
                    Catch ex4 As Exception
                    End Try
                        rh1 = Nothing

                        Try
                            ' A failed host lookup is treated the same as having no host.
                            rh1 = GetRemoteHost(_host)
                        Catch
                            rh1 = Nothing
                        End Try
                        If rh1 IsNot Nothing AndAlso rh1.valid Then
                            Dim cca As Boolean = rh1.vr.gCustomCommandsActive
                            If cca = True Then ' CC's were active while running a script.  Restore them now.
                                ' The flag is cleared before the voice commands are rebuilt and
                                ' listening restarts.
                                rh1.vr.gCustomCommandsActive = False
                                rh1.vr.CreateVoiceCommands()
                                rh1.client.StartListen()
                            End If
                        rh1 = Nothing
                    End If
                    ' Clearing running and setting MREV_Done lets a waiting caller see that the
                    ' pass has finished.
                    running = False
                    MREV_Done.Set()
                    Loop
                Catch ex3 As ThreadAbortException
                    running = False

                    WriteMon("Script", "Thread " & _name & " was aborted and has exited")
                    Exit Do
                Catch ex2 As Exception
                    running = False

                    WriteMon("Warning", "VB.Net script exception with script " & _name & ", re-starting: " & ex2.Message & "->" & ex2.StackTrace)
                End Try
            Loop
        End Sub


    End Class
End Namespace
