' Turns on the lights along a chosen route of rooms, and later puts every touched light back the
' way it was. AlexaRoombaStart stores an empty dictionary. Each AlexaRoombaNextRoom call maps the
' spoken words to a chain of room subs. Each room sub takes a snapshot of the devices in one named
' link through UpbRetrieveStatus, then sends "Snap On" to that link. The snapshots are merged into
' one dictionary kept under RoombaHsVar through SaveStatus and GetStatus, keeping the first state
' seen for each device. AlexaRoombaStop reads that dictionary back, replays each state with
' UpbRestoreStates and empties it again.
Imports System.IO
Imports HomeSeerAPI

Public Class UPBSaveAndRestore

    ''' <summary>
    ''' Variable name under which the device-name-to-state dictionary is kept between the separate
    ''' Start, NextRoom and Stop calls.
    ''' </summary>
    Private Const RoombaHsVar = "RoombaStatusList"

    ''' <summary>
    ''' Runs one room request. The input follows the "room text|rest" form that AlexaRoombaNextRoom
    ''' splits on the pipe, and the returned prompt is not used.
    ''' </summary>
    Public Sub Main(ByVal Parms As Object)

        Dim Response As String

        Response = AlexaRoombaNextRoom("kitchen|#")


    End Sub
    ''' <summary>
    ''' Starts a session by storing an empty dictionary, so the first-state-wins merge in
    ''' AddLightsToStatusList records fresh states. Without it, entries left from an earlier session
    ''' keep their older values and are the ones restored at stop. The input is only logged.
    ''' </summary>
    Public Function AlexaRoombaStart(AlexaRequest As String) As String
        Dim DeviceStates As New Dictionary(Of String, String)
        hs.WriteLog("RoombaStart", "Input:" & AlexaRequest)
        DeviceStates = New Dictionary(Of String, String)
        DeviceStates.Clear()
        SaveStatus(RoombaHsVar, DeviceStates)
        Return "Say a room to clean or just say FINISHED?"

    End Function

    Public Function AlexaRoombaNextRoom(AlexaRequest As String) As String
        Dim DeviceStates As New Dictionary(Of String, String)
        hs.WriteLog("Roomba Start", "Input:" & AlexaRequest)

        ' Only the text before the first "|" is used. A request with no pipe works too, since
        ' Split then returns the whole text as parms(0).
        Dim parms = AlexaRequest.Split(Convert.ToChar("|"))

        Dim RoomText As String = parms(0).ToUpper.Trim.ToUpper
        ' Words come from splitting on single spaces and are tested with Contains as whole words,
        ' so "kitchen" matches KITCHEN but "kitchens" matches nothing.
        Dim Words() As String = RoomText.Split(Convert.ToChar(" "))

        ' The finishing words are compared with the whole trimmed text, not with single words. So
        ' "DONE" ends the dialogue, while "I AM DONE" falls through to the room tests and gets the
        ' not-understood reply. Nothing is saved or restored here.
        If RoomText = "NO" Or RoomText = "NONE" Or RoomText = "DONE" Or RoomText = "FINISHED" Then
            Return "ok, you are now ready to run roomba to clean your floors"

        End If


        ' Branches are tested in order and the first match wins, so "KITCHEN AND OFFICE" runs only
        ' the kitchen chain. Each chain also switches on the rooms in front of the target,
        ' starting with GreatRoom. Repeating a room across requests does not change the saved
        ' list, because a device keeps its first recorded state.
        If Words.Contains("KITCHEN") Then
            GreatRoom()
            Kitchen()
            Return "ready to clean kitchen. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("GREAT") Then
            GreatRoom()
            Return "ready to clean Great Room, tell me another room name or say FINISHED?"
        ElseIf (Words.Contains("HALLWAY") Or Words.Contains("HALL")) And Not (Words.Contains("BATH") Or Words.Contains("BATHROOM")) Then
            GreatRoom()
            HallWay()
            DiningRoom()
            Foyer()
            Return "ready to clean hallway. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("ENTRY") Or Words.Contains("FOYER") Or Words.Contains("ENTRYWAY") Then
            GreatRoom()
            DiningRoom()
            Foyer()
            Return "ready to clean the foyer. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("DINING") Or Words.Contains("DININGROOM") Then
            GreatRoom()
            DiningRoom()
            Return "ready to clean the dining room. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("OFFICE") Then
            GreatRoom()
            HallWay()
            DiningRoom()
            Foyer()
            Office()
            Return "ready to clean the office. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("FRONT") Then
            GreatRoom()
            DiningRoom()
            Foyer()
            HallWay()
            FrontBedroom()
            Return "ready to clean front bedroom. tell me another room name or say FINISHED?"

        ElseIf Words.Contains("MIDDLE") Then
            GreatRoom()
            DiningRoom()
            Foyer()
            HallWay()
            MiddleBedroom()
            Return "ready to clean middle bedroom. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("JACK") Or Words.Contains("JILL") Then
            GreatRoom()
            DiningRoom()
            Foyer()
            HallWay()
            MiddleBedroom()
            FrontBedroom()
            JackJill()
            Return "ready to clean jack and jill bath. tell me another room name or say FINISHED?"
        ElseIf (Words.Contains("GUEST") Or Words.Contains("HALL") Or Words.Contains("HALLWAY")) And (Words.Contains("BATH") Or Words.Contains("BATHROOM")) Then
            GreatRoom()
            DiningRoom()
            Foyer()
            HallWay()
            GuestBath()
            Return "ready to clean the hall bath room. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("MASTER") And (Words.Contains("BED") Or Words.Contains("BEDROOM")) Then
            GreatRoom()
            DiningRoom()
            Foyer()
            HallWay()
            MasterBedroom()
            Return "ready to clean the master bed room. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("MASTER") And (Words.Contains("BATH") Or Words.Contains("BATHROOM")) Then
            GreatRoom()
            DiningRoom()
            Foyer()
            HallWay()
            MasterBedroom()
            Return "ready to clean the master bath room. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("SUN") Or Words.Contains("SON") Or Words.Contains("MISSOURI") Or Words.Contains("SUNROOM") Then
            ' SUN, SON, MISSOURI and SUNROOM all pick the same room, reached through GreatRoom and
            ' Kitchen.
            GreatRoom()
            Kitchen()
            SunRoom()
            Return "ready to clean the missouri room. tell me another room name or say FINISHED?"
        ElseIf Words.Contains("LAUNDRY") Or Words.Contains("LAUNDRYROOM") Then
            GreatRoom()
            Kitchen()
            Laundry()
            Return "ready to clean the laundry room. tell me another room name or say FINISHED?"

        Else
            ' Unknown text changes no device and keeps the dialogue open with the same prompt.
            Return "i did not understand that. tell me another room name or say FINISHED?"
        End If

    End Function

    ''' <summary>
    ''' Every room sub follows the same pattern: take a snapshot of the link's member devices, merge
    ''' it into the saved list, then send "Snap On" to the link device. The snapshot must come
    ''' first; otherwise the recorded state would be the one after the lights were switched on.
    ''' </summary>
    Friend Sub Laundry()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Laundry Ceiling Link")
        AddLightsToStatusList(DeviceStates)

        'Turn on laundry
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Laundry Ceiling Link"), True, "Snap On", False, False))
    End Sub


    Friend Sub SunRoom()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("MissouriRoomLights")
        AddLightsToStatusList(DeviceStates)

        'Turn on missouri
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("MissouriRoomLights"), True, "Snap On", False, False))
    End Sub

    Friend Sub MasterBedroom()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Master Bedroom All OFF")
        AddLightsToStatusList(DeviceStates)

        'Turn on master bedroom
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bedroom All OFF"), True, "Snap On", False, False))
    End Sub


    Friend Sub GuestBath()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Guest Bathroom Light Link")
        AddLightsToStatusList(DeviceStates)

        'Turn on guest bath
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Guest Bathroom Light Link"), True, "Snap On", False, False))
    End Sub

    Friend Sub JackJill()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("JandJ Roomba Link")
        AddLightsToStatusList(DeviceStates)

        'Turn on jack and jill bath
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("JandJ ALL Link"), True, "Snap On", False, False))
    End Sub
    Friend Sub FrontBedroom()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Front Bedroom ALL Link")
        AddLightsToStatusList(DeviceStates)

        'Turn front bedroom 
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom ALL Link"), True, "Snap On", False, False))
    End Sub

    Friend Sub MiddleBedroom()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Middle Bedroom ALL Link")
        AddLightsToStatusList(DeviceStates)

        'Turn on middle bedroom
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom ALL Link"), True, "Snap On", False, False))
    End Sub


    Friend Sub Kitchen()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Kitchen OFF Link")
        AddLightsToStatusList(DeviceStates)

        'LINK Kitchen OFF Link
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen OFF Link"), True, "Snap On", False, False))
    End Sub

    Friend Sub GreatRoom()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Great Room ALL OFF")
        AddLightsToStatusList(DeviceStates)

        'Great Room ALL OFF
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Great Room ALL OFF"), True, "Snap On", False, False))
    End Sub

    Friend Sub HallWay()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        'LINK Hallway Ceiling Link
        DeviceStates = UpbRetrieveStatus("Hallway Ceiling Link")
        AddLightsToStatusList(DeviceStates)

        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hallway Ceiling Link"), True, "Snap On", False, False))
    End Sub

    Friend Sub DiningRoom()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        DeviceStates = UpbRetrieveStatus("Dining Room Ceiling")
        AddLightsToStatusList(DeviceStates)

        'LINK Dining Room Ceiling
        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Dining Room Ceiling"), True, "Snap On", False, False))
    End Sub
    Friend Sub Foyer()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        'LINK foyer ceiling
        DeviceStates = UpbRetrieveStatus("Foyer Ceiling Link")
        AddLightsToStatusList(DeviceStates)

        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Foyer Ceiling Link"), True, "Snap On", False, False))
    End Sub

    Friend Sub Office()
        Dim DeviceStates As New Dictionary(Of String, String)
        Dim response As CAPI.CAPIControlResponse

        'LINK Office ceiling
        DeviceStates = UpbRetrieveStatus("Office Ceiling Link")
        AddLightsToStatusList(DeviceStates)

        response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Office Ceiling Link"), True, "Snap On", False, False))
    End Sub


    ''' <summary>
    ''' Replays every saved state, then reports how many entries the list held. For example, 5 saved
    ''' devices give "5 lights will be returned to their original state". With nothing saved,
    ''' GetStatus yields an empty dictionary, so no command is sent and the count is 0.
    ''' </summary>
    Public Function AlexaRoombaStop(AlexaRequest As String) As String
        Dim StartStats As New Dictionary(Of String, String)

        StartStats = GetStatus(RoombaHsVar)
        UpbRestoreStates(StartStats)

        Dim Response As String = StartStats.Count.ToString & " lights will be returned to their original state"

        ' Storing an empty dictionary afterwards ends the session, so a later stop does not replay
        ' the same states again.
        StartStats = New Dictionary(Of String, String)
        SaveStatus(RoombaHsVar, StartStats)

        Return Response
    End Function

    ''' <summary>
    ''' Merges one link's snapshot into the saved list, and a device already in the list keeps its
    ''' earlier value. With "kitchen" then "dining", GreatRoom runs twice. Its second snapshot sees
    ''' lights that are already on, and that must not replace the state taken before the first Snap
    ''' On.
    ''' </summary>
    Private Sub AddLightsToStatusList(StatusList As Dictionary(Of String, String))
        Dim DeviceStates As New Dictionary(Of String, String)
        DeviceStates = GetStatus(RoombaHsVar)

        For Each Status As KeyValuePair(Of String, String) In StatusList
            If DeviceStates.Keys.Contains(Status.Key.ToString) Then
                'do not add this one duplicated
            Else
                DeviceStates.Add(Status.Key, Status.Value)
            End If
        Next

        ' The whole merged dictionary is written back on each call. The list grows across requests
        ' until AlexaRoombaStop or AlexaRoombaStart replaces it with an empty one.
        SaveStatus(RoombaHsVar, DeviceStates)

    End Sub
    ''' <summary>
    ''' Chooses the command from the first two letters of each saved status text, ignoring case.
    ''' "ON" sends On, "OF" sends Off and "DI" sends a dim command with a level; any other prefix
    ''' sends nothing. A failure is logged for that device, and the loop goes on.
    ''' </summary>
    Private Sub UpbRestoreStates(ByVal DeviceStates As Dictionary(Of String, String))
        For Each Device As KeyValuePair(Of String, String) In DeviceStates
            Dim Name As String = Device.Key.ToString
            Dim MyState As String = Device.Value.ToString

            Select Case MyState.ToUpper.Substring(0, 2)
                Case "ON"
                    Dim response As CAPI.CAPIControlResponse
                    response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName(Name), True, "On", False, False))
                    If response <> CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "ON failure=" & response.ToString & "    Dev=" & Name)
                    End If
                Case "OF"
                    Dim response As CAPI.CAPIControlResponse
                    response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName(Name), True, "Off", False, False))
                    If response <> CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "OFF failure=" & response.ToString & "    Dev=" & Name)
                    End If
                Case "DI"
                    ' Takes the text from index 4 and drops its last character. For example, "Dim
                    ' 50%" gives "50%", then "50", which becomes ControlValue 50 for the "Dim
                    ' (value)%" control.
                    Dim cDimLevel As String = MyState.Substring(4)
                    cDimLevel = cDimLevel.Substring(0, cDimLevel.Length - 1)
                    Dim req As CAPI.CAPIControl = hs.CAPIGetSingleControl(hs.GetDeviceRefByName(Name), True, "Dim (value)%", False, False)
                    req.ControlValue = CInt(cDimLevel)
                    Dim response As CAPI.CAPIControlResponse = hs.CAPIControlHandler(req)
                    If response <> CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "DIM  failure=" & response.ToString & "    Dev=" & Name)
                    End If
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Any exception from hs.CreateVar is ignored, so the save through hs.SaveVar is still
    ''' attempted. The message it returns is logged only when it is non-empty.
    ''' </summary>
    Private Sub SaveStatus(HsVar As String, UpbStatus As Dictionary(Of String, String))
        Dim ErrMsg As String
        Try
            ErrMsg = hs.CreateVar(HsVar)
        Catch ex As Exception

        End Try

        ErrMsg = hs.SaveVar(HsVar, UpbStatus)

        If ErrMsg = "" Then
        Else
            hs.WriteLog("UpbSaveStatus", "Error Saving to HS Variable: " & HsVar & ". Error: " & ErrMsg)
        End If
    End Sub

    ''' <summary>
    ''' Returns a new empty dictionary instead of Nothing when hs.GetVar yields nothing, so callers
    ''' can loop over the result and Add to it without a null check.
    ''' </summary>
    Private Function GetStatus(HsVar As String) As Dictionary(Of String, String)
        Dim UpbStatus As Dictionary(Of String, String) = hs.GetVar(HsVar)
        If UpbStatus Is Nothing Then
            Return New Dictionary(Of String, String)
        End If

        Return UpbStatus

    End Function

    ''' <summary>
    ''' Builds a device-name-to-status snapshot for every device in the link named TargetLinkName.
    ''' It reads the link and device tables from the export file named by the INI setting, then asks
    ''' for each device's current status by name.
    ''' </summary>
    Public Function UpbRetrieveStatus(ByVal TargetLinkName As String) As Dictionary(Of String, String)
        Dim DevicesCount As Integer = 0
        Dim LinksCount As Integer = 0
        Dim LinkedDevicesCount As Integer = 0

        Dim Line As String
        Dim Words() As String
        Dim Name As String
        Dim LinkNumber As Integer
        Dim MyState As String
        Dim UpbStatus As New Dictionary(Of String, String)

        Dim Devices As New Dictionary(Of Integer, String)
        Dim LinkDevices As New Dictionary(Of String, Integer)

        'clear the output and temp arrays
        LinkDevices.Clear()
        Devices.Clear()
        UpbStatus.Clear()


        Dim FileName As String = hs.GetINISetting("UPSTART", "export_file", "", "UPBSpud.ini")

        ' Lines are comma-separated, with a record type in field 0. Type 2 is a link, with its
        ' number in field 1 and its name in field 2. Type 3 is a device, with its id in field 1
        ' and its name from fields 11 and 12. Type 4 ties a device id in field 3 to a link number
        ' in field 4, and type 1 stops reading. Type 2 and 3 lines must come before the type 4
        ' lines that use them, since lookups see only what has been read so far.
        Using reader As StreamReader = New StreamReader(FileName)
            Do
                Line = reader.ReadLine()
                Console.WriteLine(Line)
                If Not Line Is Nothing Then
                    DevicesCount += 1
                    ' Appending one more field keeps index 12 present on a device line whose last
                    ' field is index 11.
                    Line = Line & ",00"
                    Words = Line.Split(Convert.ToChar(","))
                    Select Case Words(0)
                        Case "1"
                            Exit Do 'Done, we have everything already
                        Case "2"
                            LinksCount += 1
                            Console.WriteLine(Words(2))
                            If Words(2).Trim = TargetLinkName Then
                                ' If no type 2 line carries the target name, LinkNumber stays 0,
                                ' and type 4 lines are then compared with 0.
                                LinkNumber = CInt(Words(1))
                            End If
                        Case "3"
                            ' A device with 2 in field 8 gets a second Devices entry at its id +
                            ' 10000; for example, id 7 is also stored at 10007. That extra key
                            ' serves only as a marker in the type 4 case. A repeated id makes
                            ' Devices.Add throw.
                            If CInt(Words(8)) = 2 Then
                                LinkedDevicesCount += 2
                                Devices.Add(CInt(Words(1)), Words(11).Trim & " " & Words(12).Trim)
                                Devices.Add(CInt(Words(1)) + 10000, Words(11).Trim & " " & Words(12).Trim)
                            Else
                                LinkedDevicesCount += 1
                                Devices.Add(CInt(Words(1)), Words(11).Trim & " " & Words(12).Trim)
                            End If

                        Case "4"
                            If CInt(Words(4)) = LinkNumber Then
                                ' For a marked device, the name is stored twice, with " - Ch 1"
                                ' and " - Ch 2" suffixes. The ContainsKey checks keep each name
                                ' once when several type 4 lines repeat it.
                                If Devices.ContainsKey(CInt(Words(3)) + 10000) Then
                                    Name = Devices.Item(CInt(Words(3))) & " - Ch 1"
                                    If Not LinkDevices.ContainsKey(Name) Then
                                        LinkDevices.Add(Name, CInt(Words(4)))
                                    End If
                                    Name = Devices.Item(CInt(Words(3))) & " - Ch 2"
                                    If Not LinkDevices.ContainsKey(Name) Then
                                        LinkDevices.Add(Name, CInt(Words(4)))
                                    End If

                                Else
                                    Name = Devices.Item(CInt(Words(3)))
                                    If Not LinkDevices.ContainsKey(Name) Then
                                        LinkDevices.Add(Name, CInt(Words(4)))
                                    End If
                                End If
                            End If

                    End Select
                End If
            Loop While Not Line Is Nothing
            reader.Close()
        End Using

        ' Each collected name is looked up again as a device name, and that device's status text
        ' is stored. This is the text UpbRestoreStates later reads by its first two letters.
        For Each DeviceName As String In LinkDevices.Keys
            Dim DeviceRef As Integer = hs.GetDeviceRefByName(DeviceName)
            MyState = hs.CAPIGetStatus(DeviceRef).Status
            ' LinkDevices keys are unique, so this Add never meets a duplicate name.
            UpbStatus.Add(DeviceName, MyState)
            hs.WriteLog("UpbSave", "Saving Current State for: " & DeviceName & ":" & MyState)
        Next

        Return UpbStatus

    End Function
End Class
