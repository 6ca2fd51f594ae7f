' Wraps a ZedGraph MasterPane that holds one GraphPane covering the given width and height, and
' renders it to an in-memory image or a file. Callers set up the pane through GraphPane, call
' AxisChange to recompute scales, then render. The property and AxisChange lock on the instance;
' the rendering methods do not.
Imports System.Drawing
Imports ZedGraph

Namespace SyvoNia
	Friend Class Graph
		Private _masterPane As ZedGraph.MasterPane

		'Initializes a new instance of the Graph class with default settings
		Public Sub New(width As Integer, height As Integer)
			Dim rect As New Rectangle(0, 0, width, height)
			_masterPane = New ZedGraph.MasterPane("", rect)
			' Zero margins and a hidden master title leave no space around the single pane.
			_masterPane.Margin.All = 0
			_masterPane.Title.IsVisible = False
			Dim paneTitle As String = ""
			Dim xTitle As String = ""
			Dim yTitle As String = ""
			Dim pane As New ZedGraph.GraphPane(rect, paneTitle, xTitle, yTitle)
			_masterPane.Add(pane)
		End Sub
		Public Property GraphPane As ZedGraph.GraphPane
			Get
				SyncLock Me
					If _masterPane IsNot Nothing Then
						' Only the first pane is returned, or Nothing when the list is empty.
						If _masterPane.PaneList.Count > 0 Then Return _masterPane(0)
					End If
					Return Nothing
				End SyncLock
			End Get
			Set(ByVal Value As ZedGraph.GraphPane)
				SyncLock Me
					If _masterPane IsNot Nothing Then
						' Clearing first means the getter afterwards returns Value.
						_masterPane.PaneList.Clear()
						_masterPane.Add(Value)
					End If

				End SyncLock
			End Set
		End Property

		Public Overridable Sub AxisChange()
			SyncLock Me
				If _masterPane Is Nothing Then Return
				_masterPane.AxisChange()
			End SyncLock
		End Sub

		Public Function GenerateImage() As Drawing.Image
			Return _masterPane.GetImage(_masterPane.IsAntiAlias)
		End Function

		Friend Enum ImageTypes
			jpeg
			bmp
			gif
			png
			tiff
			emf
		End Enum

		Public Sub SaveToImage(FileName As String, Optional ByVal ImageType As ImageTypes = ImageTypes.jpeg)
			Dim f As System.Drawing.Imaging.ImageFormat

			Select Case ImageType
				Case ImageTypes.bmp
					f = Drawing.Imaging.ImageFormat.Bmp
				Case ImageTypes.emf
					f = Drawing.Imaging.ImageFormat.Emf
				Case ImageTypes.gif
					f = Drawing.Imaging.ImageFormat.Gif
				Case ImageTypes.png
					f = Drawing.Imaging.ImageFormat.Png
				Case ImageTypes.tiff
					f = Drawing.Imaging.ImageFormat.Tiff
				' Values outside the enum fall through to JPEG, the default.
				Case Else
					f = Drawing.Imaging.ImageFormat.Jpeg
			End Select
			' The rendered image is disposed after saving; GenerateImage leaves disposal to its
			' caller.
			Using img As Drawing.Image = _masterPane.GetImage(_masterPane.IsAntiAlias)
				img.Save(FileName, f)
			End Using
		End Sub
	End Class
End Namespace
