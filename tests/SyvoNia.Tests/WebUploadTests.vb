Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>A file upload through the web server to a page's post handler, and logging out, on the shared program.</summary>
<Collection("program")>
Public Class WebUploadTests
    Private ReadOnly prog As SharedProgram

    Public Sub New(p As SharedProgram)
        prog = p
    End Sub

    ' The backup page's upload: the server keeps the raw body in a temp file and hands it to BackupPost,
    ' which puts it in the backup folder under the uploaded name, byte for byte. A temp-file field naming a file
    ' outside the temp folder copies nothing, on the backup page nor on the setup page's Restore Config.
    <Fact>
    Public Sub BackupUploadLandsInTheBackupFolder()
        Dim body(2999) As Byte
        For k As Integer = 0 To body.Length - 1
            body(k) = CByte(k Mod 256)
        Next
        Dim settings As String = Uri.EscapeDataString(Path.Combine(prog.Folder, "Config", "settings.ini"))
        Using wc As New WebClient()
            wc.Headers(HttpRequestHeader.ContentType) = "application/octet-stream"
            wc.UploadData("http://127.0.0.1:" & prog.WebPort & "/backup.html?id=upload_backup&qqfile=upl.zip", body)
            wc.UploadData("http://127.0.0.1:" & prog.WebPort & "/backup.html?upload_backup_Temp_File=" & settings & "&upload_backup_Original_File=cfg.zip&qqfile=cfg.zip", body)
            Assert.Contains("error", Text.Encoding.UTF8.GetString(wc.UploadData("http://127.0.0.1:" & prog.WebPort & "/setup?uploadfile=true&upload_config_Temp_File=" & settings & "&upload_config_Original_File=cfg.zip&qqfile=cfg.zip", body)))
        End Using
        Assert.Equal(body, File.ReadAllBytes(Path.Combine(prog.Folder, "html", "backups", "upl.zip")))
        Assert.False(File.Exists(Path.Combine(prog.Folder, "html", "backups", "cfg.zip")))
    End Sub

    ' The event page's sound upload for a play-audio action lands in Media; a temp-file field naming a file outside the
    ' temp folder copies nothing.
    <Fact>
    Public Sub EventSoundUploadLandsInMedia()
        Dim ev As String = Regex.Match(prog.Http("/events.html", "action=new_event&groupid=-1&eventname=UploadSound"), "ref=(\d+)").Groups(1).Value
        Dim f As String = "/event.html?action=action_playaudio_set_file&ref=" & ev & "&index=0&groupindex=0"
        prog.Http("/event.html", "action=select_action&value=6&ref=" & ev & "&index=0&groupindex=0")
        Using wc As New WebClient()
            wc.Headers(HttpRequestHeader.ContentType) = "application/octet-stream"
            wc.UploadData("http://127.0.0.1:" & prog.WebPort & f & "&id=PlayFileUpload&qqfile=chime.wav", {1, 2, 3})
            Assert.Equal({1, 2, 3}, File.ReadAllBytes(Path.Combine(prog.Folder, "Media", "chime.wav")))
            wc.UploadData("http://127.0.0.1:" & prog.WebPort & f & "&PlayFileUpload_Temp_File=" & Uri.EscapeDataString(Path.Combine(prog.Folder, "Config", "settings.ini")) & "&qqfile=settings.txt", {1, 2, 3})
        End Using
        Assert.False(File.Exists(Path.Combine(prog.Folder, "Media", "settings.txt")))
    End Sub

    ' A dashboard image upload lands in the uploaded images folder; a temp-file field naming a file outside the temp
    ' folder copies nothing.
    <Fact>
    Public Sub DashboardImageUploadLandsInUploaded()
        Dim f As String = "http://127.0.0.1:" & prog.WebPort & "/dashboard.html?action=upload_image_file_action&widget_id=1"
        Using wc As New WebClient()
            wc.Headers(HttpRequestHeader.ContentType) = "application/octet-stream"
            wc.UploadData(f & "&id=ImageFileUpload1&qqfile=lamp.png", {1, 2, 3})
            Assert.Equal({1, 2, 3}, File.ReadAllBytes(Path.Combine(prog.Folder, "html", "images", "Dashboards", "Uploaded", "lamp.png")))
            wc.UploadData(f & "&ImageFileUpload1_Temp_File=" & Uri.EscapeDataString(Path.Combine(prog.Folder, "Config", "settings.ini")) & "&qqfile=settings.png", {1, 2, 3})
        End Using
        Assert.False(File.Exists(Path.Combine(prog.Folder, "html", "images", "Dashboards", "Uploaded", "settings.png")))
    End Sub

    ' /logout sends the browser back to the devices page, which then asks for a login once.
    <Fact>
    Public Sub LogoutAsksForLoginOnTheNextPage()
        Dim ex As WebException = Assert.Throws(Of WebException)(Sub() prog.Http("/logout"))
        Assert.Equal(HttpStatusCode.Unauthorized, CType(ex.Response, HttpWebResponse).StatusCode)
        Assert.EndsWith("/devices.html", ex.Response.ResponseUri.AbsolutePath)
        Assert.Contains("<html", prog.Http("/devices.html"))
    End Sub

End Class
