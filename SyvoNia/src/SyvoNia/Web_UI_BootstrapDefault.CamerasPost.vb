Imports System.Web
Imports Scheduler
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace SyvoNia

    Partial Public Class Web_UI_BootstrapDefault
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

        Private camlock As Object

#Region "Cameras"

        Private Sub CamerasPost(ByRef state As StateObject, querystring As String)
            Dim parts As System.Collections.Specialized.NameValueCollection = Nothing

            parts = System.Web.HttpUtility.ParseQueryString(querystring)

            Select Case parts("action")
                Case "add_camera_to_dashboard"
                    Dim tmp As String = ""
                    Dim dash As ObbeRio.Model.Dashboards.Dashboard

                    If Global_Utils.StringIsNullOrEmpty(parts("new_dashboard")) = False Then
                        'We created a new dashboard
                        Try
                            Dim addDashresult As String = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(functions.user)).NewDashboard(parts("new_dashboard"), Global_Utils.GetUserID(functions.user))
                            If addDashresult <> "" Then
                                pageCommands.Add("popwarningmessage", addDashresult)
                                Exit Sub
                            Else

                                tmp = parts("new_dashboard")
                            End If
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                        End Try
                    ElseIf Global_Utils.StringIsNullOrEmpty(parts("select_dashboard")) = False Then
                        tmp = parts("select_dashboard")
                    End If

                    If Global_Utils.StringIsNullOrEmpty("add_to_dash_camera_id") = False Then
                        Dim add_to_dash_camera_id As String = parts("add_to_dash_camera_id")
                        Try
                            dash = functions.dashboard_by_name(tmp)
                            Global_Vars.gDashboardManager.GetUserDashboards(dash.UserID).AddCameraToDashboard(add_to_dash_camera_id, tmp)
                            pageCommands.Add("popsuccessmessage", "Camera added to dashboard successfully.")
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to add camera to dashboard: " & ex.Message)
                        End Try
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "record"
                    Try
                        If gKeepRecordings = False And gUploadRecordings = False Then
                            divToUpdate.Add("message", "Cannot record, enable 'Save Recordings Locally' in Setup")
                        Else
                            HST_Server.FoscamAccess.StartVideoCapture(parts("camid"), HISTORY_MAX_REFS, "From Camera View")
                            divToUpdate.Add("message", "10 Second Recording Started...")
                        End If
                    Catch ex As Exception

                    End Try
                Case "pan", "panstop"
                    Try
                        clsJSON.PanCamera(parts)
                    Catch ex As Exception

                    End Try
                Case "delete_video"
                    Try
                        File.Delete(CapturesFilePath(parts("file")))
                    Catch ex As Exception

                    End Try
                    Try
                        File.Delete(CapturesFilePath(parts("file").Replace(".mp4", ".json")))
                    Catch ex As Exception

                    End Try
                    Try
                        File.Delete(CapturesFilePath(parts("file").Replace(".mp4", ".jpg")))
                    Catch ex As Exception

                    End Try

                    functions._video_to_play = ""
                    pageCommands.Add("newpage", "cameras.html?tab=recordings&viewdate=" & parts("date"))
                Case "apply_date"
                    Try
                        Dim newpage = parts("date")
                        If Global_Utils.StringIsNullOrEmpty(newpage) = False Then
                            pageCommands.Add("newpage", "cameras.html?tab=recordings&viewdate=" & newpage)
                        End If
                    Catch ex As Exception

                    End Try
                Case "play"
                    Dim file As String = parts("file")
                    Dim dt As String = parts("date")

                    Dim link As String = "/captures/" & HttpUtility.HtmlAttributeEncode(file)
                    functions._video_to_play = file
                    divToUpdate.Add("video_to_play", "<iframe class='embed-responsive' src='" & link & "'></iframe>")
                Case "updatecam"

                    Dim swidth As Integer = 0
                    Dim sheight As Integer = 0
                    Try
                        swidth = Convert.ToInt32(parts("width"))
                        sheight = Convert.ToInt32(parts("height"))
                    Catch ex As Exception

                    End Try

                    Dim cam_ID As String = parts("camid")
                    Dim channel As String = parts("channel")

                    If Global_Utils.StringIsNullOrEmpty(channel) Then channel = 0

                    Dim fName As String = ""
                    SyncLock camlock
                        If Not Scheduler.Global_Vars2.HST_Server Is Nothing Then
                            'get the snapshot from the Foscam camera
                            If Not Scheduler.Global_Vars2.HST_Server.FoscamAccess Is Nothing Then
                                Try
                                    If Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                                        Dim de As DictionaryEntry
                                        Dim CD As Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc
                                        Dim d() As Byte

                                        For Each de In Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList
                                            CD = CType(de.Value, Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc)
                                            If CD.CamMAC = cam_ID Or CD.CamMAC & "_0" = cam_ID Or CD.CamMAC & "_1" = cam_ID Then 'this is our camera
                                                fName = cam_ID & ".jpg"

                                                'if the Foscam camera has been sold as something other than Foscam
                                                '(for example Instar) then we'll need to fetch the snapshot by rtsp instead of downloading
                                                'the image from a super dodgy url
                                                If CD.CamUseFFMPEGForSnapshot = True Then
                                                    CD.CreateSnapshotFileUsingRTSP(fName)
                                                    Exit For
                                                End If

                                                If CD.CamHasMJPEGStream Then
                                                    d = CD.GetMJPEGImage("", 0, 0)
                                                Else
                                                    Dim w As Scheduler.HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                                    w = New Scheduler.HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                                    Dim scc As String = Scheduler.Global_Vars2.HST_Server.FoscamAccess.GetURL(CD, channel)

                                                    d = w.DownloadData(scc)
                                                End If

                                                Dim fj As String = CD.CamMAC
                                                Try
                                                    File.WriteAllBytes(Global_Utils.FixPath(gExePath & "\html\snapshots\" & fName), d)
                                                Catch ex As Exception
                                                    Console.WriteLine("Error writing camera image to disk: " & ex.Message)
                                                End Try

                                                Exit For
                                            End If
                                        Next
                                    End If

                                    'get the camera to update
                                    Dim de2 As DictionaryEntry

                                    For Each de2 In Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.CamList
                                        Dim kk As Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual = CType(de2.Value, Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual)

                                        If kk.CamID = cam_ID Then
                                            Dim d() As Byte

                                            If kk.CamHasMJPEGStream = True Or kk.CamURL = "" Then
                                                d = kk.GetMJPEGImage(kk.CamName, 0, 0)
                                            Else
                                                Dim w As Scheduler.HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                                w = New Scheduler.HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                                Dim scc As String = Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.GetURL(kk.CamName)

                                                d = w.DownloadData(scc)
                                            End If

                                            Dim fj As String = kk.CamID

                                            fName = kk.CamID & ".jpg"

                                            Try
                                                File.WriteAllBytes(Global_Utils.FixPath(gExePath & "\html\snapshots\" & fName), d)
                                            Catch ex As Exception
                                                Console.WriteLine("Error writing camera image to disk: " & ex.Message)
                                            End Try

                                            Exit For
                                        End If
                                    Next
                                Catch ex As Exception
                                    Console.WriteLine("Error getting camera image: " & ex.Message)
                                End Try
                            End If
                        End If

                        Dim camImageFilePath As String
                        camImageFilePath = Global_Utils.FixPath(gExePath & "\html\snapshots\" & fName)

                        If File.Exists(camImageFilePath) Then
                            Try
                                If swidth <> 0 Or sheight <> 0 Then
                                    Dim imgOri As New Bitmap(New MemoryStream(File.ReadAllBytes(camImageFilePath)))
                                    Dim iw As Integer, ih As Integer
                                    iw = imgOri.Width
                                    ih = imgOri.Height

                                    If sheight <> 0 Then
                                        swidth = (sheight / ih) * iw
                                    ElseIf swidth <> 0 Then
                                        sheight = (swidth / iw) * ih
                                    End If

                                    Dim resized As Bitmap = New Bitmap(swidth, sheight)

                                    Using gph As Graphics = Graphics.FromImage(resized)
                                        gph.DrawImage(imgOri, 0, 0, swidth, sheight)
                                    End Using

                                    imgOri.Dispose()
                                    Try
                                        File.Delete(camImageFilePath)
                                    Catch ex As Exception
                                        Console.WriteLine("Error, unable to delete snapshot file: " & ex.Message)
                                    End Try

                                    Dim ms As New MemoryStream
                                    If Path.GetExtension(camImageFilePath).ToLower = ".jpg" Then
                                        resized.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    ElseIf Path.GetExtension(camImageFilePath).ToLower = ".png" Then
                                        resized.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                                    ElseIf Path.GetExtension(camImageFilePath).ToLower = ".gif" Then
                                        resized.Save(ms, System.Drawing.Imaging.ImageFormat.Gif)
                                    ElseIf Path.GetExtension(camImageFilePath).ToLower = ".bmp" Then
                                        resized.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
                                    Else
                                        resized.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    End If
                                    File.WriteAllBytes(camImageFilePath, ms.ToArray())

                                    resized.Dispose()
                                End If
                            Catch ex As Exception
                                Console.WriteLine("Error resizing camera snapshot image: " & ex.Message)
                            End Try
                        End If

                    End SyncLock
            End Select

        End Sub

        Private Function CapturesFilePath(fileName As String) As String
            Dim baseDir As String = Path.GetFullPath(Global_Utils.FixPath(gExePath & "\html\captures\"))
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseDir &= Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(Global_Utils.FixPath(gExePath & "\html\captures\" & fileName))
            If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New UnauthorizedAccessException("File is outside the captures folder.")
            End If
            Return fullPath
        End Function

#End Region

    End Class


End Namespace
