Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

' Online bases (public CORS, SmartNet, AllDayRTK, Japan VRS), MakeItAccurate cloud processing, ephemeris and
' geoid downloads, from the program's start (Form1, Step 1 log import, Step 3 dialog) against the stand-in service.
Public Class OnlineTests
    Implements IClassFixture(Of StandInService), IDisposable
    Private ReadOnly svc As StandInService, fl As New TestFlight()
    Private f As Form1, b As Base_station_frm

    Public Sub New(svc As StandInService)
        Me.svc = svc
    End Sub

    ' A failed test leaves no dialog open.
    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.Run(Sub() If b IsNot Nothing AndAlso b.Visible Then b.Close())
        fl.Dispose()
    End Sub

    Private ReadOnly Property Nav As String
        Get
            Return Path.ChangeExtension(fl.BaseObs, ".nav")
        End Get
    End Property

    ' The program started afresh with the flight's log imported (Step 1) and, unless noBase, the base dialog open (Step 3)
    ' on the online corrections. Message boxes are answered OK.
    Private Sub Start(Optional noBase As Boolean = False)
        Ui.Reset()
        ' Mono's file dialog opens in its last folder (a deleted flight's) and stops on a warning: it starts afresh.
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".mono", "mwf_config"))
        Ui.Answer("MessageBoxForm", Sub(m) m.DialogResult = DialogResult.OK)
        Ui.Answer("DialogForm", Sub(d)
                                    Dim fd = d.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(d)
                                    Dim field = Function(n As String) GetType(FileDialog).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(fd)
                                    CType(field("fileNameComboBox"), ComboBox).Text = fl.RoverObs
                                    Ppk.Click(CType(field("openSaveButton"), Button))
                                End Sub)
        Ui.Run(Sub()
                   My.MyProject.Forms.Base_station_frm = Nothing
                   My.MyProject.Forms.Form1 = Nothing
                   f = My.MyProject.Forms.Form1
                   f.Show()
                   Ppk.Click(f.ImportLogButton)
                   b = My.MyProject.Forms.Base_station_frm
               End Sub)
        If noBase Then Return
        Click(f.ImportBaseButton, Nothing)
        WaitFor(Function() b.Visible)
        Ui.Run(Sub() Ppk.Click(b.network_radio))
    End Sub

    ' Clicks c on the UI thread after this returns; with untilBox, waits for a message box containing it and returns the
    ' texts of the boxes shown since the click.
    Private Function Click(c As Control, untilBox As String, Optional seconds As Integer = 120) As String
        Dim n = 0, shown = ""
        Ui.Run(Sub()
                   n = Ui.Shown.Count
                   Clickable(c)
                   c.BeginInvoke(Sub() Ppk.Click(c))
               End Sub)
        If untilBox Is Nothing Then Return ""
        WaitFor(Function()
                    shown = String.Join(" | ", Ui.Shown.Skip(n))
                    Return shown.Contains(untilBox)
                End Function, seconds, Function() shown)
        Return shown
    End Function

    Private Shared Sub WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 60, Optional what As Func(Of String) = Nothing)
        Dim ok = False, limit = Date.Now.AddSeconds(seconds)
        Do
            Ui.Run(Sub() ok = cond())
            If ok Then Return
            Threading.Thread.Sleep(200)
        Loop While Date.Now < limit
        Throw New TimeoutException(If(what?.Invoke(), String.Join(" | ", Ui.Shown)))
    End Sub

    Private Function Put(rel As String, Optional from As String = Nothing) As String
        Dim p = Path.Combine(svc.Data, rel)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        If from IsNot Nothing Then File.Copy(from, p, True)
        Return p
    End Function

    Private Sub AssertBase(expected As String)
        Ui.Run(Sub()
                   Assert.False(b.Visible)
                   Assert.Contains(expected, f.base_rinex_files)
                   Assert.True(f.ProcessButton.Enabled)
                   Assert.Equal(-33.86, CDbl(b.N_cs.Text), 2)
               End Sub)
    End Sub

    <Fact>
    Public Sub PublicCorsListsStationsByDistanceAndDownloadsTheChosenBase()
        Dim kgu = Path.Combine(AppContext.BaseDirectory, "Data", "providers.kgu"), shipped = File.ReadAllText(kgu)
        Put("cors/2026/061/sim1/sim1061b.26o", fl.BaseObs)
        Put("cors/2026/061/sim1/sim1061b.26n", Nav)
        Try
            File.WriteAllText(kgu, Text.RegularExpressions.Regex.Replace(shipped, "http://127.0.0.1:\d+", svc.Url))
            Start()
            Ui.Run(Sub() b.TabControl1.SelectedTab = b.TabPage1)
            WaitFor(Function() b.CorsGridView.Rows.Count > 0)
            Dim rows As List(Of CorsStation) = Nothing
            Ui.Run(Sub() rows = b.CorsGridView.Rows.Cast(Of DataGridViewRow).Select(Function(r) DirectCast(r.DataBoundItem, CorsStation)).ToList())
            Assert.Equal({"SIM1 0.4", "SIM2 18.3", "SIM3 13393.5"}, rows.Select(Function(s) $"{s.StationCode} {s.Distance}"))
            ' SIM2 has no files for the flight: the archive answers 404.
            Ui.Run(Sub() b.CorsGridView.CurrentCell = b.CorsGridView(0, 1))
            Assert.Contains("Failed to fetch the CORS data", Click(b.getcors_btn, "Failed"))
            Ui.Run(Sub() b.CorsGridView.CurrentCell = b.CorsGridView(0, 0))
            Click(b.getcors_btn, "Successfully downloaded")
            WaitFor(Function() Not b.Visible)
            AssertBase(Path.Combine(fl.Folder, "100_0001", "_CORS", "sim1061b.26o"))
            Ui.Run(Sub() Assert.Contains(Path.Combine(fl.Folder, "100_0001", "_CORS", "sim1061b.26n"), f.rinexNavFiles))
        Finally
            File.WriteAllText(kgu, shipped)
        End Try
    End Sub

    <Fact>
    Public Sub SmartNetNearestSiteDownloadsTheBaseAndReportsErrors()
        File.WriteAllText(Put("smartnet/users.txt"), "pilot,secret" & vbLf & "lapsed,secret,unpaid")
        File.WriteAllText(Put("smartnet/sites.txt"), "7,SYD1,-33.86,151.21,50" & vbLf & "8,PER1,-31.95,115.86,20")
        Put("smartnet/7/SYD10610.26o", fl.BaseObs)
        ' X-POS hosts come from cnts.lst without a port (https on 443): the stand-in serves https there.
        Dim xpos = Process.Start(New ProcessStartInfo("mono", $"StandIn.exe ""{svc.Data}"" 443") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim sh = Process.Start("sh", "-c ""openssl req -x509 -newkey rsa:2048 -nodes -subj /CN=standin -keyout k.pem -out c.pem 2>/dev/null && openssl pkcs12 -export -in c.pem -inkey k.pem -out Xpos.pfx -passout 'pass:<client-certificate-password>' -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 && rm k.pem c.pem""")
        Try
            sh.WaitForExit()
            xpos.StandardOutput.ReadLine()
            Dim errorText = ""
            Start()
            Ui.Answer("ErrorWithDetailsForm", Sub(e)
                                                  errorText = DirectCast(e, ErrorWithDetailsForm).ErrorMessageLabel.Text
                                                  e.DialogResult = DialogResult.OK
                                              End Sub)
            Dim login = Sub(user As String, pass As String) Ui.Run(Sub()
                                                                      b.TabControl1.SelectedTab = b.TabPage3
                                                                      b.Country_lst.SelectedIndex = b.Country_lst.Items.Cast(Of String).ToList().FindIndex(Function(c) c.Contains("Australia"))
                                                                      b.net_usr.Text = user
                                                                      b.net_pass.Text = pass
                                                                  End Sub)
            login("pilot", "wrong")
            Assert.Contains("Authentication failed.", Click(b.Get_cors_btn, "Authentication"))
            login("lapsed", "secret")
            Assert.Contains("Nearest base station is SYD1, located approximately .", Click(b.Get_cors_btn, "Nearest"))
            WaitFor(Function() errorText <> "")
            Assert.Contains("Payment Required", errorText)
            File.WriteAllText(Put("smartnet/7/SYD10610.26o"), "not RINEX")
            login("pilot", "secret")
            Assert.DoesNotContain("Successfully", Click(b.Get_cors_btn, "There was an issue with the downloaded correction data"))
            WaitFor(Function() Not b.Visible)
            Put("smartnet/7/SYD10610.26o", fl.BaseObs)
            Start()
            login("pilot", "secret")
            Click(b.Get_cors_btn, "Successfully downloaded")
            WaitFor(Function() Not b.Visible)
            AssertBase(Path.Combine(fl.Folder, "100_0001", "_CORS", "SYD10610.26o"))
            Assert.DoesNotContain("secret", File.ReadAllText("rem.lst")) ' remembered, not in plain text
            Start()
            Ui.Run(Sub() Assert.Equal({"pilot", "secret"}, {b.net_usr.Text, b.net_pass.Text}))
        Finally
            xpos.Kill()
            File.Delete("Xpos.pfx")
            File.Delete("rem.lst")
        End Try
    End Sub

    <Fact>
    Public Sub AllDayRtkListsStationsAndDownloadsHatanakaBase()
        File.WriteAllText(Put("allday/tokens.txt"), "token-1")
        ' The listing shows the 11 nearest of the network's stations.
        Dim sites = Sub(n As Integer) File.WriteAllLines(Put("allday/sites.txt"), Enumerable.Range(0, n).Select(Function(i) $"ST{i:00},{-33.86 - i * 0.1},{151.21 + i * 0.05},{50 + i}"))
        sites(12)
        Put("allday/ST00/Hourly/ST000610.26o", fl.BaseObs)
        Start()
        Ui.Answer("BaseStationCoordinateSystemPrompt", Sub(p) p.DialogResult = DialogResult.No)
        Ui.Run(Sub()
                   b.TabControl1.SelectedTab = b.TabPage2
                   b.allday_api.Text = "token-0"
               End Sub)
        Assert.Contains("Invalid API token.", Click(b.show_allday_lst, "Invalid"))
        Ui.Run(Sub()
                   b.allday_api.Text = "token-1"
                   Ppk.Click(b.show_allday_lst)
                   Assert.Equal(11, b.Allday_gridview.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
                   Assert.Equal("ST00", b.Allday_gridview(0, 0).Value)
                   Assert.Equal("token-1", File.ReadAllText("api.lst"))
               End Sub)
        ' A network of fewer than 11 stations lists them all.
        sites(3)
        Ui.Run(Sub()
                   Ppk.Click(b.show_allday_lst)
                   Assert.Equal(3, b.Allday_gridview.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
               End Sub)
        File.Delete("api.lst")
        Click(b.download_allday, "Successfully downloaded")
        WaitFor(Function() Not b.Visible)
        AssertBase(Path.Combine(fl.Folder, "100_0001", "_AlldayRTK", "ST000610.26O"))
        ' Step 4 on the whole download folder: rnx2rtkp restores the Compact RINEX itself (crx2rnx on its PATH).
        Ui.Run(Sub() Ppk.Click(f.ProcessButton))
        CamerasNearTruth(f, fl)
    End Sub

    <Fact>
    Public Sub JapanVrsFtpRoundTripLeavesTheResult()
        File.WriteAllText(Put("ftp/VRS/USER_t1/old.state"), "")
        Put("vrs/vrs.obs", fl.BaseObs)
        Put("vrs/vrs.nav", Nav)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {port} -w -d ""{svc.Data}/ftp"" -u <FTP_USER> -P <FTP_PASSWORD>") With {.UseShellExecute = False, .RedirectStandardError = True})
        Dim work = Path.Combine(fl.Folder, "vrs-test")
        Try
            WaitFor(Function()
                        Try
                            Using New TcpClient("127.0.0.1", port)
                            End Using
                            Return True
                        Catch ex As SocketException
                            Return False
                        End Try
                    End Function)
            My.Settings.VrsFtpUrl = $"ftp://127.0.0.1:{port}/VRS/"
            Directory.CreateDirectory(work)
            File.WriteAllText(Path.Combine(work, "status.csv"), "1,rupload" & vbLf)
            File.WriteAllText(Path.Combine(work, "20260302010000.state"), "")
            ZipFile.CreateFromDirectory(Path.Combine(svc.Data, "vrs"), Path.Combine(work, "data.zip"))
            Dim c As New FTPClass()
            c.login()
            c.chdir("USER_t1")
            Assert.Equal({"old.state"}, c.getFileList("*.*"))
            c.deleteRemoteFile("old.state")
            Assert.Throws(Of IOException)(Function() c.getFileList("*.*"))
            c.mkdir("20260302010000")
            c.chdir("20260302010000")
            c.upload(Path.Combine(work, "data.zip"))
            c.upload(Path.Combine(work, "status.csv"))
            c.close()
            c.login()
            c.chdir("USER_t1")
            c.upload(Path.Combine(work, "20260302010000.state"))
            c.chdir("20260302010000")
            Dim poll = Function(name As String) As Boolean
                           For t = 1 To 50
                               If c.getFileList("*.*").Contains(name) Then Return True
                               Threading.Thread.Sleep(200)
                           Next
                           Return False
                       End Function
            Assert.True(poll("qc.zip"))
            File.WriteAllText(Path.Combine(work, "status.csv"), "4, rrun" & vbLf)
            c.deleteRemoteFile("status.csv")
            c.upload(Path.Combine(work, "status.csv"))
            Assert.True(poll("result.zip"))
            c.download("result.zip")
            Using z = ZipFile.OpenRead("result.zip")
                Assert.Equal({"vrs.nav", "vrs.obs"}, z.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
            End Using
        Finally
            ftp.Kill()
            File.Delete("result.zip")
        End Try
    End Sub

    <Fact>
    Public Sub MakeItAccurateCreditEnablesCloudProcessingThatFillsTheCameras()
        File.WriteAllText(Put("portal/clients.txt"), "client-1,secret-1,acct-1,20" & vbLf & "client-2,secret-2,acct-2,5")
        Put("portal/base/base.obs", fl.BaseObs)
        Put("portal/base/base.nav", Nav)
        Start()
        Ui.Run(Sub()
                   b.TabControl1.SelectedTab = b.TabPage4
                   b.cID.Text = "client-1"
                   b.Secret.Text = "wrong"
               End Sub)
        Assert.Contains("Invalid account credentials.", Click(b.connect_btn, "Invalid"))
        Ui.Run(Sub() b.Secret.Text = "secret-1")
        Assert.Contains("You can now proceed", Click(b.connect_btn, "proceed"))
        Ui.Run(Sub() Assert.True(f.credit AndAlso f.ProcessButton.Enabled))
        Click(f.ProcessButton, Nothing)
        WaitFor(Function() f.DataGridView1.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow) = 8, 180)
        Dim truth = fl.Truth()
        Ui.Run(Sub()
                   For Each r In f.DataGridView1.Rows.Cast(Of DataGridViewRow).Where(Function(x) Not x.IsNewRow)
                       Dim t = truth(CInt(r.Cells(0).Value) - 1)
                       Assert.Equal(CDbl(t("cam_lat")), CDbl(r.Cells(1).Value), 5)
                       Assert.Equal(CDbl(t("cam_lon")), CDbl(r.Cells(2).Value), 5)
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub EphemerisIsDownloadedWhenTheFlightHasNoNavigationFile()
        Put("brdc/2026/061/BRDC00IGS_R_20260610000_01D_MN.rnx", Nav)
        Start(noBase:=True)
        Dim navPath = Path.Combine(fl.Folder, "100_0001", "nav.nav")
        Dim convert = Sub() Ui.Run(Sub() GetType(Form1).GetMethod("rtcmConvert", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(String), GetType(Boolean)}, Nothing).Invoke(f, {f.AircraftLog.Text, True}))
        Try
            convert()
            Assert.Equal(File.ReadAllText(Nav), File.ReadAllText(navPath))
            ' The archive has no file for the day (404): no navigation file, the processing goes on.
            File.Delete(navPath)
            File.Delete(Path.Combine(svc.Data, "brdc/2026/061/BRDC00IGS_R_20260610000_01D_MN.rnx"))
            convert()
            Assert.False(File.Exists(navPath))
        Finally
            File.Delete(navPath)
        End Try
    End Sub

    <Fact>
    Public Sub GeoidModelIsDownloadedOrFallsBackToTheEllipsoid()
        File.WriteAllText(Put("geoids/EGM2008/egm2008.gtx"), "grid")
        Start(noBase:=True)
        Try
            Ui.Run(Sub()
                       f.geoid_name = "CGG2013"
                       f.define_geoid()
                       Assert.Equal("Ellipsoid", f.geoid_name)
                       Assert.Contains("The geoid model could not be downloaded", Ui.Shown.Last())
                       f.geoid_name = "EGM2008"
                       f.define_geoid()
                       Assert.Equal("EGM2008", f.geoid_name)
                   End Sub)
            Assert.Equal("grid", File.ReadAllText(Path.Combine("Geoids", "EGM2008", "egm2008.gtx")))
        Finally
            If Directory.Exists("Geoids/EGM2008") Then Directory.Delete("Geoids/EGM2008", True)
            File.Delete("Geoids/EGM2008.zip")
            If Not Directory.EnumerateFileSystemEntries("Geoids").Any() Then Directory.Delete("Geoids")
        End Try
    End Sub
End Class
