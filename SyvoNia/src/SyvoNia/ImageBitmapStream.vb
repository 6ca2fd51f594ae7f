' Collects raw pixel bytes, written in chunks of any size, until one whole frame is buffered. It
' then wraps that frame in a Bitmap, encodes it as JPEG and raises ImageReady with the bytes.
' Init, or the three-argument constructor, must run before any Write, because it sizes the frame
' buffer and computes the strides. The stream is write-only, and Length and Position both report
' the total bytes accepted.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SyvoNia
''' <summary>
''' Carries one JPEG-encoded frame from ImageBitmapStream to ImageReady handlers.
''' </summary>
Public Class ImageReadyEventArgs
	Inherits EventArgs

	Private m_Image As Byte()

	Public Property Image As Byte()
		Get
			Return m_Image
		End Get
		Set(value As Byte())
			m_Image = value
		End Set
	End Property
End Class

Public Class ImageBitmapStream
	Inherits Stream

	Private _length As Long = 0
	Private _frameCount As Long = 0

	''' <summary>
	''' Holds exactly one frame of unpadded rows; bitmapBufPos is its fill level and goes back to
	''' zero after each frame is raised.
	''' </summary>
	Private bitmapBuf As Byte()
	Private alignedBitmapBuf As Byte()
	Private bitmapBufPos As Integer = 0

	Private width, height As Integer
	Private stride As Integer
	Private alignedStride As Integer

	Private pxFormat As PixelFormat

	Public Event ImageReady As EventHandler(Of ImageReadyEventArgs)

	Public Sub New()
	End Sub

	Public Sub New(width As Integer, height As Integer, pxFormat As PixelFormat)
		Init(width, height, pxFormat)
	End Sub

	Public Sub Init(width As Integer, height As Integer, pxFormat As PixelFormat)
		Me.width = width
		Me.height = height
		Me.pxFormat = pxFormat
		CalcStride(width, pxFormat)

		'Prepare buffers
		bitmapBuf = New Byte(height * stride - 1) {}
		' The padded buffer exists only when rows need padding; otherwise it stays Nothing and
		' Write uses bitmapBuf directly.
		If stride <> alignedStride Then
			alignedBitmapBuf = New Byte(height * alignedStride - 1) {}
		End If
	End Sub

	Private Sub CalcStride(width As Integer, pxFormat As PixelFormat)
		Dim pixelBitSize As Integer = Image.GetPixelFormatSize(pxFormat)
		' Example: width 641 at 24 bits per pixel gives 1923 bytes with remainder 3, so
		' alignedStride is 1924; at 32 bits per pixel every width is already a multiple of four.
		stride = CInt(width * pixelBitSize / 8)
		'Align stride bits on 4 byte boundary (pad with zeroes if necessary)
		Dim strideRem As Integer = stride Mod 4
		alignedStride = stride + (If(strideRem = 0, 0, 4 - strideRem))
	End Sub

	Public Overrides ReadOnly Property CanRead As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property CanSeek As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property CanWrite As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub Flush()
	End Sub

	Public Overrides ReadOnly Property Length As Long
		Get
			Return _length
		End Get
	End Property

	Public Overrides Property Position As Long
		Get
			Return _length
		End Get
		Set
			Throw New NotImplementedException()
		End Set
	End Property

	Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
		Throw New NotImplementedException()
	End Function

	Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
		Throw New NotImplementedException()
	End Function

	Public Overrides Sub SetLength(value As Long)
		Throw New NotImplementedException()
	End Sub

	Public Overrides Sub Write(ByVal buffer__1 As Byte(), offset As Integer, count As Integer)
		If buffer__1 Is Nothing Then
			Throw New InvalidOperationException("Bitmap stream is not initialized")
		End If
		' One call may finish a frame and start the next: each pass copies at most what still fits
		' in the current frame, and leftover bytes carry into the following frame.
		While count > 0
			Dim n As Integer = bitmapBuf.Length - bitmapBufPos
			If count < n Then
				n = count
			End If
			Buffer.BlockCopy(buffer__1, offset, bitmapBuf, bitmapBufPos, n)
			bitmapBufPos += n
			_length += n
			offset += n
			count -= n
			If bitmapBufPos = bitmapBuf.Length Then
				Dim buf As Byte() = bitmapBuf

				'Copy aligned successive rows
				If stride <> alignedStride Then
					For row As Integer = 0 To height - 1
						Buffer.BlockCopy(bitmapBuf, row * stride, alignedBitmapBuf, row * alignedStride, stride)
					Next
					buf = alignedBitmapBuf
				End If

				Dim bHandle As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
				Try
					' The handle stays pinned through the encoding and the event, since the Bitmap
					' reads directly from buf's memory.
					Dim b As New Bitmap(width, height, alignedStride, pxFormat, bHandle.AddrOfPinnedObject)
					Dim ird As New ImageReadyEventArgs
					ird.Image = ImageToByte2(b)
					' Raise the event with the image
					RaiseEvent ImageReady(Me, ird)
					b.Dispose()
				Finally
					bHandle.Free()
				End Try

				_frameCount += 1
				bitmapBufPos = 0
			End If
		End While
	End Sub
	Public Shared Function ImageToByte2(img As Image) As Byte()
		Dim byteArray = New Byte(-1) {}
		Using stream As New MemoryStream()
			img.Save(stream, ImageFormat.Jpeg)

			' MemoryStream.ToArray still returns the contents after Close.
			stream.Close()
			byteArray = stream.ToArray()
		End Using
		Return byteArray
	End Function
End Class
End Namespace
