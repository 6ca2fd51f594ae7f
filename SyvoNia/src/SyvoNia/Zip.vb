Imports System
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Namespace SyvoNia
Module Zip

    ''' <summary>
    ''' Any path that cannot be resolved counts as outside, so the caller skips that entry.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseDir As String, ByVal target As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(FixPath(baseDir))
            ' The trailing separator stops a sibling such as "C:\Out2" from matching the base
            ' "C:\Out".
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString) Then basePath &= Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(FixPath(target))
            ' The second test accepts the target when it is the base folder itself.
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(fullPath & Path.DirectorySeparatorChar, basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FileList is appended to in place and must already be an array; an empty one (upper bound -1)
    ''' works. Files of a folder come before those of its subfolders.
    ''' </summary>
    Friend Sub RecurseDirectories(ByVal SourceDir As String, ByRef FileList() As String)
        Dim di As New DirectoryInfo(FixPath(SourceDir))
        Dim s As String = ""

        Try
            For Each s In Directory.GetFiles(FixPath(SourceDir))
                ReDim Preserve FileList(UBound(FileList) + 1)
                FileList(UBound(FileList)) = s
            Next s

            For Each drInfo As DirectoryInfo In di.GetDirectories("*")
                ' A failure inside a subfolder is caught in that call, so the parent goes on with
                ' its next subfolder.
                RecurseDirectories(drInfo.FullName, FileList)
            Next drInfo
        Catch ex As Exception
            WriteMon("Error", "Error in RecurseDirectories, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub


    Friend Sub Updater_UnZipFile(ByVal filename As String, Optional ByVal destination As String = "", Optional ByVal IgnoreZipDirs As Boolean = False, Optional ByVal OverWrite As Boolean = False, Optional ByVal password As String = "")
        Dim FDir As String = ""
        Dim DDir As String = ""
        Dim FName As String = ""
        Dim zInput As ZipInputStream = Nothing
        Dim zEntry As ZipEntry = Nothing
        Dim outPut As BinaryWriter = Nothing
        Dim size As Integer = 2048
        ' VB gives the upper bound, so this buffer holds 2049 bytes; reads use bfr.Length.
        Dim bfr() As Byte = New Byte(size) {}
        Dim rbytes As Long
        Dim backslash As String = "\"

        filename = FixPath(filename)

        If Not File.Exists(filename) Then
            WriteMon("Error", "Bad filename of " & filename & " passed to UnZip function.", "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End If

        Try
            FDir = Path.GetDirectoryName(filename)
            If destination.Trim = "" Then
                DDir = FDir
            Else
                If Microsoft.VisualBasic.Left(destination.Trim, 1) = "." Then
                    If Microsoft.VisualBasic.Right(destination.Trim, 1) = backslash Then
                        ' The trailing separator makes GetDirectoryName return the folder itself,
                        ' not its parent.
                        DDir = Path.GetDirectoryName(FixPath(FDir & backslash & destination.Trim))
                    Else
                        DDir = Path.GetDirectoryName(FixPath(FDir & backslash & destination.Trim & backslash))
                    End If
                ElseIf (InStr(destination, ":\") = 0 And Not destination.StartsWith("/")) Then
                    If Microsoft.VisualBasic.Right(destination.Trim, 1) = "\" Then
                        DDir = Path.GetDirectoryName(FixPath(FDir & "\" & destination.Trim))
                    Else
                        DDir = Path.GetDirectoryName(FixPath(FDir & "\" & destination.Trim & "\"))
                    End If
                Else
                    If Microsoft.VisualBasic.Right(destination.Trim, 1) = backslash Then
                        DDir = Path.GetDirectoryName(destination.Trim)
                    Else
                        DDir = Path.GetDirectoryName(destination.Trim & backslash)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Try
            If Not Directory.Exists(FixPath(DDir)) Then Directory.CreateDirectory(FixPath(DDir))
        Catch ex As Exception
            WriteMon("Error", "Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End Try

        ' DDir must end in a separator because entry paths are joined to it by plain
        ' concatenation.
        If Microsoft.VisualBasic.Right(DDir, 1) <> backslash Then
            DDir = DDir & backslash
        End If

        'Set up input stream
        Try
            zInput = New ZipInputStream(File.OpenRead(filename))
        Catch ex As Exception
            WriteMon("Error", "Error setting up input stream for " & filename & ", " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Try
            If password <> "" Then
                zInput.Password = password
            End If
        Catch ex As Exception
            WriteMon("Error", "Error setting password for zip, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Try
            ' Process each zip entry
            zEntry = zInput.GetNextEntry
            Do While Not zEntry Is Nothing
                If IgnoreZipDirs Then
                    ' When flattening, all files land directly in DDir, so entries with the same
                    ' file name collide and follow the OverWrite rule.
                    FDir = ""
                Else
                    FDir = Path.GetDirectoryName(zEntry.Name)
                End If
                FName = Path.GetFileName(zEntry.Name)

                ' Entry names can contain ".." or rooted paths, so this check runs before any
                ' folder or file for the entry is created.
                If Not IsInsideFolder(DDir, DDir & FDir & "\" & FName) Then
                    WriteMon("Error", "Skipping zip entry '" & zEntry.Name & "' that resolves outside the output directory (" & DDir & ")", "", 0, "HomeSeer", 0, True, 0, 0)
                    GoTo SkipFile
                End If

                'Make sure directory exists
                If Not Directory.Exists(FixPath(DDir & FDir)) Then
                    Try
                        Directory.CreateDirectory(FixPath(DDir & FDir))
                    Catch ex As Exception
                        WriteMon("Error", "Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        zInput.Close()
                        Exit Sub
                    End Try
                End If

                Application.DoEvents()
                ' Folder entries and thumbs.db files are never written.
                If Not FName = "" And Not zEntry.IsDirectory And FName.ToLower <> "thumbs.db" Then
                    Try
                        If File.Exists(FixPath(DDir & FDir & "\" & FName)) Then
                            ' An existing file with OverWrite off is left as is, including its
                            ' dates.
                            If OverWrite Then outPut = New BinaryWriter(File.Create(FixPath(DDir & FDir & "\" & FName))) Else GoTo SkipFile
                        Else
                            outPut = New BinaryWriter(File.Create(FixPath(DDir & FDir & "\" & FName)))
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Error creating zip output file (" & DDir & FDir & "\" & FName & "), " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        zInput.Close()
                        Exit Sub
                    End Try
                    size = 2048
                    rbytes = 0
                    Try
                        While True
                            Try
                                size = zInput.Read(bfr, 0, bfr.Length)
                            Catch ex As Exception
                                WriteMon("Error", "Zip Read exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                zInput.Close()
                                Exit Sub
                            End Try
                            rbytes = rbytes + size
                            ' Read returns 0 at the end of the entry, so the test must come before
                            ' Write.
                            If size <= 0 Then Exit While 'Logic here changed from Do Until
                            outPut.Write(bfr, 0, size)
                        End While
                    Catch ex As Exception
                        WriteMon("Error", "Error processing file " & zEntry.Name & ", size is " & size.ToString & ", and error is " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    Finally
                        outPut.Close()
                    End Try

                    ' Dates are set only after outPut is closed, so no later write on it changes
                    ' the stamp.
                    Try
                        ' Get the FileInfo
                        Dim FInfo As FileInfo = New FileInfo(FixPath(DDir & FDir & "\" & FName))

                        ' Modify a property
                        FInfo.LastWriteTime = zEntry.DateTime
                        FInfo.CreationTime = zEntry.DateTime
                    Catch ex As Exception
                        WriteMon("Error", "Error setting creation date for file '" & zEntry.Name & "', error is " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                End If
SkipFile:
                Try
                    ' The loop advances from here for both written and skipped entries.
                    zEntry = zInput.GetNextEntry()
                Catch ex As Exception
                    'Some directory paths are too long so just ignore them for now.
                    WriteMon("Error", "Error in UnZipFile: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    ' Clearing the entry ends the loop, so the remaining entries are not
                    ' extracted.
                    zEntry = Nothing
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Error unzipping " & filename & ", " & ex.Message & " on line " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        If zInput IsNot Nothing Then zInput.Close()
    End Sub

End Module
End Namespace
