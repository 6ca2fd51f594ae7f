Imports System.ServiceProcess
Imports SyvoNia

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Private gSC_main As SC_Main

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

    Public Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim sEXEDirectory As String = ""
        Dim version As String = ""

        ' When another copy is found, the core is never created and gSC_main stays Nothing; the
        ' Try in OnStop covers that case.
        If IsBravoBexRunning() Then Exit Sub

        gSC_main = New SC_Main()
        ' The folder of the program file, e.g. "C:\App" (mono-service gives a BaseDirectory without the
        ' closing separator, so it can't be cut from there).
        sEXEDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        gSC_main.SetPath(sEXEDirectory)
        gSC_main.PreInit()

        version = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FilePrivatePart
        gSC_main.SetEXEVersion(version)
        ' The path, version and service flag are all set before Init runs.
        gSC_main.RunningAsService = True
        gSC_main.Init()
    End Sub

    Protected Overrides Sub OnStop()
        Try
            Dim OnStopWatch As New Stopwatch()
            OnStopWatch.Start()
            gSC_main.ShutDown(False, False)
            ' Polls every 100 ms until the core reports shutdown complete or 120000 ms (two
            ' minutes) pass; after that limit the reference is dropped anyway.
            While OnStopWatch.ElapsedMilliseconds < 120000 And gSC_main.gShutDownComplete = False
                System.Threading.Thread.Sleep(100)
            End While
            gSC_main = Nothing
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' This process also counts when its name matches, so it takes a second match to report another
    ''' copy.
    ''' </summary>
    Public Function IsBravoBexRunning() As Boolean

        Dim ps() As Process, i As Integer, cnt As Integer
        Dim ut As TimeSpan
        ut = New TimeSpan

        ps = Process.GetProcesses()
        If UBound(ps) > 0 Then
            For i = 0 To UBound(ps)
                ' Reading ProcessName can fail for a process that has already exited; such entries
                ' are skipped.
                Try
                    If ps(i).ProcessName.Trim.ToUpper = "BRAVOBEX" Or ps(i).ProcessName.Trim.ToUpper = "TALTELIX" Then
                        cnt = cnt + 1
                        If cnt = 2 Then Return True
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Return False

    End Function

End Class
