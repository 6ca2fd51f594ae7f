' Counter operations find counters by case-insensitive name among those returned by
' EventManager.GetCounters, change them, and queue a counter trigger evaluation stamped with the
' current time. Image operations resolve a relative destination under the html\images folder
' beneath gExePath and act only if CheckPrivateImagePathOk accepts it. Each private method ending
' in 2 forwards an IHSApplication interface call to the method of the same name without the
' suffix. IcmpPacket builds a message whose checksum is computed over its own serialized bytes, so
' Initialize must run before Serialize yields a finished packet.
Option Strict On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia

Namespace Scheduler
Partial Public Class hsapplication
	Inherits HSCF.Communication.ScsServices.Service.ScsService
	Implements HomeSeer.PluginSdk.IHsController, HomeSeerAPI.IHSApplication

	''' <summary>
	''' Only the first matching counter is reset, because of Exit For. The queued evaluation carries
	''' the caller's spelling of the name, not the stored one. A null or empty counter list, or no
	''' match, means nothing is reset and nothing is queued.
	''' </summary>
	Sub CounterReset(ByVal CounterName As String)
		Dim cts() As clsCOUNTER = EventManager.GetCounters
		If cts Is Nothing Then Exit Sub
		If cts.Count <= 0 Then Exit Sub
		For Each ct As clsCOUNTER In cts
			If ct Is Nothing Then Continue For
			If ct.CounterName.ToLower = CounterName.ToLower Then
				ct.ResetAlways()
				Dim ce As New clsEventTriggerEval_COUNTER With {
						.TimeVal = Now,
						.CounterName = CounterName
					}
				TriggerEvalEnqueue(ce, False)
				Exit For
			End If
		Next
	End Sub

	Private Sub CounterReset2(ByVal CounterName As String) Implements HomeSeerAPI.IHSApplication.CounterReset

		CounterReset(CounterName)

	End Sub

	''' <summary>
	''' The loop does not stop at a match, unlike CounterReset. Counters whose names differ only in
	''' case are all incremented, and each one queues its own evaluation.
	''' </summary>
	Sub CounterIncrement(ByVal CounterName As String)
		Dim cts() As clsCOUNTER = EventManager.GetCounters
		If cts Is Nothing Then Exit Sub
		If cts.Count <= 0 Then Exit Sub
		For Each ct As clsCOUNTER In cts
			If ct Is Nothing Then Continue For
			If ct.CounterName.ToLower = CounterName.ToLower Then
				ct.IncrementAlways()
				Dim ce As New clsEventTriggerEval_COUNTER With {
						.TimeVal = Now,
						.CounterName = CounterName
					}
				TriggerEvalEnqueue(ce, False)
			End If
		Next
	End Sub

	Private Sub CounterIncrement2(ByVal CounterName As String) Implements HomeSeerAPI.IHSApplication.CounterIncrement

		CounterIncrement(CounterName)

	End Sub

	''' <summary>
	''' Like CounterIncrement, this acts on every case-insensitive match and queues one evaluation
	''' per match.
	''' </summary>
	Sub CounterDecrement(ByVal CounterName As String)
		Dim cts() As clsCOUNTER = EventManager.GetCounters
		If cts Is Nothing Then Exit Sub
		If cts.Count <= 0 Then Exit Sub
		For Each ct As clsCOUNTER In cts
			If ct Is Nothing Then Continue For
			If ct.CounterName.ToLower = CounterName.ToLower Then
				ct.DecrementAlways()
				Dim ce As New clsEventTriggerEval_COUNTER With {
						.TimeVal = Now,
						.CounterName = CounterName
					}
				TriggerEvalEnqueue(ce, False)
			End If
		Next
	End Sub

	Private Sub CounterDecrement2(ByVal CounterName As String) Implements HomeSeerAPI.IHSApplication.CounterDecrement

		CounterDecrement(CounterName)

	End Sub
	Private Function DeleteImageFile2(ByVal DeleteFile As String) As Boolean Implements HomeSeerAPI.IHSApplication.DeleteImageFile
		Return DeleteImageFile(DeleteFile)
	End Function
	''' <summary>
	''' False covers both a rejected path and any exception from File.Delete. A file missing from an
	''' existing folder still gives True, because File.Delete does not throw in that case.
	''' </summary>
	Function DeleteImageFile(ByVal DeleteFile As String) As Boolean
		If CheckPrivateImagePathOk(DeleteFile) = False Then Return False
		Try
			File.Delete(FixPath(gExePath & "\html\images\" & DeleteFile))
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' A bare file name such as "logo.png" is rejected because it has no directory part, so Dest
	''' needs a subfolder such as "custom\logo.png".
	''' </summary>
	Private Function CheckPrivateImagePathOk(ByVal Dest As String) As Boolean

		If Dest.Contains(":") Then Return False		 'no vol info allowed
		If Dest.StartsWith("\") Or Dest.StartsWith("/") Then Return False		 'no path
		If System.IO.Path.GetDirectoryName(Dest) = "" Then Return False
		Try
			' Both paths are made absolute so that ".." segments are resolved before the prefix
			' test. For example, "custom\..\..\x.png" ends up outside images and fails.
			Dim baseDir As String = Path.GetFullPath(FixPath(gExePath & "\html\images\"))
			' The trailing separator stops a sibling folder such as "images2" from passing the
			' StartsWith test.
			If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString) Then baseDir &= Path.DirectorySeparatorChar
			Dim target As String = Path.GetFullPath(FixPath(gExePath & "\html\images\" & Dest))
			If Not target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return False
		Catch ex As Exception
			' GetFullPath throws on malformed paths, and such input is treated as not allowed.
			Return False
		End Try
		Return True
	End Function
	Private Function WriteHTMLImage2(ByVal Image As Image, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean Implements HomeSeerAPI.IHSApplication.WriteHTMLImage
		Return WriteHTMLImage(Image, Dest, OverWrite)
	End Function
	Function WriteHTMLImage(ByVal Image As Image, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean
		Dim Ext As String
		If CheckPrivateImagePathOk(Dest) = False Then Return False
		Dim sFile As String = FixPath(gExePath & "\html\images\" & Dest)
		Try
			' The folder is created before the overwrite and extension checks, so a call that
			' returns False later may still have created it.
			If Not Directory.Exists(Path.GetDirectoryName(sFile)) Then
				Directory.CreateDirectory(Path.GetDirectoryName(sFile))
			End If
		Catch ex As Exception
			Return False
		End Try
		If File.Exists(sFile) And (OverWrite = False) Then
			Return False
		End If

		Ext = Path.GetExtension(sFile)

		Try
			' The image is encoded into memory first. An unsupported extension or an encoder error
			' therefore returns before the file is touched.
			Dim ms As New MemoryStream
			' The extension match ignores case, so "a.PNG" is saved as PNG. Spellings not listed,
			' such as ".jpeg" or ".tiff", return False.
			Select Case Ext.ToLower
				Case ".jpg"
					Image.Save(ms, ImageFormat.Jpeg)
				Case ".png"
					Image.Save(ms, ImageFormat.Png)
				Case ".gif"
					Image.Save(ms, ImageFormat.Gif)
				Case ".tif"
					Image.Save(ms, ImageFormat.Tiff)
				Case ".bmp"
					Image.Save(ms, ImageFormat.Bmp)
				Case Else
					Return False
			End Select
			File.WriteAllBytes(sFile, ms.ToArray())
		Catch ex As Exception
			Return False
		End Try

		Return True
	End Function

	Private Function WriteHTMLImageFile2(ByVal ImageFile() As Byte, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean Implements HomeSeerAPI.IHSApplication.WriteHTMLImageFile
		Return WriteHTMLImageFile(ImageFile, Dest, OverWrite)
	End Function
	Function WriteHTMLImageFile(ByVal ImageFile() As Byte, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean
		Dim Ext As String
		If CheckPrivateImagePathOk(Dest) = False Then Return False
		Dim sFile As String = FixPath(gExePath & "\html\images\" & Dest)
		Try
			If Not Directory.Exists(Path.GetDirectoryName(sFile)) Then
				Directory.CreateDirectory(Path.GetDirectoryName(sFile))
			End If
		Catch ex As Exception
			Return False
		End Try

		Ext = Path.GetExtension(sFile)
		' This comparison is case-sensitive, unlike WriteHTMLImage, so "a.PNG" is rejected here.
		' The bytes are written as given, with no check that they match the extension.
		If Not (Ext = ".jpg" Or Ext = ".png" Or Ext = ".gif" Or Ext = ".tif" Or Ext = ".bmp") Then
			Return False
		End If
		If File.Exists(sFile) And (OverWrite = False) Then Return False

		Try
			File.WriteAllBytes(sFile, ImageFile)
		Catch ex As Exception
			Return False
		End Try

		Return True
	End Function


	Private Function GetHSPRef2() As Object Implements HomeSeerAPI.IHSApplication.GetHSPRef
		Return GetHSPRef()
	End Function

	Private Function LastCallerInfo2(ByVal line As Integer) As String Implements HomeSeerAPI.IHSApplication.LastCallerInfo
		Return LastCallerInfo(line)
	End Function

	Private Function LastVoiceMailInfo2(ByVal MessageInfo As Boolean) As String Implements HomeSeerAPI.IHSApplication.LastVoiceMailInfo
		Return LastVoiceMailInfo(MessageInfo)
	End Function

	Private Sub PhoneEvent2(ByVal eline As Integer, ByVal evnum As Integer, ByVal dtmf As String) Implements HomeSeerAPI.IHSApplication.PhoneEvent
		PhoneEvent(eline, evnum, dtmf)
	End Sub

	Public Sub AddNotification(category As ZenmeTo.NotificationManager.NotificationCategory, Title As String, Message As String, AllowDupilcate As Boolean)
		gNotificationManager.AddNotification(category, Title, Message, AllowDupilcate)
	End Sub

	''' <summary>
	''' Serialize packs the fields into an 8-byte header followed by the payload.
	''' </summary>
	Public Structure IcmpPacket
		Public type_message As Byte
		Public subCode_type As Byte
		Public complement_checkSum As UShort
		Public identifier As UShort
		Public sequenceNumber As UShort
		Public data As Byte()

		''' <summary>
		''' The checksum is set to zero before serializing, so the value computed from the buffer
		''' excludes any earlier checksum. The identifier is always 45 and the sequence number is
		''' always 0.
		''' </summary>
		Sub Initialize(ByVal type As Byte, ByVal subCode As Byte, payload() As Byte)
			Dim i As Integer
			Dim cnt As Integer = 0

			type_message = type
			subCode_type = subCode
			complement_checkSum = UShort.Parse("0")
			identifier = UShort.Parse("45")
			sequenceNumber = UShort.Parse("0")
			data = payload

			Dim buffer() As Byte = Serialize
			' The buffer is split into 16-bit words. A 32-byte payload gives 40 bytes and 20
			' words. With an odd total, such as a 5-byte payload giving 13 bytes, a zero byte is
			' appended so the last byte is part of the words passed to the checksum.
			If buffer.Length Mod 2 = 1 Then ReDim Preserve buffer(buffer.Length)
			' The buffer holds one 16-bit word per two bytes.
			Dim UBuffer(buffer.Length \ 2 - 1) As UShort

			For i = 0 To UBuffer.Length - 1
				' ToUInt16 reads in the same machine byte order that GetBytes used in Serialize,
				' so each word matches the serialized layout.
				UBuffer(i) = BitConverter.ToUInt16(buffer, cnt)
				cnt += 2
			Next
			complement_checkSum = MCheckSum.Calculate(UBuffer, UBuffer.Length)
		End Sub
		''' <summary>
		''' data must already be set, as Initialize does, before Size or Serialize is called.
		''' </summary>
		Function Size() As Integer
			Return 8 + data.Length
		End Function
		''' <summary>
		''' The layout is byte 0 type, byte 1 code, bytes 2–3 checksum, bytes 4–5 identifier, bytes
		''' 6–7 sequence number, and then the payload. The 16-bit fields use BitConverter's machine
		''' byte order.
		''' </summary>
		Function Serialize() As Byte()
			Dim SeqNumberArray() As Byte = BitConverter.GetBytes(sequenceNumber)
			Dim ChkSumArray() As Byte = BitConverter.GetBytes(complement_checkSum)
			Dim IdentNumberArray() As Byte = BitConverter.GetBytes(identifier)
			Dim CurPos As Integer = 0
			Dim Byffer(Size() - 1) As Byte

			Byffer(0) = type_message
			Byffer(1) = subCode_type

			CurPos += 2
			Array.Copy(ChkSumArray, 0, Byffer, CurPos, 2)
			CurPos += 2

			Array.Copy(IdentNumberArray, 0, Byffer, CurPos, 2)
			CurPos += 2

			Array.Copy(SeqNumberArray, 0, Byffer, CurPos, 2)
			CurPos += 2

			' With an empty payload the copy is skipped and the packet is just the 8-byte header.
			If data.Length > 0 Then Array.Copy(data, 0, Byffer, CurPos, data.Length)

			Return Byffer
		End Function
	End Structure

End Class

End Namespace
