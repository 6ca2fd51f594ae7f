' Decides whether a spoken command matches a phrase, allowing one pair of adjacent words to be run
' together, and can tag the matched phrase with an event reference.
Option Strict On
Option Explicit On

Imports Newtonsoft.Json
Imports HomeSeerAPI

Module VR_Utilities

#Region "Header"

	Public Class VRPhraseMatch
		Public VRPhrase As String
		Public WordCount As Integer
		Public PhraseCount As Integer = 1
	End Class

#End Region

#Region "Voice Recognition Functions"

	''' <summary>
	''' Both strings are lowercased, and dashes and underscores in the command become spaces. The
	''' command is tried as is, then with each adjacent word pair fused. It returns True on a match,
	''' and when evRef is above 0 it also rewrites parsed_phrase.
	''' </summary>
	Public Function MatchedVRPhrase(ByVal VoiceCommand As String, ByRef parsed_phrase As String, Optional ByVal evRef As Integer = 0) As Boolean
		Dim i As Integer
		Dim vc As String = ""
		Dim FinalPhrase As Boolean
		Dim VRMatch As New VRPhraseMatch
		Dim CurrentWordCount As Integer = 0

		' make a lower case copy of the test phrase
		Dim test_phrase As String = parsed_phrase.ToLower()

		' copy the voice command
		vc = VoiceCommand.ToLower

		' remove dashes and underscores
		vc = Replace(vc, "-", " ")
		vc = Replace(vc, "_", " ")
		vc = vc.Trim

		' split string into an array
		Dim myVC() As String = vc.Split(" "c)

		' loop until we find the words
		Dim FullTest As String = vc
		' Ends(0) is the word joined to the next one: "turn on light" is tried as itself, then
		' "turnon light", then "turn onlight".
		Dim Ends() As Integer = New Integer(1) {}
		FinalPhrase = False

		Do

			CurrentWordCount = FullTest.Split(" "c).Length()
			If test_phrase = FullTest Then
				FinalPhrase = True
				If CurrentWordCount > VRMatch.WordCount Then
					VRMatch.VRPhrase = FullTest
					VRMatch.WordCount = CurrentWordCount
					VRMatch.PhraseCount = 1
				ElseIf CurrentWordCount = VRMatch.WordCount Then
					If FullTest.Length > VRMatch.VRPhrase.Length Then
						VRMatch.VRPhrase = FullTest
						VRMatch.PhraseCount = 1
					Else
						VRMatch.PhraseCount += 1
					End If
				End If
			Else
				' A single-word command has no pair to fuse, so it gets only the direct
				' comparison.
				If Ends(1) = myVC.GetUpperBound(0) OrElse CurrentWordCount <= 1 Then Exit Do
				If Ends(0) = Ends(1) Then
					Ends(1) += 1
				Else
					Ends(0) += 1
					Ends(1) += 1
				End If
				FullTest = ""
				For i = 0 To myVC.GetUpperBound(0)
					FullTest += myVC(i)
					If i <> Ends(0) Then
						FullTest += " "
					End If
				Next i
				FullTest = Trim(FullTest)
			End If

		Loop Until FinalPhrase

		' is it a match?
		FinalPhrase = False
		' VRPhrase stays Nothing without a match, and VB string comparison treats Nothing as equal
		' to "".
		If VRMatch.VRPhrase <> "" Then
			If VRMatch.PhraseCount = 1 Then
				If evRef > 0 Then
					' The matched text equals the whole lowercased phrase, so with evRef 12 the
					' phrase becomes "EVREF:12"; the replacement ignores case.
					parsed_phrase = Replace(parsed_phrase, VRMatch.VRPhrase, "EVREF:" & evRef, 1, -1, CompareMethod.Text)
				End If

				FinalPhrase = True
			End If
		End If

		Return FinalPhrase

	End Function

#End Region

End Module
