Imports System.Text
Imports System.IO
Imports System.Management 'This Namespace Is used for invoking WMI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu


Namespace SyvoNia
''' <summary>
''' Collects machine, operating system, processor and network adapter details through WMI and
''' exposes them as read-only properties. GetSystemInfo fills the private fields that the properties
''' return, so call it before reading them. GetAdaptersInfo does not touch those fields and returns
''' its own AdapterInfo.
''' </summary>
Public Class clsWMI

    ''' <summary>
    ''' Every field below is written only by GetSystemInfo. Until it runs, strings stay empty and
    ''' numbers stay zero, and each later call overwrites whatever its queries return.
    ''' </summary>
    Private m_strComputerName As String = "" ' name of computer we are getting info from
    Private m_strManufacturer As String = ""
    Private m_StrModel As String = ""
    Private m_strOSName As String = ""
    Private m_strOSVersion As String = ""
    Private m_strSystemType As String = ""
    Private m_strWindowsDir As String = ""
    Private m_Processor As String = ""
    Private m_ClockSpeed As UInt32
    Private m_Processor_Type As String = ""
    ''' <summary>
    ''' Filled from the processor's LoadPercentage and exposed as a Short by Load_Percent.
    ''' </summary>
    Private m_LoadPercent As UInt16
    Private m_Processor_Version As String = ""
    ''' <summary>
    ''' The free and total virtual counters and free physical memory come from Win32_OperatingSystem
    ''' in kilobytes, while total physical comes from Win32_ComputerSystem in bytes. The memory
    ''' properties scale each one accordingly.
    ''' </summary>
    Private m_FreePhysical As UInt64
    Private m_FreeVirtual As UInt64
    Private m_TotalPhysical As UInt64
    Private m_TotalVirtual As UInt64
    Private m_NumProcesses As UInt32
    Private m_NumUsers As UInt32
    ''' <summary>
    ''' Holds a comma-separated list of suite names decoded from a bit mask, not the raw WMI value.
    ''' </summary>
    Private m_OSProductSuite As String = ""
    Private m_ProductType As String = ""
    Private m_ServicePack As String = ""
    ' Gather System Hardware and OS Information via WMI

    Public Sub GetSystemInfo()
        'requires the System.Management DLL NameSpace be added
        Dim ObjectSearcherOS As ManagementObjectSearcher
        ' The three queries below each sit in their own Try. If one WMI class fails, the others
        ' can still fill their fields, and the failed group keeps its previous values after a
        ' warning is reported through WriteMon.
        Dim ObjectSearcherCS As ManagementObjectSearcher

        Try

            'Get OS version using WMI
            ObjectSearcherOS = New ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem")
            Dim objMGMT As ManagementObject
            Using ObjectSearcherOS
                Using osResults As ManagementObjectCollection = ObjectSearcherOS.Get()
                    ' Win32_OperatingSystem normally yields one instance. If more come back, the
                    ' fields keep the values of the last one.
                    For Each objMGMT In osResults
                        m_strOSName = objMGMT("name").ToString
                        m_strOSVersion = objMGMT("version").ToString
                        m_strComputerName = objMGMT("csname").ToString
                        m_strWindowsDir = objMGMT("windowsdirectory").ToString
                        ' These WMI properties arrive boxed, so CType unboxes them to the UInt32
                        ' fields.
                        m_NumProcesses = CType(objMGMT("NumberOfProcesses"), UInt32)
                        m_NumUsers = CType(objMGMT("NumberOfUsers"), UInt32)

                        Try
                            ' Each set bit adds one name, in ascending bit order. For example, a
                            ' mask of 18 (2 + 16) gives "Enterprise, Terminal Server".
                            Dim suiteMask As Integer = Convert.ToInt32(objMGMT("OSProductSuite"))
                            Dim suiteNames As New System.Collections.Generic.List(Of String)
                            If (suiteMask And 1) <> 0 Then suiteNames.Add("Small Business")
                            If (suiteMask And 2) <> 0 Then suiteNames.Add("Enterprise")
                            If (suiteMask And 4) <> 0 Then suiteNames.Add("BackOffice")
                            If (suiteMask And 8) <> 0 Then suiteNames.Add("Communication Server")
                            If (suiteMask And 16) <> 0 Then suiteNames.Add("Terminal Server")
                            If (suiteMask And 32) <> 0 Then suiteNames.Add("Small Business (Restricted)")
                            If (suiteMask And 64) <> 0 Then suiteNames.Add("Embedded NT")
                            If (suiteMask And 128) <> 0 Then suiteNames.Add("Data Center")
                            ' If no known bit is set, the list is empty and the suite becomes an
                            ' empty string.
                            m_OSProductSuite = String.Join(", ", suiteNames.ToArray())

                        Catch ex As Exception
                            ' A missing or unconvertible suite value empties the suite instead of
                            ' aborting the whole operating system block.
                            m_OSProductSuite = ""
                        End Try

                        Try
                            ' Only codes 1 to 3 are mapped. Any other code leaves m_ProductType as
                            ' it was before this call.
                            Select Case (Convert.ToInt32(objMGMT("ProductType")))
                                Case 1
                                    m_ProductType = "Work Station"
                                Case 2
                                    m_ProductType = "Domain Controller"
                                Case 3
                                    m_ProductType = "Server"
                            End Select

                        Catch ex As Exception
                            m_ProductType = ""
                        End Try

                        ' Joins the major and minor numbers with a dot, so major 3 and minor 0
                        ' give "3.0".
                        m_ServicePack = objMGMT("ServicePackMajorVersion").ToString() + "." + objMGMT("ServicePackMinorVersion").ToString()

                        ' These values are stored unscaled in kilobytes. The properties multiply
                        ' by 1024 to report bytes.
                        m_FreePhysical = objMGMT("FreePhysicalMemory")
                            m_FreeVirtual = objMGMT("FreeVirtualMemory")
                            m_TotalVirtual = objMGMT("TotalVirtualMemorySize")

                    Next
            End Using
            End Using
        Catch e As Exception
                ' An exception anywhere in the operating system block skips the rest of that
                ' instance, so fields assigned after the failing line keep their earlier values.
                WriteMon("Warning", "System information not available (WMI on OperatingSystem), " & e.Message, "", 0, "CasaLink", 0, True, 0, 0)
        End Try

        Try
            'get Computer System information  using WMI
            ObjectSearcherCS = New ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem")
            Dim objMGMT As ManagementObject
            Using ObjectSearcherCS
                Using csResults As ManagementObjectCollection = ObjectSearcherCS.Get()
                    ' The same last-instance-wins rule applies here as for the operating system
                    ' query.
                    For Each objMGMT In csResults

                        m_strManufacturer = objMGMT("manufacturer").ToString
                        m_StrModel = objMGMT("model").ToString
                        m_strSystemType = objMGMT("systemtype").ToString
                        ' The value is already in bytes, which is why Physical_Memory_Total does
                        ' not multiply it.
                        m_TotalPhysical = objMGMT("totalphysicalmemory")

                    Next
            End Using
            End Using
        Catch e As Exception
            WriteMon("Warning", "System information not available (WMI on ComputerSystem), " & e.Message, "", 0, "CasaLink", 0, True, 0, 0)
        End Try

        Try
            'get Processor information  using WMI
            Using ObjectSearcherProc As New ManagementObjectSearcher("SELECT * FROM Win32_Processor")
                Dim objMGMT As ManagementObject
                Using procResults As ManagementObjectCollection = ObjectSearcherProc.Get()
                    ' On a machine with several processor instances, every field ends up holding
                    ' the values of the last one enumerated.
                    For Each objMGMT In procResults
                        m_Processor = objMGMT("Description")
                        m_ClockSpeed = objMGMT("CurrentClockSpeed")
                        ' The numeric Family code is turned into a name. When that name is
                        ' "Other", the free-text OtherFamilyDescription from WMI is used instead.
                        m_Processor_Type = GetProcTypeString(objMGMT("Family"))
                        If m_Processor_Type.Trim.ToLower = "other" Then
                            m_Processor_Type = objMGMT("OtherFamilyDescription")
                        End If

                        m_LoadPercent = objMGMT("LoadPercentage")
                        m_Processor_Version = objMGMT("Version")
                    Next
            End Using
            End Using
        Catch ex As Exception
            ' A failure here leaves the processor fields unchanged but does not undo the operating
            ' system and computer system values already gathered.
            WriteMon("Warning", "System information not available (WMI on Processor), " & ex.Message, "", 0, "CasaLink", 0, True, 0, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an AdapterInfo whose arrays are parallel, with one slot per IP-enabled adapter that
    ''' has a new MAC address. Index i ties each adapter's description, addresses, masks, prefixes,
    ''' gateways and MAC together.
    ''' </summary>
    Public Function GetAdaptersInfo() As AdapterInfo
        'Requires using System.Management DLL
        Dim ObjectSearcher1 As ManagementObjectSearcher
        Dim objMGMT2 As ManagementObject
        Dim myAdapterInfo As New AdapterInfo
        Dim i As Integer
        Dim result As Integer
        Try
            '***get IP and MAC Address info using WMI*****
            i = 0
            result = 0

            ' Only adapters with IP enabled are returned, so disabled or unbound adapters never
            ' reach the arrays.
            ObjectSearcher1 = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = TRUE")
            If Not IsNothing(ObjectSearcher1) Then
                Using ObjectSearcher1
                    Using adapterResults As ManagementObjectCollection = ObjectSearcher1.Get()
                        For Each objMGMT2 In adapterResults
                            If Not IsNothing(objMGMT2) Then
                                Try
                                    ' A negative result means the MAC was not found in the list
                                    ' collected so far. If the lookup throws, result becomes 0,
                                    ' which is treated as "already present", so that adapter is
                                    ' skipped.
                                    result = Array.BinarySearch(myAdapterInfo.MACAddress, (objMGMT2("MACAddress")).ToString())
                                Catch ex As Exception
                                    'the is no mac address and cause an error
                                    result = 0
                                End Try

                                ' Every parallel array is grown to the same upper bound i before
                                ' UpdateAdapter writes slot i, so they stay equal in length.
                                If result < 0 Then
                                    'our MAC address is not in our list yet
                                    ReDim Preserve myAdapterInfo.IPAddresses(i)
                                    ReDim Preserve myAdapterInfo.Description(i)
                                    ReDim Preserve myAdapterInfo.DNSHostName(i)
                                    ReDim Preserve myAdapterInfo.IPEnabled(i)
                                    ReDim Preserve myAdapterInfo.MACAddress(i)
                                    ReDim Preserve myAdapterInfo.SubnetMasks(i)
                                    ReDim Preserve myAdapterInfo.SubnetPrefix(i)
                                    ReDim Preserve myAdapterInfo.DefaultIPGateways(i)

                                    'update the adapter info
                                    UpdateAdapter(i, myAdapterInfo, objMGMT2)
                                    ' i counts the adapters actually added and is also the next
                                    ' free slot.
                                    i = i + 1
                                End If
                            End If

                        Next
                End Using
                End Using
            End If
            ' Count is set only when the whole block succeeds. After an exception the partly
            ' filled AdapterInfo is still returned, without Count being assigned here.
            myAdapterInfo.Count = i
        Catch e As Exception
            ' The adapter failure is reported with the same WriteMon arguments as the system
            ' information warnings.
            WriteMon("Warning", "Network adapter information not available (WMI on NetworkAdapterConfiguration), " + e.Message, "", 0, "CasaLink", 0, True, 0, 0)
        End Try

        Return myAdapterInfo
    End Function

    ''' <summary>
    ''' Fills slot index of every parallel array from one WMI adapter object. The caller must
    ''' already have resized the arrays to include index. The value is passed ByRef, so the writes
    ''' reach the caller's copy even if AdapterInfo is a value type.
    ''' </summary>
    Private Sub UpdateAdapter(ByVal index As Integer, ByRef myAdapterInfo As AdapterInfo, ByRef objMgmt As ManagementObject)
        'updates a single object within the AdapterInfo Array.
        myAdapterInfo.IPAddresses(index) = CType(objMgmt("IPAddress"), Array)
        ' Removes the "Packet Scheduler Miniport" text from the adapter description, leaving the
        ' rest unchanged.
        myAdapterInfo.Description(index) = objMgmt("Description").ToString.Replace("Packet Scheduler Miniport", "")
        myAdapterInfo.DNSHostName(index) = objMgmt("DNSHostName").ToString()
        myAdapterInfo.IPEnabled(index) = objMgmt("IPEnabled")
        myAdapterInfo.SubnetMasks(index) = CType(objMgmt("IPSubnet"), Array)
        Dim i As Integer = 0
        Dim ipaddress As String
        ' Sized from the subnet mask array, so each prefix lines up with the mask at the same
        ' position. For example, two masks give a two-element prefix array.
        Dim prefix(UBound(myAdapterInfo.SubnetMasks(index))) As Integer
        For Each ipaddress In myAdapterInfo.SubnetMasks(index)
            ' Each mask string is converted by NetMask2IPPrefix, and the result is stored at the
            ' mask's own position.
            prefix(i) = NetMask2IPPrefix(ipaddress)
            i = i + 1
        Next
        myAdapterInfo.SubnetPrefix(index) = prefix

        ' The MAC is stored last, as the string that GetAdaptersInfo searches against for later
        ' adapters.
        myAdapterInfo.MACAddress(index) = objMgmt("MACAddress").ToString()
        myAdapterInfo.DefaultIPGateways(index) = CType(objMgmt("DefaultIPGateway"), Array)
    End Sub
    Public ReadOnly Property Processor As String
        Get
            Return m_Processor
        End Get
    End Property
    Public ReadOnly Property CPUSpeed As UInt32
        Get
            Return m_ClockSpeed
        End Get
    End Property

    Public ReadOnly Property Processor_Type As String
        Get
            Return m_Processor_Type
        End Get
    End Property

    ''' <summary>
    ''' Narrows the unsigned load value to Short. Percentages from 0 to 100 fit without change.
    ''' </summary>
    Public ReadOnly Property Load_Percent As Short
        Get
            Return Convert.ToInt16(m_LoadPercent)
        End Get
    End Property
    Public ReadOnly Property Processor_Version As String
        Get
            Return m_Processor_Version
        End Get
    End Property

    ''' <summary>
    ''' Converts kilobytes to bytes. For example, 2048 KB becomes 2,097,152.
    ''' </summary>
    Public ReadOnly Property Physical_Memory_Free As Long
        Get
            Return Convert.ToInt64(m_FreePhysical) * 1024
        End Get
    End Property

    Public ReadOnly Property Virtual_Memory_Free As Long
        Get
            Return Convert.ToInt64(m_FreeVirtual) * 1024
        End Get
    End Property

    ''' <summary>
    ''' No scaling is applied, because this field already holds bytes.
    ''' </summary>
    Public ReadOnly Property Physical_Memory_Total As Long
        Get
            Return Convert.ToInt64(m_TotalPhysical)
        End Get
    End Property

    ''' <summary>
    ''' Converts kilobytes to bytes, in the same way as the free memory properties.
    ''' </summary>
    Public ReadOnly Property Virtual_Memory_Total As Long
        Get
            Return Convert.ToInt64(m_TotalVirtual) * 1024
        End Get
    End Property
    Public ReadOnly Property Process_Count As Integer
        Get
            Return Convert.ToInt32(m_NumProcesses)
        End Get
    End Property
    Public ReadOnly Property Active_Users_Count As Integer
        Get
            Return Convert.ToInt32(m_NumUsers)
        End Get
    End Property
    Public ReadOnly Property OS_Product_Suite As String
        Get
            Return m_OSProductSuite
        End Get
    End Property
    Public ReadOnly Property OS_Product_Type As String
        Get
            Return m_ProductType
        End Get
    End Property
    Public ReadOnly Property OS_Service_Pack As String
        Get
            Return m_ServicePack
        End Get
    End Property
    Public ReadOnly Property ComputerName As String
        Get
            Return m_strComputerName
        End Get
    End Property
    Public ReadOnly Property Manufacturer As String
        Get
            Return m_strManufacturer
        End Get
    End Property
    Public ReadOnly Property Model As String
        Get
            Return m_StrModel
        End Get
    End Property
    Public ReadOnly Property OsName As String
        Get
            Return m_strOSName
        End Get
    End Property
    Public ReadOnly Property OSVersion As String
        Get
            Return m_strOSVersion
        End Get
    End Property
    Public ReadOnly Property SystemType As String
        Get
            Return m_strSystemType

        End Get
    End Property

    Public ReadOnly Property WindowsDirectory As String
        Get
            Return m_strWindowsDir
        End Get
    End Property


    ''' <summary>
    ''' Maps a numeric processor family code to a readable name. For example, 178 gives "Pentium®
    ''' 4".
    ''' </summary>
    Private Function GetProcTypeString(ByVal ptype As UInt16) As String
        Dim ProcType As Integer = 0
        ProcType = Convert.ToInt32(ptype)
        Dim strReturn As String = ""
        Select Case ProcType
            Case 1
                ' Returning "Other" makes GetSystemInfo replace this name with the
                ' OtherFamilyDescription text.
                strReturn = "Other"

            Case 2
                strReturn = "Unknown"

            Case 3
                strReturn = "8086"

            Case 4
                strReturn = "80286"

            Case 5
                strReturn = "80386"

            Case 6
                strReturn = "80486"

            Case 7
                strReturn = "8087"

            Case 8
                strReturn = "80287"

            Case 9
                strReturn = "80387"

            Case 10
                strReturn = "80487"

            Case 11
                strReturn = "Pentium® brand"

            Case 12
                strReturn = "Pentium® Pro"

            Case 13
                strReturn = "Pentium® II"

            Case 14
                strReturn = "Pentium® processor with MMX technology"

            Case 15
                strReturn = "Celeron™"

            Case 16
                strReturn = "Pentium® II Xeon"

            Case 17
                strReturn = "Pentium® III"

            Case 18
                strReturn = "M1 Family"

            Case 19
                strReturn = "M2 Family"

            Case 24
                strReturn = "K5 Family"

            Case 25
                strReturn = "K6 Family"

            Case 26
                strReturn = "K6-2"

            Case 27
                strReturn = "K6-3"

            Case 28
                strReturn = "AMD Athlon™ Processor Family"

            Case 29
                strReturn = "AMD® Duron™ Processor"

            Case 30
                strReturn = "AMD2900 Family"

            Case 31
                strReturn = "K6-2+"

            Case 32
                strReturn = "Power PC Family"

            Case 33
                strReturn = "Power PC 601"

            Case 34
                strReturn = "Power PC 603"

            Case 35
                strReturn = "Power PC 603+"

            Case 36
                strReturn = "Power PC 604"

            Case 37
                strReturn = "Power PC 620"

            Case 38
                strReturn = "Power PC X704"

            Case 39
                strReturn = "Power PC 750"

            Case 48
                strReturn = "Alpha Family"

            Case 49
                strReturn = "Alpha 21064"

            Case 50
                strReturn = "Alpha 21066"

            Case 51
                strReturn = "Alpha 21164"

            Case 52
                strReturn = "Alpha 21164PC"

            Case 53
                strReturn = "Alpha 21164a"

            Case 54
                strReturn = "Alpha 21264"

            Case 55
                strReturn = "Alpha 21364"

            Case 64
                strReturn = "MIPS Family"

            Case 65
                strReturn = "MIPS R4000"

            Case 66
                strReturn = "MIPS R4200"

            Case 67
                strReturn = "MIPS R4400"

            Case 68
                strReturn = "MIPS R4600"

            Case 69
                strReturn = "MIPS R10000"

            Case 80
                strReturn = "SPARC Family"

            Case 81
                strReturn = "SuperSPARC"

            Case 82
                strReturn = "microSPARC II"

            Case 83
                strReturn = "microSPARC IIep"

            Case 84
                strReturn = "UltraSPARC"

            Case 85
                strReturn = "UltraSPARC II"

            Case 86
                strReturn = "UltraSPARC IIi"

            Case 87
                strReturn = "UltraSPARC III"

            Case 88
                strReturn = "UltraSPARC IIIi"

            Case 96
                strReturn = "68040"

            Case 97
                strReturn = "68xxx Family"

            Case 98
                strReturn = "68000"

            Case 99
                strReturn = "68010"

            Case 100
                strReturn = "68020"

            Case 101
                strReturn = "68030"

            Case 112
                strReturn = "Hobbit Family"

            Case 120
                strReturn = "Crusoe™ TM5000 Family"

            Case 121
                strReturn = "Crusoe™ TM3000 Family"

            Case 128
                strReturn = "Weitek"

            Case 130
                strReturn = "Itanium™ Processor"

            Case 144
                strReturn = "PA-RISC Family"

            Case 145
                strReturn = "PA-RISC 8500"

            Case 146
                strReturn = "PA-RISC 8000"

            Case 147
                strReturn = "PA-RISC 7300LC"

            Case 148
                strReturn = "PA-RISC 7200"

            Case 149
                strReturn = "PA-RISC 7100LC"

            Case 150
                strReturn = "PA-RISC 7100"

            Case 160
                strReturn = "V30 Family"

            Case 176
                strReturn = "Pentium® III Xeon™"

            Case 177
                strReturn = "Pentium® III Processor with Intel® SpeedStep™ Technology"

            Case 178
                strReturn = "Pentium® 4"

            Case 179
                strReturn = "Intel® Xeon™"

            Case 180
                strReturn = "AS400 Family"

            Case 181
                strReturn = "Intel® Xeon™ processor MP"

            Case 182
                strReturn = "AMD AthlonXP™ Family"

            Case 183
                strReturn = "AMD AthlonMP™ Family"

            Case 184
                strReturn = "Intel® Itanium® 2"

            Case 185
                strReturn = "AMD Opteron™ Family"

            Case 190
                strReturn = "K7"

            Case 200
                strReturn = "IBM390 Family"

            Case 201
                strReturn = "G4"

            Case 202
                strReturn = "G5"

            Case 250
                strReturn = "i860"

            Case 251
                strReturn = "i960"

            Case 260
                strReturn = "SH-3"

            Case 261
                strReturn = "SH-4"

            Case 280
                strReturn = "ARM"

            Case 281
                strReturn = "StrongARM"

            Case 300
                strReturn = "6x86"

            Case 301
                strReturn = "MediaGX"

            Case 302
                strReturn = "MII"

            Case 320
                strReturn = "WinChip"

            Case 350
                strReturn = "DSP"

            Case 500
                strReturn = "Video Processor"
            ' Codes with no case above, such as 20, give "Unknown", which is the same text as code
            ' 2.
            Case Else
                strReturn = "Unknown"
        End Select
        Return strReturn
    End Function

End Class

''' <summary>
''' A page builder that answers file-tree postbacks with an HTML list of one directory's visible
''' subfolders and files. All other postbacks are handed to the base class.
''' </summary>
Friend Class filesPageBuilder
    Inherits clsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Data is parsed as a URL query string. A non-empty dir value selects the directory listing;
    ''' otherwise the base implementation's result is returned unchanged.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        ' if a post back is passed in , then any html to replace the page is sent back
        Dim qs As Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)

        If qs("dir") <> "" Then
            Dim html As New Text.StringBuilder
            Dim ext As String = "*.*"
            Dim dir As String = System.Web.HttpUtility.UrlDecode(qs("dir"))
            ' Without an ext value, every file is listed with "*.*". A value such as "*.jpg,*.png"
            ' is split on commas, and each pattern is searched in turn.
            If qs("ext") <> "" Then ext = System.Web.HttpUtility.UrlDecode(qs("ext"))
            Dim di As DirectoryInfo = Nothing
            Dim sext As String
            Try

                ' The decoded dir is passed through FixPath before it is opened. The untouched dir
                ' string is still used to build the rel paths sent back.
                di = New DirectoryInfo(FixPath(dir))

                html.Append("<ul class=""jqueryFileTree"" style=""display: none;"">" & vbLf)
                For Each dil As DirectoryInfo In di.GetDirectories()
                    ' Hidden and system folders are left out of the listing.
                    If ((dil.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Or (dil.Attributes And FileAttributes.System) = FileAttributes.System) Then
                        Continue For
                    End If
                    ' The rel value is dir plus the folder name plus "/". The client therefore has
                    ' to send dir with a trailing separator for the joined paths to be valid, and
                    ' the trailing slash here keeps that true when a subfolder is expanded.
                    html.Append(vbTab & "<li class=""directory collapsed"">" & "<a href=""#"" rel=""" & System.Web.HttpUtility.HtmlEncode(dir & dil.Name & "/") & """>" & System.Web.HttpUtility.HtmlEncode(dil.Name) & "</a></li>" & vbLf)
                Next
            Catch ex As Exception
                ' Any failure while opening or enumerating the directory clears di, so no files
                ' are listed afterwards.
                di = Nothing
            End Try

            If di IsNot Nothing Then
                ' Each pattern runs a separate GetFiles call. A file matching two patterns is
                ' therefore listed twice.
                For Each sext In Split(ext, ",")
                    For Each dil As FileInfo In di.GetFiles(sext)
                        If ((dil.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Or (dil.Attributes And FileAttributes.System) = FileAttributes.System) Then
                            Continue For
                        End If
                        Dim shortext As String = ""
                        ' Builds the file's CSS class from its extension. For example, ".TXT"
                        ' becomes "txt", then "*txt", giving class "ext_*txt". A file with no
                        ' extension gets a bare "ext_".
                        If dil.Extension.Length > 1 Then
                            shortext = dil.Extension.Substring(1).ToLower
                            If shortext.StartsWith("*") = False Then shortext = "*" & shortext
                        End If
                        Dim direc As String = dir
                        ' Both the rel path and the visible name are HTML-encoded, so quotes or
                        ' angle brackets in file names cannot break the markup.
                        html.Append(vbTab & "<li class=""file ext_" & System.Web.HttpUtility.HtmlEncode(shortext) & """><a href=""#"" rel=""" & System.Web.HttpUtility.HtmlEncode(direc & dil.Name) & """>" & System.Web.HttpUtility.HtmlEncode(dil.Name) & "</a></li>" & vbLf)
                    Next
                Next
            End If

            ' The closing tag is appended whether or not the directory could be read.
            html.Append("</ul>" & vbCrLf)

            postBackProc = html.ToString
        Else
            ' Postbacks without a dir value fall through to the base class, which decides what
            ' HTML, if any, to return.
            postBackProc = MyBase.postBackProc(state, Data)
        End If
    End Function

End Class
End Namespace
