' Handles voice requests that send a robot vacuum to clean one area while lighting the rooms on
' its route. Each Clean method first asks CheckRoomba whether the robot is ready. It then saves
' the current states of the named rooms' lights under SaveName, turns them on, and runs another
' script with a routine name that starts the vacuum. RoombaFinished and AlexaRoombaStop restore
' the lights saved under that same name. A second path adds feature refs by category to AllRefs
' through ProcessRoom, and AlexaRoombaNextRoom later saves and switches on those refs. A third
' path reads link definitions from an exported file, records the current state of each linked
' light in a HomeSeer variable, and switches on a link; UpbRestoreStates can replay recorded ON,
' OFF and DIM states.
Imports System.IO
Imports HomeSeerAPI
Imports System.Windows.Forms
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Logging
Imports tenGlobalMethods
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading.Thread

Public Class AlexaRoomba
    ''' <summary>
    ''' Name of the HomeSeer variable holding the accumulated light-name to status dictionary;
    ''' GetStatus reads it and SaveStatus writes it, both through AddLightsToStatusList.
    ''' </summary>
    Const RoombaHsVar As String = "RoombaStatusList"
    ''' <summary>
    ''' Key that every save and restore call passes, so the lights saved by a Clean method are the
    ''' ones RoombaFinished and AlexaRoombaStop restore; it is also the log source used by Log.
    ''' </summary>
    Const SaveName = "AlexaRoomba"
    ''' <summary>
    ''' Feature refs gathered by ProcessRoom, kept free of duplicates; it lives only as long as this
    ''' instance and is what AlexaRoombaNextRoom switches on and AlexaRoombaStop counts.
    ''' </summary>
    Private AllRefs As New List(Of Integer)

    ''' <summary>
    ''' Development entry point that drives CleanKitchen with sample request text.
    ''' </summary>
    Sub Main(ByVal Parms As Object)
        'TEST here for dev in visual studio.
        CleanKitchen("clean this here room")
        Exit Sub
    End Sub

    'MAIN Entry points for this script

    Public Function RoombaFinished(Parm As Object) As String
        ' Restores whatever a Clean method saved under SaveName; any non-empty return string is
        ' treated as an error.
        Dim rc1 = ten.RestoreDeviceStates(valbedex, SaveName, True)
        If rc1 <> "" Then
            valbedex.WriteLog(ELogType.Error, "RestoreDeviceStates RC: " & rc1, "RoombaFinished")
            Return "Their was an error attempting to restore lights to their prior state, check home seer log"

        End If
        Return "Roomba is finished"
    End Function
    ''' <summary>
    ''' Unlike most of the other Clean methods, the save, switch-on and start steps here sit inside
    ''' a Try, so a failure is logged and the success reply is still returned.
    ''' </summary>
    Public Function CleanKitchen(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Kitchen"}
        ' An empty string means ready; any other value ends the request before lights are saved or
        ' changed, so nothing is left to restore.
        Dim error1 = CheckRoomba()
        If error1 <> "" Then
            Return "roomba unavailable, please try later"
        End If
        Try

            Dim rc1 As String
            ' Saving must come before DeviceOn so the restore brings back the states from before
            ' the lights were switched on; neither return code is checked.
            rc1 = ten.SaveDeviceStates(valbedex, SaveName, Rooms)
            rc1 = ten.DeviceOn(valbedex, Rooms, False, True)
            ' The vacuum is started indirectly by running another script's Main with a routine
            ' name; the returned value is converted but discarded.
            valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaKitchen", True, False).ToString()
        Catch ex As Exception
            valbedex.WriteLog(ELogType.Error, "Exception: " & ex.Message, "CleanKitchen")
        End Try
        Return "OK, I told Roomba to vacuum the kitchen floor"

    End Function

    ''' <summary>
    ''' Same save, switch-on and start sequence as CleanKitchen, but the reason string from
    ''' CheckRoomba is read back to the user inside the refusal.
    ''' </summary>
    Public Function CleanHallway(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        Try

            rc = ten.SaveDeviceStates(valbedex, SaveName, Rooms)
            rc = ten.DeviceOn(valbedex, Rooms, False, True)
            valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaHallway", True, False).ToString()

        Catch ex As Exception
            valbedex.WriteLog(ELogType.Error, "Exception: " & ex.Message, "CleanHallway")
        End Try
        Return "OK, I told Roomba to vacuum the foyer and hallways"

    End Function
    ''' <summary>
    ''' No Try block here, so an exception from the save, switch-on or script call reaches the
    ''' caller instead of being logged.
    ''' </summary>
    Public Function CleanTable(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Kitchen"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)

        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaTable", True, False)

        Return "OK, I told Roomba to vacuum the kitchen table area"

    End Function


    ''' <summary>
    ''' Lights the rooms between the kitchen and the sunroom before starting the sunroom routine.
    ''' </summary>
    Public Function CleanSunroom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Kitchen", "Sunroom"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaSunroom", True, False)
        Return "OK, I told Roomba to vacuum the sun room"
    End Function


    ''' <summary>
    ''' Same room list as CleanTable; only the routine name passed to the script and the reply
    ''' differ.
    ''' </summary>
    Public Function CleanKitchenTable(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Kitchen"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaKitchenTable", True, False)
        Return "OK, I told Roomba to vacuum the entire kitchen"
    End Function


    ''' <summary>
    ''' Combines the kitchen and sunroom room lists and starts a single routine that covers both
    ''' areas.
    ''' </summary>
    Public Function CleanKitchenTableSunroom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Kitchen", "Sunroom"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaKitchenTableSunroom", True, False)
        Return "OK, I told Roomba to vacuum the entire kitchen and sun room"

    End Function
    ''' <summary>
    ''' The three great room methods light the same three rooms and differ only in routine name and
    ''' reply.
    ''' </summary>
    Public Function CleanEastGreatRoom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Sunroom", "Dining Room"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)

        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaEastGreatRoom", True, False)
        Return "OK, I told Roomba to vacuum the east side of the great room"
    End Function

    Public Function CleanWestGreatRoom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Sunroom", "Dining Room"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaWestGreatRoom", True, False)
        Return "OK, I told Roomba to vacuum the west side of the great room"
    End Function

    Public Function CleanEastWestGreatRoom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Sunroom", "Dining Room"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaEastWestGreatRoom", True, False)
        Return "OK, I told Roomba to vacuum the great room"

    End Function

    ''' <summary>
    ''' The laundry route lights the kitchen side of the house and the laundry room.
    ''' </summary>
    Public Function CleanLaundryRoom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Kitchen", "Laundry"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaLaundry", True, False)
        Return "OK, I told Roomba to vacuum the laundry room"

    End Function


    ''' <summary>
    ''' The hallway rooms are lit along with the destination room, a pattern shared by the bedroom
    ''' and bath methods below.
    ''' </summary>
    Public Function CleanGuestBath(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway", "Guest Bath"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaGuestBath", True, False)

        Return "OK, I told Roomba to vacuum the hallway bath room"

    End Function

    Public Function CleanOffice(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway", "Office"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaOffice", True, False)
        Return "OK, I told Roomba to vacuum the office"

    End Function


    Public Function CleanMasterBedroom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway", "Master Bedroom"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaMasterBedroom", True, False)
        Return "OK, I told Roomba to vacuum the master bedroom"

    End Function

    Public Function CleanMasterBath(AlexaRequest As String) As String
        ' Five rooms are lit because the master bath is reached through the master bedroom list
        ' entry as well as the hallway rooms.
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway", "Master Bedroom", "Master Bath"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaMasterBath", True, False)
        Return "OK, I told Roomba to vacuum the master bath room"
    End Function


    Public Function CleanFrontBedroom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway", "Front Bedroom"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaFrontBedroom", True, False)
        Return "OK, I told Roomba to vacuum the front bed room"
    End Function

    Public Function CleanMiddleBedroom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway", "Middle Bedroom"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaMiddleBedroom", True, False)
        Return "OK, I told Roomba to vacuum the middle bed room"
    End Function

    Public Function CleanJackAndJillBath(AlexaRequest As String) As String
        ' Both bedrooms are lit in addition to the bath; the routine name is passed exactly as
        ' written, with a lowercase first letter.
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway", "Middle Bedroom", "Front Bedroom", "J and J Bath"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "roombaJackAndJillBath", True, False)
        Return "OK, I told Roomba to vacuum the jack and jill bath"
    End Function


    ''' <summary>
    ''' Differs from the other Clean methods: it speaks a reminder first and pauses before starting
    ''' the routine.
    ''' </summary>
    Public Function CleanDiningRoom(AlexaRequest As String) As String
        Dim Rooms() As String = {"Great Room", "Dining Room", "Hallway"}
        Dim rc = CheckRoomba()
        If rc <> "" Then
            Return "roomba not ready to clean. " & rc & ". please try later"
        End If


        ' The text before the pipe is sent together with the message, in the same format
        ' CheckRoomba uses for its not-connected announcement.
        valbedex.RunScriptFunc("AlexaSpeak.vb", "Main", "Kitchen|remember to remove roomba brushes before cacuuming the dining room", True, True)
        ten.SaveDeviceStates(valbedex, SaveName, Rooms)
        ten.DeviceOn(valbedex, Rooms, False, True)
        ' Three-second pause between switching the lights on and starting the vacuum routine.
        hs.WaitSecs(3)
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "roombaDiningRoom", True, False)
        Return "OK, I told Roomba to vacuum the dining room"

    End Function


    ''' <summary>
    ''' Starts the return-home routine directly, with no status check and no change to the lights.
    ''' </summary>
    Public Sub GoHome(AlexaRequest As String)
        valbedex.WriteLog(ELogType.Info, "Will tell Alexa to send Roomba Home", "GoHome")
        valbedex.RunScriptFunc("RunAlexaRoutine.vb", "Main", "RoombaGoHome", True, False)
        Exit Sub
    End Sub

    'End all Roomba cleaning 

    Friend Function CheckRoomba() As String
        Dim StatusRef As Integer
        ' Both features are found by device and feature full name; their values are read as
        ' numbers and their status text is read only when it is needed for a message.
        Dim ErrorRef As Integer = ten.GetFeatureRefByFullname(hs, "Plugin iRobot Roomba", "Plugin iRobot Error", False)
        StatusRef = ten.GetFeatureRefByFullname(hs, "Plugin iRobot Roomba", "Plugin iRobot Status", False)
        Dim ErrorValue As Double = CDbl(valbedex.GetPropertyByRef(ErrorRef, EProperty.Value))
        Dim StatusValue As Double = CDbl(valbedex.GetPropertyByRef(StatusRef, EProperty.Value))
        valbedex.WriteLog(ELogType.Info, "Checking Roomba status before cleaning job", "CheckRoomba")
        ' This event fires on every check, including checks that end in a refusal.
        hs.TriggerEvent("ShowRoombaStarting")
        ' Error values above 10000 are reported as a lost connection and take priority over every
        ' other case; for example, error 0 with status 3 skips the two error branches and returns
        ' "Roomba status is " followed by the status text.
        If ErrorValue > 10000 Then
            valbedex.RunScriptFunc("AlexaSpeak.vb", "Main", "Kitchen|Roomba not talking to home seer, try again later", True, True)
            valbedex.WriteLog(ELogType.Info, "Roomba is not connected to HS/iRobot, will still send request to clean to Alexa", "CheckRoomba")
            Return "Roomba not connected to home seer"
        ElseIf ErrorValue <> 0 Then
            Dim ErrorText As String = valbedex.GetPropertyByRef(ErrorRef, EProperty.Status).ToString
            valbedex.RunScriptFunc("AlexaSpeak.vb", "Main", "Roomba cannot clean now because her status is " & ErrorText, True, True)
            valbedex.WriteLog(ELogType.Info, "Roomba cannot clean now because her status is " & ErrorText, "CheckRoomba")
            Return "Roomba error is " & ErrorText
        ElseIf StatusValue <> 0 Then
            Dim StatusText As String = valbedex.GetPropertyByRef(StatusRef, EProperty.Status).ToString
            valbedex.RunScriptFunc("AlexaSpeak.vb", "Main", "Roomba is not ready to clean as she is " & StatusText, True, True)
            valbedex.WriteLog(ELogType.Info, "Roomba is not ready to clean as she is " & StatusText, "CheckRoomba")
            Return "Roomba status is " & StatusText
        Else
            Return ""
        End If
    End Function

    'Now Alexa "Continue cleaning"
    Public Function AlexaRoombaNextRoom(AlexaRequest As String) As String

        Dim VDictionary As New Dictionary(Of String, String)()
        Dim vPairs As String()
        Dim vPair As String()
        Dim s As String()
        Dim Room1 As String
        Dim cleaningString As String
        'Pipe| delimeted  string, AlexaRequest comes in like this:
        'vPairs(0) is a pipe delimeted string of vpair(0),  which is like ("BuroEntry","state:on")
        'vPairs(1) is continue cleaning or not          
        Log("AlexaRoombaNextRoom Input: " & AlexaRequest)
        ' An empty request still yields one empty segment, which matches no finishing word and
        ' produces the reprompt.
        vPairs = AlexaRequest.Split(Convert.ToChar("|")) 'splits the request at the pipe characters

        Room1 = vPairs(0).ToUpper.Trim.ToUpper
        s = Room1.Split(Convert.ToChar(" "))
        ' For example, "done|yes" becomes "DONE" and ends the dialog; a room name such as
        ' "KITCHEN" gets the reprompt and adds nothing to AllRefs.
        If Room1 = "NO" Or Room1 = "NONE" Or Room1 = "DONE" Or Room1 = "FINISHED" Then
            Log("AlexaRoombaNextRoom Dialog Finished because Input: " & Room1)

            ' Saves AllRefs under the same SaveName the Clean methods use, so RoombaFinished and
            ' AlexaRoombaStop restore these lights as well.
            ten.SaveDeviceStates(valbedex, SaveName, AllRefs)
            ten.DeviceOn(valbedex, AllRefs, False, True)
            ' The count covers every ref gathered on this instance, and it is zero if ProcessRoom
            ' has not run.
            cleaningString = "ok, ready to run roomba.  turning on " & AllRefs.Count.ToString() & " lights."
            Return cleaningString
        Else
            Return "i did not understand that. tell me another room name or say FINISHED?"
        End If
    End Function
  
    ''' <summary>
    ''' Room helpers share one pattern: capture the states of the lights behind a link from the
    ''' export file, merge them into the saved list before changing anything, then send "Snap On" to
    ''' the link device found by name; the control response is not checked.
    ''' </summary>
    Friend Sub Laundry()

        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Laundry Ceiling Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Laundry Ceiling Link"), True, "Snap On", False, False))

    End Sub

    Friend Sub SunRoom()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("MissouriRoomLights")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("MissouriRoomLights"), True, "Snap On", False, False))

    End Sub

    Friend Sub MasterBedroom()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Master Bedroom All OFF")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bedroom All OFF"), True, "Snap On", False, False))

    End Sub

    Friend Sub GuestBath()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Guest Bathroom Light Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Guest Bathroom Light Link"), True, "Snap On", False, False))

    End Sub

    ''' <summary>
    ''' Status is captured for the link named "JandJ Roomba Link", while the Snap On control goes to
    ''' the device named "JandJ ALL Link".
    ''' </summary>
    Friend Sub JackJill()

        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("JandJ Roomba Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("JandJ ALL Link"), True, "Snap On", False, False))

    End Sub

    Friend Sub FrontBedroom()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Front Bedroom ALL Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom ALL Link"), True, "Snap On", False, False))

    End Sub

    Friend Sub MiddleBedroom()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Middle Bedroom ALL Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom ALL Link"), True, "Snap On", False, False))

    End Sub


    Friend Sub Kitchen()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Kitchen OFF Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen OFF Link"), True, "Snap On", False, False))

    End Sub
    ''' <summary>
    ''' This room uses category refs through ProcessRoom instead of the link export, so it only adds
    ''' to AllRefs and switches no lights itself.
    ''' </summary>
    Friend Sub GreatRoom()

     
        ProcessRoom("GreatRoom")

    End Sub

    Friend Sub HallWay()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Hallway Ceiling Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hallway Ceiling Link"), True, "Snap On", False, False))
    End Sub


    Friend Sub DiningRoom()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Dining Room Ceiling")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Dining Room Ceiling"), True, "Snap On", False, False))
    End Sub


    Friend Sub Foyer()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Foyer Ceiling Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Foyer Ceiling Link"), True, "Snap On", False, False))
    End Sub


    Friend Sub Office()


        Dim SFollowerStatus As New Dictionary(Of String, String)

        Dim Response As CAPI.CAPIControlResponse

        SFollowerStatus = UpbRetrieveStatus("Office Ceiling Link")

        AddLightsToStatusList(SFollowerStatus)

        Response = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Office Ceiling Link"), True, "Snap On", False, False))

    End Sub

    ''' <summary>
    ''' Restores with False where RoombaFinished passes True; the count in the reply comes from
    ''' AllRefs, not from what was restored.
    ''' </summary>
    Public Function AlexaRoombaStop(ByVal AlexaRequest As String) As String
        Dim rc = ten.RestoreDeviceStates(valbedex, SaveName, False)
        Return "Now restoring " + AllRefs.Count.ToString() + " lights to their original state"
    End Function


#Region "Upb Lights for followers" 'get status of UPB devices and restore them.  Normally called from the calling script.

    ''' <summary>
    ''' Merges a freshly captured status list into the saved one; existing names keep their first
    ''' captured state. For example, a light saved as "OFF" and captured again as "ON" after a Snap
    ''' On stays "OFF".
    ''' </summary>
    Private Sub AddLightsToStatusList(StatusList As Dictionary(Of String, String))
        'add, or update what is saved in the Homseeer saved variable containing all ligths the script has turned on from other scripts
        Dim UpbStatus As New Dictionary(Of String, String)
        UpbStatus = GetStatus(RoombaHsVar)
        For Each pData In StatusList
            'pData.Key = LightName, pData.Value = the status eg 'ON'
            'check if in Homeseer saved list already
            If UpbStatus.Keys.Contains(pData.Key.ToString) Then
            Else
                UpbStatus.Add(pData.Key, pData.Value)
            End If
        Next
        'save the updated status back to hs
        SaveStatus(RoombaHsVar, UpbStatus)

    End Sub

    ''' <summary>
    ''' Chooses the command from the first two uppercase characters of each saved state; prefixes
    ''' other than ON, OF and DI are skipped, and a state shorter than two characters throws from
    ''' Substring.
    ''' </summary>
    Private Sub UpbRestoreStates(DeviceStates As Dictionary(Of String, String))
        'restore the light states. 
        For Each pData In DeviceStates
            Dim DeviceName As String
            Dim state As String
            DeviceName = pData.Key.ToString
            state = pData.Value.ToString

            Select Case state.ToUpper.Substring(0, 2)
                Case "ON"
                    ' If command is appropriate for the device
                    Dim CResponse = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName(DeviceName), True, "On", False, False))
                    If Not CResponse = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "ON failure=" & CResponse.ToString & "    Dev=" & DeviceName)
                    End If
                Case "OF"
                    Dim CResponse = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName(DeviceName), True, "Off", False, False))
                    If Not CResponse = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "OFF failure=" & CResponse.ToString & "    Dev=" & DeviceName)
                    End If
                Case "DI"
                    ' For "DIM 34%", Substring(4) gives "34%", dropping the last character gives
                    ' "34", and that becomes the control value.
                    Dim NumOnly As String = state.Substring(4)
                    NumOnly = NumOnly.Substring(0, NumOnly.Length - 1) 'finally, send the dim level
                    Dim CC As CAPI.CAPIControl = hs.CAPIGetSingleControl(hs.GetDeviceRefByName(DeviceName), True, "Dim (value)%", False, False)
                    CC.ControlValue = CInt(NumOnly)
                    Dim CResponse = hs.CAPIControlHandler(CC)
                    If Not CResponse = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "DIM  failure=" & CResponse.ToString & "    Dev=" & DeviceName)
                    End If
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Any exception from CreateVar is ignored, so SaveVar is attempted whether or not creation
    ''' succeeded; an empty return from SaveVar is success and anything else is logged.
    ''' </summary>
    Private Sub SaveStatus(HsVar As String, UpbStatus As Dictionary(Of String, String))
        Dim rc As String

        Try
            rc = hs.CreateVar(HsVar)
        Catch ex As Exception

        End Try

        rc = hs.SaveVar(HsVar, UpbStatus)
        If rc = "" Then
        Else
            hs.WriteLog("UpbSaveStatus", "Error Saving to HS Variable: " & HsVar & ". Error: " & rc)
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty dictionary when the variable holds nothing, so callers can merge into it
    ''' without checking for null.
    ''' </summary>
    Private Function GetStatus(HsVar As String) As Dictionary(Of String, String)

        'retreieve current status of what devices are on
        Dim UpbStatus As Dictionary(Of String, String) = hs.GetVar(HsVar)
        If UpbStatus Is Nothing Then
            Return New Dictionary(Of String, String)() 'return EMPTY list

        End If

        Return UpbStatus
    End Function

    ''' <summary>
    ''' Parses the export file named in the INI setting in one pass and relies on line order: room
    ''' lines set HouseCode and subdevice lines fill UpbSubDevices, and both must come before the
    ''' link lines that read them. The matching light names are then looked up by name to read their
    ''' current status text.
    ''' </summary>
    Public Function UpbRetrieveStatus(ByVal TargetLinkName As String) As Dictionary(Of String, String)
        Dim HouseCode As Integer = 0 ' the HS hscode of the upb(homeseer house code)

        Dim c As Integer = 0
        Dim rooms As Integer = 0
        Dim fields As Integer = 0
        Dim SubDevice As String
        Dim line As String
        Dim pairs As String()
        Dim SubDeviceName As String
        Dim LinkName As String
        Dim room As String
        Dim UpbList As New Dictionary(Of String, String) 'To Hold Upb Light names and their current state: In,  Light Name, prev state eg :ON, OFF, DIM 34%         
        Dim UpbSubDevices As New Dictionary(Of Integer, String) 'To Hold Upb Sub devices with UpbAdress (ideviceaddress) and their Names:  In UpbAddress, SubdevName
        Dim UpbLightNames As New Dictionary(Of String, Integer) 'To Hold Upb Light names and their  unique recognizable name "Dining Area Ceiling - CH 1"
        Dim UpbRooms As New Dictionary(Of String, String) 'to hold the rooms name and hscode from upstart: upb address (same as HS: dev_code) = 1st Space last space

        UpbLightNames.Clear()
        UpbSubDevices.Clear()
        UpbList.Clear()

        ' The path comes from the INI setting; with the empty default, opening the StreamReader
        ' throws.
        Dim INIPath As String = hs.GetINISetting("UPSTART", "export_file", "", "UPBSpud.ini")

        Using sr As New StreamReader(INIPath)
            Do  'parse the lights and their links(the links are assigned to e.g."master bed room" or "dining area"
                line = sr.ReadLine()
                Console.WriteLine(line)
                If line IsNot Nothing Then
                    c = c + 1
                    'because we are splitting and we cant get more fields than we have characters
                    line &= ",00"

                    pairs = line.Split(Convert.ToChar(","))

                    'now pairs(0) is the field code (which we have "code,prop,value" format for          

                    Select Case pairs(0)
                        ' A line with field code "1" ends parsing, and any lines after it are
                        ' ignored.
                        Case "1" ' home type FCode
                            Exit Do
                        Case "2" 'room
                            'front bedroom name is ,2,38,00,Front Bedroom,02,0000,0100,1C:00:00:00:02,00,00,003,Bedroom
                            'we need to get building code 38 that equals our target link name, then in area we save building code = room e.g", 53 = Dining Area
                            rooms = rooms + 1
                            Console.WriteLine(pairs(2))

                            ' The comparison is case-sensitive and uses the trimmed third field;
                            ' if several rooms match, the last one sets HouseCode, and if none
                            ' match HouseCode stays 0.
                            If pairs(2).Trim = TargetLinkName Then
                                HouseCode = CInt(pairs(1))

                            End If

                        Case "3" 'subdevice
                            ' A channel count of 2 stores the same name twice, under the address
                            ' and under the address plus 10000; for example, address 38 gives keys
                            ' 38 and 10038. A repeated address makes Add throw.
                            If CInt(pairs(8)) = 2 Then 'a subdevice with 2 channels
                                fields = fields + 2
                                UpbSubDevices.Add(CInt(pairs(1)), pairs(11).Trim & " " & pairs(12).Trim)
                                UpbSubDevices.Add(CInt(pairs(1)) + 10000, pairs(11).Trim & " " & pairs(12).Trim)
                            Else
                                fields = fields + 1
                                UpbSubDevices.Add(CInt(pairs(1)), pairs(11).Trim & " " & pairs(12).Trim)
                            End If

                        Case "4" 'light/link                                         

                            ' Only links whose fifth field equals HouseCode are kept; the fourth
                            ' field must be an address already stored by a subdevice line, or the
                            ' lookup throws.
                            If CInt(pairs(4)) = HouseCode Then ' if this light is a dimmer and (hscode = target ' then add both ch1 and 2
                                ' The presence of the offset key marks a two-channel device, and
                                ' each channel is recorded under the base name with a " - Ch 1" or
                                ' " - Ch 2" suffix.
                                If UpbSubDevices.ContainsKey(CInt(pairs(3)) + 10000) Then
                                    'it is a dimmer
                                    SubDeviceName = UpbSubDevices(CInt(pairs(3)))
                                    LinkName = SubDeviceName & " - Ch 1"
                                    If Not UpbLightNames.ContainsKey(LinkName) Then UpbLightNames.Add(LinkName, CInt(pairs(4)))
                                    SubDeviceName = UpbSubDevices(CInt(pairs(3)) + 10000)
                                    LinkName = SubDeviceName & " - Ch 2"
                                    If Not UpbLightNames.ContainsKey(LinkName) Then UpbLightNames.Add(LinkName, CInt(pairs(4)))
                                Else
                                    SubDeviceName = UpbSubDevices(CInt(pairs(3)))
                                    If Not UpbLightNames.ContainsKey(SubDeviceName) Then UpbLightNames.Add(SubDeviceName, CInt(pairs(4)))

                                End If


                            End If
                    End Select

                End If
            Loop Until line Is Nothing
            sr.Close()
        End Using

        'now get the homeseer ref for the devices and get the status and add to hsdevices
        For Each pData In UpbLightNames.Keys
            'pData is the key to the UniquelightsList (the key is the Light name we display in our list
            Dim StatusDev = pData
            Dim DRef As Integer
            Dim DStatus As String

            ' Device lookup is by the composed light name, so it must match the HomeSeer device
            ' name exactly; the status text stored here is what UpbRestoreStates later reads by
            ' prefix.
            DRef = hs.GetDeviceRefByName(StatusDev)
            DStatus = hs.CAPIGetStatus(DRef).Status
            ' Keys come from UpbLightNames, which is already free of duplicates, so this Add does
            ' not collide.
            UpbList.Add(StatusDev, DStatus)
            hs.WriteLog("UpbSave", "Saving Current State for: " & StatusDev & ":" & DStatus)
        Next

        Return UpbList


    End Function

#End Region 'Upb for followers

    Friend Sub Log(s As String)
        valbedex.WriteLog(ELogType.Info, s, SaveName)
    End Sub
    ''' <summary>
    ''' Gets the refs for a category name and appends only the ones not already in AllRefs; for
    ''' example, refs {5, 7} added to AllRefs {7} leave {7, 5}.
    ''' </summary>
    Friend Sub ProcessRoom(Room As String)
        Dim RoomRefs = New List(Of Integer)
        Dim feature As Integer

        RoomRefs = ten.GetRefsByCategoryName(valbedex, Room)
        For Each feature In RoomRefs
            If AllRefs.Contains(feature) Then

            Else
                AllRefs.Add(feature)
            End If

        Next

    End Sub
End Class
