' Groups helper types for the module: starting an external process with a composed path, fetching
' a page on a background thread, asynchronous web downloads, finding the MAC address that owns a
' local IP, and a natural string ordering. Most types only hold fields. The workers report
' completion through public flags rather than return values: the caller starts them and then reads
' busy or done. The download helpers set busy before they start, and clear it in the completion
' handler or when starting fails. The comparer pair makes digit runs compare by numeric value.
Imports System.ComponentModel
Imports System.IO
Imports Mail
Imports Scheduler
Imports System.Threading
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports System.Reflection
Imports System.Windows.Forms
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports System.Net.NetworkInformation

Namespace SyvoNia
Partial Module Global_Utils

#Region "Launch App"

    Partial Public Class clsLaunchApp

        <MTAThread()>
        Public Sub LaunchAppThread()

            Dim myStartInfo As New System.Diagnostics.ProcessStartInfo
            Dim myProcess As System.Diagnostics.Process
            Dim f As String = ""

            Try
                ' If file contains a backslash, slash or colon, it is taken as already carrying a
                ' path and used as is. Otherwise it is joined to directory. For example, directory
                ' "C:\apps" and file "run.exe" give "C:\apps\run.exe". An empty directory leaves
                ' the bare file name.
                f = file

                If Not (directory Is Nothing) Then
                    If (InStr(f, "\") > 0 Or InStr(f, "/") > 0 Or InStr(f, ":") > 0) Then
                        'file parameter is not just a filename, it contains a path
                    Else
                        If directory.Trim.EndsWith("\") Then
                            f = directory & file
                        Else
                            If directory <> "" Then
                                f = directory & "\" & file
                            End If
                        End If
                    End If
                End If

                myStartInfo.FileName = f

                If params IsNot Nothing Then
                    myStartInfo.Arguments = params
                End If

                ' set working dir to scripts dir if not specified
                If directory Is Nothing Then
                    ' When no directory is given, the working directory falls back to the scripts
                    ' folder under gExePath. An empty but non-Nothing directory is passed through
                    ' unchanged.
                    myStartInfo.WorkingDirectory = FixPath(gExePath & "\scripts")
                Else
                    myStartInfo.WorkingDirectory = directory
                End If

                myProcess = System.Diagnostics.Process.Start(myStartInfo)

                ' The id of a process started with "HS4Sentry" anywhere in its arguments is kept
                ' in HS4SentryProcessID. The id is read before Dispose, which only releases this
                ' handle and does not stop the process.
                If params IsNot Nothing AndAlso params.Contains("HS4Sentry") Then
                    HS4SentryProcessID = myProcess.Id
                End If
                If myProcess IsNot Nothing Then myProcess.Dispose()
            Catch ex As Exception
                WriteMon("Warning", "Starting application " & file & " :" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

        End Sub

    End Class

#End Region

#Region "Web Hooks"
    ''' <summary>
    ''' Holds a webhook payload: one device snapshot in data, under the name kept in type.
    ''' </summary>
    Private Class webhookpostdata
        Public type As String = "" 'actually, NAME of this webhook
        Public data As New webhookdevice
    End Class

    Private Class webhookdevice
        Public ref As Integer
        Public name As String = ""
        Public location As String = ""
        Public location2 As String = ""
        Public value As Double
        Public status As String
        Public last_change As Date
    End Class
#End Region

#Region "Dates"
    ''' <summary>
    ''' Each flag marks one date part, day, month or year, as matching any value.
    ''' </summary>
    Public Class DateWildcards
        Public AnyDay As Boolean
        Public AnyMonth As Boolean
        Public AnyYear As Boolean
    End Class
#End Region

#Region "Web page access"

    ''' <summary>
    ''' Runs GetURLReal on its own thread. The caller sets the public fields, calls GetURL, then
    ''' waits for done before reading rval. Each instance can call GetURL only once, because a
    ''' Thread object cannot be started a second time.
    ''' </summary>
    Public Class GetURLHelper
        Private urlthread As New Thread(AddressOf GetURLProc)

        Public host_str As String
        Public page As String
        Public strip_tags As Boolean
        Public port As Integer
        Public done As Boolean = False
        Public rval As String
        Public UTF8 As Boolean = False

        Public Sub GetURL()
            urlthread.Name = "GetURL Helper"
            urlthread.Start()

        End Sub

        Private Sub GetURLProc()

            rval = GetURLReal(host_str, page, strip_tags, port, UTF8)
            ' done is set only after rval has been assigned, so a caller that sees done as True
            ' finds the result already stored.
            done = True

        End Sub

    End Class
#End Region

#Region "Search Classes"

    Public Class SearchResult
        Public WhereFrom As String = ""

        Public dv As DeviceClass = Nothing
        Public ev As EventClass = Nothing

    End Class

#End Region


#Region "NetworkAdapter Utils"

    ''' <summary>
    ''' Has only shared members; the private constructor means it is never instantiated.
    ''' </summary>
    Public NotInheritable Class NetworkAdapterUtils

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns an empty string for a blank or unparsable address. Otherwise it trims the text
        ''' and hands the parsed address to the overload below.
        ''' </summary>
        Public Shared Function GetMacForIp(ipString As String,
                                           Optional requireUp As Boolean = True,
                                           Optional includeWireless As Boolean = True) As String
            If String.IsNullOrWhiteSpace(ipString) Then Return String.Empty

            Dim ip As System.Net.IPAddress = Nothing
            If Not System.Net.IPAddress.TryParse(ipString.Trim(), ip) Then
                Return String.Empty
            End If

            Return GetMacForIp(ip, requireUp, includeWireless)
        End Function

        ''' <summary>
        ''' Scans the local adapters in the order the system lists them. It returns the MAC of the
        ''' first adapter that has a unicast address equal to ip, formatted by FormatMac. Any
        ''' exception is swallowed and gives an empty string.
        ''' </summary>
        Public Shared Function GetMacForIp(ip As System.Net.IPAddress,
                                           Optional requireUp As Boolean = True,
                                           Optional includeWireless As Boolean = True) As String
            If ip Is Nothing Then Return String.Empty

            Try
                For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    If nic Is Nothing Then Continue For
                    If requireUp AndAlso nic.OperationalStatus <> OperationalStatus.Up Then Continue For

                    ' Only Ethernet adapters always pass. Wi-Fi adapters pass only when
                    ' includeWireless is True, and every other type is skipped.
                    Select Case nic.NetworkInterfaceType
                        Case NetworkInterfaceType.Ethernet
                            Exit Select
                        Case NetworkInterfaceType.Wireless80211
                            If Not includeWireless Then Continue For
                            Exit Select
                        Case Else
                            Continue For
                    End Select

                    ' filtro “fisico migliore” (opzionale)
                    Dim lower = nic.Description.ToLowerInvariant()
                    ' Skips adapters whose description contains "virtual", "loopback" or "tunnel",
                    ' in any letter case.
                    If lower.Contains("virtual") OrElse lower.Contains("loopback") OrElse lower.Contains("tunnel") Then
                        Continue For
                    End If

                    Dim props = nic.GetIPProperties()
                    If props Is Nothing Then Continue For

                    For Each uni As UnicastIPAddressInformation In props.UnicastAddresses
                        If uni IsNot Nothing AndAlso uni.Address IsNot Nothing AndAlso uni.Address.Equals(ip) Then
                            ' MAC formatted
                            Return FormatMac(nic.GetPhysicalAddress())
                        End If
                    Next
                Next
            Catch
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Uses the same filters as GetMacForIp, but always requires the adapter to be up and
        ''' always includes Wi-Fi. It takes the first IPv4 address found. outIp is cleared first, so
        ''' an empty result always leaves it Nothing.
        ''' </summary>
        Public Shared Function GetFirstActiveIPv4AndMac(ByRef outIp As System.Net.IPAddress) As String
            outIp = Nothing

            Try
                For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    If nic Is Nothing Then Continue For
                    If nic.OperationalStatus <> OperationalStatus.Up Then Continue For

                    If nic.NetworkInterfaceType <> NetworkInterfaceType.Ethernet AndAlso
                       nic.NetworkInterfaceType <> NetworkInterfaceType.Wireless80211 Then
                        Continue For
                    End If

                    ' exclude clear VM/virtual names
                    Dim d = nic.Description.ToLowerInvariant()
                    If d.Contains("virtual") OrElse d.Contains("loopback") OrElse d.Contains("tunnel") Then
                        Continue For
                    End If

                    Dim props = nic.GetIPProperties()
                    If props Is Nothing Then Continue For

                    For Each uni As UnicastIPAddressInformation In props.UnicastAddresses
                        If uni IsNot Nothing AndAlso uni.Address IsNot Nothing AndAlso
                           uni.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then

                            outIp = uni.Address
                            Return FormatMac(nic.GetPhysicalAddress())
                        End If
                    Next
                Next
            Catch
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Asks WMI for IP-enabled adapter configurations. It returns the uppercased MACAddress of
        ''' the first one whose IPAddress list holds ipString exactly, by ordinal comparison and
        ''' without trimming. A missing match, a null MAC or any WMI error gives an empty string.
        ''' </summary>
        Public Shared Function GetMacForIp_Wmi(ipString As String) As String
            If String.IsNullOrWhiteSpace(ipString) Then Return String.Empty

            Try
                Dim query As String = "SELECT MACAddress, IPAddress FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True"

                Using searcher As New Management.ManagementObjectSearcher(query)
                    Using results As Management.ManagementObjectCollection = searcher.Get()
                        For Each mo As Management.ManagementObject In results
                            ' Each returned management object is disposed after it is checked,
                            ' even when the loop continues past it or returns from inside it.
                            Using mo
                                Dim ips = TryCast(mo("IPAddress"), String())
                                If ips Is Nothing Then Continue For

                                If ips.Any(Function(s) String.CompareOrdinal(s, ipString) = 0) Then
                                    Dim mac = TryCast(mo("MACAddress"), String)
                                    If Not String.IsNullOrEmpty(mac) Then
                                        Return mac.ToUpperInvariant()
                                    End If
                                End If
                            End Using
                        Next
                    End Using
                End Using
            Catch
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Writes each address byte as two uppercase hex digits joined by colons. For example,
        ''' bytes 0A and 1B give "0A:1B". A null or empty address gives an empty string.
        ''' </summary>
        Private Shared Function FormatMac(pa As System.Net.NetworkInformation.PhysicalAddress) As String
            If pa Is Nothing Then Return String.Empty

            Dim bytes = pa.GetAddressBytes()
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return String.Empty

            Dim parts = New String(bytes.Length - 1) {}
            For i = 0 To bytes.Length - 1
                parts(i) = bytes(i).ToString("X2")
            Next

            Return String.Join(":", parts)
        End Function


    End Class
#End Region

    Public Class Application
        ''' <summary>
        ''' Forwards to Windows Forms, which processes the messages waiting in the current thread's
        ''' queue.
        ''' </summary>
        Public Shared Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class

    ''' <summary>
    ''' Downloads a URL into data without blocking. busy is True from the call until the completion
    ''' handler runs or starting fails.
    ''' </summary>
    Private Class MyWebDownloadFile
        Public data() As Byte = Nothing
        Public busy As Boolean = False
        Private WithEvents wc As New System.Net.WebClient


        Public Sub Cancel()
            wc.CancelAsync()
        End Sub

        Public Sub DownloadData(url As String)
            Try
                busy = True
                Dim username As String
                Dim password As String
                Dim tempurl As String = url
                Dim credentials As Boolean
                Dim i As Integer, temp As String

                username = ""
                password = ""

                If InStr(UCase(tempurl), "HTTP") = 0 Then
                    tempurl = "HTTP://" & tempurl
                End If

                'extract user name and password if any
                i = InStr(tempurl, "//")
                temp = Mid$(tempurl, i + 2)
                i = InStr(temp, "@")
                If i = 0 Then
                    credentials = False
                Else
                    credentials = True
                    temp = Mid$(temp, 1, i - 1)
                    username = MidString(temp, 1, ":")
                    password = MidString(temp, 2, ":")
                    i = InStr(tempurl, "@")
                    tempurl = Mid$(tempurl, i + 1)
                    tempurl = "HTTP://" & tempurl
                End If

                If credentials Then wc.Credentials = New System.Net.NetworkCredential(username, password, "")
                Dim urli As New System.Uri(tempurl)
                ' The call returns at once. If the URL or the credentials throw before this point,
                ' busy is cleared again and data keeps its old value.
                wc.DownloadDataAsync(urli)

            Catch ex As Exception
                busy = False
            End Try
        End Sub

        Public Sub New()
            AddHandler wc.DownloadDataCompleted, AddressOf DownloadCompleted
        End Sub

        Private Sub DownloadCompleted(sender As Object, e As System.Net.DownloadDataCompletedEventArgs)
            Try
                ' e.Result throws when the download failed or was cancelled, so in that case data
                ' is not replaced and only busy is cleared.
                data = e.Result
                busy = False
            Catch ex As Exception
                busy = False
            End Try
        End Sub

    End Class

    Public Class NumericComparer
        Implements System.Collections.IComparer

        ''' <summary>
        ''' Two strings are ordered by StringLogicalComparer. If either value is not a string, the
        ''' result is always -1.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
            If (TypeOf (x) Is String) AndAlso (TypeOf (y) Is String) Then
                Return StringLogicalComparer.Compare(CType(x, String), CType(y, String))
            Else
                Return -1
            End If
        End Function
    End Class

    Public Class StringLogicalComparer

        ''' <summary>
        ''' Orders strings naturally, so that digit runs compare as numbers; for example, "a2" sorts
        ''' before "a10". Letters compare without regard to case, and other characters compare by
        ''' ordinal value. Nothing sorts before an empty string, and an empty string sorts before
        ''' any other string.
        ''' </summary>
        Public Shared Function Compare(s1 As String, s2 As String) As Integer

            If s1 Is Nothing OrElse s2 Is Nothing Then
                If s1 Is Nothing AndAlso s2 Is Nothing Then
                    Return 0
                Else If s1 Is Nothing Then
                    Return -1
                Else
                    Return 1
                End If
            End If

            If s1.Equals(String.Empty) AndAlso s2.Equals(String.Empty) Then
                Return 0
            Else If s1.Equals(String.Empty) Then
                Return -1
            Else If s2.Equals(String.Empty) Then
                Return 1
            End If


            Dim s1Letter As Boolean = Char.IsLetterOrDigit(s1, 0)
            Dim s2Letter As Boolean = Char.IsLetterOrDigit(s2, 0)


            ' If either first char is no letter or digit, then they both must be not a letters to compare
            If (s1Letter AndAlso Not s2Letter) OrElse (Not s1Letter AndAlso s2Letter) Then
                If s1Letter Then
                    Return 1
                Else
                    Return -1
                End If
            End If

            Dim i1 As Integer = 0, i2 As Integer = 0
            Dim r As Integer = 0

            While True

                Dim s1Num As Boolean = Char.IsDigit(s1, i1)
                Dim s2Num As Boolean = Char.IsDigit(s2, i2)

                ' if both of us sitting on a number
                If s1Num AndAlso s2Num Then
                    ' comparing numbers
                    r = CompareNum(s1, i1, s2, i2)

                    If r = 0 Then
                        GoTo nextIteration
                    Else
                        Return r
                    End If

                    ' If only one of us sitting on a number
                ElseIf s1Num OrElse s2Num Then

                    If s1Num Then
                        Return -1
                    Else
                        Return 1
                    End If
                Else

                    ' Alphabetic comparison
                    Dim s1Let As Boolean = Char.IsLetter(s1, i1)
                    Dim s2Let As Boolean = Char.IsLetter(s2, i2)

                    If (s1Let AndAlso s2Let) OrElse (Not s1Let AndAlso Not s2Let) Then

                        If s1Let AndAlso s2Let Then
                            r = [Char].ToLower(s1(i1)).CompareTo([Char].ToLower(s2(i2)))
                        Else
                            r = s1(i1).CompareTo(s2(i2))
                        End If

                        If r = 0 Then
                            GoTo nextIteration
                        Else
                            Return r
                        End If
                    Else
                        ' A letter against a non-letter, non-digit character sorts after it.
                        If s1Let Then
                            Return 1
                        ElseIf s2Let Then
                            Return -1
                        End If
                    End If
                End If

nextIteration:
                i1 += 1
                i2 += 1


                ' If we are here, that means that all previous
                ' characters are equal in s1 and s2. Now
                ' we checking whether s1 or s2 is finished
                If i1 >= s1.Length AndAlso i2 >= s2.Length Then
                    Return 0
                Else If i1 >= s1.Length Then
                    ' if s1 finished and s2 not then s1 is a prefix of s2
                    Return -1
                Else If i2 >= s2.Length Then
                    ' if s2 finished and s1 not then s2 is a prefix of s1
                    Return 1
                End If

            End While

            ' It never reached, but to make compiler happy
            Return 0
        End Function


        ''' <summary>
        ''' Compares the digit runs that start at i1 and i2. First it compares the length of each
        ''' run with its leading zeros left out. If those lengths match, it compares digit by digit.
        ''' If they are still equal, the run with more leading zeros sorts first. For example, "09"
        ''' against "10": both have two significant digits, and the digits differ at '0' against
        ''' '1', giving -1.
        ''' </summary>
        Private Shared Function CompareNum([value] As String, ByRef i1 As Integer, otherValue As String, ByRef i2 As Integer) As Integer
            'strategy: firstly scan all zeros, then scan all numbers and compare them

            Dim nzStart1 As Integer = i1, nzStart2 As Integer = i2
            Dim [end1] As Integer = i1, end2 As Integer = i2


            ScanNumEnd([value], i1, [end1], nzStart1)
            ScanNumEnd(otherValue, i2, end2, nzStart2)

            Dim start1 As Integer = i1
            i1 = [end1] - 1
            Dim start2 As Integer = i2
            i2 = end2 - 1

            ' An all-zero run such as "00" has nzStart equal to its end, so its significant length
            ' is 0 and it sorts before any non-zero number.
            Dim nz1 As Integer = [end1] - nzStart1
            Dim nz2 As Integer = end2 - nzStart2

            If nz1 < nz2 Then
                Return -1
            ElseIf nz1 > nz2 Then
                Return 1
            Else

                ' Length of the numbers without zeros equals, 
                ' Comparing numbers without zeros
                Dim j1 As Integer = nzStart1, j2 As Integer = nzStart2
                Dim r As Integer
                Dim zeroScanCount As Integer
                While j1 <= i1
                    r = [value](j1).CompareTo(otherValue(j2))
                    If r <> 0 Then
                        Return r
                    End If
                    j1 += 1
                    j2 += 1
                End While

                ' Numbers without zeros are equals, now checking first 
                ' whose started zeros more
                ' e.g.: (001 < 01 < 1)
                zeroScanCount = (([end1] - start1) - (end2 - start2))

                If zeroScanCount = 0 Then
                    Return 0
                ElseIf zeroScanCount > 0 Then
                    Return -1
                Else
                    Return 1
                End If
            End If
        End Function

        ''' <summary>
        ''' The loop is entered only on a digit. end stops at the first non-digit or at the string
        ''' length, and nzStart moves past each zero until the first non-zero digit.
        ''' </summary>
        Private Shared Sub ScanNumEnd(s As String, start As Integer, ByRef [end] As Integer, ByRef nzStart As Integer)
            nzStart = start
            [end] = start
            Dim countZeros As Boolean = True
            While Char.IsDigit(s, [end])
                If countZeros AndAlso s([end]).Equals("0"c) Then
                    nzStart += 1
                Else
                    countZeros = False
                End If
                [end] += 1
                If [end] >= s.Length Then
                    Exit While
                End If
            End While
        End Sub
    End Class


    ''' <summary>
    ''' Downloads a URL to a file without blocking and exposes percent as it is reported. busy
    ''' clears on completion, on error or on a failed start, while done tells success apart.
    ''' </summary>
    Public Class WebDownloadFileWithProgress

        Public busy As Boolean = False
        Public percent As Integer
        Public done As Boolean

        Private WithEvents wc As System.Net.WebClient

        Public Sub Cancel()
            wc.CancelAsync()
        End Sub

        Public Sub DownloadData(url As String, user As String, pass As String, filepath As String)
            Try
                busy = True
                Dim credentials As Boolean

                ' A Nothing user also counts as empty here, because VB's = treats Nothing as "",
                ' so no credentials are attached.
                If user = "" Then
                    credentials = False
                Else
                    credentials = True
                End If

                If credentials Then wc.Credentials = New System.Net.NetworkCredential(user, pass, "")
                Dim urli As New System.Uri(url)
                wc.Headers.Add(
                    System.Net.HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                wc.DownloadFileAsync(urli, filepath)
            Catch ex As Exception
                busy = False
            End Try

        End Sub

        Public Sub New()
            wc = New System.Net.WebClient
            AddHandler wc.DownloadFileCompleted, AddressOf DownloadCompleted
            AddHandler wc.DownloadProgressChanged, AddressOf DownloadProgress
        End Sub

        Private Sub DownloadProgress(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
            ' Updated on each progress event, which comes from the WebClient rather than from the
            ' caller's code.
            percent = e.ProgressPercentage
            Console.WriteLine("Download: " & percent.ToString)
        End Sub

        Private Sub DownloadCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
            Try
                ' done is set only when the download finished; a failed or cancelled download
                ' leaves it False. It is set before busy clears, as callers wait on busy.
                done = e.Error Is Nothing AndAlso Not e.Cancelled
                busy = False
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer",
                    "Error downloading file: " & ex.Message)
                busy = False
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a drive string with a Long space figure.
    ''' </summary>
    Public Class DriveSpace
        Public drive As String
        Public space As Long
    End Class

    ''' <summary>
    ''' As a Structure, it is copied on assignment, so changing one copy's Width or Height does not
    ''' affect another.
    ''' </summary>
    Public Structure ImageDimensions
        Public Width As Integer
        Public Height As Integer
    End Structure
End Module
End Namespace
