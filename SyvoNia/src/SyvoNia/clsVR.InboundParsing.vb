Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web.HttpUtility
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class clsVR

#Region "Inbound Parsing and Responses"

    'replaces the matched device name in the phrase with its reference and sets the response type
    Private Sub ReplaceDeviceNames(ByRef devices As SortedList, ByRef parsed_phrase As String, ByRef match As Boolean, ByRef sro As SpeechResponse)
        Dim DevName As DeviceNames
        Dim A As DictionaryEntry
        Dim full_name As String = ""
        Dim first_guess As New DeviceMatch
        Dim loop_count As Integer = 0
        Dim dev_words() As String
        Dim i As Integer
        Dim trimmed_dev_name As String
        Dim dev_words_to_test() As Integer
        Dim end_test_range As Integer
        Dim start_test_range As Integer
        Dim extra_text As String = ""
        Dim extra_text_recognized As Boolean = False
        Dim extra_words() As String
        Dim qualified As Boolean
        Dim lowercase_parsed_phrase As String = parsed_phrase.ToLower

        If devices.Count > 0 Then
            ' The default result; later steps raise it to MULTIPLE_DEVICE_NAMES or
            ' DEVICE_TRIGGER_SUCCESS.
            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
            For Each A In devices
                DevName = CType(A.Value, DeviceNames)
                Dim start_combo_index As Integer
                Dim end_combo_index As Integer
                ' A device with its own voice command is matched only by that command (index 5).
                ' Otherwise the name forms 0-4 are tried, from both locations plus name down to
                ' the bare name.
                If DevName.voice_command <> "" Then
                    start_combo_index = 5 'voice command
                    end_combo_index = 5
                Else
                    start_combo_index = 0 ' location1 + location2 + full_name
                    end_combo_index = 4 ' combo name
                End If
                For k = start_combo_index To end_combo_index
                    Select Case k
                        Case 0
                            full_name = DevName.full_name_l1_l2_lowercase
                        Case 1
                            full_name = DevName.location1 & " " & DevName.full_name_l2_lowercase
                        Case 2
                            full_name = DevName.full_name_l1_lowercase
                        Case 3
                            full_name = DevName.full_name_l2_lowercase
                        Case 4
                            full_name = DevName.full_name_lowercase
                        Case 5
                            full_name = DevName.voice_command
                    End Select
                    ' Hyphens and underscores in names become spaces. The phrase itself is not
                    ' changed, so a name matches only its spaced spoken form.
                    full_name = Replace(full_name, "-", " ")
                    full_name = Replace(full_name, "_", " ")
                    full_name = full_name.Trim

                    dev_words = full_name.Split(" ")
                    trimmed_dev_name = full_name
                    ReDim dev_words_to_test(1)
                    qualified = False
                    Do
                        'see if the trimmed_dev_name is in the parsed_phrase
                        ' if not, then we will remove the 1st or last word.
                        ' we will then go back to the top and see if the new trimmed_dev_name is anywhere in the sentence...
                        loop_count = trimmed_dev_name.Split(" ").Length
                        If lowercase_parsed_phrase.Contains(trimmed_dev_name) Then
                            'devices found in sentence
                            qualified = True
                            ' Ranking: more words wins. On equal words the longer text wins, then
                            ' the higher combo index. An equal index counts as another device with
                            ' the same name. Devices are visited in SortedList key order, which
                            ' decides who keeps the spot among equals.
                            If loop_count > first_guess.WordCount Then
                                first_guess.Name = trimmed_dev_name
                                first_guess.Ref = DevName.ref
                                first_guess.WordCount = loop_count
                                first_guess.DeviceCount = 1
                                first_guess.ComboIndex = k
                            ElseIf loop_count = first_guess.WordCount Then
                                ' We found a device that has the same number of words as a previous match
                                If trimmed_dev_name.Length > first_guess.Name.Length Then
                                    'we want to use the longest matched device found in the sentence.
                                    first_guess.Name = trimmed_dev_name
                                    first_guess.Ref = DevName.ref
                                    first_guess.DeviceCount = 1
                                    first_guess.ComboIndex = k
                                ElseIf k > first_guess.ComboIndex Then
                                    'we want to use the full_name combination if there are 2 matched which are the same lenth
                                    'i.e. "Office" and "Office Lamp" and "Lamp" if they all match up to the phrase.
                                    'we will select Office Lamp over Office and over just Lamp
                                    'we will select Office over just Lamp
                                    first_guess.Name = trimmed_dev_name
                                    first_guess.Ref = DevName.ref
                                    first_guess.DeviceCount = 1
                                    first_guess.ComboIndex = k
                                ElseIf k = first_guess.ComboIndex Then
                                    'the current match is the same as the last match, so we will add 1 to the count
                                    '   determine if too many matches...user must have duplicate names "Room" in both location1 and location2
                                    first_guess.DeviceCount += 1
                                    ' DeviceName keeps the shared name for the response. The
                                    ' qualifier can still replace this result once it picks one
                                    ' device.
                                    sro.DeviceName = trimmed_dev_name
                                    sro.ResponseType = eResponseType.MULTIPLE_DEVICE_NAMES
                                End If
                            End If
                        Else
                            ' device not found in the sentence...set up to remove a word from the left or right and try again...
                            ' do not change I if last word is the last word in the array.
                            ' no match was found, so we need to remove a word and try again
                            '   make sure we are not out of range
                            If dev_words_to_test(1) = dev_words.GetUpperBound(0) Then Exit Do
                            'remove a word and search again.
                            If loop_count > 1 Then
                                ' The pair starts at (0,0). The first failure moves only the upper
                                ' index to 1; later failures move both, so the joined pair slides
                                ' one place right each time. A one-word name never gets here,
                                ' because the bound check above exits first.
                                If dev_words_to_test(0) = dev_words_to_test(1) Then
                                    dev_words_to_test(1) += 1
                                Else
                                    dev_words_to_test(0) += 1
                                    dev_words_to_test(1) += 1
                                End If
                                'start with a null string.
                                trimmed_dev_name = ""
                                ' Every word is kept; only the space after word
                                ' dev_words_to_test(0) is left out, so each retry joins one pair
                                ' of neighbouring words. For "office desk lamp" the tries are
                                ' "office desk lamp", "officedesk lamp", then "office desklamp".
                                ' After that the upper index reaches the last word and the loop
                                ' ends.
                                For i = 0 To dev_words.GetUpperBound(0)
                                    trimmed_dev_name &= dev_words(i)
                                    ' if we are not at the end, then add a space to the terminus of the appended word
                                    If i <> dev_words_to_test(0) Then trimmed_dev_name &= " "
                                Next
                                ' get rid of leading and trailing white characters
                                trimmed_dev_name = Trim(trimmed_dev_name)
                            Else
                                Exit Do
                            End If
                        End If
                    Loop Until qualified
                Next
            Next

            If first_guess.Name <> "" Then
                ' Worked example: in "turn on the office lamp" the name "office lamp" starts at
                ' position 13. The last space at or before position 11 is at 8, so Mid takes " the
                ' " and extra_text becomes "the", the word right before the name.
                end_test_range = InStr(lowercase_parsed_phrase, first_guess.Name.ToLower)
                ' A name at position 1 or 2 has no word before it and is treated like the filler
                ' "the".
                If end_test_range > 2 Then
                    start_test_range = InStrRev(lowercase_parsed_phrase, " ", end_test_range - 2) 'look for last space before actual device name
                    If start_test_range = 0 Then start_test_range = 1
                    'the entire sentence was recognized, but the actual device name was not all matched
                    '   which means that extra text and a partial device name was matched in the sentence.
                    '   look for the extra text by finding the last space before the partial device name.
                    '   then strip out the extra text following the last space up to the partial device name
                    extra_text = Mid(parsed_phrase, start_test_range, end_test_range - start_test_range)
                    extra_text = Trim(extra_text)
                    extra_text = extra_text.ToLower
                Else
                    extra_text = "the"
                End If
                ' When the word before the name is a filler or command word, the match is accepted
                ' as it stands. The exceptions are a location following the name (" in the ", " in
                ' ", " on the ") or several devices sharing it; those cases go through
                ' Qualify_The_Match.
                Select Case extra_text
                    Case "the", "my", "our", "his", "her", "their", "your", "its", "of", "for", "on", "off", "cancel", "turn", "shut", "lock", "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"
                        'build a copy of the sentence without the extra text + any text following the extra text up to the partial device name.
                        extra_words = New String(2) {}
                        extra_words(0) = first_guess.Name & " in the "
                        extra_words(2) = first_guess.Name & " on the "
                        extra_words(1) = first_guess.Name & " in "
                        For i = 0 To 2
                            If lowercase_parsed_phrase.Contains(extra_words(i)) Then
                                extra_text_recognized = True
                                Exit For
                            End If
                        Next
                        If extra_text_recognized Then
                            'the extra text was recognized as extra, but the name was found without the extra, but with filler words and potentially
                            '   more than 1 match.
                            'Remove the extra text from the sentence.
                            qualified = Qualify_The_Match(devices, lowercase_parsed_phrase, first_guess)
                            ' A filler-word match followed by a location is reported as not found
                            ' when no location phrasing qualifies, even though the bare name
                            ' matched.
                            If Not qualified Then sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        ElseIf first_guess.DeviceCount > 1 Then
                            ' the extra text was recognized as extra, but had filler words and only 1 match.
                            'Remove the extra text from the sentence.
                            qualified = Qualify_The_Match(devices, lowercase_parsed_phrase, first_guess)
                        Else
                            'the extra text did not contain filler words...wasn't "in", "the", ...etc.
                            'we could then consider this the name we wanted.
                            qualified = True
                        End If
                    ' Any other word before the name may be part of a location, so the qualifier
                    ' decides. DeviceCount is read here rather than the return value, because
                    ' equal-length hits raise the count without making the function return True.
                    Case Else
                        Qualify_The_Match(devices, lowercase_parsed_phrase, first_guess)
                        If first_guess.DeviceCount = 1 Then
                            qualified = True
                        ElseIf (first_guess.DeviceCount > 1) Then
                            qualified = False
                            sro.ResponseType = eResponseType.MULTIPLE_DEVICE_NAMES
                        Else
                            qualified = False
                            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        End If
                End Select
            End If
            If qualified Then
                ' 1 device matched, and the number of words matched is a subset of the total words
                'replace the device name with the ref id
                sro.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
                match = True
                ' Replace with CompareMethod.Text ignores case and replaces every occurrence, so
                ' the lowercase name is substituted whatever case parsed_phrase holds it in.
                parsed_phrase = Replace(parsed_phrase, first_guess.Name, "DVREF:" & first_guess.Ref.ToString, 1, -1, CompareMethod.Text)
                If first_guess.Command <> "" Then
                    ' A qualifier such as "lamp on in the office" swallows the spoken on/off when
                    ' it is replaced, so the word is put back. "turn lamp on in the office"
                    ' becomes "turn DVREF:<ref> on".
                    parsed_phrase = parsed_phrase & " " & first_guess.Command
                End If
            End If
        Else
            'no devices with voice commands
            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
        End If
    End Sub

    Private Function Qualify_The_Match(ByVal devices As SortedList, parsed_phrase As String, ByRef MatchedDevice As DeviceMatch) As Boolean
        Dim DevName As DeviceNames
        Dim A As DictionaryEntry
        ' Slots 0 to 27, one per phrasing below.
        Dim test_combinations(27) As String
        Dim i As Integer
        Dim qualified As Boolean = False
        Dim match_found As String = "" 'need to initialize to get rid of compiler warning...should never persist
        Dim [partial] As String = ""
        Dim location1 As String = ""
        Dim location2 As String = ""
        ' Zone 0 uses the locations as stored. Zones 1-3 retry with spaces removed from location1,
        ' location2 or both, and only for devices whose locations contain spaces. The loop stops
        ' at the first zone that qualifies, or after zone 3.
        Dim test_zone As Integer = 0
        ' Matching ignores spaces, so a joined name like "desklamp" finds the device named "desk
        ' lamp". Every device with that bare name is then checked against the location phrasings.
        match_found = MatchedDevice.Name.ToLower
        match_found = match_found.Replace(" ", "")
        ' The count is rebuilt here; 0 after the call means no phrasing matched.
        MatchedDevice.DeviceCount = 0
        Do
            For Each A In devices
                DevName = CType(A.Value, DeviceNames)
                [partial] = DevName.full_name_lowercase
                [partial] = [partial].Replace(" ", "")
                If match_found = [partial] Then
                    'check if location1, location2 or full_name_lowercase are in the test_combinations first
                    Select Case test_zone
                        Case Is = 0
                            'test without removing spaces in location names
                            location1 = DevName.location1
                            location2 = DevName.location2
                        Case Is = 1
                            'test with spaces removed from location1
                            If Not DevName.location1.Contains(" ") Then Continue For
                            location1 = DevName.location1.Replace(" ", "")
                            location2 = DevName.location2
                        Case Is = 2
                            'test with spaces removed from location2
                            If Not DevName.location2.Contains(" ") Then Continue For
                            location1 = DevName.location1
                            location2 = DevName.location2.Replace(" ", "")
                        Case Is = 3
                            'test with spaces removed from both location1 and location2
                            If Not (DevName.location1.Contains(" ") And DevName.location2.Contains(" ")) Then Continue For
                            location1 = DevName.location1.Replace(" ", "")
                            location2 = DevName.location2.Replace(" ", "")
                    End Select
                    location1 = location1.Trim
                    location2 = location2.Trim
                    test_combinations(0) = (location1 & " " & location2 & " " & DevName.full_name_lowercase).ToLower
                    test_combinations(1) = (location2 & " " & location1 & " " & DevName.full_name_lowercase).ToLower
                    test_combinations(2) = (DevName.full_name_lowercase & " in the " & location2 & " " & location1).ToLower
                    test_combinations(3) = (location1 & " " & DevName.full_name_lowercase).ToLower
                    test_combinations(4) = (DevName.full_name_lowercase & " in the " & location1).ToLower
                    test_combinations(5) = (DevName.full_name_lowercase & " in " & location1).ToLower
                    test_combinations(6) = (location2 & " " & DevName.full_name_lowercase).ToLower
                    test_combinations(7) = (DevName.full_name_lowercase & " on the " & location2).ToLower
                    test_combinations(8) = (DevName.full_name_lowercase & " in the " & location1 & " on the " & location2).ToLower
                    test_combinations(9) = (DevName.full_name_lowercase & " in " & location1 & " on the " & location2).ToLower
                    test_combinations(10) = (DevName.full_name_lowercase & " on in the " & location2 & " " & location1).ToLower
                    test_combinations(11) = (DevName.full_name_lowercase & " off in the " & location2 & " " & location1).ToLower
                    test_combinations(12) = (DevName.full_name_lowercase & " on in the " & location1).ToLower
                    test_combinations(13) = (DevName.full_name_lowercase & " off in the " & location1).ToLower
                    test_combinations(14) = (DevName.full_name_lowercase & " on in " & location1).ToLower
                    test_combinations(15) = (DevName.full_name_lowercase & " off in " & location1).ToLower
                    test_combinations(16) = (DevName.full_name_lowercase & " on on the " & location2).ToLower
                    test_combinations(17) = (DevName.full_name_lowercase & " off on the " & location2).ToLower
                    test_combinations(18) = (DevName.full_name_lowercase & " on in the " & location1 & " on the " & location2).ToLower
                    test_combinations(19) = (DevName.full_name_lowercase & " off in the " & location1 & " on the " & location2).ToLower
                    test_combinations(20) = (DevName.full_name_lowercase & " on in " & location1 & " on the " & location2).ToLower
                    test_combinations(21) = (DevName.full_name_lowercase & " off in " & location1 & " on the " & location2).ToLower
                    test_combinations(22) = (DevName.full_name_lowercase & " on on the " & location1).ToLower
                    test_combinations(23) = (DevName.full_name_lowercase & " off on the " & location1).ToLower
                    test_combinations(24) = (location1 & " " & DevName.full_name_lowercase & " on on the " & location2).ToLower
                    test_combinations(25) = (location1 & " " & DevName.full_name_lowercase & " off on the " & location2).ToLower
                    test_combinations(26) = (location1 & " " & DevName.full_name_lowercase & " on the " & location2).ToLower
                    test_combinations(27) = (location1 & " " & DevName.full_name_lowercase & " in the " & location2).ToLower
                    For i = 0 To test_combinations.GetUpperBound(0)
                        If parsed_phrase.Contains(test_combinations(i)) Then
                            ' A phrasing equal to the current name counts as another device. A
                            ' longer one takes over with a count of 1, and a shorter one is
                            ' ignored. Name grows as the loop runs, so later phrasings are
                            ' compared against the newest winner.
                            If test_combinations(i) = MatchedDevice.Name Then
                                MatchedDevice.DeviceCount += 1
                            ElseIf test_combinations(i).Length > MatchedDevice.Name.Length Then
                                MatchedDevice.Name = test_combinations(i)
                                ' Indices 10-25 carry the spoken on/off inside the phrasing: even
                                ' ones mean on, odd ones off. Other indices leave Command as it
                                ' was.
                                Select Case i 'determine on vs off response
                                    Case (10), (12), (14), (16), (18), (20), (22), (24)
                                        MatchedDevice.Command = "on"
                                    Case (11), (13), (15), (17), (19), (21), (23), (25)
                                        MatchedDevice.Command = "off"
                                End Select
                                MatchedDevice.Ref = DevName.ref
                                qualified = True
                                MatchedDevice.DeviceCount = 1
                            End If
                        End If
                    Next
                End If
            Next
            test_zone += 1
        Loop Until (qualified Or test_zone > 3)
        Return qualified
    End Function

    Private Function CheckVRMatchForEvent(ByRef phrase As String) As Integer
        Dim MyEv As Scheduler.Classes.EventClass
        Dim MyTrig As Scheduler.Classes.EvTrig_VOICE_REC

        ' Returns 92005 for the first event whose voice trigger matches and 0 when none does.
        ' Later events are not checked.
        Dim rmatch = 0

        ' Find matches with Triggers
        Dim colVoiceTrigs As List(Of Scheduler.Classes.EventClass) = Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
        If colVoiceTrigs Is Nothing Then Return rmatch
        For Each MyEv In colVoiceTrigs
            If MyEv Is Nothing Then Continue For
            Dim xTrigs As List(Of Scheduler.Classes.EvTrig_BASE) = MyEv.Triggers.GetAllOf(Scheduler.Classes.TRIGGER_TYPE.VOICE_REC)
            ' Check each event for a trigger match
            If xTrigs IsNot Nothing AndAlso xTrigs.Count > 0 Then
                For Each MyBaseTrig As Scheduler.Classes.EvTrig_BASE In xTrigs
                    MyTrig = CType(MyBaseTrig, Scheduler.Classes.EvTrig_VOICE_REC)
                    If (MyTrig.TriggerType = Scheduler.Classes.TRIGGER_TYPE.VOICE_REC) _
                        AndAlso Not MyTrig.VoiceCommand Is Nothing _
                        AndAlso VR_Utilities.MatchedVRPhrase(MyTrig.VoiceCommand.ToLower, phrase, MyEv.evRef) Then
                        rmatch = 92005
                        Return rmatch
                    End If
                Next
            End If
        Next
        Return rmatch
    End Function

    Private Function BuildDeviceList(quser As String, Optional Get_All As Boolean = False) As SortedList
        Dim mDevices As New SortedList
        Dim E As Scheduler.Classes.clsDeviceEnumeration
        Dim D As Scheduler.Classes.DeviceClass
        Dim MYD As DeviceNames

        E = Scheduler.Global_Utils.DV_Request(Scheduler.Classes.DeviceList_Request.Reporting_Devices, "")
        If E Is Nothing Then
            ' With no enumeration an empty list is returned, which ReplaceDeviceNames reports as
            ' DEVICE_NOT_FOUND.
            BuildDeviceList = mDevices
            Exit Function
        End If

        Do While Not E.Finished

            D = E.GetNext()

            If D Is Nothing Then Continue Do

            'user must have access to device in order to voice control
            If InStr("," & D.HSUserAccess & ",", ",Any,") = 0 Then
                If InStr("," & D.HSUserAccess & ",", "," & quser & ",") = 0 Then
                    Continue Do
                End If
            End If

            ' Without Get_All, only devices flagged for voice control are listed.
            If Not D.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.VOICE_CONTROL) And (Get_All = False) Then
                Continue Do
            End If

            MYD = New DeviceNames

            ' The order of the two locations in the combined names follows bLocationFirst.
            If Scheduler.Global_Vars.bLocationFirst Then
                MYD.both_locations = (D.HSLocation & " " & D.HSLocation2).ToLower
                MYD.full_name_l1_l2_lowercase = (D.HSLocation & " " & D.HSLocation2 & " " & D.HSName).ToLower
            Else
                MYD.both_locations = (D.HSLocation2 & " " & D.HSLocation).ToLower
                MYD.full_name_l1_l2_lowercase = (D.HSLocation2 & " " & D.HSLocation & " " & D.HSName).ToLower
            End If

            MYD.location1 = D.HSLocation.ToLower
            MYD.location2 = D.HSLocation2.ToLower
            MYD.full_name_l1_lowercase = (D.HSLocation & " " & D.HSName).ToLower
            MYD.full_name_l2_lowercase = (D.HSLocation2 & " " & D.HSName).ToLower
            MYD.full_name_lowercase = (D.HSName).ToLower
            MYD.voice_command = (D.HSVoiceCommand).ToLower
            MYD.ref = D.HSRef
            ' SortedList.Add throws ArgumentException on a duplicate key, so each ref may come
            ' only once. Keys sort as strings ("K10" before "K2"), and that order decides ties in
            ' ReplaceDeviceNames.
            mDevices.Add("K" & D.HSRef.ToString, MYD)
        Loop
        Return mDevices
    End Function

