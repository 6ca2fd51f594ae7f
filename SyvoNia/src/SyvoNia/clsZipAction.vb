' Builds and extracts zip archives on a background thread, using SharpZipLib streams. A caller
' sets the public properties (Filename, Destination, Password, OverWrite and IgnoreZipDirs for
' extracting; ToZip, ZipFileName, Level, Pass, RemoveBase and Flatten for compressing) and then
' calls Start_UnZipFile or Start_ZipFile. Each start method clears Finished, names and launches a
' worker thread, and exposes that thread through ThreadObject. The worker copies the properties
' into locals, stores its managed thread id, and reports problems both through WriteMon and the
' ZipError text. Extraction passes each entry's target path through IsWithinFolder and skips
' entries that resolve outside the destination folder.
Imports HomeSeerAPI
Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip

Namespace SyvoNia
<Serializable()> Public Class clsZipAction
    Private Enum ZipAction As Integer
        Zip = 0
        Unzip = 1
    End Enum
    Private m_ThreadObject As Object
    Private m_sToZip As String
    Private m_bFlatten As Boolean
    ''' <summary>
    ''' Defaults to True, so ZipFile strips the source folder from entry names unless told
    ''' otherwise.
    ''' </summary>
    Private m_bRemoveBase As Boolean = True
    ''' <summary>
    ''' Password used only when creating an archive; extraction reads m_sPassword instead.
    ''' </summary>
    Private m_sPass As String
    ''' <summary>
    ''' Passed straight to ZipOutputStream.SetLevel; the default of 6 applies when Level is never
    ''' set.
    ''' </summary>
    Private m_shrtLevel As Short = 6
    Private m_sZipFileName As String
    Private m_sPassword As String
    Private m_bOverWrite As Boolean = False
    Private m_bIgnoreZipDirs As Boolean = False
    Private m_sFilename As String = ""
    Private m_sDestination As String
    Private m_bFinished As Boolean = False
    ''' <summary>
    ''' Stays -1 until a worker thread starts and stores its managed thread id.
    ''' </summary>
    Private m_iThread As Integer = -1

    ''' <summary>
    ''' Records which kind of job the last Start call launched.
    ''' </summary>
    Private mvarZipAction As ZipAction
    ''' <summary>
    ''' UnZipFile overwrites this with its latest error, while ZipFile appends per-file errors to
    ''' it.
    ''' </summary>
    Private mvarZipError As String = ""
    Public Property Filename() As String
        Get
            Filename = m_sFilename
        End Get
        Set(ByVal Value As String)
            m_sFilename = Value
        End Set
    End Property
    Public Property Destination() As String
        Get
            Destination = m_sDestination
        End Get
        Set(ByVal Value As String)
            m_sDestination = Value
        End Set
    End Property
    Public Property IgnoreZipDirs() As Boolean
        Get
            IgnoreZipDirs = m_bIgnoreZipDirs
        End Get
        Set(ByVal Value As Boolean)
            m_bIgnoreZipDirs = Value
        End Set
    End Property
    Public Property OverWrite() As Boolean
        Get
            OverWrite = m_bOverWrite
        End Get
        Set(ByVal Value As Boolean)
            m_bOverWrite = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Password = m_sPassword
        End Get
        Set(ByVal Value As String)
            m_sPassword = Value
        End Set
    End Property
    Public Property ZipFileName() As String
        Get
            ZipFileName = m_sZipFileName
        End Get
        Set(ByVal Value As String)
            m_sZipFileName = Value
        End Set
    End Property
    'Zip Level 1 to 9 with 9 being maximum compression
    Public Property Level() As Short
        Get
            Level = m_shrtLevel
        End Get
        Set(ByVal Value As Short)
            m_shrtLevel = Value
        End Set
    End Property
    Public Property Pass() As String
        Get
            Pass = m_sPass
        End Get
        Set(ByVal Value As String)
            m_sPass = Value
        End Set
    End Property
    Public Property RemoveBase() As Boolean
        Get
            RemoveBase = m_bRemoveBase
        End Get
        Set(ByVal Value As Boolean)
            m_bRemoveBase = Value
        End Set
    End Property
    Public Property Flatten() As Boolean
        Get
            Flatten = m_bFlatten
        End Get
        Set(ByVal Value As Boolean)
            m_bFlatten = Value
        End Set
    End Property
    Public Property ToZip() As String
        Get
            ToZip = m_sToZip
        End Get
        Set(ByVal Value As String)
            m_sToZip = Value
        End Set
    End Property
    Public ReadOnly Property ThreadID() As Integer
        Get
            ThreadID = m_iThread
        End Get
    End Property
    Public ReadOnly Property Finished() As Boolean
        Get
            Finished = m_bFinished
        End Get
    End Property
    Public ReadOnly Property ThreadObject() As Object
        Get
            ThreadObject = m_ThreadObject
        End Get
    End Property

    Public ReadOnly Property ZipError() As String
        Get
            ZipError = mvarZipError
        End Get
    End Property
    ''' <summary>
    ''' Finished is cleared before the thread starts, so a caller polling it does not see a True
    ''' left over from an earlier run.
    ''' </summary>
    Public Sub Start_UnZipFile() 'Startup routines 
        mvarZipAction = ZipAction.Unzip
        m_bFinished = False
        Dim Worker As New System.Threading.Thread(AddressOf UnZipFile)
        Worker.Name = "UnZipFile_" & ThreadDate() & "_"
        m_ThreadObject = Worker
        Worker.Start()
    End Sub
    Private Sub UnZipFile() 'Accepts parameters from Zip StartUp
        ' Runs on the worker thread, so ThreadID reports this thread rather than the caller's.
        m_iThread = System.Threading.Thread.CurrentThread.ManagedThreadId

        Dim FDir As String = "", DDir As String = "", FName As String = "" 'Required for Zip file info
        Dim S As ZipInputStream = Nothing
        Dim Ent As ZipEntry = Nothing
        Dim outfile As BinaryWriter = Nothing
        ' 2048 * 125 = 256000; VB array bounds are inclusive, so bytebuf holds 256001 bytes and
        ' each Read asks for up to that many.
        Const MAX_BUFFER As Integer = 2048 * 125
        Dim bytebuf(MAX_BUFFER) As Byte
        Dim size As Long, rsize As Integer = MAX_BUFFER
        Dim sFileName As String = ""
        Dim sDest As String = ""
        Dim bIgnoreZipDirs As Boolean, bOverWrite As Boolean
        Dim ThisPassword As String = ""

        ' Properties are copied into locals once, so changing them after the thread reaches this
        ' point does not affect the running extraction.
        sFileName = FixPath(m_sFilename)
        sDest = m_sDestination
        bIgnoreZipDirs = m_bIgnoreZipDirs
        bOverWrite = m_bOverWrite
        ThisPassword = m_sPassword

        If IO.File.Exists(sFileName) = False Then
            WriteMon("Error", "Bad filename of " & sFileName & " passed to UnZip function.", "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "Bad filename of " & sFileName & " passed to UnZip function."
            m_bFinished = True
            Exit Sub
        End If

        Try
            FDir = Path.GetDirectoryName(sFileName)              ' Get directory that the zip file is coming from.  Used if the path is not specified in the destination dir.
            ' An empty destination extracts beside the archive, e.g. C:\Data\a.zip extracts into
            ' C:\Data.
            If sDest.Trim = "" Then        ' set destination directory to file path if not located.
                DDir = FDir
            ElseIf Microsoft.VisualBasic.Left(sDest.Trim, 1) = "." Then
                'identify if a trailing slash was added.
                If Microsoft.VisualBasic.Right(sDest.Trim, 1) = "\" Then
                    DDir = Path.GetDirectoryName(FDir & "\" & sDest.Trim)
                Else
                    DDir = Path.GetDirectoryName(FDir & "\" & sDest.Trim & "\")

                End If
            ElseIf InStr(sDest, ":\", Microsoft.VisualBasic.CompareMethod.Binary) = 0 And Not sDest.StartsWith("/") Then ' if a relative path if used then create absolute path using the file path.  This is for a sub folder call.
                'identify if a trailing slash was added.
                If Microsoft.VisualBasic.Right(sDest.Trim, 1) = "\" Then
                    DDir = Path.GetDirectoryName(FDir & "\" & sDest.Trim)
                Else
                    ' A relative name such as out, with archive C:\Data\a.zip, becomes
                    ' C:\Data\out\ and GetDirectoryName then drops only the empty last segment,
                    ' giving C:\Data\out.
                    DDir = Path.GetDirectoryName(FDir & "\" & sDest.Trim & "\")

                End If
            Else
                ' A destination containing :\ or starting with / is used as given, with the same
                ' trailing-backslash handling so GetDirectoryName returns the folder itself.
                If Microsoft.VisualBasic.Right(sDest.Trim, 1) = "\" Then
                    DDir = Path.GetDirectoryName(sDest.Trim)
                Else
                    DDir = Path.GetDirectoryName(sDest.Trim & "\")
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message
            Exit Sub
        End Try

        ' Create destination directory if it doesn't exist
        Try
            ' Creating the folder up front means entries at the archive root can be written
            ' without any further folder creation.
            If Not Directory.Exists(FixPath(DDir)) Then
                Directory.CreateDirectory(FixPath(DDir))   ' Create destination directory
            End If
        Catch ex As Exception
            WriteMon("Error", "Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message
            m_bFinished = True
            Exit Sub
        End Try

        ' The trailing backslash lets later code build paths by plain concatenation as DDir & FDir
        ' & "\" & FName.
        If Microsoft.VisualBasic.Right(DDir, 1) <> "\" Then DDir = DDir & "\"
        Dim FT As FileStream = Nothing

        Try
            FT = File.OpenRead(FixPath(sFileName))
        Catch ex As Exception
            WriteMon("Error", "Error setting up input stream for " & sFileName & ", " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "Error setting up input stream for " & sFileName & ", " & ex.Message
            Exit Sub
        End Try

        Try
            S = New ZipInputStream(FT)
        Catch ex As Exception
            WriteMon("Error", "Error setting up input stream for " & sFileName & ", " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "Error setting up input stream for " & sFileName & ", " & ex.Message
            Exit Sub
        End Try

        Try
            ' An empty or missing password leaves the stream's password unset; a failure here is
            ' recorded but extraction still goes on.
            If Not String.IsNullOrEmpty(ThisPassword) Then
                S.Password = ThisPassword
            End If
        Catch ex As Exception
            WriteMon("Error", "Error setting password for zip, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "Error setting password for zip, " & ex.Message
        End Try


        Try
            Do
                Try
                    ' A failure reading the next header is treated like the end of the archive, so
                    ' the loop stops with ZipError set.
                    Ent = S.GetNextEntry
                Catch ex As Exception
                    WriteMon("Error", "Error in UnZipFile: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    mvarZipError = "Error in UnZipFile: " & ex.Message
                    Ent = Nothing
                End Try
                If Ent Is Nothing Then Exit Do

                ' With IgnoreZipDirs each file lands directly in DDir; otherwise the entry's own
                ' folder, such as sub for sub/a.txt, is kept below DDir.
                If bIgnoreZipDirs Then ' if true then don't create subdirectories.
                    FDir = ""
                Else
                    FDir = Path.GetDirectoryName(Ent.Name)
                End If
                FName = Path.GetFileName(Ent.Name)

                ' Full paths are compared, so an entry such as ..\..\x.txt that resolves above
                ' DDir is logged and skipped while the rest of the archive is still extracted.
                If Not IsWithinFolder(DDir, DDir & FDir & "\" & FName) Then
                    WriteMon("Error", "Skipping zip entry '" & Ent.Name & "' in UnZipFile because it resolves outside of " & DDir, "", 0, "HomeSeer", 0, True, 0, 0)
                    mvarZipError = "Skipping zip entry '" & Ent.Name & "' in UnZipFile because it resolves outside of " & DDir
                    Continue Do
                End If

                ' Failure to create a subfolder closes the archive and ends the whole extraction,
                ' not just this entry.
                If Not Directory.Exists(FixPath(DDir & FDir)) Then  ' Create destination directory
                    Try
                        Directory.CreateDirectory(FixPath(DDir & FDir))
                    Catch ex As Exception
                        WriteMon("Error", "Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        mvarZipError = "Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message

                        S.Close()
                        m_bFinished = True
                        Exit Sub
                    End Try
                End If
                Global_Utils.Application.DoEvents()

                ' A folder entry such as sub/ has an empty name after GetFileName and its folder
                ' was created just above, so only file entries reach the write step.
                If FName <> "" And Not Ent.IsDirectory Then    ' Case of dir-only entries is already handled
                    ' thumbs.db is skipped in any letter case.
                    If FName.ToLower = "thumbs.db" Then
                        Continue Do
                    End If
                    Try
                        ' An existing file is replaced only when OverWrite is set; otherwise it is
                        ' left untouched and this entry's data is not read here.
                        If IO.File.Exists(DDir & FDir & "\" & FName) Then
                            If bOverWrite Then  'if the file exists but overwrite is true then create it from scratch.
                                outfile = New BinaryWriter(File.Create(DDir & FDir & "\" & FName))
                            Else
                                Continue Do  ' don't overwrite
                            End If
                        Else
                            outfile = New BinaryWriter(File.Create(DDir & FDir & "\" & FName))
                        End If

                    Catch ex As Exception
                        WriteMon("Error", "Error creating zip output file (" & DDir & FDir & "\" & FName & "), " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        mvarZipError = "Error creating zip output file (" & DDir & FDir & "\" & FName & "), " & ex.Message
                        S.Close()
                        m_bFinished = True
                        Exit Sub
                    End Try

                    ' size counts bytes written for this entry; the loop stops at the end of the
                    ' entry data or once size reaches Ent.Size, e.g. a 600000-byte entry needs at
                    ' least three reads of up to 256001 bytes.
                    rsize = 2048
                    size = 0
                    Try
                        Do
                            Try
                                ' A read failure closes the archive and ends the whole job with
                                ' Finished set.
                                rsize = S.Read(bytebuf, 0, bytebuf.Length)
                            Catch ex As Exception
                                WriteMon("Error", "Zip Read exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                mvarZipError = "Zip Read exception: " & ex.Message
                                S.Close()
                                m_bFinished = True
                                Exit Sub
                            End Try
                            size += rsize
                            If rsize <= 0 Then Exit Do
                            outfile.Write(bytebuf, 0, rsize)
                        Loop Until size >= Ent.Size
                        outfile.Close()
                    Catch ex As Exception
                        ' A write error on this entry is recorded, and processing moves on to the
                        ' timestamp step and then the next entry.
                        WriteMon("Error", "Error processing file " & Ent.Name & ", size is " & rsize.ToString & ", and error is " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        mvarZipError = "Error processing file " & Ent.Name & ", size is " & rsize.ToString & ", and error is " & ex.Message
                    End Try
                    Try
                        ' The extracted file takes the entry's stored date as both last-write and
                        ' creation time; a failure here only records an error.
                        Dim fi As New FileInfo(DDir & FDir & "\" & FName)
                        fi.LastWriteTime = Ent.DateTime
                        fi.CreationTime = Ent.DateTime
                    Catch ex As Exception
                        WriteMon("Error", "Error setting creation date for file '" & Ent.Name & "', error is " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        mvarZipError = "Error setting creation date for file '" & Ent.Name & "', error is " & ex.Message
                    End Try
                End If
            Loop
        Catch ex As Exception
            WriteMon("Error", "Error unzipping " & sFileName & ", " & ex.Message & " on line " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "Error unzipping " & sFileName & ", " & ex.Message & " on line " & Erl().ToString

        End Try

        ' Reached both after the last entry and after the outer catch, so either way Finished is
        ' set before the stream is closed.
        m_bFinished = True
        S.Close()
    End Sub

    ''' <summary>
    ''' Both paths are made absolute and given a trailing separator before a case-insensitive prefix
    ''' test, so C:\out\ does not match C:\outer\x.txt. Any exception while resolving a path returns
    ''' False, which makes the caller skip the entry.
    ''' </summary>
    Private Shared Function IsWithinFolder(ByVal sBase As String, ByVal sTarget As String) As Boolean
        Try
            Dim sFullBase As String = Path.GetFullPath(FixPath(sBase))
            If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sFullBase &= Path.DirectorySeparatorChar
            Dim sFullTarget As String = Path.GetFullPath(FixPath(sTarget))
            If Not sFullTarget.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sFullTarget &= Path.DirectorySeparatorChar
            Return sFullTarget.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same startup pattern as Start_UnZipFile, but the worker builds an archive from ToZip.
    ''' </summary>
    Public Sub Start_ZipFile() 'Accepts parameters from Zip StartUp
        mvarZipAction = ZipAction.Zip
        m_bFinished = False
        Dim Worker As New System.Threading.Thread(AddressOf ZipFile)
        Worker.Name = "ZipFile_" & ThreadDate() & "_"
        m_ThreadObject = Worker
        Worker.Start()
    End Sub

    Private Sub ZipFile() 'Accepts parameters from Zip StartUp
        'Paramaters: <file, directory, or array of files to compress>, <name of resulting zip file>, <compression level if required>
        ' Added for 3.0 to handle threading
        m_iThread = System.Threading.Thread.CurrentThread.ManagedThreadId

        Dim arr As String() = {}
        Dim s As String = ""
        Dim sBaseDir As String = ""
        Dim fs As ZipOutputStream
        Dim sToZip As String = ""
        Dim sZName As String = ""
        Dim shrtLevel As Short
        Dim sPass As String = ""
        ' Settings are copied here; later property changes do not affect this run.
        sToZip = m_sToZip
        sZName = m_sZipFileName
        shrtLevel = m_shrtLevel
        sPass = m_sPass
        Dim bRemoveBase As Boolean = m_bRemoveBase
        Dim bFlatten As Boolean = m_bFlatten
        Try 'catch all
            ' The extension test ignores case, so a.ZIP is kept as is; backup becomes backup.zip,
            ' and backup. becomes backup.zip rather than backup..zip.
            If Path.GetExtension(sZName).Trim.ToUpper <> ".ZIP" Then    ' file to hold zip file was passed without .zip extension so add it 
                If Microsoft.VisualBasic.Right(sZName.Trim, 1) = "." Then
                    sZName = sZName & "zip"
                Else
                    sZName = sZName & ".zip"
                End If
            End If

            ' A folder gives the files gathered by RecurseDirectories, with sBaseDir set to that
            ' folder; a single file gives a one-item list with an empty base. If the path is
            ' neither, the error is recorded and an archive with no entries is still written.
            If System.IO.File.Exists(FixPath(sToZip)) Or System.IO.Directory.Exists(FixPath(sToZip)) Then
                If System.IO.Directory.Exists(FixPath(sToZip)) And Not System.IO.File.Exists(FixPath(sToZip)) Then    'If directory was passed
                    sBaseDir = sToZip
                    RecurseDirectories(sToZip, arr)    ' populate the array of files that need to be zipped.  Note: sBaseDir must be populated.
                ElseIf System.IO.File.Exists(sToZip) Then
                    sBaseDir = ""
                    ReDim Preserve arr(UBound(arr) + 1)
                    arr(UBound(arr)) = sToZip            ' set up the array for processing the single file.
                End If
            Else
                WriteMon("Error", "Invalid zip file referenced passed to ZipFile: " & sToZip, "", 0, "HomeSeer", 0, True, 0, 0)
                mvarZipError = "Invalid zip file referenced passed to ZipFile: " & sToZip
            End If

            ' Both branches call File.Create, so an existing archive of the same name is replaced,
            ' not added to.
            If System.IO.File.Exists(sZName) Then      'Open zip file and create if necessary
                fs = New ZipOutputStream(System.IO.File.Create(sZName))
            Else
                fs = New ZipOutputStream(System.IO.File.Create(sZName))
            End If

            ' Level and password apply to each entry written afterwards.
            fs.SetLevel(shrtLevel)                 ' set our zip compression level
            If Not String.IsNullOrEmpty(sPass) Then
                fs.Password = sPass           ' set the password if necessary
            End If

            ' The root is removed from the base so it matches entry paths, which lose their root
            ' at the same point below; e.g. C:\Logs becomes Logs.
            If IO.Path.IsPathRooted(sBaseDir) Then 'rip off the drive from the path if it exists
                sBaseDir = sBaseDir.Substring(Path.GetPathRoot(sBaseDir).Length)
            End If

            Dim currentZipEntry As ZipEntry = Nothing
            Dim input As FileStream = Nothing
            For Each s In arr
                Try 'catch for adding files in the array
                    ' Files that no longer exist by this point are skipped without any message.
                    If FileExists(FixPath(s)) Then
                        Dim buffer As Byte() = Nothing

                        Try
                            input = File.OpenRead(FixPath(s))
                        Catch ex As Exception
                            ' A file that cannot be opened is logged as a warning only, and
                            ' ZipError is not changed.
                            WriteMon("Warning", "In ZipFile, exception opening " & s & " : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            Continue For
                        End Try
                        ' The buffer is sized to the file length, so the whole file is held in
                        ' memory before it is written to the archive.
                        ReDim buffer(input.Length - 1)     'NOTE: ReDim vs. Dim
                        input.Read(buffer, 0, buffer.Length)
                        If IO.Path.IsPathRooted(s) Then
                            s = s.Substring(Path.GetPathRoot(s).Length)
                        End If
                        Global_Utils.Application.DoEvents()
                        ' Replace the sBaseDir w/ nothing in s.  This removes the base dir from the file.
                        If bRemoveBase Then 'if true then strip the base directories from the file. If false then save the base directory.
                            ' Example: base Logs and file C:\Logs\2\x.txt give Logs\2\x.txt once
                            ' the root is removed, \2\x.txt after Replace, and 2\x.txt once the
                            ' leading separator is dropped.
                            If InStr(s, sBaseDir, Microsoft.VisualBasic.CompareMethod.Binary) > 0 Then
                                s = Replace(s, sBaseDir, "")
                                If Microsoft.VisualBasic.Left(s, 1) = IO.Path.DirectorySeparatorChar Then 'if the leading char is a slash then strip it off.
                                    s = s.Substring(1)
                                End If
                            End If
                        End If

                        ' Flatten keeps only the file name, so files with the same name in
                        ' different folders produce entries with the same name.
                        If bFlatten Then
                            currentZipEntry = New ZipEntry(Path.GetFileName(s))
                        Else
                            currentZipEntry = New ZipEntry(s)
                        End If

                        ' Entries are stamped with the time of zipping, not with the source file's
                        ' own time.
                        currentZipEntry.DateTime = DateTime.Now
                        currentZipEntry.Size = input.Length
                        input.Close()
                        ' Set before PutNextEntry, which writes the entry header.
                        fs.UseZip64 = ICSharpCode.SharpZipLib.Zip.UseZip64.Off     'Update Date: 4/24/2018.  Originally being set to on.  When on the zip file that is created gets to be quite large.
                        fs.PutNextEntry(currentZipEntry)
                        fs.Write(buffer, 0, buffer.Length)
                        fs.CloseEntry()
                    End If

                Catch ex As Exception
                    WriteMon("Error", "In ZipFile, exception zipping files: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)

                    ' Errors are appended, so one run can report several failed files.
                    mvarZipError &= " Error in ZipFile, exception zipping files: " & ex.Message
                End Try
            Next ' next item

            ' assuming all went ok, let's set our parent stream to be the owner
            ' of content of the zip so we don't close our zipstream while the
            ' parent is still using it!
            fs.IsStreamOwner = True
            ' Makes the Close also Close the underlying stream

            fs.Close()                            ' be sure to close the stream when we're done
            ' Finished is set on both the normal path and the catch-all path.
            m_bFinished = True
        Catch ex As Exception
            WriteMon("Error", "In Zip file handling: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            mvarZipError = "In Zip file handling: " & ex.Message
            m_bFinished = True
        End Try
        m_bFinished = True
    End Sub
End Class
End Namespace
