' Builds a camera stream address from the manufacturer and camera type, then runs an ffmpeg
' conversion on a background thread. The conversion writes raw BGRA frames into an
' ImageBitmapStream, whose ImageReady handler stores each JPEG frame as the latest bytes and flags
' every registered client. Clients poll ImageIsReady, which registers them on first use, then call
' GetImageBytes, which clears their flag and records the read time. If no read happens for over 15
' seconds, the handler stops the ffmpeg task, and the decode thread then finishes.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports Scheduler

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class IpCamControllerH264
	Private _url As String
	Private _user As String = ""
	Private _pass As String = ""
	Private _videoRelative As String = ""

	Private _customInputArgs As String = ""

	Public Enum camtype
		FOSCAM_LOWDEF
		FOSCAM_HIDEF
		MANUAL
	End Enum
	''' <summary>
	''' Per-client flag that is set for every client when a frame arrives and cleared when that
	''' client fetches the bytes.
	''' </summary>
	Private Class cls_image_status
		Public image_ready As Boolean
	End Class
	Private _camtype As camtype
	Private _currentFrame As Bitmap
	Private _currentFrameBytes As Byte()
	Private _image_lock As Object = New Object
	Private _last_image_read_time As Date = Date.Now

	Private decodeth As Thread
	Private _running As Boolean
	Dim rawBmpOutputStream As ImageBitmapStream
	Private _ReturnImageLock As New Object
	Private _partReadyBusy As Boolean
	Private _getImageBusy As Boolean
	Public _hres, _vres As Integer
	Dim ffMpegTask As ConvertLiveMediaTask

	''' <summary>
	''' Only builds the address and any extra ffmpeg input arguments; nothing connects until
	''' StartProcessing. The camtype matters only for the FOSCAM manufacturer, and errors are
	''' written to the console.
	''' </summary>
	Public Sub New(url As String, username As String, password As String, FosCamType As camtype, CamManufacturer As HSPI_HSTOUCH.FoscamFinder.CameraTypes, hres As Integer, vres As Integer)
		Try
			_url = url
			_user = username
			_pass = password
			_camtype = FosCamType
			_hres = hres
			_vres = vres

			Select Case CamManufacturer
				Case HSPI_HSTOUCH.FoscamFinder.CameraTypes.FOSCAM
					Select Case FosCamType
						Case camtype.MANUAL
							_videoRelative = _url
						Case camtype.FOSCAM_LOWDEF
							_videoRelative = "http://" & _url & "/videostream.cgi?resolution=32&rate=0&user=" & _user & "&pwd=" & _pass

						Case camtype.FOSCAM_HIDEF
							_videoRelative = "rtsp://" & _user & ":" & _pass & "@" & _url & "/videoMain"
					End Select

				Case HSPI_HSTOUCH.FoscamFinder.CameraTypes.AMCREST

					_videoRelative = "rtsp://" & _user & ":" & _pass & "@" & _url & "/cam/realmonitor?channel=1&subtype=0"

				Case HSPI_HSTOUCH.FoscamFinder.CameraTypes.VSTARCAM
					_videoRelative = "rtsp://" & _user & ":" & _pass & "@" & _url & "/tcp/av0_0"

					_customInputArgs = "-rtsp_transport tcp"

				Case HSPI_HSTOUCH.FoscamFinder.CameraTypes.BRAVOBEX
					_videoRelative = "rtsp://" & _user & ":" & _pass & "@" & _url & "/live/ch0"

				Case HSPI_HSTOUCH.FoscamFinder.CameraTypes.MANUAL
					_videoRelative = _url
			End Select

		Catch ex As Exception
			Console.WriteLine("Error in IpCamController New: " & ex.Message)
		End Try
	End Sub

	Private SLClientImageStatus As New SortedList

	''' <summary>
	''' The first call for a name registers it and returns False, so a client sees a frame only if
	''' it arrives after that first poll.
	''' </summary>
	Public Function ImageIsReady(ByVal client_name As String) As Boolean
		Try
			Dim status As cls_image_status
			SyncLock SLClientImageStatus.SyncRoot
				If SLClientImageStatus.ContainsKey(client_name) Then
					status = SLClientImageStatus(client_name)
					Return status.image_ready
				Else
					status = New cls_image_status
					status.image_ready = False
					SLClientImageStatus.Add(client_name, status)
				End If
			End SyncLock
		Catch ex As Exception

		End Try
		Return False
	End Function

	''' <summary>
	''' Clears only the caller's flag and refreshes the read time that keeps the stream alive. It
	''' returns Nothing until a first frame has arrived, and unregistered names still get the bytes.
	''' </summary>
	Public Function GetImageBytes(ByVal client_name As String) As Byte()
		Try
			SyncLock SLClientImageStatus.SyncRoot
				If SLClientImageStatus.ContainsKey(client_name) Then
					Dim status As cls_image_status = SLClientImageStatus(client_name)
					status.image_ready = False
					SLClientImageStatus(client_name) = status
				End If
			End SyncLock
		Catch ex As Exception

		End Try
		_last_image_read_time = Date.Now
		Return _currentFrameBytes
	End Function


	Private Sub _reader_PartReady(sender As Object, e As ImageReadyEventArgs)
		' Frames that arrive while an earlier one is still being handled are dropped, not queued.
		If Not _partReadyBusy And Not _getImageBusy Then
			_partReadyBusy = True
			SyncLock _ReturnImageLock
				Try

					_currentFrameBytes = e.Image
				Catch ex As Exception

				End Try
			End SyncLock

			Try

				SyncLock SLClientImageStatus.SyncRoot
					For Each de As DictionaryEntry In SLClientImageStatus
						CType(de.Value, cls_image_status).image_ready = True
					Next
				End SyncLock
			Catch ex As Exception

			End Try
			' Example: if nothing has called GetImageBytes for 16 seconds, the next frame stops
			' ffmpeg, which ends the wait loop in DecodeLiveStreamUrl.
			If (Date.Now - _last_image_read_time).TotalSeconds > 15 Then
				Try
					_partReadyBusy = False
					Me.StopProcessing()
				Catch ex As Exception

				End Try

			End If
			_partReadyBusy = False
		End If
	End Sub

	'these are public so the polling threads may be maintained and restarted if necessary
	Public Function StartProcessing() As Boolean
		Try
			Select Case _camtype
				Case Else
					_last_image_read_time = Date.Now
					decodeth = New Thread(AddressOf DecodeLiveStreamUrl)
					decodeth.Start()
			End Select
		Catch ex As Exception
			Console.WriteLine("Error in StartProcessing: " & ex.Message & "->" & ex.StackTrace)
			Return False
		End Try
		Return True
	End Function

	Public Sub StopProcessing()
		Try
			If ffMpegTask IsNot Nothing Then
				' Clearing _running lets the decode thread's 100 ms polling loop exit.
				_running = False
				ffMpegTask._Stop(True)
			End If
		Catch ex As Exception
			Console.WriteLine("Error in StopProcessing: " & ex.Message)
		End Try
	End Sub

	Public Function Running() As Boolean
		Return _running
	End Function

	Private Sub DecodeLiveStreamUrl()
		_running = True
		Dim ffMpeg = New FFMpegConverter()
		ffMpeg.FFMpegToolPath = FixPath(System.Environment.CurrentDirectory & "\bin\bravobex")

		Dim outW As Integer = _hres
		Dim outH As Integer = _vres

		' The frame size given to ffmpeg and to the stream both come from _hres and _vres, and
		' bgra output is four bytes per pixel. Each frame is therefore exactly width × height × 4
		' bytes, and rows never need padding.
		rawBmpOutputStream = New ImageBitmapStream(outW, outH, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
		AddHandler rawBmpOutputStream.ImageReady, AddressOf _reader_PartReady

		Try
			Console.WriteLine("DecodeLiveStreamUrl")
			ffMpegTask = ffMpeg.ConvertLiveMedia(_videoRelative, Nothing, rawBmpOutputStream, "rawvideo", New ConvertSettings With {
				.CustomInputArgs = _customInputArgs,
				.VideoFrameSize = String.Format("{0}x{1}", outW, outH),
				.CustomOutputArgs = " -pix_fmt bgra ",
				.VideoFrameRate = gFrameRate
			})
			ffMpegTask.Start()

			' Keeps the thread alive while the task runs; StopProcessing ends the loop.
			Do
				Thread.Sleep(100)
			Loop While _running
		Catch ex As Exception
			Console.WriteLine("error starting stream: " & ex.Message)

		End Try

		_running = False
		Console.WriteLine("DecodeLiveStreamUrl exiting")
	End Sub
End Class
End Namespace
