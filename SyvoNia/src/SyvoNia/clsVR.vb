' Part of a voice-recognition class that runs one background recognition thread per host, records
' the most recent phrase heard, and rebuilds the command menu when settings change. The
' constructor sets up a synchronized queue and starts the thread, and Shutdown aborts it.
' SetLastVR mirrors each phrase into the shared gLegacyVR instance and stores a clsLastVR record
' in clsSpeech.colLastVR keyed by host and instance. SetAttentionPhrases, InitVoiceRec and
' CreateVoiceCommands all end by calling BuildCommandMenu.
Imports System.Data.Odbc
Imports System.Data.SQLite
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI

Namespace SyvoNia
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Partial Public Class clsVR

        Public gLastVoiceCommand As String
        Public gLastVoiceCommandOriginal As String
        Public gLastVoiceCommandHost As String
        Public gLastVoiceCommandInstance As String
        Public gLastCommandSelected As String
        Public gCustomCommandsActive As Boolean
        Public gGotVREvents As Boolean = False
        Public gGotVREventsName As Boolean = False
        Public gGotVRDevices As Boolean = False
        Public gGotVRDimDevices As Boolean = False

        Private mHost As String
        Private mLastVRPhrase As String
        Private mGrammarRuleNames, mGrammarCommand As String
        Public mPreviousGrammar As String
        Private mCustomGrammar As String
        Private mCustomGrammarID As Integer
        Public mDoIt As Boolean
        Private mLastCommand As String
        Private mLastCommandID As Integer

        Private mLastDeviceVR, mLastEventName As String

        Private mGrammarRules As New StringBuilder

        Private mCurrentCommand As String '  the command for the current rule being added

        Private mAttentionString As String, mAcknowledgeString As String, mIgnoreString As String, mIngoreAcknowledgeString As String

        Private RecognitionThread As Thread
        ''' <summary>
        ''' Starts unsignaled; each Set releases exactly one waiting thread and then resets
        ''' automatically.
        ''' </summary>
        Private MREV_Rec As New AutoResetEvent(False)
        Private RecognitionQueue As Queue ' RecognitionResults
        Private RecognitionQueue_Real As New Queue ' These must be seperate cause Syncronized wraps us in a layer that breaks the hasing the queue uses to find uniques.
        Private DupeQueue As New Queue
        Private DupeWarningPresented As Boolean
        Private GrammarSaveLock As New Object

        Public Sub New(ByVal host As String)
            ' Queue.Synchronized returns a thread-safe wrapper around RecognitionQueue_Real, so
            ' both fields see the same items.
            RecognitionQueue = Queue.Synchronized(RecognitionQueue_Real)

            RecognitionThread = New Thread(AddressOf Me.RecognitionProc)
            ' A Nothing host throws here, before the thread starts; the name combines a timestamp
            ' with the uppercased host.
            RecognitionThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Recognition " & host.ToUpper
            ' Background threads do not keep the process alive at exit.
            RecognitionThread.IsBackground = True
            RecognitionThread.Start()
        End Sub


        ''' <summary>
        ''' Writes to gLegacyVR rather than to this instance's own gLastVoiceCommand fields. If host
        ''' or instance is Nothing, the Trim at key building throws, and the outer Catch leaves
        ''' colLastVR unchanged.
        ''' </summary>
        Public Sub SetLastVR(ByRef raw_phrase As String, ByRef parsed_phrase As String, ByRef id As Integer, ByRef host As String, ByRef instance As String)

            gLegacyVR.gLastVoiceCommand = raw_phrase
            gLegacyVR.gLastVoiceCommandOriginal = raw_phrase
            gLegacyVR.gLastVoiceCommandHost = If(host, "").Trim.ToUpper
            gLegacyVR.gLastVoiceCommandInstance = If(instance, "").Trim.ToUpper

            ' After the If(..., "") coalescing, only the two raw_phrase copies can still be
            ' Nothing here.
            If gLegacyVR.gLastVoiceCommandInstance Is Nothing Then gLegacyVR.gLastVoiceCommandInstance = ""
            If gLegacyVR.gLastVoiceCommandOriginal Is Nothing Then gLegacyVR.gLastVoiceCommandOriginal = ""
            If gLegacyVR.gLastVoiceCommandHost Is Nothing Then gLegacyVR.gLastVoiceCommandHost = ""
            If gLegacyVR.gLastVoiceCommand Is Nothing Then gLegacyVR.gLastVoiceCommand = ""

            Try

                Dim olVR As New clsLastVR

                olVR.Raw = raw_phrase
                olVR.Parsed = parsed_phrase
                olVR.Host = host
                olVR.Instance = instance
                olVR.ID = id
                olVR.Time = Now

                ' Example: host " kitchen " and instance "a" produce the key "KITCHEN:A", so case
                ' and surrounding spaces do not create separate entries.
                Dim key As String = host.Trim.ToUpper & ":" & instance.Trim.ToUpper


                ' Add throws on an existing key, so removing first keeps exactly the newest record
                ' for each host:instance pair.
                If clsSpeech.colLastVR.ContainsKey(key) Then
                    Try
                        clsSpeech.colLastVR.Remove(key)
                    Catch ex As Exception
                    End Try
                End If

                Try
                    clsSpeech.colLastVR.Add(key, olVR)
                Catch ex As Exception
                End Try

            Catch ex As Exception

            End Try

        End Sub

        Public Sub SetAttentionPhrases(ByVal attstr As String, ByVal attackstr As String, ByVal ignorestr As String, ByVal ignoreackstr As String)
            mAttentionString = attstr
            mAcknowledgeString = attackstr
            mIgnoreString = ignorestr
            mIngoreAcknowledgeString = ignoreackstr
            ' Rebuilds the menu with both flags False so the new phrases take effect.
            BuildCommandMenu(False, False)
        End Sub

        Public Sub InitVoiceRec(ByRef hostname As String)
            mHost = hostname
            gLastVoiceCommand = ""
            Try
                ' A failure here is logged to the monitor as an error instead of propagating to
                ' the caller.
                BuildCommandMenu(True, False)
            Catch ex As Exception
                WriteMon("Error", "In InitVoiceRec BuildCommandMenu: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

        End Sub

        Public Sub CreateVoiceCommands()
            BuildCommandMenu(True, False)
        End Sub

        Public Sub Shutdown()
            Try
                ' On runtimes that do not support Thread.Abort, the exception is caught and logged
                ' as a warning, and the thread keeps running.
                RecognitionThread.Abort()
            Catch ex As Exception
                WriteMon("Warning", "Error attempting to abort existing recognition thread: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        Private Function ConvertNumberToDigit() As String

        End Function

    End Class
End Namespace
