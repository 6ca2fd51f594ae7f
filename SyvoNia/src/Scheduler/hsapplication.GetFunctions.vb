' Implements the query-side members of IHSApplication and IHsController: energy calculators and
' graph data, FTP transfers, device and event lookups, INI configuration reads, the host IP
' address, speech status and web page headers. Most methods are thin wrappers that hand their
' arguments to module-level globals or helpers. Device and energy objects are read from keyed
' collections under the key "K" followed by the reference number. Lookup exceptions are turned
' into sentinel results such as -1, 0, Nothing or "". FTP and FTPLastError share gFTPError, so
' FTPLastError reports the outcome of the most recent FTP call.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Permissions
Imports System.Web
Imports HomeSeer.Web.Internals.ExtensionMethods
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports SyvoNia
Imports Scheduler.Classes
Imports HSCF
Imports HSCF.Communication
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.Scs.Communication.Messages
Imports HSCF.Communication.Scs.Server
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Logging
#End Region

Namespace Scheduler
Partial Public Class hsapplication : Inherits ScsService
    Implements IHsController
    Implements IHSApplication


#Region "Energy"

    ''' <summary>
    ''' Looks up the device's Energy object under "K" plus the reference (dvRef 42 gives key "K42"),
    ''' treating any exception from the lookup as "not found". A missing object yields a readable
    ''' error string naming the device. Otherwise the caller gets whatever AddCalculator returns,
    ''' with True passed as its fourth argument.
    ''' </summary>
    Public Function Energy_AddCalculatorEvenDay(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String Implements IHsController.Energy_AddCalculatorEvenDay, IHSApplication.Energy_AddCalculatorEvenDay
        Dim E As EnergyMod.Energy = Nothing
        Try
            E = EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            E = Nothing
        End Try
        If E Is Nothing Then
            Return "Error, there is no energy object associated with device " & DeviceName(dvRef)
        End If
        Return E.AddCalculator(Name, Range, StartBack, True)
    End Function

    ''' <summary>
    ''' Returns -1 when the device has no energy object, so callers can tell that case apart from a
    ''' device that has zero calculators.
    ''' </summary>
    Public Function Energy_CalcCount(ByVal dvRef As Integer) As Integer Implements IHSApplication.Energy_CalcCount, IHsController.Energy_CalcCount
        Dim E As EnergyMod.Energy = Nothing
        Try
            E = EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            E = Nothing
        End Try
        If E Is Nothing Then
            Return -1
        End If
        Return E.CalcCount
    End Function

    ''' <summary>
    ''' Returns Nothing both when the device has no energy object and when GetCalc finds no
    ''' calculator with that name. Otherwise it returns the calculator's ECD data.
    ''' </summary>
    Public Function Energy_GetCalcByName(ByVal dvRef As Integer, ByVal Name As String) As HomeSeerAPI.EnergyAPIModule.EnergyCalcData Implements IHSApplication.Energy_GetCalcByName
        Dim E As EnergyMod.Energy = Nothing
        Try
            E = EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            E = Nothing
        End Try
        If E Is Nothing Then
            Return Nothing
        End If
        Dim EC As EnergyMod.EnergyCalc = Nothing
        EC = E.GetCalc(Name)
        If EC Is Nothing Then Return Nothing
        Return EC.ECD
    End Function

    ''' <summary>
    ''' Same lookup as the by-name variant, but selects the calculator by position. How an
    ''' out-of-range index is handled is up to GetCalc; a Nothing from it is passed back as Nothing.
    ''' </summary>
    Public Function Energy_GetCalcByIndex(ByVal dvRef As Integer, ByVal Index As Integer) As HomeSeerAPI.EnergyAPIModule.EnergyCalcData Implements IHSApplication.Energy_GetCalcByIndex
        Dim E As EnergyMod.Energy = Nothing
        Try
            E = EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            E = Nothing
        End Try
        If E Is Nothing Then
            Return Nothing
        End If
        Dim EC As EnergyMod.EnergyCalc = Nothing
        EC = E.GetCalc(Index)
        If EC Is Nothing Then Return Nothing
        Return EC.ECD
    End Function

    Public Function Energy_SaveGraphData(ByVal Data As HomeSeerAPI.EnergyAPIModule.EnergyGraphData) As Integer Implements IHSApplication.Energy_SaveGraphData
        Return HSDBEnergy.SaveGraphData(Data)
    End Function

    Public Function Energy_GetGraphData(ByVal ID As Integer) As HomeSeerAPI.EnergyAPIModule.EnergyGraphData Implements IHSApplication.Energy_GetGraphData
        Return HSDBEnergy.GetGraphData(ID)
    End Function

    ''' <summary>
    ''' Passes False to GetGraphIDs; the result maps graph IDs to their text entries.
    ''' </summary>
    Public Function Energy_GetGraphDataIDs() As SortedList(Of Integer, String) Implements IHsController.Energy_GetGraphDataIDs, IHSApplication.Energy_GetGraphDataIDs
        Return HSDBEnergy.GetGraphIDs(False)
    End Function

    Public Function Energy_GetEnergyRefs(ByVal GetParentRefs As Boolean) As SortedList(Of Integer, String) Implements IHsController.Energy_GetEnergyRefs, IHSApplication.Energy_GetEnergyRefs
        Return HSDBEnergy.GetEnergyRefs(GetParentRefs)
    End Function

    ''' <summary>
    ''' Rendering is delegated to the energy web page with the arguments unchanged, so the image
    ''' format and size rules are those of WebUIEnergyPage.GetGraph.
    ''' </summary>
    Public Function Energy_GetGraph(ByVal id As Integer, ByVal dvRefs As String, ByVal width As Integer, ByVal height As Integer, ByVal format As String) As System.Drawing.Image Implements IHsController.Energy_GetGraph, IHSApplication.Energy_GetGraph
        Return WebUIEnergyPage.GetGraph(id, dvRefs, width, height, format)
    End Function

#End Region

    ''' <summary>
    ''' Runs the transfer through FTPFile and reduces its text result to either "" (success) or the
    ''' error text. Every path also sets gFTPError, which FTPLastError reads back afterwards.
    ''' </summary>
    Public Function FTP(ByVal host As String, ByVal username As String, ByVal password As String, _
                        ByVal command As String, ByVal Path As String, ByVal local_file As String, ByVal remote_file As String) As String Implements IHSApplication.FTP
        Dim RV As String = ""
        RV = FTPFile(host, username, password, command, Path, local_file, remote_file)
        ' A Nothing result from FTPFile is treated as success, and any previous error is cleared.
        If RV Is Nothing Then
            gFTPError = ""
            Return ""
        End If
        ' The test is a case-insensitive substring match. "Error: login failed" is stored and
        ' returned, while a result without that word, e.g. "226 Transfer complete", falls through
        ' to the success path.
        If InStr(RV.ToLower, "error") > 0 Then
            gFTPError = RV
            Return RV
        End If

        gFTPError = ""
        ' On success the helper's text is discarded and the caller receives an empty string.
        FTP = ""
    End Function

    Public Function FTPLastError() As String Implements IHSApplication.FTPLastError
        FTPLastError = gFTPError
    End Function

    Public Function GetAppPath() As String Implements IHSApplication.GetAppPath
        GetAppPath = FixPath(gExePath)
    End Function

    Public Function GetComPortCount(ByVal port As Integer) As Integer Implements IHSApplication.GetComPortCount
        Return gclsComPorts.GetComPortCount(port)
    End Function

    Public Function GetComPortData(ByVal port As Integer) As Object Implements IHSApplication.GetComPortData
        Return gclsComPorts.GetComPortData(port)
    End Function

    ''' <summary>
    ''' The cast to DeviceClass sits inside the Try, so a failed lookup and a failed cast both
    ''' return Nothing.
    ''' </summary>
    Public Function GetDeviceByRef(ByVal ref As Integer) As Object Implements IHSApplication.GetDeviceByRef
        Try
            Return CType(DeviceListSync.Item("K" & ref.ToString), DeviceClass)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 in each "no parent" case: a reference below 1 (e.g. 0 or -5, rejected before any
    ''' lookup), a reference with no device, a failing HSGetParent call, or a device without a
    ''' parent. Otherwise it returns the parent's HSRef.
    ''' </summary>
    Public Function GetDeviceParentRefByRef(ByVal ref As Integer) As Integer Implements IHSApplication.GetDeviceParentRefByRef
        If ref < 1 Then Return 0
        Dim dv As DeviceClass = Nothing

        dv = Nothing
        Try
            dv = DeviceListSync.Item("K" & ref.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return 0

        Dim pdv As DeviceClass = Nothing
        Try
            pdv = dv.HSGetParent
        Catch ex As Exception
            pdv = Nothing
        End Try
        If pdv Is Nothing Then Return 0
        Return pdv.HSRef
    End Function

    ''' <summary>
    ''' Resolves the device by name and returns its HSAddress. Both "no such device" and a lookup
    ''' exception give "".
    ''' </summary>
    Public Function GetDeviceCode(ByVal Name As String) As String Implements IHSApplication.GetDeviceCode
        Dim dv As DeviceClass = Nothing
        Try
            dv = GetDeviceRefUsingName(Name)
            If dv Is Nothing Then
                Return ""
            End If
            Return dv.HSAddress
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Both enumerator methods go through DV_Request; the plain one passes an empty user string,
    ''' and the user variant passes the given user name.
    ''' </summary>
    Public Function GetDeviceEnumerator() As Object Implements IHSApplication.GetDeviceEnumerator
        Return DV_Request(DeviceList_Request.Get_Enumerator, "")
    End Function

    Public Function GetDeviceEnumeratorUser(ByVal user As String) As Object Implements IHSApplication.GetDeviceEnumeratorUser
        Return DV_Request(DeviceList_Request.Get_Enumerator_User, user)
    End Function

    ''' <summary>
    ''' Searches for the first free code made of a letter followed by a number from 1 to 999. It
    ''' first tries Q through Z, then one more pass from A through Z, and returns the first code for
    ''' which DeviceExistsCode is below 1. For example, if Q1 to Q3 exist, it returns Q4.
    ''' </summary>
    Public Function GetNextVirtualCode() As String Implements IHSApplication.GetNextVirtualCode
        ' The ASCII range 81 to 90 covers Q to Z; the outer While stops once the letter goes past
        ' Z.
        Dim asciiVal As Integer = 81 '' Q
        Dim C As Integer = 1
        Dim sCode As String = ""
        Dim bGoneUp As Boolean = False

        Try
            Do
                While (asciiVal <= 90)
                    C = 1
                    Do While (C <= 999)
                        sCode = Chr(asciiVal) & C.ToString
                        If DeviceExistsCode(sCode) < 1 Then Return sCode

                        C += 1

                    Loop

                    asciiVal += 1
                End While

                ' bGoneUp allows the restart at A exactly once. Without it, the outer Do would
                ' loop forever whenever every code was taken.
                If bGoneUp Then
                    Exit Do
                End If

                bGoneUp = True
                asciiVal = 65 '' A
            Loop
        Catch ex As Exception
            ' "ERROR" means an exception occurred during the search, while "EMPTY" means both
            ' passes found no free code.
            Return "ERROR"
        End Try

        Return "EMPTY"
    End Function

    ''' <summary>
    ''' Resolves the device by address and returns its HSRef, or -1 when no device matches or the
    ''' lookup throws.
    ''' </summary>
    Public Function GetDeviceRef(ByVal sAddress As String) As Integer Implements IHSApplication.GetDeviceRef
        Dim dv As DeviceClass = Nothing

        Try
            dv = GetDeviceByAddress(sAddress)
            If dv Is Nothing Then
                Return -1
            End If
            Return dv.HSRef

        Catch ex As Exception
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Name-based counterpart of GetDeviceRef, with the same -1 result for "not found" and for
    ''' exceptions.
    ''' </summary>
    Public Function GetDeviceRefByName(ByVal device_name As String) As Integer Implements IHSApplication.GetDeviceRefByName
        Dim dv As DeviceClass = Nothing

        Try
            dv = GetDeviceRefUsingName(device_name)
            If dv Is Nothing Then
                Return -1
            End If
            Return dv.HSRef

        Catch ex As Exception
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Returns the event's evRef, or -1 when EventManager.GetEvent finds nothing by that name. If
    ''' an exception is logged, control reaches End Function without a Return, so the Integer
    ''' default 0 is returned.
    ''' </summary>
    Public Function GetEventRefByName(ByVal event_name As String) As Integer Implements IHSApplication.GetEventRefByName, IHsController.GetEventRefByName
        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(event_name)
            If ev Is Nothing Then
                ev = EventManager.GetEvent(event_name)
                If ev Is Nothing Then
                    Return -1
                End If
                Return ev.evRef
            End If
            Return ev.evRef

        Catch ex As Exception
            WriteMon("Error", "GetEventRefByName error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Function

    ''' <summary>
    ''' A Nothing name returns -1 at once, and a Nothing group is treated as "". When the
    ''' name-and-group lookup fails and the group is blank after trimming, it retries by name alone.
    ''' For example, ("Lights On", "  ") falls back to a name-only search, while a non-blank group
    ''' with no match returns -1. A logged exception returns the Integer default 0.
    ''' </summary>
    Public Function GetEventRefByNameAndGroup(ByVal event_name As String, ByVal event_group As String) As Integer Implements IHSApplication.GetEventRefByNameAndGroup, IHsController.GetEventRefByNameAndGroup
        Dim ev As EventClass = Nothing

        If event_name Is Nothing Then Return -1
        If event_group Is Nothing Then event_group = ""

        Try
            ev = EventManager.GetEvent(event_name, event_group)
            If ev Is Nothing Then
                If String.IsNullOrEmpty(event_group.Trim) Then
                    ev = EventManager.GetEvent(event_name)
                    If ev Is Nothing Then
                        Return -1
                    End If
                    Return ev.evRef
                End If
                Return -1
            End If
            Return ev.evRef

        Catch ex As Exception
            WriteMon("Error", "GetEventRefByName error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Function

    ''' <summary>
    ''' Builds the path under gExePath\Config\ and resolves both it and the base folder with
    ''' GetFullPath. It returns Nothing when the resolved file path does not begin with the base
    ''' folder, e.g. "..\other.ini", or when GetFullPath throws on a malformed name. On acceptance
    ''' it returns the unresolved concatenated path.
    ''' </summary>
    Private Function ConfigFilePath(ByVal FileName As String) As String
        Dim filePath As String = gExePath & "\Config\" & FileName
        Try
            Dim baseDir As String = System.IO.Path.GetFullPath(gExePath & "\Config\")
            Dim fullPath As String = System.IO.Path.GetFullPath(filePath)
            If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        Return filePath
    End Function

    ''' <summary>
    ''' Returns Nothing when ConfigFilePath rejects the name. Otherwise it returns
    ''' CiniFile.GetSection's array for the section.
    ''' </summary>
    Public Function GetINISectionEx(ByVal section As String, ByVal FileName As String) As String() Implements IHSApplication.GetINISectionEx
        Dim filePath As String = ConfigFilePath(FileName)
        If filePath Is Nothing Then Return Nothing
        Dim cini As CiniFile = New CiniFile
        cini.INIFile = filePath
        Return cini.GetSection(section)
    End Function

    ''' <summary>
    ''' Joins the section's lines with Chr(0), so {"a=1","b=2"} becomes "a=1" &amp; Chr(0) &amp;
    ''' "b=2". A rejected file name, a Nothing section or an empty section all give "".
    ''' </summary>
    Public Function GetINISection(ByVal section As String, ByVal FileName As String) As String Implements IHSApplication.GetINISection
        Dim filePath As String = ConfigFilePath(FileName)
        If filePath Is Nothing Then Return ""
        Dim cini As CiniFile = New CiniFile
        cini.INIFile = filePath

        Dim s() As String = Nothing
        s = cini.GetSection(section)
        If s Is Nothing Then Return ""
        If s.Length < 1 Then Return ""
        GetINISection = Strings.Join(s, Chr(0))
    End Function

    ''' <summary>
    ''' Delegates to GetSettingWithFile with an empty first argument. FileName is passed on as
    ''' given, and is "" when omitted.
    ''' </summary>
    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, _
                                  Optional ByVal FileName As String = "") As String Implements IHSApplication.GetINISetting, IHsController.GetINISetting
        Dim s As String
        s = GetSettingWithFile("", section, key, default_val, FileName)
        GetINISetting = s
    End Function

    Public Function GetInstanceList() As String Implements IHSApplication.GetInstanceList
        Return gSpeech.GetInstanceList
    End Function

    Public Function GetIPAddress() As String Implements IHSApplication.GetIPAddress

        ' When bound to IPAddress.Any there is no single configured address. The host's DNS entry
        ' is resolved instead, and its InterNetwork (IPv4) address is chosen through GetIPv4_6. A
        ' DNS failure returns "".
        If gBindIP.Equals(IPAddress.Any) Then
            Dim hostEntry As IPHostEntry

            ' Get host related information.
            Try
                hostEntry = Dns.GetHostEntry(Dns.GetHostName)
            Catch ex As Exception
                Return ""
            End Try

            Return GetIPv4_6(hostEntry, AddressFamily.InterNetwork).ToString
        End If

        ' With a specific bind address configured, that address is reported as-is.
        Return gBindIP.ToString
    End Function

    Public Function GetLastRemoteIP() As String Implements IHSApplication.GetLastRemoteIP
        GetLastRemoteIP = gLastLoggedInRemoteIP
    End Function

    Public Function GetLastEvent() As String Implements IHSApplication.GetLastEvent
        On Error Resume Next

        Return gLastEventTriggered
    End Function

    Public Function GetListenStatus(Optional ByVal host As String = "") As Boolean Implements IHSApplication.GetListenStatus
        Return gSpeech.GetListenStatus(host)
    End Function

    Public Function GetMuteStatus(Optional ByVal host As String = "") As Boolean Implements IHSApplication.GetMuteStatus
        Return gSpeech.GetMuteStatus(host)
    End Function

    Public Function GetOSVersion() As String Implements IHSApplication.GetOSVersion
        GetOSVersion = Environment.OSVersion.Version.ToString()
    End Function

    Public Function GetOSType() As eOSType Implements IHSApplication.GetOSType
        ' The OS type is a constant; this implementation reports Windows in every case.
        Return eOSType.Windows
    End Function

    Public Function GetPageFooter(Optional ByVal NoEndTags As Boolean = False) As String Implements IHSApplication.GetPageFooter
        ' Passes an empty string as PageFooter's second argument, so only NoEndTags varies between
        ' callers.
        Return PageFooter(NoEndTags, "")
    End Function

    ''' <summary>
    ''' Builds the title bar for the current user, whose name is trimmed and lower-cased, forwarding
    ''' the content flags to AddTitleBar. With HeadContentOnly the jQuery includes and common script
    ''' are appended. The menu bar is added only when nav links are not excluded and HeadContentOnly
    ''' is False. For example, HeadContentOnly=True yields includes but no menu.
    ''' </summary>
    Public Function GetPageHeader(ByVal pageName As String, ByVal title As String, ByVal extra_meta As String,
         ByVal HSOnload As String, ByVal ExcludeNavLinks As Boolean, ByVal NoHeader As Boolean,
        Optional ByVal HeadContentOnly As Boolean = False, Optional ByVal BodyContentOnly As Boolean = False,
        Optional ByVal BodyOnLoadOnly As Boolean = False) As String Implements IHSApplication.GetPageHeader

        Dim s As String = SyvoNia.Web_Server.confPage.AddTitleBar(title, gCurrentUserObj.username.Trim.ToLower, True, extra_meta, NoHeader, HeadContentOnly, BodyContentOnly, BodyOnLoadOnly)

        If HeadContentOnly = True Then
            s &= SyvoNia.Web_Server.confPage.AddJqIncludes()
            s &= clsJQuery.AddCommonJavaScript()
        End If

        If ExcludeNavLinks = False And HeadContentOnly = False Then
            s &= SyvoNia.Web_Server.confPage.AddMenuBar()
        End If
        Return s
    End Function

    ''' <summary>
    ''' Produces a complete page opening. The head holds confPage.headers, the jQuery includes and
    ''' the common script whatever the flags are. The body starts with the title bar, and the menu
    ''' bar is added under the same rule as GetPageHeader. The returned string leaves body and html
    ''' open for the caller to close.
    ''' </summary>
    Public Function GetPageHeaderRaw(ByVal pageName As String, ByVal title As String, ByVal extra_meta As String,
         ByVal HSOnload As String, ByVal ExcludeNavLinks As Boolean, ByVal NoHeader As Boolean,
        Optional ByVal HeadContentOnly As Boolean = False, Optional ByVal BodyContentOnly As Boolean = False,
      Optional ByVal BodyOnLoadOnly As Boolean = False) As String Implements IHSApplication.GetPageHeaderRaw

        Dim s As String = SyvoNia.Web_Server.confPage.AddTitleBar(title, gCurrentUserObj.username.Trim.ToLower, True, extra_meta, NoHeader, HeadContentOnly, BodyContentOnly, BodyOnLoadOnly)
        Dim str As String = "<html><head>" & SyvoNia.Web_Server.confPage.headers.ToString

        str &= SyvoNia.Web_Server.confPage.AddJqIncludes()
        str &= clsJQuery.AddCommonJavaScript()

        str &= "</head>"

        str &= "<body>" & s

        If ExcludeNavLinks = False And HeadContentOnly = False Then
            str &= SyvoNia.Web_Server.confPage.AddMenuBar()
        End If

        Return str

    End Function

    ''' <summary>
    ''' Forwards to the speech object; the default empty host is passed through unchanged.
    ''' </summary>
    Public Function GetPauseStatus(Optional ByVal host As String = "") As Integer Implements IHSApplication.GetPauseStatus
        Return gSpeech.GetPauseStatus(host)
    End Function

End Class
End Namespace
