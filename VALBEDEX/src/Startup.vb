''' <summary>
''' The desktop start: creates the core into gscmain and sets it going as the service does; an unhandled error
''' shows FrmError with its text.
''' </summary>
Module Startup

    <STAThread()>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(sender, e) ShowError(e.Exception)
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(sender, e) ShowError(TryCast(e.ExceptionObject, Exception))

        gscmain = New SyvoNia.SC_Main()
        gscmain.SetPath(System.IO.Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory))
        gscmain.PreInit()
        Dim ver As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location)
        gscmain.SetEXEVersion(ver.FileMajorPart & "." & ver.FileMinorPart & "." & ver.FileBuildPart & "." & ver.FilePrivatePart)
        gscmain.Init()
        ' The desktop ends once the core has shut down (e.g. shutdown from the web UI); the core's worker threads
        ' are foreground threads, so the process is ended here.
        Dim shutdownCheck As New Timer With {.Interval = 500}
        AddHandler shutdownCheck.Tick, Sub() If gscmain.IsShutdown() Then Application.ExitThread()
        shutdownCheck.Start()
        Application.Run()
        Environment.Exit(0)
    End Sub

    Friend Sub ShowError(ex As Exception)
        If ex Is Nothing Then Return
        Dim frm As New FrmError()
        frm.TxtMessage.Text = ex.ToString()
        frm.ShowDialog()
    End Sub

End Module
