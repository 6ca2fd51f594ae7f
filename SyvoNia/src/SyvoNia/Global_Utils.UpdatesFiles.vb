Imports System.Web
Imports System.Text
Imports System.Net.Mail
Imports System.Threading
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32

Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes

Imports HSCF

Imports HomeSeer.Jui.Types
Imports HomeSeer.PluginSdk.Devices
Imports System.Management


Namespace SyvoNia
Partial Module Global_Utils

#If False Then ' second copies of the update fields: the callers use the ones in Global_Utils.vb
    Public ReleaseNotesURLBeta As String
    Public UpdateAvailable As String
    Public UpdateAvailableBeta As String
    Public UpdateFile As String
    Public UpdateFileBeta As String
    Public UpdateFileURL As String
    Public UpdateFileURLBeta As String
    Public UpdateFileMD5SUM As String
    Public ServerFileName As String
    Public ServerFileNameBeta As String
#End If

    Private Function EnergyGetTotalValueForRoot(dvroot As DeviceClass, subtype As Identification.EEnergyFeatureSubType) As Double
        Dim TotalValue As Double = 0.0
        If dvroot Is Nothing Then Return TotalValue
        If dvroot.HSAssociatedDevices Is Nothing Then Return 0.0
        For di As Integer = 0 To dvroot.HSAssociatedDevices.Length - 1
            Dim dv As DeviceClass = Scheduler.GetDeviceByRef(dvroot.HSAssociatedDevices(di))
            If Not dv Is Nothing Then
                Dim tinfo As Identification.TypeInfo = ZenmeTo.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                If tinfo.Type = Identification.EFeatureType.Energy Then
                    If tinfo.SubType = subtype Then
                        TotalValue += dv.HSdevValue
                    End If

                End If
            End If
        Next
        Return TotalValue
    End Function


    Friend Function UpdateNow(ByVal beta As Boolean) As String
        Dim wr As New clsWebRetrieval
        Dim URL As String = ""
        Dim ServerFN As String = ""

        Try
            wr.ByteArray = False
            If beta Then
                ServerFN = ServerFileNameBeta
                URL = UpdateFileURLBeta
            Else
                ServerFN = ServerFileName
                URL = UpdateFileURL
            End If

            Console.WriteLine("Downloading update file " & FixPath(gExePath & "/" & ServerFN))
            wr.FileName = FixPath(gExePath & "/" & ServerFN)
            wr.Host = URL.Substring(0, URL.IndexOf("/", 7))
            wr.Port = 80
            wr.Strip_Tags = False
            wr.WebPage = URL.Substring(URL.IndexOf("/", 7))
            wr.GetURL()
        Catch ex As Exception
            Console.WriteLine("Error downloading file: " & ex.Message)
            Return "Error downloading file: " & ex.Message
        End Try
        Do
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop Until wr.Finished
        Try
            If wr.ReturnValue IsNot Nothing AndAlso TypeOf (wr.ReturnValue) Is String Then
                Dim str As String = CType(wr.ReturnValue, String)
                If str.StartsWith("ERROR") Then
                    Return "Error downloading update file(" & URL & ": " & str & ")"
                End If
            End If
        Catch ex As Exception

        End Try


        gPISC_Ref.gUpdateFile = ServerFN
        gPISC_Ref.ShutDown(False, True)
        Return ""

    End Function
    Friend Function CheckUpdateAvailable(ByRef error_message As String) As String
        Dim UpdateControlFile As String = ""
        Dim UpdateControlText As String = ""


        If gCheckForUpdates = False Then
            Return ""
        End If



        UpdateFile = ""
        UpdateAvailable = ""
        UpdateAvailableBeta = ""
        UpdateFileBeta = ""


        UpdateControlFile = "hs4update.txt"

        WriteMon("Info", "Checking for updates...", "")
        Dim urlService As String = ""
        Try
            urlService = GetSettingWithFile("", "Settings", "UpdateControlURL", "http://updatercontrol.example/updates4/", "") & UpdateControlFile
            Dim webClient As New System.Net.WebClient
            UpdateControlText = webClient.DownloadString(urlService & "?license=" & clsRegister.GetLicenseID("valbedex").ToString & "&ver=" & EXEVersion)
        Catch ex As System.Exception
            error_message = "Error downloading updates file"
            WriteMon("Error", "Downloading update control file: " & ex.Message & ":URL:" & urlService & "?license=" & clsRegister.GetLicenseID("valbedex").ToString & "&ver=" & EXEVersion)
            Return ""
        End Try
        Try
            If UpdateControlText.StartsWith("ERROR") Then
                error_message = "Error downloading updates file: " & UpdateControlText
                WriteMon("Error", "Downloading update control file: " & UpdateControlText)
                Return ""
            End If
            File.WriteAllText(FixPath(gExePath & "\Updates4\" & UpdateControlFile), UpdateControlText)
            Dim FN As String = FixPath(gExePath & "\Updates4\" & UpdateControlFile)
            Dim AvailVersion As String = ""


            Dim ini As New CiniFile
            ini.INIFile = FN
            Dim SECTION As String = "VALBEDEX"
            AvailVersion = ini.GetFile(SECTION, "Version")
            UpdateFile = ini.GetFile(SECTION, "FilePath")
            UpdateFileURL = ini.GetFile(SECTION, "URL")
            UpdateFile = UpdateFile.Replace("[APPDIR]", FixPath(gExePath))
            UpdateFileMD5SUM = ini.GetFile(SECTION, "MD5SUM")
            ServerFileName = ini.GetFile(SECTION, "ServerFileName")
            ReleaseNotesURL = ini.GetFile(SECTION, "ReleaseNotesURL")

            UpdateFileBeta = ini.GetFile(SECTION, "FilePathBeta")
            UpdateFileURLBeta = ini.GetFile(SECTION, "URLBeta")
            ServerFileNameBeta = ini.GetFile(SECTION, "ServerFileNameBeta")
            ReleaseNotesURLBeta = ini.GetFile(SECTION, "ReleaseNotesURLBeta")

            WriteMon("Info", "Latest update available is: " & AvailVersion)
            If AvailVersion <> "" AndAlso CompareFileVersion(AvailVersion, EXEVersion) > 0 Then
                UpdateAvailable = AvailVersion
                If UpdateAvailable = "" Or UpdateFile = "" Or UpdateFileURL = "" Then
                    error_message = "Error downloading updates file, version, URL or file specification missing in control file."
                    WriteMon("Error", "Error downloading updates file, version, URL or file specification missing in control file.")
                Else

                    gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Alert, "An VALBEDEX Update is Available", "VALBEDEX version " & UpdateAvailable & " is available. See Setup.")
                End If

            End If

            AvailVersion = ini.GetFile(SECTION, "VersionBeta")
            If AvailVersion <> "" Then
                If CompareFileVersion(AvailVersion, EXEVersion) > 0 Then
                    gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Alert, "An VALBEDEX Beta Update is Available", "VALBEDEX version " & AvailVersion & " is available. See Setup.")
                End If
                UpdateAvailableBeta = AvailVersion
            End If

            WriteMon("Info", "Latest BETA update available is: " & AvailVersion)

        Catch ex As Exception
            Dim st As New StackTrace(True)
            st = New StackTrace(ex, True)
            WriteMon("Error", "Error checking for updates, Line: " & st.GetFrame(0).GetFileLineNumber.ToString & ":" & ex.Message & ex.StackTrace)
        End Try
        Return UpdateAvailable
    End Function
    Public Function ToDouble(ByVal aString As String) As String

        Dim TmpString As String = ""
        Dim sNewDecSep As String = ""

        Dim c As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        If aString = Nothing Then Return TmpString
        sNewDecSep = c.NumberFormat.NumberDecimalSeparator
        For Each [cChar] As Char In aString.ToCharArray
            If Char.IsNumber([cChar]) Then
                TmpString &= [cChar]
            Else
                TmpString &= sNewDecSep
            End If
        Next
        Return TmpString

    End Function
    Public Function ToProper(aString As String) As String
        Return StrConv(aString, VbStrConv.ProperCase)
    End Function
    Public Function GetAssemblyFileVersion() As String

        Dim v = Assembly.GetExecutingAssembly().GetCustomAttributes(False)

        For Each attribute As Attribute In v
            If TypeOf attribute Is AssemblyFileVersionAttribute Then
                Return CType(attribute, AssemblyFileVersionAttribute).Version
            End If
        Next

        Return ""
    End Function

    Public Function EventContainsWaitAction(ByRef ei As EventItem) As Boolean
        Dim ename As String = ei.event_name
        Dim action As EvAct_BASE = Nothing
        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(ei.evref)
        Catch ex As Exception
            ev = Nothing
            WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted", "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        If ev Is Nothing Then Return False

        Dim found_wait As Boolean = False
        Dim found_waitAction As Boolean = False

        Try
            Dim commandActions() As EvAct_BASE = ev.GetEventActions()


            For Each action In commandActions
                If action Is Nothing Then Continue For
                If action.Action_Type = ACTION_TYPE.WAIT Then
                    found_waitAction = True
                End If
                If action.Action_Type = ACTION_TYPE.DEVICE Then
                    Dim act As EvACT_WAIT = Nothing
                    Try
                        act = DirectCast(action, EvACT_WAIT)
                    Catch ex As Exception
                        act = Nothing
                    End Try
                    If act Is Nothing Then Continue For
                    If act.WaitPeriod.TotalSeconds > 5 Then
                        found_wait = True
                        Exit For
                    End If

                End If
                If action.Action_Type = ACTION_TYPE.SPEAK Then
                    Dim speak As EvACT_SPEAK = Nothing
                    Try
                        speak = DirectCast(action, EvACT_SPEAK)
                    Catch ex As Exception
                        speak = Nothing
                    End Try
                    If (speak IsNot Nothing) AndAlso speak.audio_wait Then
                        found_wait = True
                        Exit For
                    End If
                End If
            Next
            If found_waitAction AndAlso Not found_wait Then
                commandActions = ev.GetEventGlobalActions()
                For Each action In commandActions
                    If action Is Nothing Then Continue For
                    If action.Action_Type = ACTION_TYPE.DEVICE Then
                        Dim act As EvACT_WAIT = Nothing
                        Try
                            act = DirectCast(action, EvACT_WAIT)
                        Catch ex As Exception
                            act = Nothing
                        End Try
                        If act Is Nothing Then Continue For
                        If act.WaitPeriod.TotalSeconds > 5 Then
                            found_wait = True
                            Exit For
                        End If
                    End If
                    If action.Action_Type = ACTION_TYPE.SPEAK Then
                        Dim speak As EvACT_SPEAK = Nothing
                        Try
                            speak = DirectCast(action, EvACT_SPEAK)
                        Catch ex As Exception
                            speak = Nothing
                        End Try
                        If (speak IsNot Nothing) AndAlso speak.audio_wait Then
                            found_wait = True
                            Exit For
                        End If
                    End If
                Next
            End If

            Return found_wait

        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Function DetectVirtualMachine() As Boolean
        Dim mfg As Boolean = False
        Dim mboard = ""
        Try
            Dim query As ManagementObjectSearcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BaseBoard")
            For Each obj As ManagementObject In query.Get
                mboard = obj("Manufacturer").ToString().ToLower()
                mfg = obj("Manufacturer").ToString().ToLower() = "microsoft corporation".ToLower()
            Next
            Return mfg
        Catch queryException As ManagementException
            Return mfg
        End Try
    End Function
    Public Function MotherboardMFG() As String
        Dim mboard = ""
        Try
            Dim query As ManagementObjectSearcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BaseBoard")
            For Each obj As ManagementObject In query.Get
                mboard = obj("Manufacturer").ToString().ToLower()
            Next
            Return mboard
        Catch queryException As ManagementException
            Return ""
        End Try
    End Function

    ' This function makes a big assumption that the id of the plugin will always be the same
    ' This is solely based on the assumption that people won't change the id of the plugin

    Public Function GetPluginByID(id As String) As clsPlugInfo
        Try
            Dim plug As clsPlugInfo = Nothing
            For p = 0 To gHSPI.TifList.Count - 1
                plug = gHSPI.TifList.GetByIndex(p)
                If plug.ID = id Then
                    Return plug
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    Public Sub SaveDevice(dv As DeviceClass)
        gSpeech.CreateVoiceCommands()
        HSDB.QueueDeviceSave(DBDoWhat.DB_Update, dv)
    End Sub
    Public Sub AppendAllBytes(path As String, bytes As Byte())
        Using stream = New FileStream(path, FileMode.Append)
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    Public Sub CreateFromDirectoryLocal(sourceDirectoryName As String, destinationArchiveFileName As String, compressionLevel As System.IO.Compression.CompressionLevel, includeBaseDirectory As Boolean, entryNameEncoding As System.Text.Encoding, filter As Predicate(Of String))
        If String.IsNullOrEmpty(sourceDirectoryName) Then Throw New ArgumentNullException("sourceDirectoryName")
        If String.IsNullOrEmpty(destinationArchiveFileName) Then Throw New ArgumentNullException("destinationArchiveFileName")

        Dim fileNames = IO.Directory.GetFiles(sourceDirectoryName, "*", IO.SearchOption.AllDirectories)
        Dim entryNames() As String = GetEntryNames(fileNames, sourceDirectoryName, includeBaseDirectory)

        Using fs = New FileStream(destinationArchiveFileName, FileMode.Create)
            Using archive = New System.IO.Compression.ZipArchive(fs, System.IO.Compression.ZipArchiveMode.Create)
                For i = 0 To fileNames.Length - 1
                    If filter.Invoke(fileNames(i)) Then
                        Try
                            System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, fileNames(i), ForcePathLinux(entryNames(i)), compressionLevel)
                        Catch ex As Exception
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "A file cannot be accessed and will be skipped. If this is a plugin owned file the plugin author needs to implement the backup HSEvent: " & ex.Message)
                        End Try

                    End If
                Next
            End Using
        End Using
    End Sub
    Private Function ForcePathLinux(fname As String) As String
        Try
            Return fname.Replace("\", "/")
        Catch ex As Exception
        End Try
    End Function
    Private Function GetEntryNames(names As String(), sourceFolder As String, includeBaseName As Boolean) As String()
        If names Is Nothing OrElse names.Length = 0 Then
            Return New String() {}
        End If

        If includeBaseName Then
            sourceFolder = IO.Path.GetDirectoryName(sourceFolder)
        End If

        Dim length As Integer = If(String.IsNullOrEmpty(sourceFolder), 0, sourceFolder.Length)
        If length > 0 AndAlso sourceFolder IsNot Nothing AndAlso sourceFolder(length - 1) <> IO.Path.DirectorySeparatorChar AndAlso sourceFolder(length - 1) <> IO.Path.AltDirectorySeparatorChar Then
            length += 1
        End If

        Dim result As String() = New String(names.Length - 1) {}
        For i As Integer = 0 To names.Length - 1
            result(i) = names(i).Substring(length)
        Next

        Return result
    End Function
    Public Function MD5Gen(filename As String) As String
        Try
            Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim stream As FileStream = System.IO.File.OpenRead(filename)
            Dim hash() = md5.ComputeHash(stream)
            stream.Close()
            Return ByteArrayToHex(hash)
        Catch ex As Exception
        End Try
        Return ""
    End Function
    Public Function MD5CheckFile(filename As String) As Boolean
        Try
            Dim s1 As String = System.IO.File.ReadAllText(filename & ".md5sum")
            Dim s2 As String = MD5Gen(filename)
            If s1.Trim = s2.Trim Then Return True

        Catch ex As Exception
        End Try
        Return False
    End Function
    Public Function ByteArrayToHex(barray() As Byte) As String
        Try
            Dim hex As String = ""
            Dim i As Integer
            For i = 0 To barray.Length - 1
                hex &= barray(i).ToString("x2").ToUpper()
            Next
            Return hex
        Catch ex As Exception
        End Try
        Return ""
    End Function
    Public Function DriveFreeSpace() As List(Of DriveSpace)
        Dim dff As DriveInfo
        Dim dl As New List(Of DriveSpace)
        Dim did As DriveSpace
        Try
            For Each dff In DriveInfo.GetDrives
                Try
                    did = New DriveSpace
                    If dff.IsReady Then
                        did.drive = dff.Name
                        did.space = dff.TotalFreeSpace
                        dl.Add(did)
                    End If
                Catch

                End Try

            Next
            Return dl
        Catch ex As Exception
        End Try
        Return dl
    End Function
    Public Function GetFreeDiskSpace() As Long
        Dim total_size As Long = 0
        Dim dl As List(Of DriveSpace) = DriveFreeSpace()
        Dim app_path As String = FixPath(gExePath)
        Console.WriteLine("app_path: " & app_path)
        If dl.Count > 0 Then
            For Each ds As DriveSpace In dl
                Console.WriteLine("Drive: " & ds.drive & " Space: " & ds.space.ToString)
                If FixPath(ds.drive).Substring(0, 1) = FixPath(gExePath).Substring(0, 1) Then
                    total_size = ds.space
                    Exit For
                End If
            Next
        Else
            Return -1
        End If
        Return total_size
    End Function
    Public Sub SetWindowsUpdates(enable As Boolean)
        Try
            Dim wu As Microsoft.Win32.RegistryKey
            Dim au As Microsoft.Win32.RegistryKey

            Dim pol As Microsoft.Win32.RegistryKey
            pol = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows", True)
            If pol Is Nothing Then Throw New Exception
            wu = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate", True)
            If wu Is Nothing Then
                pol.CreateSubKey("WindowsUpdate")
                wu = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate", True)
                If wu Is Nothing Then Throw New Exception
            End If

            au = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU", True)
            If au Is Nothing Then
                wu.CreateSubKey("AU")
                au = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU", True)
                If au Is Nothing Then Throw New Exception

            End If
            If enable = True Then
                au.SetValue("NoAutoUpdate", &H0, RegistryValueKind.DWord)
            Else
                au.SetValue("NoAutoUpdate", &H1, RegistryValueKind.DWord)
            End If

        Catch ex As Exception
            gDisableWindowsUpdates = False
        End Try
    End Sub
    Public Sub WriteAllTextWithWriteThrough(fpath As String, contents As String)
        ' Write directly to the disk and flush the buffer to keep the file from getting out of sync as fast
        Dim data() As Byte = Text.Encoding.UTF8.GetBytes(contents)
        Using stream As FileStream = File.Create(fpath, 4096, FileOptions.WriteThrough)
            stream.Write(data, 0, data.Length)
            stream.Flush()
        End Using
    End Sub
    Public Sub WriteAllTextAtomic(fpath As String, contents As String)
        ' Create a temp file and copy over the main file when we are done writing. This keeps the main file from getting messed up on crash.
        Dim data() As Byte = Text.Encoding.UTF8.GetBytes(contents)
        Dim temp_file_path As String = fpath & ".tmp"
        ' Write the data to a temporary file
        Using stream As FileStream = New FileStream(temp_file_path, FileMode.Create, FileAccess.Write, FileShare.None, bufferSize:=4096, options:=FileOptions.WriteThrough)
            stream.Write(data, 0, data.Length)
            stream.Flush(True)
        End Using
        ' Replace the original file with the temporary file
        If IO.File.Exists(fpath) Then
            Try
                IO.File.Replace(temp_file_path, fpath, fpath & ".bak")
            Catch
                ' In some file systems, Replace may not be supported, so fall back to delete then move
                File.Copy(fpath, fpath & ".bak", True)
                File.Copy(temp_file_path, fpath, True)
                File.Delete(temp_file_path)
            End Try
        Else
            File.Move(temp_file_path, fpath)
        End If
    End Sub

    Public Sub CopyDirectory(SourcePath As String, DestPath As String, Optional Overwrite As Boolean = False)
        ' Copy directory and files recursively.
        ' Requires arguments and checks for overwrite existing files

        Dim SourceDir As New DirectoryInfo(SourcePath)
        Dim DestDir As New DirectoryInfo(DestPath)

        ' the source directory must exist, otherwise throw an exception
        If SourceDir.Exists Then

            ' if destination SubDir's parent SubDir does not exist throw an exception
            If Not DestDir.Parent.Exists Then
                Throw New DirectoryNotFoundException("Destination directory does not exist: " & DestDir.Parent.FullName)
            End If

            If Not DestDir.Exists Then
                DestDir.Create()
            End If

            ' copy all the files into the new destination
            For Each File As FileInfo In SourceDir.GetFiles()
                If Overwrite Then
                    File.CopyTo(Path.Combine(DestDir.FullName, File.Name), True)   ' File will be overwritten if already exists
                Else
                    If Not IO.File.Exists(Path.Combine(DestDir.FullName, File.Name)) Then
                        File.CopyTo(Path.Combine(DestDir.FullName, File.Name), False)  ' File will not be overwritten if already exists
                    End If
                End If
            Next

            ' copy all the sub-directories using recursion
            For Each SubDir As DirectoryInfo In SourceDir.GetDirectories()
                CopyDirectory(SubDir.FullName, Path.Combine(DestDir.FullName, SubDir.Name), Overwrite)
            Next

        Else
            Throw New DirectoryNotFoundException(
                "Source directory does not exist: " & SourceDir.FullName)
        End If

    End Sub

    Partial Public Class clsLaunchApp

        Public file As String
        Public params As String
        Public directory As String
        Public DefPri As ProcessPriorityClass = ProcessPriorityClass.BelowNormal

    End Class
End Module

End Namespace
