' Builds the camera list reply for a touch client request and sends it back on the requesting
' connection. It walks the Foscam-discovered cameras first, then the manually configured ones. For
' each camera it appends a record of name, stream URL and eight pan URLs, with fields separated by
' Chr(3) and each record closed by Chr(4). Both walks run while holding the Foscam list's SyncRoot
' lock. The reply is the request id, a pipe, the records and a Chr(2) terminator, and the catch
' path sends it too.
Imports System.Net.Mail
Imports System.Net.Sockets
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Formatting = Newtonsoft.Json.Formatting

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer


#Region "Other Commands"

    ''' <summary>
    ''' Appends to Command_Args.sRet without clearing it first, so any text already there stays at
    ''' the front of the reply.
    ''' </summary>
    Protected Sub OtherCommand_CamerasGetList(Command_Args As Command_Data)

        Try
            ' The lock is taken on the Foscam list only, yet it is held across both loops. The
            ' manual list is enumerated under this lock rather than one of its own.
            SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
                ' With an empty Foscam list this block is skipped and only manual cameras, if any,
                ' are reported.
                If FoscamAccess.CamList.Count > 0 Then
                    For Each cam As DictionaryEntry In FoscamAccess.CamList

                        Dim Cd As FoscamFinder.CamDesc = CType(cam.Value, FoscamFinder.CamDesc)
                        ' A REOLINKDUO camera produces two records, named with "_0" and "_1"
                        ' suffixes. Both records carry identical URLs because every call gets the
                        ' same arguments. For example, a camera named "Garage" yields the records
                        ' "Garage_0" and "Garage_1".
                        If Cd.CamModel = FoscamFinder.CameraTypes.REOLINKDUO Then

                            ' Field order in every record is name, stream URL, then start and stop
                            ' pan URLs for right, left, up and down. That makes ten fields, the
                            ' last ending in Chr(4) instead of Chr(3).
                            Command_Args.sRet &= Cd.CamName & "_0" & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURL(Cd) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True, Cd.CamMAC) & Chr(3)
                            ' Chr(4) ends the first duo record, so the "_1" record that follows is
                            ' parsed as a separate camera.
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True, Cd.CamMAC) & Chr(4)

                            Command_Args.sRet &= Cd.CamName & "_1" & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURL(Cd) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True, Cd.CamMAC) & Chr(4)

                        Else
                            ' Every non-duo Foscam camera gets a single record, using its
                            ' unsuffixed name.
                            Command_Args.sRet &= Cd.CamName & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURL(Cd) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True, Cd.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True, Cd.CamMAC) & Chr(4)
                        End If

                    Next
                End If

                ' Manual cameras are appended after all Foscam cameras. Their URLs are looked up
                ' by camera name, and no MAC is passed.
                For Each cam As DictionaryEntry In ManualCameraAccess.CamList

                    ' If an entry's value is not a CamDescManual, this conversion throws. The
                    ' catch then sends whatever was appended before the failure.
                    Dim Cd As ManualCamera.CamDescManual = cam.Value

                    Command_Args.sRet &= Cd.CamName & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURL(Cd.CamName) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(Cd.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True) & Chr(4)
                Next
            End SyncLock

            ' Final framing is id, "|", the concatenated records, then Chr(2). For example, id 7
            ' with no cameras sends "7|" followed by Chr(2).
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        Catch ex As Exception
            ' Fields are appended one at a time, so a failure can leave the last record cut short
            ' without its Chr(4). The reply below still sends that partial text so the client gets
            ' an answer for its id.
            WriteDebug("Error getting camera info: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try

    End Sub

#End Region

End Class
End Namespace
