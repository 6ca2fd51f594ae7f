Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Scheduler.ScheduleProcessor
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports System.Web
Imports Newtonsoft.Json

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer

#Region "Properties"

#End Region

#Region "Commands"

    Protected Sub OtherCommand_GetImage(ByVal Command_Args As Command_Data)

        Dim ImgData() As Byte = Nothing
        Dim sw As New Stopwatch()
        Dim FromAddress As String = Command_Args.sender.RemoteIPAddress.ToString()

        Try

            Try
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            Dim FileName As String = ""
            Dim w As Integer = 0
            Dim h As Integer = 0

            'First parm is file name
            Try
                FileName = Command_Args.dataArray(0).Trim()
                FileName = FileName.Replace("&7C", "|")
            Catch ex As Exception
            End Try

            'Next parm is width (optional)
            Try
                w = Command_Args.dataArray(1)
            Catch ex As Exception
            End Try

            'Next parm is height (optional)
            Try
                h = Command_Args.dataArray(2)
            Catch ex As Exception
            End Try

            'Next parm is for debugging (optional)
            Try
                Dim isDebugging = CType(Command_Args.dataArray(3).Trim(), Boolean)
            Catch ex As Exception
            End Try

            If FileName <> "" Then

                If FileName.StartsWith("CAMNAME=") Then
                    Dim camNAme As String = FileName.Substring(8)
                    Dim imgString As String = ""

                    'Foscam
                    Try
                        If Not HST_Server Is Nothing Then
                            If HST_Server.FoscamAccess IsNot Nothing Then
                                If HST_Server.FoscamAccess.CamList.Count > 0 Then

                                    For Each pair As DictionaryEntry In HST_Server.FoscamAccess.CamList

                                        Dim cam As FoscamFinder.CamDesc = pair.Value

                                        Dim nameOnly As String = camNAme.ToLower()
                                        Dim camInst As Integer = -1
                                        If nameOnly.EndsWith("_0") Then
                                            nameOnly = nameOnly.Substring(0, nameOnly.Length - 2)
                                            camInst = 0
                                        ElseIf nameOnly.EndsWith("_1") Then
                                            nameOnly = nameOnly.Substring(0, nameOnly.Length - 2)
                                            camInst = 1
                                        End If

                                        If cam.CamName.ToLower() = nameOnly Then
                                            If cam.CamHasMJPEGStream Then
                                                ImgData = cam.GetMJPEGImage("json", 0, 0)
                                            Else

                                                Dim wdf As MyWebDownloadFile = New MyWebDownloadFile()
                                                Dim url As String = HST_Server.FoscamAccess.GetURL(cam, camInst)

                                                ImgData = wdf.DownloadData(url)
                                            End If

                                            If ImgData Is Nothing Then
                                                Exit For
                                            Else
                                                imgString = Convert.ToBase64String(ImgData)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If

                                'Manual cams
                                For Each pair As DictionaryEntry In HST_Server.ManualCameraAccess.CamList

                                    Dim cam As ManualCamera.CamDescManual = pair.Value

                                    If cam.CamName.ToLower() = camNAme.ToLower() Then
                                        If cam.CamHasMJPEGStream Then
                                            ImgData = cam.GetMJPEGImage("json", 0, 0)
                                        Else

                                            Dim wdf As MyWebDownloadFile = New MyWebDownloadFile()
                                            Dim url As String = HST_Server.ManualCameraAccess.GetURL(cam.CamName)

                                            ImgData = wdf.DownloadData(url)
                                        End If

                                        If ImgData IsNot Nothing Then
                                            imgString = Convert.ToBase64String(ImgData)
                                        End If
                                    End If
                                Next

                            End If
                        End If

                        If imgString <> "" Then
                            Command_Args.sender.SendData(Command_Args.id & "|FILE" & imgString & Chr(2))
                            Exit Sub
                        End If

                    Catch ex As Exception

                    End Try

                    Command_Args.sRet = "NOTHING"
                    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                    Exit Sub

                End If

                Dim strFilePath As String = ""
                If FileName.ToLower().StartsWith("http:") Or FileName.ToLower().StartsWith("https:") Or FileName.ToLower().StartsWith("rtsp:") Then

                    Dim bytes() As Byte = Nothing
                    Dim NewString As String = ""

                    'it is a download
                    Try

                        sw.Reset()
                        sw.Start()

                        SyvoNia.Global_Utils.WriteMon("GetImageLog", "Downloading file for " & Command_Args.sender.Name & " File: " & FileName, FromAddress)

                        Dim cam As FoscamFinder.CamDesc = Nothing
                        Dim manCam As ManualCamera.CamDescManual = Nothing
                        Dim bCamMJEPG As Boolean = False

                        'Here need to determine if the URL is to a camera that has an MJPEG stream.

                        'First check the manual cameras
                        For Each pair As DictionaryEntry In Me.ManualCameraAccess.CamList

                            manCam = pair.Value

                            If Me.ManualCameraAccess.GetURL(manCam.CamName) = FileName Then
                                If manCam.CamHasMJPEGStream Then
                                    bCamMJEPG = True
                                    Exit For
                                End If
                            End If

                        Next

                        If Not bCamMJEPG Then
                            manCam = Nothing
                            'Check the foscam cams
                            For Each pair As DictionaryEntry In Me.FoscamAccess.CamList

                                cam = pair.Value

                                If Me.FoscamAccess.GetURL(cam) = FileName Then
                                    If cam.CamHasMJPEGStream Then
                                        Exit For
                                    End If
                                End If

                            Next
                        End If

                        If bCamMJEPG Then

                            SyvoNia.Global_Utils.WriteMon("GetImageMethod", "Getting image via MJPEG for instance " & Command_Args.sender.Name & " File: " & FileName, FromAddress)

                            If Not cam Is Nothing Then
                                bytes = cam.GetMJPEGImage(Command_Args.sender.Name, w, h)
                            ElseIf Not manCam Is Nothing Then
                                bytes = manCam.GetMJPEGImage(Command_Args.sender.Name, w, h)
                            End If

                        Else

                            SyvoNia.Global_Utils.WriteMon("GetImageMethod", "Getting image via SNAPSHOT for instance " & Command_Args.sender.Name & " File: " & FileName, FromAddress)
                            Dim wdf As MyWebDownloadFile = New MyWebDownloadFile()
                            bytes = wdf.DownloadData(FileName)

                        End If

                    Catch ex As Exception
                        SyvoNia.Global_Utils.WriteMon("Error", "ERROR in GetImage" & ex.Message, FromAddress)
                    End Try

                    If (bytes Is Nothing) Then
                        SyvoNia.Global_Utils.WriteMon("Error", "ERROR, unable to download image, no data received", FromAddress)
                        Command_Args.sRet = "NOTHING"
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                        Exit Sub
                    End If

                    Try
                        SyvoNia.Global_Utils.WriteMon("GetImageLog", "Downloaded " & bytes.Length.ToString() & " bytes (" & sw.Elapsed.TotalMilliseconds.ToString("0.00") & " msec) for " & Command_Args.sender.Name, FromAddress)
                        NewString = Convert.ToBase64String(bytes)
                        SyvoNia.Global_Utils.WriteMon("GetImageLog", "Sending image, new size for " & Command_Args.sender.Name & " Size: " & NewString.Length.ToString() & " (" & sw.Elapsed.TotalMilliseconds.ToString("0.00") & " msec since start of request)", FromAddress)
                    Catch ex As Exception
                        SyvoNia.Global_Utils.WriteMon("Error", "ERROR downloading imageL: " & ex.Message, FromAddress)
                        NewString = ""
                    End Try

                    If NewString <> "" Then
                        Command_Args.sender.SendData(Command_Args.id & "|FILE" & NewString & Chr(2))
                    Else
                        Command_Args.sRet = "NOTHING"
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                    End If

                    Return

                Else

                    ' strFilePath is the actual file path under web root. Since the file is under HTML (web folder) it chains together the path to the file to be downloaded.
                    Dim strFilePath2 As String

                    If FileName.StartsWith("\") Then
                        strFilePath = gExePath & "\html" & FileName
                        strFilePath2 = strFilePath
                    Else
                        strFilePath = gExePath & "\html\"
                        strFilePath2 = strFilePath
                        If Not (FileName.ToUpper.StartsWith(strFilePath2.Trim().ToUpper)) Then
                            strFilePath2 = strFilePath & FileName
                        Else
                            strFilePath2 = FileName
                        End If
                    End If

                    strFilePath = FixPath(strFilePath2)

                    If File.Exists(strFilePath) AndAlso IsPathInFolder(strFilePath, FixPath(gExePath & "\html\")) Then

                        Dim bytes() As Byte

                        Dim fsFileStream As FileStream
                        Dim OriginalWidth As Integer, OriginalHeight As Integer

                        fsFileStream = New FileStream(strFilePath, FileMode.Open, FileAccess.Read)
                        Dim test As Image = Image.FromStream(fsFileStream)
                        OriginalWidth = test.Width
                        OriginalHeight = test.Height

                        fsFileStream.Close()

                        If (w <> 0 And h <> 0) And (OriginalWidth > w Or OriginalHeight > h) Then
                            Dim mybitmap As New Bitmap(New MemoryStream(File.ReadAllBytes(strFilePath)))
                            Dim ms As New MemoryStream
                            Dim objBitmap As New Bitmap(w, h)

                            Dim objGraphics As Graphics = Graphics.FromImage(objBitmap)
                            objGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            'set the resize quality modes to high quality
                            objGraphics.DrawImage(mybitmap, 0, 0, w, h)

                            If Path.GetExtension(FileName).ToLower() = ".jpg then" Then
                                objBitmap.Save(ms, ImageFormat.Jpeg)
                            ElseIf Path.GetExtension(FileName).ToLower() = ".png" Then
                                objBitmap.Save(ms, ImageFormat.Png)
                            ElseIf Path.GetExtension(FileName).ToLower() = ".gif" Then
                                objBitmap.Save(ms, ImageFormat.Gif)
                            ElseIf Path.GetExtension(FileName).ToLower() = ".bmp" Then
                                objBitmap.Save(ms, ImageFormat.Bmp)
                            Else
                                objBitmap.Save(ms, ImageFormat.Jpeg)
                            End If

                            bytes = ms.ToArray()

                            mybitmap.Dispose()
                            objBitmap.Dispose()

                        Else
                            bytes = File.ReadAllBytes(strFilePath)
                        End If

                        Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(bytes) & Chr(2))

                    Else
                        Dim bytes() As Byte

                        SyvoNia.Global_Utils.WriteMon("Warning", "Image file does not exist, returning blank image: " + strFilePath)

                        strFilePath = FixPath(gExePath & "\html\images\HomeSeer\ui\5-x-5_trans_spacer.gif")
                        bytes = File.ReadAllBytes(strFilePath)
                        Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(bytes) & Chr(2))

                    End If

                End If

            Else
                Command_Args.sRet = "NOTHING"
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
            End If

        Catch ex As Exception

            SyvoNia.Global_Utils.WriteMon("Error", "HSTouch Error in GetImage: " & ex.Message, FromAddress)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        End Try


    End Sub
    Private Shared Function IsPathInFolder(ByVal filePath As String, ByVal folderPath As String) As Boolean
        Try
            Dim fullFolder As String = Path.GetFullPath(folderPath)
            If Not fullFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                fullFolder &= Path.DirectorySeparatorChar
            End If
            Dim fullFile As String = Path.GetFullPath(filePath)
            Return fullFile.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Sub OtherCommand_Null(ByVal Command_Args As Command_Data)

        ReplySuccess(Command_Args)

    End Sub

    Protected Sub OtherCommand_Versions(ByVal Command_Args As Command_Data)

        Const sServerVersion = "3.0.0.104"
        Dim sClientVersions As String

        sClientVersions = Command_Args.id + "|" + sServerVersion + "|" + SyvoNia.Global_Vars2.hsiface.Version + Chr(2) 'ok
        WriteDebug("Returning version: " & sClientVersions)
        Command_Args.sender.SendData(sClientVersions)


    End Sub

    Protected Sub OtherCommand_RunScript(ByVal Command_Args As Command_Data)

        ' run the script
        'RUN|<script file name>|<External Method>|<Parms>

        Dim ScriptFile As String
        Dim FunctionName As String

        Dim RetVal = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Not Command_Args.dataArray Is Nothing Then
            If UBound(Command_Args.dataArray) < 2 Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(1) RunScript was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (1) RunScript was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If

            If Command_Args.dataArray(0) Is Nothing Then
                Command_Args.dataArray(0) = ""
            End If
            If Command_Args.dataArray(1) Is Nothing Then
                Command_Args.dataArray(1) = ""
            End If
            If (Command_Args.dataArray(1).Trim() = "") Then
                Command_Args.dataArray(1) = "Main"
            End If
            If Command_Args.dataArray(2) Is Nothing Then
                Command_Args.dataArray(2) = ""
            End If

            If (Command_Args.dataArray(0).Trim() = "") Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(2) RunScript was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (2) RunScript was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If

            If Not (Command_Args.dataArray(0).StartsWith("&")) Then
                If Not (File.Exists(FixPath(gExePath & "\scripts\") & Command_Args.dataArray(0))) Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0), "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0) & Chr(2))
                    Exit Sub
                End If
            End If

        Else
            SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(3) RunScript was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR (3) RunScript was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        ScriptFile = Command_Args.dataArray(0).Trim()
        FunctionName = Command_Args.dataArray(1).Trim()

        If (Command_Args.dataArray(2).Trim() = "") Then

            If (FunctionName.Trim().ToUpper() = "MAIN") Then

                WriteDebug("Running script, calling Main: " & ScriptFile)
                Try
                    RetVal = SyvoNia.Global_Vars2.hsiface.RunScript(ScriptFile, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (1)Error executing script with hsiface.Run - check the HomeSeer log for more information." & Chr(2))
                    Exit Sub
                End Try

            Else

                Try
                    WriteDebug("Running script, calling " & FunctionName & ": " & ScriptFile)
                    RetVal = SyvoNia.Global_Vars2.hsiface.RunScriptFunc(ScriptFile, FunctionName, Nothing, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (2)Error executing script with hs.RunEx - check the HomeSeer log for more information." & Chr(2))
                    Exit Sub
                End Try

            End If

        ElseIf (ScriptFile.Trim().ToUpper().EndsWith(".VB") Or ScriptFile.Trim().ToUpper().EndsWith(".CS")) Then

            Dim parmArray() As Object = Split(Command_Args.dataArray(2), Chr(4))

            Try
                RetVal = SyvoNia.Global_Vars2.hsiface.RunScriptFunc(ScriptFile, FunctionName, parmArray, True, True)
            Catch ex As Exception
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (3)Error executing script with hs.RunEx - check the HomeSeer log for more information." & Chr(2))
                Exit Sub
            End Try

        Else

            Dim strParmString As String
            strParmString = Command_Args.dataArray(2)

            Try
                WriteDebug("Running script, calling " & FunctionName & ": " & ScriptFile & " Parms:" & strParmString)
                RetVal = SyvoNia.Global_Vars2.hsiface.RunScriptFunc(ScriptFile, FunctionName, strParmString, True, True)
            Catch ex As Exception
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (4)Error executing script with hs.RunEx - check the HomeSeer log for more information." & Chr(2))
                Exit Sub
            End Try

        End If

        If RetVal Is Nothing Then RetVal = 0

        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id

        Command_Args.sender.SendData(Command_Args.id & "|" & RetVal.ToString & Chr(2))
        WriteDebug("Done running script: " & ScriptFile)

    End Sub


#End Region

End Class
End Namespace
