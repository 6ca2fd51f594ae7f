Imports System.IO
Imports System.Net

Namespace SyvoNia
''' <summary>
''' FTP client used by Global_Utils.FTPFile (hs.FTP): each command is one FtpWebRequest against
''' ftp://host:port/ in the current directory. MessageString holds the last server reply or error.
''' </summary>
Public Class clsFTP
    Private mHost As String
    Private mPort As Integer
    Private mCred As NetworkCredential
    Private mDir As String = ""
    Private mBinary As Boolean = True
    Public MessageString As String = ""
    ' True while logged in; FTPFile closes the connection in its Finally when it is set.
    Public flag_bool As Boolean

    Public Sub New(ByVal remoteHost As String, ByVal remotePath As String, ByVal remoteUser As String, ByVal remotePassword As String, ByVal remotePort As Integer)
        mHost = remoteHost
        mPort = remotePort
        mCred = New NetworkCredential(remoteUser, remotePassword)
    End Sub

    Private Function Uri(ByVal name As String) As String
        Dim p As String = mDir
        If name <> "" Then p = If(name.StartsWith("/"), name, mDir.TrimEnd("/"c) & "/" & name)
        Return "ftp://" & mHost & ":" & mPort.ToString & "/" & p.TrimStart("/"c)
    End Function

    ' Runs one request; the reply text goes to MessageString, errors are thrown after it is set.
    Private Function Run(ByVal method As String, ByVal name As String, Optional ByVal setup As Action(Of FtpWebRequest) = Nothing, Optional ByVal body As Action(Of Stream) = Nothing) As String
        Dim rq As FtpWebRequest = DirectCast(WebRequest.Create(Uri(name)), FtpWebRequest)
        rq.Method = method
        rq.Credentials = mCred
        rq.UseBinary = mBinary
        If setup IsNot Nothing Then setup(rq)
        Try
            If body IsNot Nothing Then
                Using s As Stream = rq.GetRequestStream()
                    body(s)
                End Using
            End If
            Using rs As FtpWebResponse = DirectCast(rq.GetResponse(), FtpWebResponse)
                Dim text As String
                Using sr As New StreamReader(rs.GetResponseStream())
                    text = sr.ReadToEnd()
                End Using
                MessageString = rs.StatusDescription
                Return text
            End Using
        Catch ex As WebException
            If TypeOf ex.Response Is FtpWebResponse Then MessageString = DirectCast(ex.Response, FtpWebResponse).StatusDescription Else MessageString = ex.Message
            Throw
        End Try
    End Function

    Private Function TryRun(ByVal method As String, ByVal name As String, Optional ByVal setup As Action(Of FtpWebRequest) = Nothing) As Boolean
        Try
            Run(method, name, setup)
            Return True
        Catch ex As Exception
            If MessageString = "" Then MessageString = ex.Message
            Return False
        End Try
    End Function

    Public Function Login() As Boolean
        flag_bool = TryRun(WebRequestMethods.Ftp.PrintWorkingDirectory, "")
        Return flag_bool
    End Function

    Public Function ChangeDirectory(ByVal dirName As String) As Boolean
        Dim old As String = mDir
        mDir = If(dirName.StartsWith("/"), dirName, mDir.TrimEnd("/"c) & "/" & dirName).TrimEnd("/"c) & "/"
        If TryRun(WebRequestMethods.Ftp.ListDirectory, "") Then Return True
        mDir = old
        Return False
    End Function

    Public Sub CloseConnection()
        flag_bool = False
    End Sub

    Public Sub SetBinaryMode(ByVal mode As Boolean)
        mBinary = mode
    End Sub

    Public Function GetFileList(ByVal mask As String) As String()
        Dim text As String = Run(WebRequestMethods.Ftp.ListDirectory, If(mask = "*", "", mask))
        Return text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Function DeleteFile(ByVal fileName As String) As Boolean
        Return TryRun(WebRequestMethods.Ftp.DeleteFile, fileName)
    End Function

    Public Function RenameFile(ByVal oldName As String, ByVal newName As String) As Boolean
        Return TryRun(WebRequestMethods.Ftp.Rename, oldName, Sub(rq) rq.RenameTo = newName)
    End Function

    Public Sub UploadFile(ByVal localFile As String)
        UploadFile(localFile, Path.GetFileName(localFile))
    End Sub

    Public Sub UploadFile(ByVal localFile As String, ByVal remoteFile As String)
        Dim data As Byte() = File.ReadAllBytes(localFile)
        Run(WebRequestMethods.Ftp.UploadFile, remoteFile, Nothing, Sub(s) s.Write(data, 0, data.Length))
    End Sub

    Public Sub DownloadFile(ByVal remoteFile As String, ByVal localFile As String)
        Dim rq As FtpWebRequest = DirectCast(WebRequest.Create(Uri(remoteFile)), FtpWebRequest)
        rq.Method = WebRequestMethods.Ftp.DownloadFile
        rq.Credentials = mCred
        rq.UseBinary = mBinary
        Using rs As FtpWebResponse = DirectCast(rq.GetResponse(), FtpWebResponse), fs As FileStream = File.Create(localFile)
            rs.GetResponseStream().CopyTo(fs)
            MessageString = rs.StatusDescription
        End Using
    End Sub
End Class
End Namespace
