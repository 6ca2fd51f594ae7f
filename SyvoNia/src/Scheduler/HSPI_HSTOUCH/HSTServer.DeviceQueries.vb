' Answers device queries from connected clients by turning the host's device list and its CAPI
' status and control data into delimited text replies. Each handler takes a Command_Data and
' either parses a device reference from parms or enumerates the devices visible to the sending
' user. It builds fields separated by Chr(3), and separates records with Chr(6), Chr(4) or Chr(7)
' depending on the query. It then sends "id|payload" followed by Chr(2) through the sender. Unless
' gHSTouchShowAllDevices is set, the full device list and the full status list leave out devices
' flagged HIDDEN or SHOW_VALUES. EnergyGetTotalValueForRoot is a separate helper that sums the
' values of a root's associated energy devices.
Option Strict Off
Option Explicit On

Imports System.Web
Imports Scheduler.Classes
Imports System.Text
Imports HomeSeerAPI

Namespace Scheduler.HSPI_HSTOUCH
    Partial Public Class HSTServer

        'Get the current energy total for a group (or root device) from its child energy devices.
        Private Function EnergyGetTotalValueForRoot(ByVal dvroot As DeviceClass, ByVal api As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy) As Double

            ' Running sum of the values of matching child devices. It stays 0 when no child
            ' matches.
            Dim s As Double = 0
            Dim t As Double

            ' A missing root, or a root with no associated device array, yields 0 rather than an
            ' error.
            If dvroot Is Nothing Then Return 0
            If dvroot.AssociatedDevices(Nothing) Is Nothing Then Return 0

            ' Each associated reference is resolved locally. References that do not resolve to a
            ' device are skipped silently.
            For i As Integer = 0 To dvroot.AssociatedDevices(Nothing).Length - 1
                Dim dvEnergy As DeviceClass = GetDeviceByRefLocal(dvroot.AssociatedDevices(Nothing)(i))
                If Not dvEnergy Is Nothing Then
                    ' Only children whose Device_Type equals the requested energy type are summed.
                    ' Children of any other type under the same root are ignored.
                    If dvEnergy.DeviceType_Get(Nothing).Device_Type = api Then
                        s = s + SyvoNia.Global_Vars2.hsiface.DeviceValueEx(dvEnergy.Ref(Nothing))
                    End If
                End If
            Next

            ' For every type except the one whose numeric value is 4, the total is rounded to a
            ' whole number. For example, children valued 1.4 and 2.3 give 3.7, which becomes 4.
            ' Math.Round uses banker's rounding by default, so a total of 2.5 becomes 2, not 3.
            If CInt(api) <> 4 Then
                t = Math.Round(s, 0)
            Else
                t = s
            End If

            Return t

        End Function

        ''' <summary>
        ''' Sends one record per visible device, with records separated by Chr(6) and 19 fields per
        ''' record in a fixed order that the client reads by position.
        ''' </summary>
        Protected Sub DeviceCommand_GetAllDevices(ByVal Command_Args As Command_Data)

            Dim builder As New StringBuilder
            Dim value As Double
            Dim write_flag As Boolean
            Dim DevEnum As clsDeviceEnumeration
            Dim deviceArray As DeviceClass()

            Try
                WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
                ' The enumerator is scoped to the sender's user. When none is available the error
                ' is only logged, and the client receives no reply at all.
                DevEnum = GetDeviceEnumerator(Command_Args.sender.user)
                If DevEnum Is Nothing Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Exit Sub
                End If

                deviceArray = DevEnum.LocalCopy()
                For Each myDevice As DeviceClass In deviceArray
                    ' Command_Args.dv is reused as the current device, so after the loop it holds
                    ' the last device enumerated.
                    Command_Args.dv = myDevice
                    write_flag = True
                    ' When the global show-all flag is off, a device carrying either the HIDDEN or
                    ' the SHOW_VALUES flag is excluded. Or evaluates both checks.
                    If Not (SyvoNia.Global_Vars.gHSTouchShowAllDevices) Then
                        If Command_Args.dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Or Command_Args.dv.MISC_Check(Nothing, Enums.dvMISC.SHOW_VALUES) Then write_flag = False
                    End If

                    If (write_flag) AndAlso (Not Command_Args.dv Is Nothing) Then
                        ' The separator is written before every record except the first, so there
                        ' is no leading or trailing Chr(6). An empty list yields an empty payload.
                        If builder.Length > 0 Then builder.Append(Chr(6))
                        ' Fields 1, 6, 7 and 9 are literal constants sent unchanged for every
                        ' device. Name, both locations, the reference and Can_Dim fill fields 2 to
                        ' 5 and 8.
                        builder.Append("1" & Chr(3))
                        builder.Append(Command_Args.dv.Name(Nothing) & Chr(3))
                        builder.Append(Command_Args.dv.Location(Nothing) & Chr(3))
                        builder.Append(Command_Args.dv.Location2(Nothing) & Chr(3))
                        builder.Append(Command_Args.dv.Ref(Nothing).ToString & Chr(3))
                        builder.Append("A" & Chr(3))
                        builder.Append("1" & Chr(3))
                        builder.Append(Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3))
                        builder.Append("0" & Chr(3))
                        ' If reading the value fails, 0 is sent for that device, so one failing
                        ' device does not abort the whole list.
                        Try
                            value = SyvoNia.Global_Vars2.hsiface.DeviceValueEx(Command_Args.dv.Ref(Nothing))
                        Catch e1 As Exception
                            value = 0
                        End Try
                        ' Double.ToString follows the current culture, so the decimal separator in
                        ' this field depends on the server's regional settings.
                        builder.Append(value.ToString & Chr(3))
                        ' A thermostat device that is a root parent gets a fixed type string in
                        ' place of its own Device_Type_String. And evaluates both conditions.
                        If (Command_Args.dv.Relationship(Nothing) = Enums.eRelationship.Parent_Root) And (Command_Args.dv.DeviceType_Get(Nothing).Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat) Then
                            builder.Append("Z-Wave Thermostat" & Chr(3))
                        Else
                            builder.Append(Command_Args.dv.Device_Type_String(Nothing) & Chr(3))
                        End If
                        builder.Append(Command_Args.dv.Interface(Nothing) & Chr(3))
                        ' The API, type and subtype enums are sent as their integer values, in
                        ' that order, as fields 13 to 15.
                        builder.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_API).ToString & Chr(3))
                        builder.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_Type).ToString & Chr(3))
                        builder.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_SubType).ToString & Chr(3))

                        ' Associated references are joined with commas. For example, {12, 15}
                        ' becomes "12,15", while a Nothing or empty array gives an empty field.
                        Dim associatedDevices As String = ""
                        Dim ades() As Integer = Command_Args.dv.AssociatedDevices(Nothing)
                        If Not ades Is Nothing Then
                            If ades.Length > 0 Then
                                For k As Integer = 0 To ades.Length - 1
                                    If associatedDevices <> "" Then associatedDevices = associatedDevices & ","
                                    associatedDevices = associatedDevices & ades(k).ToString
                                Next
                            End If
                        End If

                        ' Relationship is sent as an integer in field 16, ahead of the
                        ' associated-reference list in field 17.
                        builder.Append(Convert.ToInt32(Command_Args.dv.Relationship(Nothing)).ToString & Chr(3))
                        builder.Append(associatedDevices & Chr(3))
                        ' The last-change date is field 18. Its trailing Chr(3) is written
                        ' separately so that the categories field can follow it.
                        builder.Append(SyvoNia.Global_Utils.FormatDate(Command_Args.dv.Last_Change(Nothing), True))
                        builder.Append(Chr(3))

                        ' add categories the device is in
                        Try
                            ' Categories are looked up by HSRef. A Nothing result becomes a single
                            ' empty string, which String.Join turns into "".
                            Dim categories() As String = SyvoNia.Global_Vars2.gCategories.GetCategoriesForDevice(Command_Args.dv.HSRef)
                            If categories Is Nothing Then categories = New String() {""}

                            Dim scategories As String = String.Join(",", categories)
                            ' If the category lookup throws, the exception is swallowed and the
                            ' record ends with an empty categories field after the date's Chr(3).
                            builder.Append(scategories)
                        Catch ex As Exception
                        End Try

                    End If
                Next

                ' The whole list goes out in one reply: the request id, a pipe, the records, then
                ' Chr(2).
                Command_Args.sender.SendData(Command_Args.id & "|" & builder.ToString & Chr(2))

            Catch ex As Exception
                ' On any unexpected error an empty payload is still sent, so the client gets a
                ' reply for its id before the error is logged.
                Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
                WriteDebug("Exception in GetAllDevices: " & ex.Message)
                SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error getting devices, do you have more than one device added to HomeSeer?", "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

        End Sub

        ''' <summary>
        ''' Replies with one device's HTML-decoded CAPI status and image file, or "NOTHING".
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceCAPIStatus(ByVal Command_Args As Command_Data)

            Dim csData As HomeSeerAPI.CAPI.CAPIStatus
            Try
                ' Val reads only the leading numeric part of parms, so "12abc" gives 12 and
                ' non-numeric text gives 0. CInt then rounds the Double to an Integer.
                csData = SyvoNia.Global_Vars2.hsiface.CAPIGetStatus(CInt(Val(Command_Args.parms.Trim())))
            Catch ex As Exception
                csData = Nothing
            End Try

            ' A found status is sent as status, Chr(3), image file. Decoding turns entities such
            ' as "&amp;" back into "&". A lookup that throws or returns Nothing gives "NOTHING".
            If Not (csData Is Nothing) Then Command_Args.sRet = HttpUtility.HtmlDecode(csData.Status) & Chr(3) & csData.ImageFile Else Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        End Sub

        ''' <summary>
        ''' Lists the CAPI status of every visible device, one line each as reference, status and
        ''' image path, with Chr(4) after each line including the last.
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceCAPIStatusAll(ByVal Command_Args As Command_Data)

            Dim csData As HomeSeerAPI.CAPI.CAPIStatus
            Dim myDevice As DeviceClass
            Dim i As Integer
            Dim sline As String
            Dim sImage As String
            Dim builder As New StringBuilder

            Try
                WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)

                ' As in GetAllDevices, a missing enumerator is logged and no reply is sent.
                Dim DevEnum As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
                If DevEnum Is Nothing Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Exit Sub
                End If

                For Each myDevice In DevEnum.LocalCopy
                    ' Uses the same visibility rule as GetAllDevices: a device is shown when the
                    ' global flag is set or when it carries neither the HIDDEN nor the SHOW_VALUES
                    ' flag.
                    If (SyvoNia.Global_Vars.gHSTouchShowAllDevices) OrElse Not (myDevice.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Or myDevice.MISC_Check(Nothing, Enums.dvMISC.SHOW_VALUES)) Then
                        Try
                            ' A device whose status lookup throws or returns Nothing is skipped,
                            ' and the rest of the list continues.
                            i = myDevice.Ref(Nothing)
                            csData = SyvoNia.Global_Vars2.hsiface.CAPIGetStatus(i)
                        Catch ex As Exception
                            csData = Nothing
                            Continue For
                        End Try
                        If csData Is Nothing Then Continue For

                        ' The image path is normalised to start with "/". For example,
                        ' "images/x.png" becomes "/images/x.png" and is checked against gExePath &
                        ' "\html\images\x.png" after slashes are turned into backslashes.
                        sImage = csData.ImageFile
                        If Not sImage Is Nothing Then
                            If Not sImage.StartsWith("/") Then sImage = "/" & sImage
                            ' The "http" test is case-insensitive and matches anywhere in the
                            ' path. Such paths are kept without a file check. A local path whose
                            ' file is absent falls back to the device's own Image, or to the
                            ' default status image when that is empty.
                            If Not sImage.ToLower.Contains("http") AndAlso Not System.IO.File.Exists(Scheduler.Global_Utils.FixPath((Scheduler.Global_Vars2.gExePath & "\html" & sImage).Replace("/", "\"))) Then
                                If myDevice.Image(Nothing) <> "" Then
                                    sImage = myDevice.Image(Nothing)
                                Else
                                    sImage = "/images/HomeSeer/status/custom.gif"
                                End If
                            End If
                        Else
                            ' A status that carries no image file at all gets the default status
                            ' image.
                            sImage = "/images/HomeSeer/status/custom.gif"
                        End If

                        ' Each line is the reference, the decoded status and the resolved image
                        ' path, separated by Chr(3).
                        sline = i.ToString & Chr(3) & HttpUtility.HtmlDecode(csData.Status) & Chr(3) & sImage
                        builder.Append(sline)
                        builder.Append(Chr(4))
                    End If
                Next
                Command_Args.sRet = builder.ToString
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

            Catch ex As Exception
                ' Failures are logged only, and no reply is sent for this request.
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Exception in GetAllDevices: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Sends the CAPI controls of one device as Chr(6)-separated entries of seven fields, and
        ''' may add a synthetic toggle entry.
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceControl(ByVal Command_Args As Command_Data)

            Dim ccData() As HomeSeerAPI.CAPI.CAPIControl
            Dim ccobj As HomeSeerAPI.CAPI.CAPIControl
            Dim onOffToggleCount As Integer = 0
            Dim tempStr As String = ""

            Try
                ' Senders that report IsVer3_1 get controls from CAPIGetControlEx with True. Other
                ' senders use CAPIGetControl.
                If Command_Args.sender.IsVer3_1() = True Then
                    ' Convert.ToInt32 throws on empty or non-numeric parms, unlike Val. The Catch
                    ' turns that into Nothing and the reply becomes "NOTHING".
                    ccData = SyvoNia.Global_Vars2.hsiface.CAPIGetControlEx(Convert.ToInt32(Command_Args.parms.Trim()), True)
                Else
                    ccData = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(Convert.ToInt32(Command_Args.parms.Trim()))
                End If
            Catch ex As Exception
                ccData = Nothing
            End Try

            If Not (ccData Is Nothing) Then
                Command_Args.sRet = ""
                Try
                    For Each ccobj In ccData
                        If Not ccobj Is Nothing Then
                            ' Chr(6) separates entries, so it is written only once an entry
                            ' already exists. Nothing entries add nothing.
                            If Not tempStr = "" Then tempStr = tempStr & Chr(6)
                            If Not ccobj.Label Is Nothing Then
                                tempStr = tempStr & ccobj.Label & Chr(3)
                                ' A control counts toward the toggle when its label is "on" or
                                ' "off" in any letter case, or when its ControlUse is _On or _Off.
                                If ccobj.Label.ToLower = "off" Or ccobj.Label.ToLower = "on" Or (ccobj.ControlUse = ePairControlUse._On) Or (ccobj.ControlUse = ePairControlUse._Off) Then
                                    'Count both ON/OFF buttons and ON/OFF Control Pairs.
                                    onOffToggleCount = onOffToggleCount + 1
                                End If
                            Else
                                ' A Nothing label is sent as a single space, which keeps the field
                                ' positions intact.
                                tempStr = tempStr & " " & Chr(3)
                            End If
                            ' The second field is 1 when the control has no Range and 2 when it
                            ' has one.
                            If ccobj.Range Is Nothing Then
                                tempStr = tempStr & Convert.ToInt32(1).ToString() & Chr(3)
                            Else
                                tempStr = tempStr & Convert.ToInt32(2).ToString() & Chr(3)
                            End If
                            tempStr = tempStr & ccobj.ControlValue.ToString() & Chr(3)
                            tempStr = tempStr & Convert.ToInt32(ccobj.ControlType).ToString() & Chr(3)
                            tempStr = tempStr & Convert.ToInt32(ccobj.ControlUse).ToString() & Chr(3)
                            ' Range start and end fill the last two fields. A control without a
                            ' range sends "0" for both, so every entry has seven fields.
                            If Not ccobj.Range Is Nothing Then
                                With ccobj.Range
                                    tempStr = tempStr & .RangeStart.ToString() & Chr(3)
                                    tempStr = tempStr & .RangeEnd.ToString() & Chr(3)
                                End With
                            Else
                                tempStr = tempStr & "0" & Chr(3)
                                tempStr = tempStr & "0" & Chr(3)
                            End If
                        End If
                    Next

                    ' When at least two on/off controls exist, a synthetic "Toggle On/Off" entry
                    ' of five fields with fixed values is appended. For example, controls labelled
                    ' On, Off and Dim give a count of 2, so the entry is added.
                    If onOffToggleCount >= 2 Then
                        tempStr = tempStr & Chr(6)
                        tempStr = tempStr & "Toggle On/Off" & Chr(3)
                        tempStr = tempStr & Convert.ToInt32(1).ToString() & Chr(3)
                        tempStr = tempStr & "9000" & Chr(3)
                        tempStr = tempStr & Convert.ToInt32(5).ToString() & Chr(3)
                        tempStr = tempStr & Convert.ToInt32(0).ToString() & Chr(3)
                    End If
                    Command_Args.sRet = Command_Args.sRet & tempStr
                Catch ex As Exception
                    ' An error while building entries replaces the whole payload with an error
                    ' text rather than sending a partial list.
                    Command_Args.sRet = "ERROR IN CCobj LOOP"
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
            Else
                Command_Args.sRet = "NOTHING"
            End If

            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        End Sub

        ''' <summary>
        ''' Sends control entries for every enumerated device in one reply. It always uses
        ''' CAPIGetControl and applies no visibility filter. Each device block is ended with Chr(7).
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceControlAllNew(ByVal Command_Args As Command_Data)
            ' The server returns the control data for all of the devices in one reply
            ' in order to speed up the display of all devices.
            Dim Dv As Scheduler.Classes.DeviceClass
            Dim ccData() As HomeSeerAPI.CAPI.CAPIControl
            Dim ccobj As HomeSeerAPI.CAPI.CAPIControl
            Dim onOffToggleCount As Integer = 0
            Dim builder As New StringBuilder
            Dim controlBuffer As New StringBuilder
            Dim DevEnum As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
            If DevEnum Is Nothing Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If
            ' The reply is taken from controlBuffer at the end, so this value is replaced in every
            ' case.
            Command_Args.sRet = ""
            Dim dv_ref As Integer
            For Each Dv In DevEnum.LocalCopy()
                If Not Dv Is Nothing Then dv_ref = Dv.Ref(Nothing)
                Try
                    ccData = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(dv_ref)
                Catch ex As Exception
                    ccData = Nothing
                End Try

                ' The on/off count is reset for each device, so the toggle decision is made
                ' separately per device.
                onOffToggleCount = 0
                If Not (ccData Is Nothing) Then
                    Try
                        ' The builder is reused. Each block starts with the device reference, and
                        ' Chr(6) precedes each entry after it.
                        builder.Length = 0
                        builder.Append(dv_ref.ToString())
                        For Each ccobj In ccData
                            If Not ccobj Is Nothing Then
                                builder.Append(Chr(6))
                                If Not ccobj.Label Is Nothing Then
                                    builder.Append(ccobj.Label & Chr(3))
                                    If ccobj.Label.ToLower = "off" Or ccobj.Label.ToLower = "on" Or (ccobj.ControlUse = ePairControlUse._On) Or (ccobj.ControlUse = ePairControlUse._Off) Then
                                        'Count both ON/OFF buttons and ON/OFF Control Pairs.
                                        onOffToggleCount = onOffToggleCount + 1
                                    End If
                                Else
                                    builder.Append(" " & Chr(3))
                                End If
                                ' Entries here are compact: label, "2", ControlValue, an empty
                                ' field and ControlUse, each followed by Chr(3). No control type
                                ' or range fields are sent.
                                builder.Append("2" & Chr(3))
                                builder.Append(ccobj.ControlValue.ToString() & Chr(3))
                                builder.Append(Chr(3))
                                builder.Append(Convert.ToInt32(ccobj.ControlUse).ToString())
                                builder.Append(Chr(3))
                            End If
                        Next

                        ' The toggle entry in this format has four fields, with an empty fourth
                        ' field.
                        If onOffToggleCount >= 2 Then
                            builder.Append(Chr(6))
                            builder.Append("Toggle On/Off" & Chr(3))
                            builder.Append("2" & Chr(3))
                            builder.Append("9000" & Chr(3))
                            builder.Append(Chr(3))
                        End If

                        ' A device block reaches the reply only after all its entries are built,
                        ' so a device that fails midway adds nothing.
                        controlBuffer.Append(builder.ToString() & Chr(7))
                        builder.Length = 0
                    Catch ex As Exception
                        ' This error text does not reach the client, because sRet is overwritten
                        ' with the buffer after the loop. Only the log records the failure, and
                        ' the failing device is left out.
                        Command_Args.sRet = "ERROR IN CCobj LOOP"
                        SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                End If
            Next

            Command_Args.sRet = controlBuffer.ToString()
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        End Sub

        ''' <summary>
        ''' Sends control entries for every enumerated device, in the same seven-field format as
        ''' GetDeviceControl. Each block starts with the device reference and ends with Chr(7).
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceControlAll(ByVal Command_Args As Command_Data)

            Dim Dv As Scheduler.Classes.DeviceClass
            Dim ccData() As HomeSeerAPI.CAPI.CAPIControl
            Dim ccobj As HomeSeerAPI.CAPI.CAPIControl
            Dim onOffToggleCount As Integer = 0
            Dim tempStr As String = ""
            Dim builder As New StringBuilder
            Dim DevEnum As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
            If DevEnum Is Nothing Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If
            Command_Args.sRet = ""
            Dim dv_ref As Integer
            For Each Dv In DevEnum.LocalCopy()
                If Not Dv Is Nothing Then dv_ref = Dv.Ref(Nothing)
                Try
                    ' The version check is made per device and chooses CAPIGetControlEx or
                    ' CAPIGetControl in the same way as the single-device query.
                    If Command_Args.sender.IsVer3_1() = True Then
                        ccData = SyvoNia.Global_Vars2.hsiface.CAPIGetControlEx(dv_ref, True)
                    Else
                        ccData = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(dv_ref)
                    End If
                Catch ex As Exception
                    ccData = Nothing
                End Try

                onOffToggleCount = 0
                If Not (ccData Is Nothing) Then
                    Try
                        ' Starting the block with the reference means every entry, including the
                        ' first, is preceded by Chr(6).
                        tempStr = dv_ref.ToString()
                        For Each ccobj In ccData
                            If Not ccobj Is Nothing Then
                                If Not tempStr = "" Then tempStr = tempStr & Chr(6)
                                If Not ccobj.Label Is Nothing Then
                                    ' Chr(2) ends every reply sent by this class, so it is
                                    ' stripped from labels along with Chr(0). The change is
                                    ' written back to the control object's Label.
                                    ccobj.Label = ccobj.Label.Replace(Convert.ToChar(2), "")
                                    ccobj.Label = ccobj.Label.Replace(Convert.ToChar(0), "")
                                    tempStr = tempStr & ccobj.Label & Chr(3)
                                    If ccobj.Label.ToLower = "off" Or ccobj.Label.ToLower = "on" Or (ccobj.ControlUse = ePairControlUse._On) Or (ccobj.ControlUse = ePairControlUse._Off) Then
                                        'Count both ON/OFF buttons and ON/OFF Control Pairs.
                                        onOffToggleCount = onOffToggleCount + 1
                                    End If
                                Else
                                    tempStr = tempStr & " " & Chr(3)
                                End If
                                If ccobj.Range Is Nothing Then
                                    tempStr = tempStr & Convert.ToInt32(1).ToString() & Chr(3)
                                Else
                                    tempStr = tempStr & Convert.ToInt32(2).ToString() & Chr(3)
                                End If
                                tempStr = tempStr & ccobj.ControlValue.ToString() & Chr(3)
                                tempStr = tempStr & Convert.ToInt32(ccobj.ControlType).ToString() & Chr(3)
                                tempStr = tempStr & Convert.ToInt32(ccobj.ControlUse).ToString() & Chr(3)
                                If Not ccobj.Range Is Nothing Then
                                    With ccobj.Range
                                        tempStr = tempStr & .RangeStart.ToString() & Chr(3)
                                        tempStr = tempStr & .RangeEnd.ToString() & Chr(3)
                                    End With
                                Else
                                    tempStr = tempStr & "0" & Chr(3)
                                    tempStr = tempStr & "0" & Chr(3)
                                End If
                            End If
                        Next
                        ' The same toggle rule as in GetDeviceControl applies: two or more on/off
                        ' controls add the five-field "Toggle On/Off" entry to this device's
                        ' block.
                        If onOffToggleCount >= 2 Then
                            tempStr = tempStr & Chr(6)
                            tempStr = tempStr & "Toggle On/Off" & Chr(3)
                            tempStr = tempStr & Convert.ToInt32(1).ToString() & Chr(3)
                            tempStr = tempStr & "9000" & Chr(3)
                            tempStr = tempStr & Convert.ToInt32(5).ToString() & Chr(3)
                            tempStr = tempStr & Convert.ToInt32(0).ToString() & Chr(3)
                        End If
                        builder.Append(tempStr)
                        builder.Append(Chr(7))
                        ' Clearing tempStr after each block keeps the next device's block from
                        ' inheriting it.
                        tempStr = ""
                    Catch ex As Exception
                        ' As in GetDeviceControlAllNew, the failing device is left out, and this
                        ' text is replaced by the builder contents when the reply is sent.
                        Command_Args.sRet = "ERROR IN CCobj LOOP"
                        SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                End If
            Next

            Command_Args.sRet = builder.ToString()
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        End Sub

        ''' <summary>
        ''' Replies with one device's details as 13 Chr(3)-separated fields, ending with the
        ''' last-change date.
        ''' </summary>
        Protected Sub DeviceCommand_GetDeviceInfo(ByVal Command_Args As Command_Data)
            Try
                Command_Args.dv = Nothing
                Try
                    ' The device is looked up through the host interface by the Val-parsed
                    ' reference. A failed lookup leaves dv as Nothing.
                    Command_Args.dv = SyvoNia.Global_Vars2.hsiface.GetDeviceByRef(CInt(Val(Command_Args.parms.Trim())))
                Catch ex2 As Exception
                    Command_Args.dv = Nothing
                End Try

                Command_Args.sRet = ""
                Dim dblValue As Double

                ' An unknown reference produces an empty payload, so the client receives only
                ' "id|" and Chr(2).
                If Not Command_Args.dv Is Nothing Then
                    ' The first ten fields match GetAllDevices. Here the type string is always
                    ' Device_Type_String, with no thermostat override, and the API and
                    ' relationship fields are absent.
                    Command_Args.sRet = Command_Args.sRet & "1" & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Name(Nothing) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Location(Nothing) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Location2(Nothing) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Ref(Nothing).ToString & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & "A" & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & "1" & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & "0" & Chr(3)
                    Try
                        ' A failing value read is sent as 0.0, and the other fields are still
                        ' sent.
                        dblValue = SyvoNia.Global_Vars2.hsiface.DeviceValueEx(Command_Args.dv.Ref(Nothing))
                    Catch ex As Exception
                        dblValue = 0.0
                    End Try
                    Command_Args.sRet = Command_Args.sRet & dblValue.ToString() & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Device_Type_String(Nothing) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Interface(Nothing) & Chr(3)
                    ' The date is the final field, with no Chr(3) after it.
                    Command_Args.sRet = Command_Args.sRet & SyvoNia.Global_Utils.FormatDate(Command_Args.dv.Last_Change(Nothing), True)
                End If

                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

            Catch ex As Exception
                ' Exceptions outside the lookup are logged only, and no reply is sent.
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Exception in GetDeviceInfo: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

        End Sub

    End Class
End Namespace
