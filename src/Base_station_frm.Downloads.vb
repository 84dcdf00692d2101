Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.IO
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Math
Imports Newtonsoft.Json.Linq


Partial Public Class Base_station_frm
    Inherits System.Windows.Forms.Form

    Friend WithEvents Get_cors_btn As RoundedButton
    Friend WithEvents getcors_btn As RoundedButton

    Public Function getfile(url As String, ap As String, st As String, saveas As String)
        Dim request As System.Net.HttpWebRequest

        ' Create a new HttpWebRequest object.

        request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Headers.Add("X-SDC-Client", ap)
        request.Headers.Add("X-SDC-Auth", st)
        request.ServicePoint.SetTcpKeepAlive(True, 1000, 5000)


        request.ContentType = "application/json"
        request.Method = "GET"

        request.KeepAlive = True
        request.Timeout = 30000

        Dim json = New ArrayList

            Using response As WebResponse = request.GetResponse()
            Dim dataSize As Int64 = response.ContentLength

            Using fs As FileStream = New FileStream(saveas, FileMode.Create)

            Dim buffer As Byte() = New Byte(4095) {}
            Dim bytesRead As Integer
            Dim totalBytesRead As Integer = 0

            Do
                bytesRead = request.GetResponse().GetResponseStream().Read(buffer, 0, 4096)
                totalBytesRead += bytesRead

                If bytesRead = 0 Then Exit Do
                fs.Write(buffer, 0, bytesRead)
            Loop

            request.GetResponse().GetResponseStream.Close()
            fs.Close()
            End Using
            End Using
            System.IO.Compression.ZipFile.ExtractToDirectory(saveas, Form1.cors_dir & "_CORS\")


        Return json
    End Function
    Private Sub sign_up_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)

    End Sub
    Private Sub N_cs_KeyPress(sender As Object, e As KeyPressEventArgs) Handles N_cs.KeyPress
        If rnx_hdr_projected.Checked = True Then
            rnx_hdr_projected.Checked = False
        End If
    End Sub

    Private Sub E_cs_KeyPress(sender As Object, e As KeyPressEventArgs) Handles E_cs.KeyPress
        If rnx_hdr_projected.Checked = True Then
            rnx_hdr_projected.Checked = False
        End If
    End Sub

    Private Sub H_cs_KeyPress(sender As Object, e As KeyPressEventArgs) Handles H_cs.KeyPress
        If rnx_hdr_projected.Checked = True Then
            rnx_hdr_projected.Checked = False
        End If
    End Sub

    Private Sub Country_lst_SelectedIndexChanged(sender As Object, e As EventArgs)

    End Sub
    Function findhour(hr As String)
        Dim host = "0"
        Select Case hr
            Case 0
                host = "a"
            Case 1
                host = "b"
            Case 2
                host = "c"
            Case 3
                host = "d"
            Case 4
                host = "e"
            Case 5
                host = "f"
            Case 6
                host = "g"
            Case 7
                host = "h"
            Case 8
                host = "i"
            Case 9
                host = "j"
            Case 10
                host = "k"
            Case 11
                host = "l"
            Case 12
                host = "m"
            Case 13
                host = "n"
            Case 14
                host = "o"
            Case 15
                host = "p"
            Case 16
                host = "q"
            Case 17
                host = "r"
            Case 18
                host = "s"
            Case 19
                host = "t"
            Case 20
                host = "u"
            Case 21
                host = "v"
            Case 22
                host = "w"
            Case 23
                host = "x"
        End Select
        Return host
    End Function


    Private Function download_https(baseurl As String, name0 As String, name As String)
        Dim test As Integer = 0
        While (True)
            Try
                Dim process As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()

                process.FileName = Application.StartupPath & "\bin\7z.exe"

                process.WindowStyle = ProcessWindowStyle.Hidden
                Try
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    Using client As WebClient = New WebClient()
                        client.DownloadFile(baseurl & name0, Form1.cors_dir & "_CORS_US\" & name0)

                    End Using
                    System.Threading.Thread.Sleep(2000)
                    process.Arguments = "e """ + Form1.cors_dir & "_CORS_US\" + name0 + """ -o""" + Form1.cors_dir & "_CORS_US\" + """"

                    System.Diagnostics.Process.Start(process).WaitForExit()

                    Return 0
                Catch ex As Exception
                    Using client As WebClient = New WebClient()
                        client.DownloadFile(baseurl & name, Form1.cors_dir & "_CORS_US\" & name)

                    End Using

                    process.Arguments = "e """ + Form1.cors_dir & "_CORS_US\" + name + """ -o""" + Form1.cors_dir & "_CORS_US\" + """"

                    System.Diagnostics.Process.Start(process).WaitForExit()
                    Return 1
                End Try

            Catch ex As Exception
                test = test + 1
                System.Threading.Thread.Sleep(3000)
                If test < 4 Then

                    Continue While
                Else
                    getcors_btn.Enabled = True
                    Label1.Visible = False
                    Exit While
                End If
            End Try
        End While


        Return -1
    End Function

    Private Sub sign_up_LinkClicked_1(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles sign_up.LinkClicked

    End Sub

    Private Async Function getftp() As Task(Of Integer)

        CS_form.ResetCoordinateSystem()

        CS_form.datum_text.Text = "楕円体高"
        Form1.geoid_name = "楕円体高"
        Form1.Projection = "WGS84"
        Form1.Custom_CS = False
        dd.Checked = True
        Get_cors_btn.Enabled = False
        Dim path() As String = {""}

        Dim basedir As String = ""
        Dim basedir2 As String
        Dim t_s As String
        Dim t_end As String
        t_s = Format(Form1.t_start, "yyyyMMdd HHmmss").ToString
        t_end = Format(Form1.t_end, "yyyyMMdd HHmmss")
        Dim tot As Double = DateTime.Now().Subtract(Form1.t_end).TotalMinutes

        If tot < 123 Then

            MessageBox.Show("着陸後少なくとも2時間はもう一度お試しください。現時点では修正データは入手できません。")
            Get_cors_btn.Enabled = True
            Return -2
        Else
            t_s = t_s.Replace(" ", "")
            Dim t_e = t_end.ToString
            t_e = t_e.Replace(" ", "")
            Dim coord0(1) As Double
            Dim alt(0) As Double
            Dim new_coord(2) As Double
            Dim Eand As Double
            Dim Nand As Double
            Dim Zand As Double
            Try
                Eand = Form1.rover_ecef(0)
                Nand = Form1.rover_ecef(1)
                Zand = Form1.rover_ecef(2)
                basedir = Form1.cors_dir & "_VRS\data"
                If Not My.Computer.FileSystem.DirectoryExists(Form1.cors_dir & "_VRS") Then
                    System.IO.Directory.CreateDirectory(Form1.cors_dir & "_VRS")
                Else
                    Get_cors_btn.Enabled = False

                    Dim di As New IO.DirectoryInfo(Form1.cors_dir & "_VRS")
                    Dim files = di.GetFiles("*.*").Select(Function(f) f.FullName).ToArray
                    For Each result In files
                        If result.Contains("vrs.18") Then
                        End If
                    Next
                    For Each file1 In files
                        Kill(file1)
                    Next
                End If

                If Not My.Computer.FileSystem.DirectoryExists(Form1.cors_dir & "_VRS\data") Then
                    System.IO.Directory.CreateDirectory(Form1.cors_dir & "_VRS\data")
                End If

                Dim myStreamWriter As IO.StreamWriter
                myStreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Form1.cors_dir & "_VRS\data" & "\analyze.ini", False, System.Text.Encoding.ASCII)

                myStreamWriter.Write("01" + "," + "rinex" + vbCrLf)
                myStreamWriter.Write("02" + "," + "gps" + "," + "glo" + vbCrLf)
                myStreamWriter.Write("04" + "," + "USER_" & juser_txt.Text + vbCrLf)
                myStreamWriter.Write("06" + "," + t_s + "," + "UTC" + vbCrLf)
                myStreamWriter.Write("07" + "," + t_e + "," + "UTC" + vbCrLf)
                myStreamWriter.Write("10" + "," + "geo" + "," + Eand.ToString + "," + Nand.ToString + "," + Zand.ToString + vbCrLf)

                myStreamWriter.Write("11" + "," + "japan" + vbCrLf)
                myStreamWriter.Write("12" + "," + "vrs" + vbCrLf)

                myStreamWriter.Close()
                Dim myStreamWriter2 As IO.StreamWriter
                myStreamWriter2 = My.Computer.FileSystem.OpenTextFileWriter(Form1.cors_dir & "_VRS\status.csv", False, System.Text.Encoding.ASCII)

                myStreamWriter2.Write("1" & "," & "rupload" & vbLf)

                myStreamWriter2.Close()
                System.IO.Compression.ZipFile.CreateFromDirectory(basedir, Form1.cors_dir & "_VRS\data.zip")

                If Not jpass_txt.Text = "<SERVICE_PASSWORD>" Then
                    MessageBox.Show("間違ったパスワード！")
                    Get_cors_btn.Enabled = True
                    Label16.Visible = False
                    Return -2
                Else
                    Label16.Visible = True
                    Application.DoEvents()
                    Dim ftpclient As FTPClass = New FTPClass()
                    ftpclient.login()
                    Try

                        ftpclient.chdir("USER_" & juser_txt.Text)
                    Catch ex As Exception
                        MessageBox.Show("ユーザー名とパスワードを取得するにはsupport@vrs-service.exampleまでご連絡ください。")
                        Label16.Visible = False
                        Return -1
                    End Try


                    Dim basedir23 As New System.IO.DirectoryInfo(Form1.cors_dir) 'path to where data is located
                    Dim lastdir As String = basedir23.Name
                    Dim filelist

                    Try

                        filelist = ftpclient.getFileList("*.*")
                        For Each name As Object In filelist
                            If name.Contains(".") Then

                                ftpclient.deleteRemoteFile(name)
                            End If
                        Next
                    Catch ex As Exception
                        Try
                            ftpclient.chdir(t_s)
                        Catch ex1 As Exception
                            ftpclient.mkdir(t_s)
                            ftpclient.chdir(t_s)
                        End Try


                        Try


                            filelist = ftpclient.getFileList("*.*")
                            For Each name As Object In filelist
                                If name.Contains("result.zip") Then
                                    ftpclient.close()


                                    Try
                                        For Each deleted_file2 As String In System.IO.Directory.GetFiles(Form1.cors_dir & "_VRS")

                                            My.Computer.FileSystem.DeleteFile(deleted_file2)
                                        Next
                                        Dim tries As Integer = 0
                                        While True
                                            download_jftp("USER_" & juser_txt.Text & "/" & t_s & "/result.zip", Form1.cors_dir & "_VRS\result.zip")
                                            Try

                                                System.IO.Compression.ZipFile.ExtractToDirectory(Form1.cors_dir & "_VRS\result.zip", Form1.cors_dir & "_VRS\")
                                                Exit While
                                            Catch ev As Exception
                                                For Each deleted_file As String In System.IO.Directory.GetFiles(Form1.cors_dir & "_VRS")

                                                    My.Computer.FileSystem.DeleteFile(deleted_file)

                                                Next
                                                tries += 1
                                                ' A result.zip that still can't be read after a minute fails the request.
                                                If tries >= 12 Then Throw
                                                System.Threading.Thread.Sleep(5000)

                                            End Try
                                        End While
                                        If My.Computer.FileSystem.FileExists(Form1.cors_dir & "_VRS\vrs.obs") Then
                                            My.Computer.FileSystem.RenameFile(Form1.cors_dir & "_VRS\vrs.obs", "vrs.18o")

                                        End If
                                        If My.Computer.FileSystem.FileExists(Form1.cors_dir & "_VRS\vrs.nav") Then
                                            My.Computer.FileSystem.RenameFile(Form1.cors_dir & "_VRS\vrs.nav", "vrs.18n")

                                        End If

                                        If My.Computer.FileSystem.FileExists(Form1.cors_dir & "_VRS\vrs.glo") Then
                                            My.Computer.FileSystem.RenameFile(Form1.cors_dir & "_VRS\vrs.glo", "vrs.18g")

                                        End If

                                        Return 0
                                    Catch otpe As Exception

                                        Return -2
                                    End Try
                                End If

                            Next


                            For Each name As Object In filelist
                                ftpclient.deleteRemoteFile(name)
                            Next
                        Catch ad As Exception
                        End Try
                    End Try
                    Try

                        ftpclient.close()
                        ftpclient.login()
                        ftpclient.chdir("USER_" & juser_txt.Text)
                        Try
                            ftpclient.chdir(t_s)
                        Catch ex1 As Exception
                            ftpclient.mkdir(t_s)
                            ftpclient.chdir(t_s)
                        End Try

                    Catch ex As Exception
                    End Try
                    ftpclient.upload(Form1.cors_dir & "_VRS\data.zip")

                    ftpclient.upload(Form1.cors_dir & "_VRS\status.csv")


                    My.Computer.FileSystem.OpenTextFileWriter(Form1.cors_dir & "_VRS\" & t_s & ".state", False).Close()
                    ftpclient.close()
                    ftpclient.login()
                    ftpclient.chdir("USER_" & juser_txt.Text)
                    ftpclient.upload(Form1.cors_dir & "_VRS\" & t_s & ".state")
                    Dim t As Integer = 0
                    Dim br As Boolean = False
                    Await Task.Delay(65000)
                    While True
                        t += 1
                        ftpclient.close()
                        ftpclient.login()
                        ftpclient.chdir("USER_" & juser_txt.Text)
                        ftpclient.chdir(t_s)

                        Dim file = ftpclient.getFileList("*.*")

                        For Each result In file
                            If result.Contains("qc.zip") Then


                                br = True
                            End If
                            If result.Contains("Error") Then
                                MessageBox.Show("エラー!ヘルプはsupport@vrs-service.exampleにお問い合わせください。")
                                Get_cors_btn.Enabled = True
                                Label16.Visible = False
                                Return -1
                            End If


                        Next
                        If br OrElse t >= 400 Then

                            Exit While
                        End If
                        Await Task.Delay(12000)
                    End While
                    If My.Computer.FileSystem.FileExists("status.csv") Then

                        My.Computer.FileSystem.DeleteFile("status.csv")

                    End If
                    If br Then
                        ftpclient.download("status.csv")

                    End If
                    My.Computer.FileSystem.WriteAllText("status.csv", "4" + ", rrun" + vbLf, True, System.Text.Encoding.ASCII)

                    ftpclient.close()
                    ftpclient.login()
                    ftpclient.chdir("USER_" & juser_txt.Text)
                    ftpclient.chdir(t_s)

                    ftpclient.deleteRemoteFile("status.csv")
                    ftpclient.upload("status.csv")
                    filelist = ftpclient.getFileList("*.*")
                    basedir2 = Form1.cors_dir & "_VRS\data"

                    If System.IO.Directory.Exists(basedir2) Then
                        Dim path2 = System.IO.Directory.GetFiles(basedir2)
                        For Each remove_file In path2

                            My.Computer.FileSystem.DeleteFile(remove_file)
                        Next remove_file
                        System.IO.Directory.Delete(basedir2)
                    End If

                    For Each deleted_file1 As String In System.IO.Directory.GetFiles(Form1.cors_dir & "_VRS")

                        My.Computer.FileSystem.DeleteFile(deleted_file1)
                    Next
                    Dim tot1 As Integer = 0

                    While True
                        Dim filelist1 = ftpclient.getFileList("*.*")

                        For Each file In filelist1

                            If file.Contains("result.zip") Then
                                ftpclient.close()


                                Try
                                    Dim tries As Integer = 0
                                    While True
                                        download_jftp("USER_" & juser_txt.Text & "/" & t_s & "/result.zip", Form1.cors_dir & "_VRS\result.zip")
                                        Try

                                            System.IO.Compression.ZipFile.ExtractToDirectory(Form1.cors_dir & "_VRS\result.zip", Form1.cors_dir & "_VRS\")
                                            Exit While
                                        Catch ev As Exception
                                            For Each deleted_file As String In System.IO.Directory.GetFiles(Form1.cors_dir & "_VRS")

                                                My.Computer.FileSystem.DeleteFile(deleted_file)

                                            Next
                                            tries += 1
                                            ' A result.zip that still can't be read after a minute fails the request.
                                            If tries >= 12 Then Throw

                                        End Try
                                        Await Task.Delay(5000)
                                    End While
                                    If My.Computer.FileSystem.FileExists(Form1.cors_dir & "_VRS\vrs.obs") Then
                                        My.Computer.FileSystem.RenameFile(Form1.cors_dir & "_VRS\vrs.obs", "vrs.18o")

                                    End If
                                    If My.Computer.FileSystem.FileExists(Form1.cors_dir & "_VRS\vrs.nav") Then
                                        My.Computer.FileSystem.RenameFile(Form1.cors_dir & "_VRS\vrs.nav", "vrs.18n")

                                    End If

                                    If My.Computer.FileSystem.FileExists(Form1.cors_dir & "_VRS\vrs.glo") Then
                                        My.Computer.FileSystem.RenameFile(Form1.cors_dir & "_VRS\vrs.glo", "vrs.18g")

                                    End If

                                    Return 0

                                Catch otpe As Exception

                                    Return -2
                                End Try
                            End If
                        Next
                        tot1 = tot1 + 1
                        If tot1 >= 30 Then


                            Exit While
                        End If
                        Await Task.Delay(12000)
                    End While

                End If
                coord0(0) = Eand
                coord0(1) = Nand

                alt(0) = 100
            Catch ex As Exception

                Get_cors_btn.Enabled = True
                Label16.Visible = False
                MessageBox.Show("エラー!ヘルプはsupport@vrs-service.exampleにお問い合わせください。")
                Return -1
            End Try
        End If

        Return (0)
    End Function
    Private Sub download_jftp(ByVal f As String, ByVal downloadpath As String)
        Try
            Dim request = DirectCast(FtpWebRequest.Create(My.Settings.VrsFtpUrl & f), FtpWebRequest)
            request.Credentials = New NetworkCredential("<FTP_USER>", "<FTP_PASSWORD>")
            request.Method = WebRequestMethods.Ftp.DownloadFile
            Using responseStream = request.GetResponse().GetResponseStream()
                Using fileStream = File.Create(downloadpath)
                    responseStream.CopyTo(fileStream)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Download Error: ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    Private Sub Get_cors_btn_Click_1(sender As Object, e As EventArgs)

    End Sub
End Class