#End Region

#Region "Recognition Thread Functions"
    Public Function Recognize(ByRef raw_phrase As String, ByRef parsed_phrase As String, ByRef id As Integer, ByRef host As String) As String

        'Convert any null strings to empty strings
        If raw_phrase Is Nothing Then raw_phrase = ""
        If parsed_phrase Is Nothing Then parsed_phrase = ""
        If host Is Nothing Then host = ""

        'Put this into the recognition queue
        Dim rec As New RecognitionInfo
        Console.WriteLine(parsed_phrase & " ID=" & id.ToString)
        fDEBUG_VR("Recognize(Enqueue): RAW=" & raw_phrase & ", Cooked=" & parsed_phrase & ", ID=" & id.ToString & ", Host=" & host)

        rec.Raw_Phrase = raw_phrase
        rec.Parsed_Phrase = parsed_phrase
        rec.Phrase_ID = id
        rec.Host = host

        ' Host "json:" is handled at once on the caller's thread. All other hosts are queued for
        ' RecognitionProc, and Set wakes it.
        If (host = "json:") Then
            ' do not enqueue microphone recognitions, process them immediately
            Recognize_Microphone(rec)
        Else
            ' enqueue all other recognition requests
            RecognitionQueue.Enqueue(rec)
            MREV_Rec.Set()
        End If

        ' Always returns an empty string.
        Return ""

    End Function

    Private Sub RecognitionProc()
        Try
            Dim info As RecognitionInfo
            While True
                ' An AutoResetEvent releases one wait per signal and then resets itself, so each
                ' wake handles at most one queued item.
                MREV_Rec.WaitOne()
                ' Queue.Dequeue throws on an empty queue, hence the count check.
                If RecognitionQueue.Count > 0 Then
                    info = Nothing 'get rid of drop-thru warning
                    info = CType(RecognitionQueue.Dequeue, RecognitionInfo)
                    If Not info Is Nothing Then
                        Recognize_Microphone(info)
                    End If
                End If
            End While
        Catch ex As Threading.ThreadAbortException When (Not Threading.Thread.CurrentThread.Name.EndsWith("_Recognition LOCAL"))
            WriteMon("ASR", "Speaker Client speech recognition stopped")
        Catch ex As Exception
            WriteMon("Warning", "In Recognition thread: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
