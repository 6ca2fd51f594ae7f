' Gathers the network, formatting, file, image, zip and energy helpers that the rest of the plugin
' calls. The address helpers pick a usable host address from DNS results, screen IPv4 candidates,
' turn subnet masks into prefix lengths and find the public address by fetching text from outside
' services. The device image helpers work out each device's large and small image files under the
' executable's html folder, download remote images and build 64-pixel thumbnails through
' ResizeImage. GetDeviceImagePaths is the hub that CheckSmallDeviceImage and
' GetDeviceImagePathsForHTML call. The zip helpers start a clsZipAction worker and poll it until
' it finishes or a time limit passes, and the file helpers pass paths through FixPath before
' touching the disk.
Imports System.IO
Imports System.Threading
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Devices.Identification

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' Walks the address list in order and returns the first entry of the requested family; an IPv4
    ''' entry must also pass IPV4AppearsValid. Element 0 is read before the loop, so the list must
    ''' hold at least one entry.
    ''' </summary>
    Function GetIPv4_6(ByVal ipHostInfo As System.Net.IPHostEntry, ByVal AddrFamily As System.Net.Sockets.AddressFamily) As System.Net.IPAddress
        Dim ipAddress As System.Net.IPAddress = ipHostInfo.AddressList(0)
        Dim x As Integer
        Dim had_valid_IPv4 As Boolean = False

        For x = 0 To UBound(ipHostInfo.AddressList)

            If Not ipHostInfo.AddressList(x) Is Nothing Then
                ' Entries of any other family are only logged, and the loop moves on to the next
                ' one.
                If ipHostInfo.AddressList(x).AddressFamily = AddrFamily Then
                    If (gDebug And DEBUG_SERVER) Then fDEBUG_SERVER("Found IP Address: " & ipHostInfo.AddressList(x).ToString)
                    If (AddrFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                        ' ipv4
                        If IPV4AppearsValid(ipHostInfo.AddressList(x).ToString) Then
                            ipAddress = ipHostInfo.AddressList(x)
                            had_valid_IPv4 = True
                            ' Leaving at the first match means the order of the DNS list decides
                            ' which valid address is used.
                            Exit For
                        End If

                    Else
                        ' not ipv4
                        ipAddress = ipHostInfo.AddressList(x)
                        Exit For

                    End If

                Else
                    If (gDebug And DEBUG_SERVER) Then fDEBUG_SERVER("Found IP Address (Out of Family): " & ipHostInfo.AddressList(x).ToString)
                End If
            End If
        Next x
        ' if we wanted ipv4 but didn't find a valid address, use loopback
        If AddrFamily = System.Net.Sockets.AddressFamily.InterNetwork And had_valid_IPv4 = False Then ipAddress = System.Net.IPAddress.Loopback
        ' For a non-IPv4 family with no match, the result is still the first list entry, whatever
        ' its family. IPv4 callers get loopback instead.
        Return ipAddress
    End Function

    Private Function IPV4AppearsValid(IPA As String) As Boolean
        If String.IsNullOrEmpty(IPA) Then Return False
        If Not (IPA.Contains(".")) Then Return False
        If IPA = "0.0.0.0" Then Return False
        If IPA = "127.0.0.0" Then Return False
        If IPA = "127.0.0.1" Then Return False ' don't allow consideration of loopback (this could be an issue with a non-standard setup?)

        Dim parts() As String = Split(IPA, ".")

        ' Fewer than four dot-separated parts is rejected; extra parts are not checked.
        If parts.Length < 4 Then Return False
        If parts(0).Trim = "0" Then Return False
        If parts(0).Trim = "255" Then Return False

        ' allow private addreses
        If parts(0).Trim = "10" Then ' 10.
            ' class A
            Return True
        End If

        If parts(0).Trim = "172" Then ' 172.16 - 172.31
            ' class B
            Dim n As Integer = Convert.ToInt32(Val(parts(1).Trim))
            If n >= 16 And n <= 31 Then Return True

        End If

        If parts(0).Trim = "192" Then ' 192.168
            ' class C
            If parts(1).Trim = "168" Then Return True
        End If

        ' additional exclusions
        Dim nv As Integer = Convert.ToInt32(Val(parts(0).Trim))
        ' First octets 224 through 253 are rejected; 254 passes this test.
        If nv >= 224 And nv < 254 Then Return False ' Multicast, avoid
        If nv = 169 Then Return False ' Dynamically assigned - Link local, may not be ready.

        Return True

    End Function

    Public Function NetMask2IPPrefix(ByVal SubnetMask As String) As Integer
        Try
            Dim subnet_mask_address As System.Net.IPAddress = Nothing
            Dim prefix As Integer = 0
            If Not (IsNothing(SubnetMask)) Then
                If System.Net.IPAddress.TryParse(SubnetMask, subnet_mask_address) Then
                    Dim subnet_mask_bits As New BitArray(subnet_mask_address.GetAddressBytes)
                    Dim i As Integer, j As Integer
                    For i = 0 To subnet_mask_address.GetAddressBytes.Length - 1
                        For j = i * 8 + 7 To i * 8 Step -1
                            If subnet_mask_bits(j) = True Then
                                prefix += 1
                            Else
                                ' The first zero bit ends the count; set bits after it are
                                ' ignored.
                                Return prefix
                            End If
                        Next
                    Next
                    Return prefix
                End If
            End If
            ' A null or unparseable mask gives 0. The exception path logs and then falls out of
            ' the function, which also yields the Integer default 0.
            Return 0 'nothing, or couldn't be parsed -> bad subnetmask
        Catch ex As Exception
            WriteMon("Error", "In NetMask2IPPrefix: " & ex.Message & " Line: " & Erl.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Searches the parallel jagged arrays IPAddresses and SubnetMasks, indexed by adapter and then
    ''' by address slot, for an exact text match. It returns the prefix of the first match that has
    ''' a non-empty mask.
    ''' </summary>
    Public Function GetAdapterSubnetPrefix(ByVal sIPAddress As String, oAdapterInfo As AdapterInfo) As Integer
        Try
            Dim i, ii As Integer
            For i = 0 To oAdapterInfo.Count - 1
                For ii = 0 To oAdapterInfo.IPAddresses(i).Length - 1
                    If sIPAddress = oAdapterInfo.IPAddresses(i)(ii) Then
                        If Len(oAdapterInfo.SubnetMasks(i)(ii)) > 0 Then
                            Return (NetMask2IPPrefix(oAdapterInfo.SubnetMasks(i)(ii)))
                        End If
                    End If
                Next
            Next
            ' 100 lies outside every IPv4 and IPv6 prefix length, so callers can tell "not found"
            ' from a real prefix.
            Return 100 ' unable to determine
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Picks the unit by the count of decimal digits but divides by powers of 1024. Example:
    ''' 1,500,000 has 7 digits, so it uses Mega: 1500000 / 1048576 gives "1.43 M" with decimals, or
    ''' "1 M" without. 999,999 has 6 digits and becomes "976.56 K". Input that Convert.ToInt64
    ''' rejects is logged and returns "".
    ''' </summary>
    Public Function MakeKMG(ByVal NumInput As Object, Optional ByVal With2Decimal As Boolean = False, Optional ByVal WithUnitSpace As Boolean = True) As String
        Dim x As Long = 0
        Dim l As Integer = 0

        ' Unit suffixes with a leading space, which WithUnitSpace = False removes.
        Dim g As String = " G", m As String = " M", k As String  = " K"
        If WithUnitSpace = False Then
            g = "G"
            m = "M"
            k = "K"
        End If
        Try
            x = Convert.ToInt64(NumInput)
            l = Len(x.ToString)
            If l >= 10 Then ' Giga bytes
                If With2Decimal Then
                    Return Format((x / 1073741824), "#,###,##0.00") & g
                Else
                    ' Storing the Double quotient back into a Long rounds it to the nearest whole
                    ' number, with ties going to even, before formatting.
                    x = x / 1073741824
                    Return Format(x, "#,###,##0") & g
                End If

            End If

            If l >= 7 Then ' Mega
                If With2Decimal Then
                    Return Format((x / 1048576), "#,###,##0.00") & m
                Else
                    x = x / 1048576
                    Return Format(x, "#,###,##0") & m
                End If

            End If

            If l >= 4 Then ' Kilo
                If With2Decimal Then
                    Return Format((x / 1024), "#,###,##0.00") & k
                Else
                    x = x / 1024
                    Return Format(x, "#,###,##0") & k
                End If

            End If

            If With2Decimal Then
                Return Format((x), "#,###,##0.00")
            Else
                Return Format(x, "#,###,##0")
            End If
        Catch ex As Exception
            WriteMon("Error", "Error in MakeKMB: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns a new array holding all of buffer followed by the first count bytes of
    ''' buffer_to_add; neither input is changed. count must not exceed buffer_to_add.Length, or
    ''' Array.Copy throws.
    ''' </summary>
    Function MergeByteBuffers(buffer() As Byte, buffer_to_add() As Byte, count As Integer) As Byte()
        Dim b2(buffer.Length + count - 1) As Byte
        buffer.CopyTo(b2, 0)
        Array.Copy(buffer_to_add, 0, b2, buffer.Length, count)
        Return b2
    End Function

    Function StringToBytes(inString As String) As Byte()
        Return (System.Text.Encoding.UTF8.GetBytes(inString))
    End Function


    ''' <summary>
    ''' Fetches text from one service and takes the first dotted-quad pattern in it, trying a second
    ''' service only when the first reply has no match. The pattern checks only shape, so groups
    ''' above 255 still match. Any exception, including one from the first download, returns "".
    ''' </summary>
    Public Function GetMyWANIP() As String
        ' VB's And does not short-circuit, so the registration status is looked up even when the
        ' first flag already fails. Only when all three conditions hold is the loopback text
        ' returned without any network call.
        If gMyHomeSeerEnabled = False And gDisableFindService = True And clsRegister.GetRegistrationStatus("valbedex", False) <> HomeSeerAPI.Enums.REGISTRATION_MODES.STANDARD Then
            Return "127.0.0.1"
        End If


        Try
            Dim myWebClient As New System.Net.WebClient
            Dim myIPstr As String
            myIPstr = myWebClient.DownloadString("http://checkip.vendor.example:8245") ' This is a custom service just to return the value
            Dim regex As System.Text.RegularExpressions.Regex
            Dim result As System.Text.RegularExpressions.Match
            Dim myIP As String

            regex = New System.Text.RegularExpressions.Regex("[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            result = regex.Match(myIPstr)
            If result.Success = True Then
                ' "$0" is the whole matched text.
                myIP = result.Result("$0")
                Return (myIP)
            End If

            myIPstr = myWebClient.DownloadString("http://checkip.dyndns.org:8245") ' Try this other service (Returns an HTML page with the IP address in it.)
            regex = New System.Text.RegularExpressions.Regex("[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            result = regex.Match(myIPstr)
            If result.Success = True Then
                myIP = result.Result("$0")
                Return (myIP)
            End If

            Return ""

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Fills the ByRef outputs from the current process. VMemAlloc receives the same
    ''' VirtualMemorySize64 value as VMem. If a property read throws, the outputs not yet assigned
    ''' keep the caller's values.
    ''' </summary>
    Public Sub GetPIDInfo(ByRef Mem As Long, ByRef VMem As Long, ByRef VMemAlloc As Long, ByRef Modules As Integer,
                          ByRef Threads As Integer)

        Dim proc As Process = Process.GetCurrentProcess()

        Try
            Mem = proc.WorkingSet64
            VMem = proc.VirtualMemorySize64
            VMemAlloc = proc.VirtualMemorySize64
            Modules = proc.Modules.Count
            Threads = proc.Threads.Count
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Whitespace-only text also counts as empty.
    ''' </summary>
    Public Function StringIsNullOrEmpty(ByRef s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return (True)
        Return (String.IsNullOrEmpty(s.Trim))
    End Function


    ''' <summary>
    ''' Use SysLog style priority numbers to output a simple string label.
    ''' </summary>
    Friend Function GetPriorityLabel(ByVal Pri As Integer) As String
        ' Example: 7 gives "Error 7", 11 gives "Information", and both 0 and values above 15 fall
        ' to the plain-number or empty cases ("" for 0, "16" for 16).
        Select Case (Pri)
            Case < 0 : Return (Pri.ToString)
            Case 0 : Return ("")
            Case 1 : Return ("Critical")
            Case 2 : Return ("Severe")
            Case 3 To 4 : Return ("Severe " & Pri.ToString)
            Case 5 : Return ("Error")
            Case 6 To 7 : Return ("Error " & Pri.ToString)
            Case 8 : Return ("Warning")
            Case 9 To 10 : Return ("Warning " & Pri.ToString)
            Case 11 : Return ("Information")
            Case 12 To 15 : Return ("Information " & Pri.ToString)
            Case Else
                Return (Pri.ToString)

        End Select
    End Function

    Public Function ThreadDate() As String
        ' Local time with four fractional-second digits; the month abbreviation follows the
        ' current culture.
        Return (Date.Now.ToString("dd-MMM-yyyy HH:mm:ss.ffff"))
    End Function

    ''' <summary>
    ''' Any failure, such as a missing file, is logged and returns "", so callers cannot tell it
    ''' from an empty file.
    ''' </summary>
    Public Function ReadAllText(fname As String) As String
        Try
            Dim File As New StreamReader(FixPath(fname))
            Dim result As String = File.ReadToEnd()
            File.Close()
            Return result

        Catch ex As Exception
            WriteMon("Error", "In ReadAllText: " & ex.Message)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' append True adds to the end of an existing file; False replaces its contents. Failures are
    ''' logged with the path and are not raised to the caller.
    ''' </summary>
    Public Sub WriteAllText(fname As String, stData As String, append As Boolean)
        Try
            Dim File As New StreamWriter(FixPath(fname), append)
            File.Write(stData)
            File.Close()

        Catch ex As Exception
            WriteMon("Error", "In WriteAllText: " & ex.Message & " File: " & fname)
        End Try

    End Sub


    ''' <summary>
    ''' A path starting with two backslashes is returned untouched. Otherwise slashes become
    ''' backslashes and each doubled backslash collapses in one left-to-right pass. Example:
    ''' "C:/a//b" becomes "C:\a\\b" and then "C:\a\b". A run of three backslashes leaves two.
    ''' </summary>
    Public Function FixPath(fpath As String) As String
        If fpath.StartsWith("\\") Then Return (fpath) ' never change UNC path.
        fpath = fpath.Replace("/", "\")
        fpath = fpath.Replace("\\", "\")
        fpath = fpath.Replace("\/", "\")
        fpath = fpath.Replace("/\", "\")

        Return (fpath)
    End Function

    Public Function FileExists(fpath As String) As Boolean
        ' The path is normalised the same way as in ReadAllText and WriteAllText, so all three
        ' agree on the file they mean.
        If File.Exists(FixPath(fpath)) Then Return (True)
        Return (False)
    End Function

    ''' <summary>
    ''' Scales to exactly new_width by new_height; callers work out the aspect ratio themselves. The
    ''' encoder follows the target extension without regard to case: .jpg gives JPEG, .gif gives
    ''' GIF, and anything else, including .jpeg, gives PNG. Any failure is logged and returns False.
    ''' </summary>
    Public Function ResizeImage(image_data() As Byte, new_width As Integer,
                                new_height As Integer, pathToSaveFile As String) As Boolean
        Try
            ' Load the image and create the new bitmap
            Dim stream_image As New IO.MemoryStream(image_data, 0, image_data.Length)
            Dim img As System.Drawing.Image = Drawing.Image.FromStream(stream_image, True)

            Dim bmp As New System.Drawing.Bitmap(img, new_width, new_height)
            ' The new Bitmap is an independent copy, so the source image can be released. The
            ' source stream is closed only after it, because an Image made by FromStream needs its
            ' stream open for as long as the Image lives.
            img.Dispose()
            stream_image.Close()
            Dim io_stream_for_resized_image As New IO.MemoryStream()

            'Saving the Bitmap Information:
            If System.IO.Path.GetExtension(pathToSaveFile).ToLower = ".jpg" Then
                bmp.Save(io_stream_for_resized_image, System.Drawing.Imaging.ImageFormat.Jpeg)

            ElseIf System.IO.Path.GetExtension(pathToSaveFile).ToLower = ".gif" Then
                bmp.Save(io_stream_for_resized_image, System.Drawing.Imaging.ImageFormat.Gif)
            Else
                ' defaults to .png
                bmp.Save(io_stream_for_resized_image, System.Drawing.Imaging.ImageFormat.Png)
            End If

            ' WriteAllBytes overwrites any existing file at the target path.
            IO.File.WriteAllBytes(pathToSaveFile, io_stream_for_resized_image.ToArray)
            bmp.Dispose()
            Return True
        Catch ex As Exception
            WriteMon("Error", "Resizing image: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resolves paths without downloading or forcing thumbnails. It then turns each file that
    ''' exists into a web-relative path by cutting at the first "images" (matched with case). An
    ''' output is left as the caller passed it when its file is missing or has no "images".
    ''' </summary>
    Public Sub GetDeviceImagePathsForHTML(ByRef dv As DeviceClass, ByRef path_large As String, ByRef path_small As String)
        Try
            Dim lr_string As String = ""
            Dim sm_string As String = ""
            GetDeviceImagePaths(dv, lr_string, sm_string, True, False)
            Dim i As Integer
            If File.Exists(lr_string) Then
                i = lr_string.IndexOf("images")
                If i >= 0 Then path_large = lr_string.Substring(i)
            End If
            If File.Exists(sm_string) Then
                i = sm_string.IndexOf("images")
                If i >= 0 Then path_small = sm_string.Substring(i)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ensures a small image exists for the device
    ''' </summary>
    Public Sub CheckSmallDeviceImage(ByRef dv As DeviceClass)
        Dim small_img_path As String = FixPath(Scheduler.Global_Vars2.gExePath & "\html\" & dv.HSImage)
        Dim large_img_path As String = FixPath(Scheduler.Global_Vars2.gExePath & "\html\" & dv.HSImageLarge)
        ' Only a missing small file triggers work. GetDeviceImagePaths then runs without
        ' downloading but with forced thumbnail creation, and overwrites both local path
        ' variables.
        If Not File.Exists(small_img_path) Then
            GetDeviceImagePaths(dv, large_img_path, small_img_path, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns both the large and small local image paths for a device.
    ''' It will create a small image if necessary, and download the image if
    ''' the device's image properties are HTTP paths.
    ''' </summary>
    ''' <param name="dv">The device</param>
    ''' <param name="localLarge">A string to receive the local large image path</param>
    ''' <param name="localSmall">A string to receive the local small image path</param>
    ''' <param name="download">If the image is an HTTP URL, download it to the server</param>
    ''' <param name="force_create_small">Forces creation of the small image.</param>
    Public Sub GetDeviceImagePaths(ByRef dv As Classes.DeviceClass, ByRef localLarge As String, ByRef localSmall As String,
                                   download As Boolean, force_create_small As Boolean)
        Dim s As String
        Dim smallremote As String = ""
        Dim remotelarge As String = ""
        Dim ext As String = ""
        Dim lrr As Exception, srr As Exception
        Try
            ' The case-sensitive "http" prefix also covers https. The remote file is saved under
            ' html\images\Devices by its file name, and DownloadDeviceImage is told to build a
            ' "_small" thumbnail next to it. The device properties are then rewritten to relative
            ' paths. Example: ".../pic.png" gives HSImageLarge "images/Devices/pic.png" and
            ' HSImage "images/devices/pic_small.png".
            If (dv.HSImageLarge.StartsWith("http") And download) Then
                s = System.IO.Path.GetFileName(dv.HSImageLarge)
                remotelarge = FixPath(Scheduler.Global_Vars2.gExePath & "\html\images\Devices\" & s)
                DownloadDeviceImage(dv, dv.HSImageLarge, remotelarge, True)
                dv.HSImageLarge = "images/Devices/" & s
                ext = System.IO.Path.GetExtension(remotelarge)
                dv.HSImage = "images/devices/" & s
                If ext = "" Then
                    dv.HSImage = dv.HSImage & "_small"
                Else
                    dv.HSImage = dv.HSImage.Replace(ext, "_small" & ext)
                End If
            End If
            ' An empty large image borrows the small one; when both are empty, the placeholder
            ' pair is used.
            If dv.HSImageLarge = "" Then
                dv.HSImageLarge = dv.HSImage
                If dv.HSImageLarge = "" And dv.HSImage = "" Then
                    dv.HSImageLarge = FixPath("images\Devices\Image-Not-Selected.png")
                    dv.HSImage = FixPath("images\Devices\Image-Not-Selected_small.png")
                End If
            End If
            localLarge = FixPath(Scheduler.Global_Vars2.gExePath & "\html\" & dv.HSImageLarge)
            localSmall = FixPath(Scheduler.Global_Vars2.gExePath & "\html\" & dv.HSImage)
            ' When the small file is missing or is the placeholder, the small name is made from
            ' the large path by putting "_small" before the extension. Example:
            ' ...\Devices\lamp.png becomes ...\Devices\lamp_small.png.
            If Not File.Exists(localSmall) Or dv.HSImage.Contains("Image-Not-Selected") Then
                localSmall = localLarge
                ext = System.IO.Path.GetExtension(localSmall)
                Try
                    If ext = "" Then
                        localSmall = localLarge & "_small"
                    Else
                        localSmall = localLarge.Replace(ext, "_small" & ext)
                    End If
                Catch lrr
                End Try
                ' Only when forcing is the device's HSImage pointed at the derived thumbnail, as a
                ' path from "images" onward with forward slashes.
                If (Not File.Exists(localSmall)) And (force_create_small) Then
                    Try
                        dv.HSImage = localSmall.Substring(localSmall.IndexOf("images")).Replace("\", "/")
                    Catch srr
                    End Try
                End If
            End If
            ' Forcing deletes any existing thumbnail so that the next block rebuilds it from the
            ' current large image.
            If force_create_small And File.Exists(localSmall) Then File.Delete(localSmall)
            If (Not File.Exists(localSmall)) And File.Exists(localLarge) And force_create_small Then
                Try
                    If dv.HSImage.ToLower.StartsWith("http") And download Then
                        DownloadDeviceImage(dv, smallremote, localSmall, False)
                    Else
                        ' Reads the large image only to learn its size. A decode failure leaves
                        ' width and height at 0, which skips resizing.
                        Dim data() As Byte = File.ReadAllBytes(localLarge)
                        Dim im_w As Integer
                        Dim im_h As Integer
                        Try
                            Dim ms2 As New System.IO.MemoryStream(data, 0, data.Length)
                            Dim img As System.Drawing.Image = Drawing.Image.FromStream(ms2, True)
                            im_w = img.Width
                            im_h = img.Height
                            img.Dispose()
                            ms2.Close()
                        Catch
                        End Try

                        ' Makes the longer side 64 and keeps the aspect ratio. Example: 800x600
                        ' gives a factor of 1.333, and 64 / 1.333 = 48 becomes the Integer height,
                        ' so the thumbnail is 64x48.
                        If (im_w <> 0) And (im_h <> 0) Then
                            Dim factor As Double
                            If im_w > im_h Then
                                factor = im_w / im_h
                                ResizeImage(data, 64, 64 / factor, localSmall)
                            Else
                                factor = im_h / im_w
                                ResizeImage(data, 64 / factor, 64, localSmall)
                            End If
                        End If
                    End If
                Catch
                End Try
            End If

        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Starts the download and polls the busy flag with 1 ms sleeps. There is no timeout, so the
    ''' caller blocks for as long as busy stays True. Null data when the download ends means nothing
    ''' is written. With createSmall set, it then builds the "_small" thumbnail beside the saved
    ''' file, unless one exists, using the same 64-pixel rule.
    ''' </summary>
    Private Sub DownloadDeviceImage(ByRef dv As Classes.DeviceClass, fpath As String, localpath As String, createSmall As Boolean)
        If fpath.ToLower.StartsWith("http") Then
            Dim mwd As New MyWebDownloadFile
            mwd.DownloadData(fpath)
            While True
                If mwd.busy = False Then
                    If mwd.data Is Nothing Then
                        Exit While
                    End If
                    Try
                        File.WriteAllBytes(localpath, mwd.data)
                    Catch ex As Exception
                        WriteMon("Error", "Saving device image: " & ex.Message)
                    End Try
                    Exit While
                End If
                ' The short sleep keeps the polling loop from using a whole core while it waits.
                Thread.Sleep(1)
            End While
        End If
        If createSmall Then
            Dim smallpath As String = ""
            If File.Exists(localpath) Then
                Dim ext As String = System.IO.Path.GetExtension(localpath)
                If ext = "" Then
                    smallpath = localpath & "_small"
                Else
                    smallpath = localpath.Replace(ext, "_small" & ext)
                End If
                ' An existing thumbnail is kept, so a later download of the same name does not
                ' refresh it here.
                If (Not File.Exists(smallpath)) Then
                    Try
                        Dim data() As Byte = File.ReadAllBytes(localpath)
                        Dim im_w As Integer
                        Dim im_h As Integer
                        Try
                            Dim ms2 As New System.IO.MemoryStream(data, 0, data.Length)
                            Dim img As System.Drawing.Image = Drawing.Image.FromStream(ms2, True)
                            im_w = img.Width
                            im_h = img.Height
                            img.Dispose()
                            ms2.Close()
                        Catch
                        End Try

                        If (im_w <> 0) And (im_h <> 0) Then
                            Dim factor As Double
                            If im_w > im_h Then
                                factor = im_w / im_h
                                ResizeImage(data, 64, 64 / factor, smallpath)
                            Else
                                factor = im_h / im_w
                                ResizeImage(data, 64 / factor, 64, smallpath)
                            End If
                        End If
                    Catch
                    End Try
                End If
            End If
        End If
    End Sub

    Friend Function BuildBaseURL() As String
        Dim strPort As String = ""
        Dim strSvr As String = ""
        Dim strHostIP As String = ""

        Try
            strHostIP = gHostIP
        Catch
            strHostIP = ""
        End Try

        Try
            If gServerAddressBind = "(No Binding)" Or gServerAddressBind = "" Then
                strSvr = "0.0.0.0"
            Else
                strSvr = gServerAddressBind
            End If
            strPort = ""
            If gWebSvrPort <> 80 Then
                strPort = ":" & Convert.ToString(gWebSvrPort)
            End If
            If (strSvr = "0.0.0.0") Then
                If String.IsNullOrEmpty(strHostIP) Or Not strHostIP.Contains(".") Then
                    Return ("http://localhost" & strPort)
                Else
                    Return ("http://" & strHostIP.Trim & strPort)
                End If
            End If

            Return "http://" & strSvr & strPort
        Catch ex As Exception

        End Try
        Return "Error"
    End Function

    ''' <summary>
    ''' Sets up a clsZipAction, starts it and polls with wait(1). Polling ends when the worker
    ''' thread is missing or finished, Finished is set, or about five minutes pass. The result is ""
    ''' only when Finished is set and ZipError is empty. An unfinished run with no error text gets
    ''' the synthetic message below.
    ''' </summary>
    Friend Function ZipExReal(WhatToZip As String, zipFileName As String, ByVal level As Int16, ByVal pass As String, ByVal RemoveBase As Boolean, ByVal Flatten As Boolean) As String
        Dim z As New clsZipAction
        Dim waitUntil As DateTime
        z.ToZip = WhatToZip
        z.ZipFileName = zipFileName
        z.Level = level
        z.Pass = pass
        z.RemoveBase = RemoveBase
        z.Flatten = Flatten
        z.Start_ZipFile()
        Dim oThread As System.Threading.Thread = z.ThreadObject
        ' Despite its name, waitUntil holds the start time, and elapsed minutes are measured from
        ' it.
        waitUntil = Date.Now()
        While True
            If oThread Is Nothing Then Exit While
            If Not oThread.IsAlive Then Exit While
            If z.Finished Then Exit While
            If Now.Subtract(waitUntil).TotalMinutes > 4.999 Then
                ' thread locked?
                Exit While
            End If
            wait(1)
        End While
        Dim zipReturn As String = z.ZipError
        If zipReturn Is Nothing Then
            zipReturn = ""
        End If
        If z.Finished = False AndAlso String.IsNullOrEmpty(zipReturn.Trim) Then zipReturn = "Error, Zip done without Finished flag set - outcome unknown."
        Return zipReturn
    End Function

    ''' <summary>
    ''' Runs the same way as ZipExReal, but the loop spins without sleeping, handling pending window
    ''' messages on each pass, and its limit is ten minutes.
    ''' </summary>
    Friend Function UnZipExReal(filename As String, destination As String, IgnoreZipDirs As Boolean, OverWrite As Boolean, password As String) As String
        Dim z As New clsZipAction
        Dim waitUntil As DateTime
        z.Filename = filename
        z.Destination = destination
        z.IgnoreZipDirs = IgnoreZipDirs
        z.OverWrite = OverWrite
        z.Password = password
        z.Start_UnZipFile()
        Dim oThread As System.Threading.Thread = z.ThreadObject
        waitUntil = Date.Now()
        While True
            If oThread Is Nothing Then Exit While
            If Not oThread.IsAlive Then Exit While
            If z.Finished Then Exit While
            ' Finished was checked just above and is False here, so the grouped state test comes
            ' out False after Not. The line therefore exits only once DateDiff reports more than
            ' 10 minutes since the start.
            If Not (oThread.ThreadState = System.Threading.ThreadState.Running Or oThread.ThreadState = System.Threading.ThreadState.WaitSleepJoin Or z.Finished = False) Or Math.Abs(DateDiff(Microsoft.VisualBasic.DateInterval.Minute, waitUntil, Now)) > 10 Then
                Exit While
            End If
            Application.DoEvents()
        End While
        Dim zipReturn As String = z.ZipError
        If zipReturn Is Nothing Then zipReturn = ""
        If z.Finished = False AndAlso String.IsNullOrEmpty(zipReturn.Trim) Then zipReturn = "Error, UnZip done without Finished flag set - outcome unknown."
        Return (zipReturn)
    End Function

    ''' <summary>
    ''' Returns 0 for an unknown ref. For a child device with exactly one associated device, it
    ''' returns that device's total watts as a root; any other count of associated devices gives 0.
    ''' A child with no associated list returns its own raw value only when its converted type and
    ''' subtype match the pair checked. Any non-child device gets the aggregate watts for itself as
    ''' root.
    ''' </summary>
    Public Function EnergyGetWattsByRef(ByVal ref As Integer) As Double

        ' Return the total watts A/V/Z of this device - sub devices are not included
        Dim dv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
        If (dv Is Nothing) Then
            Return (0.0)
        Else
            If (dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child) Then
                ' If this is a child device with a hs-related watts device hidden under it, read it
                If (dv.HSAssociatedDevices IsNot Nothing) Then
                    If (dv.HSAssociatedDevices.Length = 1) Then
                        dv = Scheduler.Global_Utils.GetDeviceByRef(dv.HSAssociatedDevices(0))
                        If (dv IsNot Nothing) Then
                            Return (EnergyGetTotalValueForRoot(dv, EEnergyFeatureSubType.Watts))
                        End If
                    End If
                Else
                    Dim ti As TypeInfo = ZenmeTo.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                    If (ti.Type = 256 AndAlso ti.SubType = 1) Then
                        Return (dv.HSdevValue) ' value could have extra bits hidden inside it (i.e. EnergyError)
                    End If
                End If

            Else
                ' get aggregate watts value by root

                Return (Global_Utils.EnergyGetTotalValueForRoot(dv, EEnergyFeatureSubType.Watts))
            End If
        End If
        Return (0.0)
    End Function


End Module
End Namespace
