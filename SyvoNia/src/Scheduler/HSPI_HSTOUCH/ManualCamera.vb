' Loads manually configured cameras from the "Manual Cameras" section of hspi_HSTouch.ini into a
' sorted list keyed by camera name, and answers lookups for each camera's snapshot, stream and pan
' URLs. LoadCameras must run before the getters, because they only read CamList and return an
' empty string for unknown names. Each INI line carries one setting for one camera, so several
' lines are merged into a single CamDescManual. The nested CamDescManual also pulls images from
' its stream URL through an IpCamControllerH264 that it creates on first use and then keeps.
#Region "Imports"
Imports System.Collections
Imports SyvoNia

#End Region
Namespace Scheduler.HSPI_HSTOUCH
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class ManualCamera
        ''' <summary>
        ''' Keyed by the camera name taken after the first underscore of each INI key, and replaced
        ''' wholesale on every LoadCameras call.
        ''' </summary>
        Public CamList As New SortedList

        Public Sub LoadCameras()
            ' Starting with a fresh list means cameras removed from the INI disappear on reload
            ' instead of lingering.
            CamList = New SortedList
            Dim cams() As String = hsiface.GetINISectionEx("Manual Cameras", "hspi_HSTouch.ini")
            If cams IsNot Nothing Then
                ' Not reset per line: once any line with a non-empty value has been seen, every
                ' later camera qualifies for adding, even one whose own values are all empty.
                Dim got_url As Boolean = False
                For Each cam_line As String In cams
                    If cam_line.Contains("=") Then
                        Try
                            Dim cd As New CamDescManual
                            ' Splits at the first '=' only, so the value may itself contain '=';
                            ' "urlpanleftstart_Porch=abc" gives key "urlpanleftstart_Porch" and
                            ' value "abc".
                            Dim cam_string As String = cam_line.Substring(0, cam_line.IndexOf("="))
                            Dim value_string As String = cam_line.Substring(cam_line.IndexOf("=") + 1)
                            If value_string <> "" Then got_url = True
                            ' Only the first underscore is removed, so "url_Front_Door" names the
                            ' camera "Front_Door".
                            cam_string = cam_string.Substring(cam_string.IndexOf("_") + 1) 'Chop off the "ManualCam_" from front of string
                            ' Reusing the stored entry lets settings from separate INI lines
                            ' accumulate on the same camera object.
                            If CamList.ContainsKey(cam_string) Then
                                cd = CamList(cam_string)
                            Else
                                cd = New CamDescManual
                            End If
                            cd.CamName = cam_string
                            ' The derived ID strips spaces, so "Front Door" becomes "FrontDoor". A
                            ' later guid line overwrites it, and a guid read first is kept because
                            ' the ID is then no longer empty.
                            If cd.CamID = "" Then cd.CamID = cam_string.Replace(" ", "")
                            ' The selector is the text before the first underscore. A key with no
                            ' underscore makes Substring get length -1 and throw, and the outer
                            ' Catch silently skips that line. Unrecognised prefixes only update
                            ' the name and ID.
                            Select Case cam_line.Substring(0, cam_line.IndexOf("_"))
                                Case "manualmyhscam"
                                    Try
                                        ' An unparsable value leaves MyHSCam at its previous
                                        ' value.
                                        cd.MyHSCam = Convert.ToBoolean(value_string)
                                    Catch ex As Exception

                                    End Try
                                Case "url"
                                    cd.CamURL = value_string
                                Case "urlstream"
                                    cd.CamURLStream = value_string
                                Case "urlpanrightstart"
                                    cd.CamURLPanRightStart = value_string
                                Case "urlpanrightstop"
                                    cd.CamURLPanRightStop = value_string
                                Case "urlpanleftstart"
                                    cd.CamURLPanLeftStart = value_string
                                Case "urlpanleftstop"
                                    cd.CamURLPanLeftStop = value_string
                                Case "urlpanupstart"
                                    cd.CamURLPanUpStart = value_string
                                Case "urlpanupstop"
                                    cd.CamURLPanUpStop = value_string
                                Case "urlpandownstart"
                                    cd.CamURLPanDownStart = value_string
                                Case "urlpandownstop"
                                    cd.CamURLPanDownStop = value_string
                                Case "guid"
                                    cd.CamID = value_string

                            End Select
                            ' Adding happens only the first time a name appears; later lines
                            ' change the stored object in place through the reference fetched from
                            ' CamList.
                            If got_url Then
                                If Not CamList.ContainsKey(cam_string) Then
                                    Try
                                        CamList.Add(cam_string, cd)
                                    Catch ex As Exception
                                        ' Because ContainsKey was checked just before, this
                                        ' handler covers any other Add failure, which is logged
                                        ' rather than stopping the load.
                                        hsiface.WriteLog("HSTouch Server", "Cannot read camera from INI file, possible duplicate camera name. Make sure all of your manually added cameras have a unique name.")
                                    End Try
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                Next
            End If
        End Sub
        ''' <summary>
        ''' Exact-key lookup; a name not loaded by LoadCameras yields "".
        ''' </summary>
        Public Function GetURL(ByVal cam_name As String) As String
            Dim url As String = ""
            If CamList.Contains(cam_name) Then
                Dim c As CamDescManual = CamList(cam_name)
                Return c.CamURL
            End If
            Return url
        End Function
        Public Function GetURLStream(ByVal cam_name As String) As String
            Dim url As String = ""
            If CamList.Contains(cam_name) Then
                Dim c As CamDescManual = CamList(cam_name)
                Return c.CamURLStream
            End If
            Return url
        End Function
        ''' <summary>
        ''' With forhstouch set, the pan URL is wrapped into the script fragment
        ''' &amp;fhs.GetURL("&lt;url&gt;","",true,80); otherwise the raw URL is returned. An empty
        ''' URL is still wrapped. An unknown camera or command gives "".
        ''' </summary>
        Public Function GetURLPan(ByVal cam_name As String, ByVal pan_type As FoscamFinder.PanCommand, ByVal forhstouch As Boolean) As String
            Dim url As String = ""
            If CamList.Contains(cam_name) Then
                Dim c As CamDescManual = CamList(cam_name)
                ' For entries added by LoadCameras this holds, since the key and CamName come from
                ' the same string.
                If c.CamName.ToLower = cam_name.ToLower Then
                    Select Case pan_type
                        Case FoscamFinder.PanCommand.PAN_RIGHT_START
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanRightStart & ""","""",true,80);"
                            Else
                                Return c.CamURLPanRightStart
                            End If
                        Case FoscamFinder.PanCommand.PAN_RIGHT_STOP
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanRightStop & ""","""",true,80);"
                            Else
                                Return c.CamURLPanRightStop
                            End If
                        Case FoscamFinder.PanCommand.PAN_LEFT_START
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanLeftStart & ""","""",true,80);"
                            Else
                                Return c.CamURLPanLeftStart
                            End If
                        Case FoscamFinder.PanCommand.PAN_LEFT_STOP
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanLeftStop & ""","""",true,80);"
                            Else
                                Return c.CamURLPanLeftStop
                            End If
                        Case FoscamFinder.PanCommand.PAN_UP_START
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanUpStart & ""","""",true,80);"
                            Else
                                Return c.CamURLPanUpStart
                            End If
                        Case FoscamFinder.PanCommand.PAN_UP_STOP
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanUpStop & ""","""",true,80);"
                            Else
                                Return c.CamURLPanUpStop
                            End If
                        Case FoscamFinder.PanCommand.PAN_DOWN_START
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanDownStart & ""","""",true,80);"
                            Else
                                Return c.CamURLPanDownStart
                            End If
                        Case FoscamFinder.PanCommand.PAN_DOWN_STOP
                            If forhstouch Then
                                Return "&fhs.GetURL(""" & c.CamURLPanDownStop & ""","""",true,80);"
                            Else
                                Return c.CamURLPanDownStop
                            End If
                    End Select
                End If
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Settings for one manual camera, filled in field by field as LoadCameras reads its INI
        ''' lines.
        ''' </summary>
        Public Class CamDescManual
            Public CamName As String = "" 'This is the same as the Foscam IPCam name
            Public CamID As String = "" 'This is a unique ID to differentiate like-named cameras
            Public CamURL As String = ""
            Public MyHSCam As Boolean
            Public CamURLStream As String = ""
            Public CamURLPanRightStart As String = ""
            Public CamURLPanRightStop As String = ""
            Public CamURLPanLeftStart As String = ""
            Public CamURLPanLeftStop As String = ""
            Public CamURLPanUpStart As String = ""
            Public CamURLPanUpStop As String = ""
            Public CamURLPanDownStart As String = ""
            Public CamURLPanDownStop As String = ""
            Private stream_failed As Boolean
            ''' <summary>
            ''' Created lazily by GetMJPEGImage and reused by later calls, so the stream is opened
            ''' once per camera object.
            ''' </summary>
            Dim ipstreamh264 As IpCamControllerH264 = Nothing

            ''' <summary>
            ''' Returns False for every instance.
            ''' </summary>
            Public Function CamHasMJPEGStream() As Boolean
                Return False
            End Function

            ''' <summary>
            ''' Returns the latest image bytes for client_name. Returns Nothing if no image arrives
            ''' within about 3 seconds, if the stream fails to start, or on any error.
            ''' </summary>
            Public Function GetMJPEGImage(ByVal client_name As String, ByVal hor_res As Integer, ByVal vert_res As Integer) As Byte()
                Dim timeout As Integer
                Try
                    ' Zero in either dimension replaces both with the INI hres and vres values,
                    ' defaulting to 320 by 240.
                    If hor_res = 0 Or vert_res = 0 Then


                        hres = GetSettingWithFile("", "Settings", "hres", "320", "hspi_HSTouch.ini")
                        vres = GetSettingWithFile("", "Settings", "vres", "240", "hspi_HSTouch.ini")
                        hor_res = Convert.ToInt32(hres)
                        vert_res = Convert.ToInt32(vres)
                    End If

                    If ipstreamh264 Is Nothing Then
                        Try
                            ' Built from CamURLStream with empty credentials at the chosen
                            ' resolution. The size is fixed here, so later calls passing other
                            ' sizes do not change it.
                            ipstreamh264 = New IpCamControllerH264(CamURLStream, "", "", IpCamControllerH264.camtype.MANUAL, FoscamFinder.CameraTypes.MANUAL, hor_res, vert_res)
                            gFrameRate = Convert.ToInt32(GetSettingWithFile("", "Settings", "gFrameRate", "10", "hspi_HSTouch.ini"))
                            ' On a failed start, the controller object is kept. The next call
                            ' therefore takes the Else branch and retries StartProcessing.
                            If Not ipstreamh264.StartProcessing() Then
                                stream_failed = True
                                Return Nothing
                            End If

                        Catch ex As Exception
                            WriteDebug("Error starting MJPEG stream for manual camera " & CamName & ":" & ex.Message)
                        End Try
                    Else
                        If Not ipstreamh264.Running Then ipstreamh264.StartProcessing()
                    End If

                    ' Polls every 10 ms. The counter only adds sleep time, so the loop makes at
                    ' most about 300 checks before giving up.
                    Do
                        If ipstreamh264.ImageIsReady(client_name) Then Exit Do
                        Threading.Thread.Sleep(10)
                        timeout = timeout + 10
                    Loop Until timeout >= 3000

                    ' Checked again because the loop may have ended by timeout rather than by a
                    ' ready image.
                    If ipstreamh264.ImageIsReady(client_name) Then
                        Return ipstreamh264.GetImageBytes(client_name)
                    End If

                Catch ex As Exception
                    Console.WriteLine("Error in GetMJPEGImage: " & ex.Message)
                End Try

                ' Reached after a timeout or when an exception was caught.
                Return Nothing
            End Function
        End Class
    End Class
End Namespace
