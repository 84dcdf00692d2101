' Gives session-style calls (login, chdir, list, upload, download, delete, close) on top of
' FtpWebRequest, where every call is a new request with KeepAlive off. Each request goes to
' My.Settings.VrsFtpUrl plus the accumulated directory path cwd, so the sequence of chdir calls
' decides where later calls act. login must come first, since it sets the credentials and probes
' the root listing; close only resets cwd.
Imports System.IO
Imports System.Net

' Session-like FTP client for the Japan VRS service (host My.Settings.VrsFtpUrl), on FtpWebRequest.
Public Class FTPClass
    Private cred As NetworkCredential
    Private cwd As String = ""

    Private Function Request(name As String, method As String) As FtpWebRequest
        Dim r = DirectCast(WebRequest.Create(My.Settings.VrsFtpUrl & cwd & name), FtpWebRequest)
        r.Credentials = cred
        r.Method = method
        r.KeepAlive = False
        Return r
    End Function

    Private Function Send(name As String, method As String) As String
        Using resp = Request(name, method).GetResponse(), reader As New StreamReader(resp.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub login()
        cred = New NetworkCredential("<FTP_USER>", "<FTP_PASSWORD>")
        cwd = ""
        Send("", WebRequestMethods.Ftp.ListDirectory)
    End Sub

    Public Sub chdir(dir As String)
        Send(dir & "/", WebRequestMethods.Ftp.ListDirectory)
        ' cwd grows only after the listing succeeds; a failed chdir throws and leaves cwd as it
        ' was.
        cwd &= dir & "/"
    End Sub

    Public Sub mkdir(dir As String)
        Send(dir, WebRequestMethods.Ftp.MakeDirectory)
    End Sub

    ' Like the classic FTP client, an empty listing is an error ("no files found").
    Public Function getFileList(mask As String) As String()
        ' The mask uses VB Like patterns such as "*.obs"; GetFileName drops any path prefix a
        ' server puts on the names.
        Dim names = Send("", WebRequestMethods.Ftp.ListDirectory).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(n) Path.GetFileName(n)).Where(Function(n) n Like mask).ToArray()
        If names.Length = 0 Then Throw New IOException("No files found")
        Return names
    End Function

    Public Sub deleteRemoteFile(name As String)
        Send(name, WebRequestMethods.Ftp.DeleteFile)
    End Sub

    Public Sub upload(localPath As String)
        Dim r = Request(Path.GetFileName(localPath), WebRequestMethods.Ftp.UploadFile)
        Using s = r.GetRequestStream(), f = File.OpenRead(localPath)
            f.CopyTo(s)
        End Using
        r.GetResponse().Close()
    End Sub

    Public Sub download(remoteName As String)
        ' The file is written under the remote name in the process's current directory.
        Using resp = Request(remoteName, WebRequestMethods.Ftp.DownloadFile).GetResponse(), f = File.Create(remoteName)
            resp.GetResponseStream().CopyTo(f)
        End Using
    End Sub

    Public Sub close()
        cwd = ""
    End Sub
End Class
