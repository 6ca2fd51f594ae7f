' Pushes server-originated messages out to connected touch clients and handles two
' client-to-server commands. Each outbound method locks ClientTable.SyncRoot, walks every
' ClientConnection, and skips entries flagged ReadyToRemove. It then filters by authentication,
' client type or a case-insensitive name match, and writes a pipe-delimited command ending in
' Chr(2) through SendData. Speak first resolves or synthesizes an audio file, caching the last
' text and file in shared fields, then sends its bytes base64-encoded. ClientList builds a name
' list keyed with a running counter, and the command handlers parse Command_Args.parms, then reply
' with numbered errors or call ReplySuccess.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Scheduler
Imports SyvoNia
Imports System.Runtime.CompilerServices

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer

    'speak support
    ''' <summary>
    ''' This is the rotating slot number (0 to 39) for temporary speech files.
    ''' </summary>
    Dim fnum As Integer
    ''' <summary>
    ''' Text of the last successful Speak call; paired with last_speech_file so an identical repeat
    ''' call reuses the existing audio file instead of synthesizing again.
    ''' </summary>
    Dim last_speech_text As String
    ''' <summary>
    ''' Full path of the audio file sent by the last successful Speak call; it is only set once the
    ''' file was read and found non-empty.
    ''' </summary>
    Public last_speech_file As String

    ''' <summary>
    ''' Counter appended to names in ClientList so that clients sharing a name still get distinct
    ''' SortedList keys; it keeps growing across calls.
    ''' </summary>
    Private client_tag As Integer
    'Send data to all clients


    Public Sub SendToClients(ByVal strMessage As String)
        ' Holding the table's SyncRoot for the whole loop keeps other code that also locks it from
        ' adding or removing clients mid-enumeration. Only authenticated, non-designer clients
        ' that are not marked for removal receive the message, and a failure on one client is
        ' swallowed so the rest still get it.
        SyncLock (ClientTable.SyncRoot)
            Try
                For Each de As DictionaryEntry In ClientTable
                    Dim xConnection As ClientConnection = CType(de.Value, ClientConnection)

                    Try
                        If Not xConnection Is Nothing Then
                            If Not xConnection.ReadyToRemove And xConnection.IsAuthenticated = True Then
                                If Not xConnection.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                                    Try
                                        ' The control characters are swapped for bracketed markers
                                        ' only in this logged copy so the debug line stays
                                        ' readable; SendData below gets the original, unaltered
                                        ' message.
                                        Dim s As String = strMessage
                                        s = s.Replace(Chr(3), "[3]")
                                        s = s.Replace(Chr(4), "[4]")
                                        s = s.Replace(Chr(2), "[2]")
                                        s = s.Replace(Chr(6), "[6]")
                                        s = s.Replace(Chr(5), "[5]")
                                        WriteDebug("SendToClient " & xConnection.Name & " Data:" & s)
                                        xConnection.SendData(strMessage)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Mirror of SendToClients for designer connections only: the type test is inverted and the
    ''' message is logged without escaping its control characters. Failures per client are
    ''' swallowed.
    ''' </summary>
    Public Sub SendToDesignerClients(ByVal strMessage As String)
        SyncLock (ClientTable.SyncRoot)
            For Each de As DictionaryEntry In ClientTable
                Dim xConnection As ClientConnection = CType(de.Value, ClientConnection)

                Try
                    If Not xConnection Is Nothing Then
                        If Not xConnection.ReadyToRemove And xConnection.IsAuthenticated = True Then
                            If xConnection.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then

                                Try
                                    WriteDebug("SendToDesignerClient " & xConnection.Name & " Data:" & strMessage)
                                    xConnection.SendData(strMessage)
                                Catch ex As Exception
                                End Try

                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' ActionNum is cast to the Actions enum and its member name goes on the wire, e.g.
    ''' "CLIENTACTION|Name|parm1|parm2" followed by Chr(2). The destination may hold several
    ''' pipe-separated client names, each trimmed and compared ignoring case. Unlike SendToClients,
    ''' authentication and client type are not checked. The first send exception is logged and
    ''' returns False, leaving later clients unsent.
    ''' </summary>
    Public Function ClientAction(ByVal ActionNum As Integer, ByVal strDestination As String, Optional parm1 As String = "", Optional parm2 As String = "") As Boolean
        If strDestination Is Nothing Then strDestination = ""
        Dim strAction As String = "" 'ClientAction|'ActionName'|'ActionParameters'
        Dim testAction As Actions = ActionNum
        ' Enum.GetName returns Nothing for a number that is not a defined member, which then
        ' concatenates into the command as an empty action name.
        Dim actionName As String = [Enum].GetName(GetType(Actions), testAction)
        Dim dest(0) As String
        ' Example: "Den|Kitchen" gives two destinations; "Den" alone stays a single-element array
        ' without splitting.
        If strDestination.Contains("|") Then
            dest = strDestination.Split("|")
        Else
            dest(0) = strDestination
        End If

        For Each sDest In dest
            If sDest IsNot Nothing Then
                SyncLock (ClientTable.SyncRoot)
                    For Each de As DictionaryEntry In ClientTable
                        Dim xConnection As ClientConnection = CType(de.Value, ClientConnection)
                        If Not xConnection Is Nothing Then
                            If ((Not xConnection.ReadyToRemove)) Then
                                Try
                                    ' A blank destination entry matches every non-removed client,
                                    ' so each one is sent the same command.
                                    If sDest.Trim() = "" Then
                                        strAction = "CLIENTACTION|" & actionName & "|" & parm1 & "|" & parm2 & Chr(2)
                                        WriteDebug("Client action to single client from ALL: " & strAction)
                                        xConnection.SendData(strAction)
                                    ElseIf sDest.ToLower.Trim = xConnection.Name.ToLower.Trim Then
                                        strAction = "CLIENTACTION|" & actionName & "|" & parm1 & "|" & parm2 & Chr(2)
                                        WriteDebug("Client action to single client from SINGLE: " & strAction)
                                        xConnection.SendData(strAction)
                                    End If
                                Catch thisex As Exception
                                    WriteMon("HSTouch Server Error", "Sending ClienAction to " & strDestination & ", exception on " & xConnection.Name & ", :" & thisex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                    Return False
                                End Try
                            End If
                        End If
                    Next
                End SyncLock
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Sends "RESTARTCLIENT|" plus Chr(2) to every non-removed client when the destination is
    ''' blank, otherwise only to those whose trimmed name equals it ignoring case. Authentication is
    ''' not checked. The first failing send is logged and stops the loop with False.
    ''' </summary>
    Public Function RestartClientFromAPI(ByVal strDestination As String) As Boolean
        If strDestination Is Nothing Then strDestination = ""
        SyncLock (ClientTable.SyncRoot)
            For Each de As DictionaryEntry In ClientTable
                Dim xConnection As ClientConnection = CType(de.Value, ClientConnection)
                If Not xConnection Is Nothing Then
                    If Not xConnection.ReadyToRemove Then
                        Try

                            If strDestination.Trim() = "" Then
                                xConnection.SendData("RESTARTCLIENT|" & Chr(2))
                            ElseIf strDestination.ToLower.Trim = xConnection.Name.ToLower.Trim Then
                                xConnection.SendData("RESTARTCLIENT|" & Chr(2))
                            End If

                        Catch thisex As Exception
                            WriteMon("HSTouch Server Error", "Sending RestartClient command to " & strDestination & ", exception on " & xConnection.Name & ", :" & thisex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                            Return False
                        End Try
                    End If
                End If
            Next
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' A null or empty message and a null duration are rejected with False before any client is
    ''' touched; a blank duration becomes "0". Example: Broadcast("Dinner", "10", "") sends
    ''' "BROADCAST|Dinner|10" with Chr(2) to every non-removed client. As with RestartClientFromAPI,
    ''' the first send error returns False.
    ''' </summary>
    Public Function Broadcast(ByVal strMessage As String, ByVal strDuration As String, ByVal strDestination As String) As Boolean
        If strDestination Is Nothing Then strDestination = ""
        If strMessage Is Nothing Then Return False
        If strMessage = "" Then Return False
        If strDuration Is Nothing Then Return False

        If strDuration.Trim() = "" Then strDuration = "0"
        SyncLock (ClientTable.SyncRoot)
            For Each de As DictionaryEntry In ClientTable
                Dim xConnection As ClientConnection = CType(de.Value, ClientConnection)
                If Not xConnection Is Nothing Then
                    If Not xConnection.ReadyToRemove Then
                        Try

                            'Broadcasts are performed as a command "BROADCAST|"strText"|'strDuration'"
                            If strDestination.Trim() = "" Then
                                xConnection.SendData("BROADCAST|" & strMessage & "|" & strDuration & Chr(2))
                            ElseIf strDestination.ToLower.Trim = xConnection.Name.ToLower.Trim Then
                                xConnection.SendData("BROADCAST|" & strMessage & "|" & strDuration & Chr(2))
                            End If

                        Catch thisex As Exception
                            WriteMon("HSTouch Server Error", "Sending broadcast to " & strDestination & ", exception on " & xConnection.Name & ", :" & thisex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                            Return False
                        End Try
                    End If
                End If
            Next
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Returns True after any handled outcome, including a missing file or an exception caught at
    ''' the end; False comes only from a failed synthesis or a per-client send error. No As clause
    ''' is given, so the Boolean values are returned as Object.
    ''' </summary>
    Public Function Speak(ByVal txt As String, ByVal strDestination As String)
        If strDestination Is Nothing Then strDestination = ""
        Try
            WriteDebug("Speak start, txt: " & txt & " Dest: " & strDestination)
            Dim strFilename As String

            'don't create temp filenames for every call to speak .. if the call is exactly the same as the last one to anyplace, use it, (don't loop through all client tables?), if it's new, then create a new one
            If last_speech_text = txt And txt <> "" And last_speech_file <> "" Then 'use previous version 
                ' Reached only when the text matches the previous non-empty call and a file is
                ' remembered; if that file has since been deleted, control jumps into the creation
                ' branch below to rebuild it.
                WriteDebug("Speaking cached voice file: " & last_speech_file)
                strFilename = last_speech_file
                If System.IO.File.Exists(strFilename) = False Then
                    'do it the hard way... recreate the sound file that didnt exist anymore
                    GoTo newvoicefile
                End If
            Else 'create new file
newvoicefile:
                ' Text starting with "FILE:" names an existing audio file rather than words to
                ' synthesize. When the path does not exist as given and is not already under
                ' gExePath, it is tried under gExePath, then gExePath\Media, then
                ' gExePath\wave_files, and the first hit wins. Example: "FILE:chime.wav" found
                ' only in Media becomes gExePath\Media\chime.wav. If none match, a message is
                ' logged and the later existence check reports the warning.
                If txt.StartsWith("FILE:") Then
                    strFilename = txt.Replace("FILE:", "")
                    strFilename = Global_Utils.FixPath(strFilename)

                    If Not System.IO.File.Exists(strFilename) Then
                        If Not strFilename.StartsWith(gExePath) Then
                            If Not System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\" & strFilename)) Then
                                If Not System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\Media\" & strFilename)) Then
                                    If Not System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\wave_files\" & strFilename)) Then
                                        WriteMon("HSTouch Server", "Unable to play file, cannot find file in Media or wave_files dir: " & strFilename, "", 0, "BravoBex", 0, True, 0, 0)
                                    Else
                                        strFilename = Global_Utils.FixPath(gExePath & "\wave_files\" & strFilename)
                                    End If
                                Else
                                    strFilename = Global_Utils.FixPath(gExePath & "\Media\" & strFilename)
                                End If
                            Else
                                strFilename = Global_Utils.FixPath(gExePath & "\" & strFilename)
                            End If
                        End If
                    End If
                Else
                    ' Synthesized speech goes to a rotating temp file: with fnum = 3 the name
                    ' becomes "3speak_temphst.wav" under the application's wave_files folder, and
                    ' fnum then advances, wrapping back to 0 after 39.
                    strFilename = hsiface.GetAppPath() & "\wave_files\speak_temphst.wav"
                    strFilename = strFilename.Replace("speak", fnum.ToString & "speak")
                    strFilename = Global_Utils.FixPath(strFilename)
                    fnum += 1
                    If fnum = 40 Then fnum = 0

                    ' Any leftover file in that slot is removed first so synthesis writes fresh
                    ' content; a delete failure is ignored and synthesis is still attempted.
                    If System.IO.File.Exists(strFilename) Then
                        Try
                            System.IO.File.Delete(strFilename)
                        Catch
                        End Try
                    End If
                    If SpeakToFilelocal(txt, "", strFilename) = False Then
                        Return False
                    End If
                End If
            End If
            If System.IO.File.Exists(strFilename) Then
                Dim ByteArray() As Byte
                ByteArray = System.IO.File.ReadAllBytes(strFilename)
                ' The cache fields are updated only for a readable, non-empty file, and before the
                ' send loop, so a later identical call reuses this file even if sending fails.
                If ByteArray.Length > 0 Then
                    Dim str As String
                    last_speech_text = txt
                    last_speech_file = strFilename
                    SyncLock (ClientTable.SyncRoot)
                        For Each de As DictionaryEntry In ClientTable
                            Dim xConnection As ClientConnection = CType(de.Value, ClientConnection)
                            If Not xConnection Is Nothing Then
                                If Not xConnection.ReadyToRemove Then
                                    Try
                                        ' A blank destination sends to every non-removed client;
                                        ' otherwise the trimmed name must match ignoring case.
                                        If strDestination.Trim = "" Or strDestination.ToLower.Trim = xConnection.Name.ToLower.Trim() Then
                                            'Sending audio data is performed as a command "PLAYWAV|"base64-encoded audio data"
                                            If xConnection.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 Or xConnection.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_PPC Then
                                                'CE devices handle MP3 Support very bad ... we are converting to .WAV format
                                                Try
                                                    ' CE5 and PPC clients receive the ".wav" sibling of
                                                    ' the file, found by replacing ".mp3" in the path;
                                                    ' when that file cannot be read the warning is
                                                    ' logged and this client is skipped while others
                                                    ' still get audio.
                                                    str = "PLAYWAV|" & Convert.ToBase64String(System.IO.File.ReadAllBytes(strFilename.Replace(".mp3", ".wav"))) & Chr(2)
                                                Catch
                                                    WriteMon("Warning", "Wave file not found when speaking to CE client, file: " & strFilename.Replace(".mp3", ".wav"), "", 0, "BravoBex", 0, True, 0, 0)
                                                    str = Nothing
                                                End Try
                                            Else
                                                ' Other platforms get the bytes already read above,
                                                ' so the file is not read again for each client.
                                                str = "PLAYWAV|" & Convert.ToBase64String(ByteArray) & Chr(2)
                                            End If
                                            If Not str Is Nothing Then
                                                WriteDebug("Sending TTS to client " & xConnection.Name & " Size=" & str.Length.ToString)
                                                xConnection.SendData(str)
                                            End If
                                        End If

                                    Catch thisex As Exception
                                        WriteMon("HSTouch Server Error", "Speaking to " & strDestination & ", exception on " & xConnection.Name & ", :" & thisex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                        Return False
                                    End Try
                                End If
                            End If
                        Next
                    End SyncLock
                End If
            Else
                WriteMon("Warning", "Wave file not found when speaking, file: " & strFilename, "", 0, "BravoBex", 0, True, 0, 0)
            End If
        Catch ex As Exception
            ' Any unexpected error in resolving, synthesizing or reading the file ends up here and
            ' is logged with its stack trace, and the function still returns True.
            WriteMon("Error", "In Speak: " & ex.Message & "->" & ex.StackTrace & " If playing an audio file to a CE device, the file MUST be a .wav file", "", 0, "BravoBex", 0, True, 0, 0)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Values are client names and keys are the name plus the running client_tag, e.g. two clients
    ''' named "Den" may become keys "Den7" and "Den8", which avoids the exception SortedList.Add
    ''' raises on a duplicate key. Clients marked ReadyToRemove are left out. With ExcludeDesigner
    ''' set, designer clients and blank names are also dropped; without it, every remaining client
    ''' is listed.
    ''' </summary>
    Public Function ClientList(ByVal ExcludeDesigner As Boolean) As SortedList
        Dim tlist As New SortedList
        SyncLock (ClientTable.SyncRoot)
            ' Returning inside the SyncLock releases the lock, so an empty table yields an empty
            ' list.
            If ClientTable.Count = 0 Then Return tlist
            For Each de As DictionaryEntry In ClientTable
                Dim xConnection As ClientConnection = CType(de.Value, ClientConnection)
                If Not xConnection.ReadyToRemove Then
                    If ExcludeDesigner Then
                        If Not xConnection.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                            If Not xConnection.Name = "" Then tlist.Add(xConnection.Name & client_tag.ToString, xConnection.Name)
                        End If
                    Else
                        tlist.Add(xConnection.Name & client_tag.ToString, xConnection.Name)
                    End If
                    ' The counter advances for every non-removed client, including ones skipped by
                    ' the designer or blank-name filter, so keys need not be consecutive.
                    client_tag += 1
                End If
            Next
        End SyncLock

        Return tlist
    End Function

#Region "TCP=Client to Server Command Processing"

    ''' <summary>
    ''' Parms are split on "|" and only the first field, the recognized phrase, is used. When the
    ''' sender has a Speaker, the text after the first colon in the sender name is passed as the
    ''' audio source, e.g. "Kitchen:Mic1" gives "Mic1", and a name without a colon gives an empty
    ''' source. Errors are written to the console only, and ReplySuccess is sent in every case, even
    ''' when nothing was recognized.
    ''' </summary>
    Protected Sub RecognitionPhrase(ByVal Command_Args As Command_Data)
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch
            Command_Args.dataArray = Nothing
        End Try

        If Not (Command_Args.dataArray Is Nothing) Then
            ' Sanity checks gets wrapped in try catch to trap and log unexpected errors
            Try
                Console.WriteLine("Recognized phrase from device: " & Command_Args.dataArray(0))

                If Command_Args.sender.Speaker IsNot Nothing Then
                    Dim aAudioSource As String = ""
                    If Command_Args.sender.Name.Contains(":") Then
                        aAudioSource = Command_Args.sender.Name.Substring(Command_Args.sender.Name.IndexOf(":") + 1)
                    End If
                    Command_Args.sender.Speaker.Recognize(Command_Args.dataArray(0), aAudioSource)
                End If
            Catch ex As Exception
                Console.WriteLine("Error processing voice recognition phrase: " & ex.Message)
            End Try

        End If
        ReplySuccess(Command_Args)
    End Sub


    'Capi
    Protected Sub DeviceCommand_CAPIHandleButton(ByVal Command_Args As Command_Data)

        ' Validates a three-field payload "ref|name|data" and answers each failure with the
        ' command id and a numbered message (1) to (5), leaving via Exit Sub without ReplySuccess.
        ' Example: "12|Power|on" passes every check, while "0|Power|on" or "abc|Power|on" fails
        ' check (3). After validation the request is only logged as unsupported, and success is
        ' replied unless that logging throws.
        Dim bName As String = ""
        Dim bData As String = ""

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch e As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Not (Command_Args.dataArray Is Nothing) Then
            'sanity checks
            If UBound(Command_Args.dataArray) < 2 Then 'if not enough parameters were passed
                WriteMon("HSTouch Server Error", "(1) CAPIHandleButton was not provided with a complete set of parameters.", "", 0, "BravoBex", 0, True, 0, 0)
                Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleButton was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        Else
            WriteMon("HSTouch Server Error", "(2) CAPIHandleButton was not provided with a complete set of parameters.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleButton was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        ' Val reads the leading numeric part of the text and yields 0 for non-numeric input, so
        ' any reference below 1 is rejected.
        If CInt(Val(Command_Args.dataArray(0).Trim())) < 1 Then
            WriteMon("HSTouch Server Error", "(3) CAPIHandleButton was passed an invalid device reference Command_Args.id.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleButton was passed an invalid device reference Command_Args.id." & Chr(2))
            Exit Sub 'Bail out
        End If

        'Check that the control name has been passed to the server:
        bName = Command_Args.dataArray(1)
        If bName Is Nothing Then bName = ""
        If bName.Trim() = "" Then
            WriteMon("HSTouch Server Error", "(4) CAPIHandleButton was passed an invalid button name.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleButton was passed an invalid button name." & Chr(2))
            Exit Sub
        End If

        'Check that the data was passed to the server:
        bData = Command_Args.dataArray(2)
        If bData Is Nothing Then bData = ""
        If bData.Trim = "" Then
            WriteMon("HSTouch Server Error", "(5) CAPIHandleButton was passed invalid button data.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleButton was passed invalid button data." & Chr(2))
            Exit Sub
        End If

        ' lastexception stays empty unless the logging call throws, in which case its message is
        ' sent back as error (6).
        Dim lastexception As String = ""
        Try
            WriteMon("HSTouch Server", "capihandlebutton requested, currently not supported.", "", 0, "BravoBex", 0, True, 0, 0)
        Catch e As Exception
            lastexception = e.Message
        End Try

        If lastexception Is Nothing Then lastexception = ""
        If lastexception.Trim() <> "" Then
            WriteMon("HSTouch Server Error", "(6) CAPIHandleButton failed with reason: " & lastexception, "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|(6) CAPIHandleButton failed with reason: " & lastexception & Chr(2))
            Exit Sub
        End If

        ReplySuccess(Command_Args)

    End Sub


#End Region

End Class
End Namespace
