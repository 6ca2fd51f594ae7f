Imports System.IO
Imports ObbeRio.Model.Dashboards.Widgets

Namespace SyvoNia
    Partial Public Class Web_UI_BootstrapDefault

        ''' <summary>One filter chip posted by the devices page (update_filter): id is the kind, tag the text.</summary>
        Public Class chip
            Public Property id As String = ""
            Public Property tag As String = ""
        End Class

        ''' <summary>The reply to device_status_info: one entry per requested ref.</summary>
        Public Class refsList
            Public Property refs As New List(Of refItem)
        End Class

        Public Class refItem
            Public Property ref As String = ""
            Public Property value As String = ""
            Public Property status As String = ""
            Public Property last_change As String = ""
            Public Property last_change_dt As DateTime
            Public Property image_file As String = ""
        End Class

        ''' <summary>install.json of an uploaded card package: the card file and its content files.</summary>
        Public Class UploadControlFile
            Public Property CardFile As String = ""
            Public Property OverWrite As Boolean
            Public Property ContentFiles As New List(Of ContentFile)
        End Class

        Public Class ContentFile
            Public Property FileName As String = ""
            Public Property OverWrite As Boolean
        End Class

        ''' <summary>
        ''' Sets the display settings every card has (border, background) from the posted card dialog.
        ''' A field that is not posted keeps its value; the stretch_background checkbox is on only when posted.
        ''' </summary>
        Private Sub HandleCardCommonSettings(widget As Widget, ByRef updateAllCards As Boolean, parts As Collections.Specialized.NameValueCollection)
            If widget Is Nothing Then Exit Sub
            If Not StringIsNullOrEmpty(parts("border_size")) Then widget.BorderSize = Convert.ToInt32(parts("border_size"))
            If parts("border_radius") IsNot Nothing Then widget.BorderRadius = parts("border_radius")
            If parts("border_color") IsNot Nothing Then widget.BorderColor = parts("border_color")
            If parts("background_color") IsNot Nothing Then widget.BackgroundColor = parts("background_color")
            If parts("background_image") IsNot Nothing Then widget.BackgroundImage = parts("background_image").Replace("\", "/")
            If parts("background_opacity") IsNot Nothing Then widget.BackgroundOpacity = parts("background_opacity")
            widget.StretchBackground = (parts("stretch_background") = "on")
        End Sub

        ''' <summary>
        ''' Copies the display settings of widget to every other card of the same type on its dashboard
        ''' and saves them.
        ''' </summary>
        Private Sub CopyDisplaySettingsToAllCards(widget As Widget)
            If widget Is Nothing Then Exit Sub
            Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
            For Each w As Widget In dashboards.WidgetsForDashboard(widget.DashboardId)
                If w Is widget OrElse w.Id = widget.Id OrElse w.Type <> widget.Type Then Continue For
                w.NameColor = widget.NameColor
                w.NameSize = widget.NameSize
                w.ShowName = widget.ShowName
                w.BorderSize = widget.BorderSize
                w.BorderRadius = widget.BorderRadius
                w.BorderColor = widget.BorderColor
                w.BackgroundColor = widget.BackgroundColor
                w.BackgroundImage = widget.BackgroundImage
                w.BackgroundOpacity = widget.BackgroundOpacity
                w.StretchBackground = widget.StretchBackground
                If TypeOf widget Is DeviceWidget AndAlso TypeOf w Is DeviceWidget Then
                    Dim s As DeviceWidget = widget, t As DeviceWidget = w
                    t.ShowLocation1 = s.ShowLocation1
                    t.ShowLocation2 = s.ShowLocation2
                    t.ShowFeatureBar = s.ShowFeatureBar
                    t.ShowLastChange = s.ShowLastChange
                    t.LocationColor = s.LocationColor
                    t.LocationSize = s.LocationSize
                    t.FeatureNameColor = s.FeatureNameColor
                    t.FeatureNameSize = s.FeatureNameSize
                    t.FeatureStatusColor = s.FeatureStatusColor
                    t.FeatureStatusSize = s.FeatureStatusSize
                    t.LastChangeColor = s.LastChangeColor
                    t.LastChangeSize = s.LastChangeSize
                End If
                dashboards.SaveWidget(w)
            Next
        End Sub

        ''' <summary>Replaces every line of the file that starts with startsWith (leading blanks ignored) by newLine.</summary>
        Private Sub ReplaceLineInFile(fileName As String, startsWith As String, newLine As String)
            Dim lines As String() = File.ReadAllLines(fileName)
            For i As Integer = 0 To lines.Length - 1
                If lines(i).TrimStart.StartsWith(startsWith) Then lines(i) = newLine
            Next
            File.WriteAllLines(fileName, lines)
        End Sub

    End Class
End Namespace
