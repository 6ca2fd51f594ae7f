' Serves HSTouch client requests that set or read device values, move cameras, list and trigger
' events, and report music plug-ins and zones. Each handler takes a Command_Data, usually splits
' its parms on "|", checks the fields and calls hsiface or a camera or music object. It replies
' through Command_Args.sender.SendData as the request id, a "|" and a payload ending in Chr(2), or
' through ReplySuccess. Most errors are logged with WriteMon and also sent back to the client as
' text. Camera lookups read FoscamAccess and ManualCameraAccess, and the music handlers read
' MusicPlugs and MusicAPIs, which Get_Music_Plugs fills; these must be set before those handlers
' run.
#Region "Imports"
Imports System.Net.Sockets
Imports System.Web
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF
Imports SyvoNia

#End Region
Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer
    ''' <summary>
    ''' Camera finder whose CamList is searched first by name in CameraCommand; its PanCamera sends
    ''' every camera action, including those for cameras found only in the manual list.
    ''' </summary>
    Public FoscamAccess As FoscamFinder

    ''' <summary>
    ''' Fallback camera list, searched only when no Foscam camera has the requested name; its CamID
    ''' is passed to PanCamera in place of a MAC.
    ''' </summary>
    Public ManualCameraAccess As ManualCamera

#Region "Device Manipulation Command processing"

    ''' <summary>
    ''' Expects parms "ref|value". The value goes to the first control that has a Range. Without
    ''' one, the sentinel 9000 toggles the device, and any other value fires the control whose
    ''' ControlValue equals it. It ends with ReplySuccess even when no control was found or the
    ''' handler failed; failures are only logged.
    ''' </summary>
    Protected Sub DeviceCommand_SetDeviceValue(ByVal Command_Args As Command_Data)
        Dim devRef As Integer
        Dim devValue As Double
        Dim ctrls() As CAPI.CAPIControl
        Dim ctrl As CAPI.CAPIControl

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Command_Args.dataArray Is Nothing Then
            ' Been a problem with older versions of hstouch
            WriteMon("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If
        ' UBound below 1 means fewer than two fields; for example "12" splits to one element with
        ' UBound 0 and is rejected.
        If UBound(Command_Args.dataArray) < 1 Then
            ' Been a problem with older versions of hstouch
            WriteMon("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If
        Try
            ' Val reads leading numeric text, so "12abc" gives 12; if the conversion fails, devRef
            ' stays 0 and processing goes on with that reference.
            devRef = CInt(Val(Command_Args.dataArray(0).Trim))
        Catch ex As Exception
        End Try
        Try
            ' Val returns 0 for non-numeric text such as "abc" rather than throwing, so such input
            ' reaches the device as value 0 instead of hitting this catch.
            devValue = CDbl(Val(Command_Args.dataArray(1).Trim))
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "SetDeviceValue was given an invalid device value parameter.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was given an invalid device value parameter." & Chr(2))
            Exit Sub
        End Try

        ' A Nothing result skips all control work and still falls through to the success reply.
        ctrls = hsiface.CAPIGetControl(devRef)
        If Not ctrls Is Nothing Then
            Dim cntlSent As Boolean = False
            For Each ctrl In ctrls
                If Not ctrl Is Nothing Then
                    ' Only the first ranged (slider or dimmer) control receives the raw value;
                    ' Exit For stops the loop, so later ranged controls are never tried.
                    If Not ctrl.Range Is Nothing Then
                        '   a slider need - or dimmer
                        ctrl.ControlValue = devValue
                        If hsiface.CAPIControlHandler(ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                            ' Error attempting to control the device
                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                        ' Set even when the handler reports failure, so the exact-value and toggle
                        ' paths below do not run after a ranged control was attempted.
                        cntlSent = True
                        Exit For
                    End If
                End If
            Next
            If Not cntlSent Then
                '   if we get here, there was no control match for value.
                '   Special case for pair back off on log out of hs-touch.
                Dim CurrentControl As Double
                Dim Ctr As CAPI.CAPIControl
                Dim secondctr As CAPI.CAPIControl

                '   Are we sending close on pair close?
                If devValue = 9000 Then
                    ' 9000 means toggle: the current device value is matched to a control's
                    ' ControlValue, and the opposite control is fired. For example, a current
                    ' value of 100 matching an _On control sends the first _Off control.
                    CurrentControl = hsiface.DeviceValue(devRef)
                    Dim SecondCommand As Boolean = False

                    For Each Ctr In ctrls
                        If Not Ctr Is Nothing Then
                            If Ctr.ControlValue = CurrentControl Then
                                ' _On and _Dim both map to the first _Off control, and _Off maps
                                ' to the first _On control; SecondCommand records that one was
                                ' sent.
                                If Ctr.ControlUse = ePairControlUse._On Or Ctr.ControlUse = ePairControlUse._Dim Then
                                    '   issue an off
                                    For Each secondctr In ctrls
                                        If secondctr.ControlUse = ePairControlUse._Off Then
                                            If hsiface.CAPIControlHandler(secondctr) <> CAPI.CAPIControlResponse.All_Success Then
                                                ' Error attempting to control the device
                                                WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                                            End If
                                            SecondCommand = True
                                            Exit For
                                        End If
                                    Next
                                ElseIf Ctr.ControlUse = ePairControlUse._Off Then
                                    For Each secondctr In ctrls
                                        If secondctr.ControlUse = ePairControlUse._On Then
                                            If hsiface.CAPIControlHandler(secondctr) <> CAPI.CAPIControlResponse.All_Success Then
                                                ' Error attempting to control the device
                                                WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                                            End If
                                            SecondCommand = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                '   get out of the enum loop
                                If SecondCommand Then
                                    ' Once an opposite control was sent by ControlUse, the
                                    ' label-based fallback below is skipped.
                                    Exit For
                                End If

                                ' Without a ControlUse match, labels "on" and "off", compared in
                                ' lower case, decide the opposite control. Any other label ends
                                ' the search without sending anything.
                                If Ctr.Label.ToLower = "on" Then
                                    '   need to issue an off
                                    For Each secondctr In ctrls
                                        If secondctr.Label.ToLower = "off" Then
                                            ' The inner loop stops at the first "off" control
                                            ' whether or not the handler succeeds; a failure is
                                            ' only logged.
                                            If hsiface.CAPIControlHandler(secondctr) = CAPI.CAPIControlResponse.All_Success Then
                                                Exit For
                                            End If

                                            ' Error attempting to control the device
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                                            Exit For
                                        End If
                                    Next
                                    ' The outer loop ends after the first control matching the
                                    ' current value, whatever the outcome, so at most one toggle
                                    ' is sent.
                                    Exit For
                                ElseIf Ctr.Label.ToLower = "off" Then
                                    '   need to issue an on
                                    For Each secondctr In ctrls
                                        If secondctr.Label.ToLower = "on" Then
                                            If hsiface.CAPIControlHandler(secondctr) = CAPI.CAPIControlResponse.All_Success Then
                                                Exit For
                                            End If

                                            ' Error attempting to control the device
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                                            Exit For
                                        End If
                                    Next
                                    Exit For
                                Else
                                    '   not what we expected....
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Else
                    ' Exact match only: "12|0" fires the first control whose ControlValue is 0. A
                    ' value no control carries sends nothing, but the client still gets a success
                    ' reply.
                    For Each ctrl In ctrls
                        If Not ctrl Is Nothing Then
                            If ctrl.ControlValue = devValue Then
                                If hsiface.CAPIControlHandler(ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                                    ' Error attempting to control the device
                                    WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' Every path that gets past parameter checking ends here, so the client cannot tell that a
        ' control failed.
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Parms hold only the device reference. The reply is "id|value" with the current value, and an
    ''' exception in the lookup is logged without any reply.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceValue(ByVal Command_Args As Command_Data)
        Dim devRef As Integer
        Dim devValue As Double

        Try
            Try
                ' Convert.ToInt32 throws on text such as "12.5" or "abc". That is logged, and the
                ' lookup still runs with devRef left at 0.
                devRef = Convert.ToInt32(Command_Args.parms.Trim)
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error in GetDeviceValue (Bad parameter):" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

            Command_Args.sRet = ""
            devValue = hsiface.DeviceValueEx(devRef)
            Command_Args.sRet = devValue.ToString
            ' For request id 7 and device value 100 the client receives "7|100" followed by
            ' Chr(2).
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "Exception in GetDeviceValue: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub
    ''' <summary>
    ''' Expects parms "camera name|action number". The name is resolved to an identifier, and the
    ''' number is cast to a FoscamFinder.CameraActions value for PanCamera. The parameter error text
    ''' matches the one used by DeviceCommand_SetDeviceString.
    ''' </summary>
    Protected Sub CameraCommand(ByVal Command_Args As Command_Data)
        Dim CamName As String = ""
        Dim CamCommand As String = ""
        Dim CamMac As String = ""
        Dim camDesc As FoscamFinder.CamDesc
        Dim camAction As Integer
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Command_Args.dataArray Is Nothing Then
            ' Been a problem with older versions of hstouch
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If
        If UBound(Command_Args.dataArray) < 1 Then
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        Try
            CamName = Command_Args.dataArray(0).Trim
        Catch ex As Exception
        End Try
        ' Names are compared in lower case, and the first Foscam camera with a matching name
        ' supplies the MAC.
        For Each foscam As DictionaryEntry In FoscamAccess.CamList
            camDesc = CType(foscam.Value, FoscamFinder.CamDesc)
            If camDesc.CamName.ToLower = CamName.ToLower Then
                CamMac = camDesc.CamMAC
                Exit For
            End If
        Next

        ' Manual cameras are only searched when no Foscam name matched; the first match's CamID
        ' takes the place of the MAC.
        If CamMac = "" Then
            For Each foscam As DictionaryEntry In ManualCameraAccess.CamList
                Dim manCam As ManualCamera.CamDescManual = CType(foscam.Value, ManualCamera.CamDescManual)
                If manCam.CamName.ToLower = CamName.ToLower Then
                    CamMac = manCam.CamID
                    Exit For
                End If
            Next
        End If

        Try
            CamCommand = Command_Args.dataArray(1).Trim.ToLower
            ' The action must be numeric text: "3" gives 3, while a word such as "left" throws and
            ' returns the invalid-command reply.
            camAction = CInt(CamCommand)
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "CameraCommand was given an invalid command parameter.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|CameraCommand was given an invalid command parameter." & Chr(2))
            Exit Sub
        End Try

        ' CamMac can still be empty when no camera name matched; the result then rests entirely on
        ' PanCamera, and False sends an error text in place of success.
        If Not FoscamAccess.PanCamera(CType(camAction, FoscamFinder.CameraActions), CamMac) Then
            Command_Args.sender.SendData(Command_Args.id & "|Error attempting to control the camera" & Chr(2))
            Exit Sub
        End If
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Expects parms "ref|text". The text is sent to every control whose ControlType is 13, and
    ''' ReplySuccess follows even when none matched or a handler failed.
    ''' </summary>
    Protected Sub DeviceCommand_SetDeviceString(ByVal Command_Args As Command_Data)
        Dim devRef As Integer
        Dim devString As String
        Dim ctrls() As CAPI.CAPIControl
        Dim ctrl As CAPI.CAPIControl

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Command_Args.dataArray Is Nothing Then
            ' Been a problem with older versions of hstouch
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If
        If UBound(Command_Args.dataArray) < 1 Then
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        Try
            ' Parsed with Val as in SetDeviceValue, so a non-numeric reference becomes 0 instead
            ' of being rejected.
            devRef = CInt(Val(Command_Args.dataArray(0).Trim))
        Catch ex As Exception
        End Try
        devString = ""
        Try
            ' Only the second field is used, so text containing "|" is cut off: "5|a|b" sends just
            ' "a".
            devString = Command_Args.dataArray(1).Trim
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "SetDeviceString was given an invalid device value parameter.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was given an invalid device value parameter." & Chr(2))
            Exit Sub
        End Try

        ctrls = hsiface.CAPIGetControl(devRef)
        If Not ctrls Is Nothing Then
            ' Unlike SetDeviceValue there is no Exit For: every matching control receives the
            ' string, and each failure is logged on its own.
            For Each ctrl In ctrls
                If Not ctrl Is Nothing Then
                    If ctrl.ControlType = 13 Then
                        ctrl.ControlString = devString
                        If hsiface.CAPIControlHandler(ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                            ' Error attempting to control the device
                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                    End If
                End If
            Next
        End If
        ReplySuccess(Command_Args)
    End Sub

#End Region

#Region "Event Manipulation Command Processing"

    ''' <summary>
    ''' Builds one record per event, with fields split by Chr(3) and records split by Chr(6). The
    ''' fields are "1", name, group, reference, "0", "0" and last-triggered time. The whole list is
    ''' sent as a single reply.
    ''' </summary>
    Protected Sub EventCommand_GetAllEvents(ByVal Command_Args As Command_Data)
        Dim events() As strEventData
        Dim x As Integer
        Dim ev As strEventData

        WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)

        Try
            ' Any exception here, including one from a Nothing result when events.Length is read,
            ' goes to the outer catch, which sends an empty payload.
            events = hsiface.Event_Info_All()
            For x = 0 To events.Length - 1
                ev = events(x)
                Try
                    ' The separator is added only when sRet already holds text, so the first
                    ' record has no leading Chr(6).
                    If Not Command_Args.sRet.Trim = "" Then Command_Args.sRet &= Chr(6)
                    Command_Args.sRet &= "1" & Chr(3)
                    Command_Args.sRet &= ev.Event_Name & Chr(3)
                    'append the event group
                    Command_Args.sRet &= ev.GroupName & Chr(3)
                    Command_Args.sRet &= ev.Event_Ref.ToString & Chr(3)
                    Command_Args.sRet &= "0" & Chr(3)
                    Command_Args.sRet &= "0" & Chr(3)
                    Command_Args.sRet &= ev.Last_Triggered.ToString
                Catch ex As Exception
                End Try
            Next
            ' A trailing Chr(6) is always appended, so an empty event list replies as "id|" &
            ' Chr(6) & Chr(2).
            Command_Args.sRet &= Chr(6)
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
            WriteDebug("Exception in GetAllEvents: " & ex.Message)
            WriteMon("HSTouch Server", "Error getting events, do you have more than one event configured in HomeSeer?", "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub


    ''' <summary>
    ''' Parms carry the event reference in the first "|" field, and any later fields are ignored.
    ''' References below 1 are rejected before HomeSeer is called.
    ''' </summary>
    Protected Sub EventCommand_TriggerEvent(ByVal Command_Args As Command_Data)
        Dim evRef As Integer
        Dim lr As Integer

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Not Command_Args.dataArray Is Nothing Then
            If UBound(Command_Args.dataArray) < 0 Then
                WriteMon("HSTouch Server Error", "(1) TriggerEvent was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_Args.sender.SendData(Command_Args.id & "|(1) TriggerEvent was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        Else
            WriteMon("HSTouch Server Error", "(2) TriggerEvent was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(2) TriggerEvent was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        Try
            ' Val turns non-numeric text such as "abc" into 0, which the check below rejects as
            ' invalid.
            evRef = CInt(Val(Command_Args.dataArray(0).Trim))
        Catch ex As Exception
            evRef = 0
        End Try
        If evRef < 1 Then
            WriteMon("HSTouch Server Error", "(3) TriggerEvent was passed an invalid event reference.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(3) TriggerEvent was passed an invalid event reference." & Chr(2))
            Exit Sub
        End If

        Try
            ' A throwing call is treated like a 0 result, which leads to the failure reply.
            lr = CInt(hsiface.TriggerEventByRef(evRef))
        Catch ex As Exception
            lr = 0
        End Try
        ' Not on an Integer is bitwise: CInt(True) is -1, and Not -1 is 0, so only -1 reaches
        ' ReplySuccess. A result of 0 gives -1 and any other value, such as 1 giving -2, is also
        ' non-zero, so each of these sends the failure reply.
        If Not lr Then
            WriteMon("HSTouch Server Error", "(6) TriggerEvent failed.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(6) TriggerEvent failed." & Chr(2))
            Exit Sub
        End If
        ReplySuccess(Command_Args)
    End Sub

#End Region

#Region "Music Commands"

    ''' <summary>
    ''' Refreshes the plug-in lists, then replies "id|plugCount|apiCount|entries", each entry being
    ''' "APIName/PINum/APINum/PIName". If either list is Nothing, no reply is sent at all.
    ''' </summary>
    Protected Sub MusicCommand_MusicCount(ByVal Command_Args As Command_Data)
        Dim MAPI As clsMusicAPIHold = Nothing
        Dim MapiX As Integer
        Dim Parms As String
        Dim RetStr As String


        Get_Music_Plugs()
        If (MusicPlugs Is Nothing) Or (MusicAPIs Is Nothing) Then
            Exit Sub
        End If
        If MusicAPIs.Count = 0 Then
            ' With no music APIs the client gets zero counts and no entry list.
            Command_Args.sender.SendData(Command_Args.id & "|0|0" & Chr(2))
            Exit Sub
        End If

        Try
            If MusicAPIs.Count < 1 Then
                Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & Chr(2))
                Exit Sub
            End If
            RetStr = ""
            For MapiX = 0 To MusicAPIs.Count - 1
                MAPI = CType(MusicAPIs.GetByIndex(MapiX), clsMusicAPIHold)
                ' Empty slots are skipped but still counted in MusicAPIs.Count, so the reported
                ' count can exceed the number of entries.
                If MAPI Is Nothing Then
                    Continue For
                End If

                Parms = MAPI.APIName

                ' The first entry has no leading "|", so two APIs give
                ' "NameA/.../...|NameB/.../...".
                If RetStr.Trim = "" Then
                    RetStr = Parms & "/" & MAPI.PINum.ToString & "/" & MAPI.APINum & "/" & MAPI.PIName
                Else
                    RetStr = RetStr & "|" & Parms & "/" & MAPI.PINum.ToString & "/" & MAPI.APINum & "/" & MAPI.PIName
                End If
            Next
            Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & "|" & RetStr & Chr(2))
        Catch ex As Exception
            ' On any failure the client is told there is no music support, the same as an empty
            ' list.
            Command_Args.sender.SendData(Command_Args.id & "|0|0" & Chr(2))
            WriteMon("HSTouch Server Warning", "Could not execute remote command MusicCount: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Reads the plug-in position from Command_Args.parts(1), not from parms, and indexes
    ''' MusicPlugs by position. It replies "id|zoneCount|names" with names joined by "//". Every
    ''' failure path sends a count with a single space as the name list.
    ''' </summary>
    Protected Sub MusicCommand_MusicZoneCount(ByVal Command_Args As Command_Data)
        Dim music_index As Integer
        Dim cnt As Integer
        Dim MPlug As MusicPlug = Nothing

        Try
            ' A missing part throws and gives -1, which is rejected; non-numeric text gives 0 via
            ' Val and selects the first plug-in.
            music_index = CInt(Val(Command_Args.parts(1).Trim))
        Catch ex As Exception
            music_index = -1
        End Try
        If music_index < 0 Then
            Command_Args.sender.SendData(Command_Args.id & "|0|" & " " & Chr(2))
            Exit Sub
        End If

        Try
            MPlug = CType(MusicPlugs.GetByIndex(music_index), MusicPlug)
        Catch ex As Exception
            MPlug.MZone = Nothing
        End Try
        ' A plug-in without a zone interface is reported as zero zones.
        If MPlug.MZone Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|0|" & " " & Chr(2))
            Exit Sub
        End If

        Try
            ' A failing zone count is treated as 0, and any count below 1 is returned with the
            ' space placeholder.
            cnt = CInt(MPlug.MZone.GetZoneCount)
        Catch ex As Exception
            cnt = 0
        End Try
        If cnt < 1 Then
            Command_Args.sender.SendData(Command_Args.id & "|" & cnt.ToString & "|" & " " & Chr(2))
            Exit Sub
        End If

        Dim SAry() As String
        Try
            ' If the names cannot be read as a String array, the count is still reported with the
            ' placeholder.
            SAry = CType(MPlug.MZone.GetZoneNames, String())
        Catch ex As Exception
            SAry = Nothing
        End Try
        If SAry Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|" & cnt.ToString & "|" & " " & Chr(2))
            Exit Sub
        End If

        ' The count comes from GetZoneCount and the names separately, so they need not agree.
        ' Zones "Kitchen" and "Patio" with count 2 reply "id|2|Kitchen//Patio".
        Dim RetString As String = Join(SAry, "//")
        Command_Args.sender.SendData(Command_Args.id & "|" & cnt.ToString & "|" & RetString & Chr(2))

    End Sub
#End Region

End Class
End Namespace
