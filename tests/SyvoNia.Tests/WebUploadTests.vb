Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>A file upload through the web server to a page's post handler, and logging out, on the shared program.</summary>
<Collection("program")>
Public Class WebUploadTests
    Private ReadOnly prog As SharedProgram

    Public Sub New(p As SharedProgram)
        prog = p
    End Sub

    ' The backup page's upload: the server keeps the raw body in a temp file and hands it to BackupPost,
    ' which puts it in the backup folder under the uploaded name, byte for byte.
    <Fact>
    Public Sub BackupUploadLandsInTheBackupFolder()
        Dim body(2999) As Byte
        For k As Integer = 0 To body.Length - 1
            body(k) = CByte(k Mod 256)
        Next
        Using wc As New WebClient()
            wc.Headers(HttpRequestHeader.ContentType) = "application/octet-stream"
            wc.UploadData("http://127.0.0.1:" & prog.WebPort & "/backup.html?id=upload_backup&qqfile=upl.zip", body)
        End Using
        Assert.Equal(body, File.ReadAllBytes(Path.Combine(prog.Folder, "html", "backups", "upl.zip")))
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
