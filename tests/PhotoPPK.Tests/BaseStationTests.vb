Imports System.IO

' Step 3: the base station dialog opened from the main window.
Public Class BaseStationTests
    Implements IClassFixture(Of StandInService)
    Private ReadOnly svc As StandInService

    Public Sub New(svc As StandInService)
        Me.svc = svc
    End Sub

    <Theory, InlineData("dms"), InlineData("utm")>
    Public Sub TypedBasePositionProcessesToTheTruth(format As String)
        Using fl As New TestFlight()
            Dim f = Start()
            ImportLog(f, fl.RoverObs)
            Ui.Answer("BaseStationCoordinateSystemPrompt", Sub(p) p.DialogResult = DialogResult.No)
            ' UTM with heights above a geoid model that the program fetches (N = 18.98 m at the base in the grid served).
            If format = "utm" Then
                CoordinateTests.WriteGrid(Path.Combine(svc.Data, "geoids", "EGM2008"), "EGM2008")
                Ui.Answer("CS_form", Sub(c)
                    Dim cs = CType(c, CS_form)
                    Click(cs.epsg_radio)
                    cs.epsg_text.Text = "32756" ' WGS 84 / UTM zone 56S
                    c.BeginInvoke(Sub()
                        CoordinateTests.PickGeoid(cs, "EGM2008")
                        Click(cs.Button7)
                    End Sub)
                End Sub)
            End If
            Dim baseObs = fl.BaseObs
            If format = "dms" Then ' the base logged in two files, opened together (a wildcard path)
                Dim lines = File.ReadAllLines(baseObs), h = Array.FindIndex(lines, Function(l) l.Contains("END OF HEADER")) + 1
                Dim cut = Array.FindIndex(lines, Function(l) l.StartsWith("> 2026 03 02 01 01  0.0"))
                File.WriteAllLines(Path.Combine(fl.Folder, "base", "base_1.obs"), lines.Take(cut))
                File.WriteAllLines(Path.Combine(fl.Folder, "base", "base_2.obs"), lines.Take(h).Concat(lines.Skip(cut)))
                File.Delete(baseObs)
                baseObs = Path.Combine(fl.Folder, "base", "base_1.obs") & "|" & Path.Combine(fl.Folder, "base", "base_2.obs")
            End If
            ImportBase(f, baseObs, Sub(b)
                Click(b.rnx_hdr_projected)
                Click(b.enter_base_coords_chk) ' the typed position excludes the header's
                Assert.False(b.rnx_hdr_projected.Checked)
                b.H_cs.Text = If(format = "utm", "31.02", "50")
                If format = "dms" Then
                    Click(b.DMS)
                    b.TextBox1.Text = "-33" : b.TextBox2.Text = "51" : b.TextBox3.Text = "36"
                    b.TextBox6.Text = "151" : b.TextBox5.Text = "12" : b.TextBox4.Text = "36"
                Else
                    Click(b.set_prjs_btn)
                    Assert.Equal("Easting", b.Label10.Text)
                    b.E_cs.Text = "334416.394" : b.N_cs.Text = "6251925.360"
                    Click(b.Label15)
                    Dim v = b.calculated_cs.Text.Split({" "c, ":"c}, StringSplitOptions.RemoveEmptyEntries) ' Long: x   Lat: y   H: z Ellipsoid
                    Assert.Equal({151.21, -33.86, 50}, {v(1), v(3), v(5)}.Select(Function(x) Math.Round(CDbl(x), 7)))
                    Assert.Equal("Ellipsoid", v(6))
                End If
            End Sub)
            If format = "dms" Then Ui.Run(Sub() Assert.Equal(Path.Combine(fl.Folder, "base", "base_*.obs"), f.base_rinex))
            Ui.Run(Sub() Assert.Equal("0.5 km", f.BaselineDistanceDescriptionLabel.Text))
            Ui.Run(Sub() Click(f.ProcessButton))
            CamerasNearTruth(f, fl)
        End Using
        If Directory.Exists("Geoids") Then Directory.Delete("Geoids", True)
    End Sub

    <Fact>
    Public Sub StandaloneModeProcessesWithoutBaseOnceTheProcessingFolderCanBeMade()
        Using fl As New TestFlight()
            Dim f = Start()
            ImportLog(f, fl.RoverObs)
            Dim blocker = Path.Combine(fl.Folder, "100_0001", "_processing")
            File.WriteAllText(blocker, "") ' a file where the processing folder goes
            ' Without a base no navigation file is at hand: the day's broadcast ephemeris comes from the archive (stand-in).
            Dim brdc = Path.Combine(svc.Data, "brdc", "2026", "061", "BRDC00IGS_R_20260610000_01D_MN.rnx")
            Directory.CreateDirectory(Path.GetDirectoryName(brdc))
            File.Copy(Path.ChangeExtension(fl.BaseObs, ".nav"), brdc, True)
            ImportBase(f, Nothing, Sub(b)
                Click(b.network_radio)
                Assert.True(b.TabControl1.Visible)
                Click(b.single_radio)
                Assert.False(b.TabControl1.Visible OrElse b.base_panel.Enabled)
            End Sub)
            Ui.Run(Sub() Click(f.ProcessButton))
            Assert.True(Saw("Unable to prepare the processing folder"))
            Assert.Empty(Cameras(f))
            File.Delete(blocker)
            Ui.Run(Sub() Click(f.ProcessButton))
            Dim cams = Cameras(f), truth = fl.Truth()
            Assert.Equal(8, cams.Count)
            For i = 0 To 7
                Dim m = Miss(cams(i), truth(i))
                Assert.True(m(0) < 5 AndAlso m(1) < 10 AndAlso cams(i)(3) > 0.5, $"camera {i + 1}: {m(0):F2} m / {m(1):F2} m, accuracy {cams(i)(3)}")
            Next
        End Using
    End Sub

    <Fact>
    Public Sub BaseThatDoesNotCoverTheFlightIsRefused()
        Using fl As New TestFlight("--seconds 90 --photos 3 --no-jpeg"), other As New TestFlight("--seconds 90 --photos 3 --no-jpeg --start 2026-03-03T01:00:00")
            Dim f = Start()
            ImportLog(f, fl.RoverObs)
            Dim b = BaseDialog(f)
            AnswerFile(other.BaseObs)
            ClickLater(b.OpenBase)
            WaitFor(Function() Saw("which does not cover this mission"))
            Ui.Run(Sub()
                Assert.False(f.ProcessButton.Enabled OrElse f.ImportBaseButton.IconToggled)
                b.Close()
            End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsFileRoundTripsAndTheOldFormatIsRefused()
        Dim psf = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".psf"), old = Path.ChangeExtension(psf, ".old.psf")
        Using fl As New TestFlight("--seconds 90 --photos 3 --no-jpeg")
            Dim f = Start()
            ImportLog(f, fl.RoverObs)
            Dim b = BaseDialog(f)
            Ui.Run(Sub()
                b.N_cs.Text = "-33.86" : b.E_cs.Text = "151.21" : b.H_cs.Text = "50" : b.BaseHeight.Text = "1.5" : b.apc_text.Text = "0.1"
                b.Close()
            End Sub)
            AnswerFile(psf)
            Ui.Run(Sub() Click(f.SaveSettingsButton))
            Assert.Equal({"Projection,WGSGG", "Geoid,Ellipsoid", "Camera,DJI Phantom4P RTK,0.1,1,0,0", "Base,-33.86,151.21,50,1.5,0.1"}, File.ReadAllLines(psf))
            ' The camera's heights and lever arm come only from a settings file: the saved one, with other values.
            File.WriteAllLines(psf, File.ReadAllLines(psf).Select(Function(l) If(l.StartsWith("Camera"), "Camera,Other,0.15,1.2,0.01,0.02", l)))
            ' A fresh start: the base dialog's "load settings" box reads the file back into the forms.
            f = Start()
            ImportLog(f, fl.RoverObs)
            b = BaseDialog(f)
            AnswerFile(psf)
            Ui.Run(Sub()
                Click(b.rnx_hdr_projected)
                Click(b.load_st_box)
                Assert.Equal({"-33.86", "151.21", "50", "1.5", "0.1"}, {b.N_cs.Text, b.E_cs.Text, b.H_cs.Text, b.BaseHeight.Text, b.apc_text.Text})
                Assert.True(b.enter_base_coords_chk.Checked AndAlso Not b.rnx_hdr_projected.Checked)
                With My.MyProject.Forms.Camera_form
                    Assert.Equal({"Other", "0.15", "1.2", "0.01", "0.02"}, { .cameratype.Text, .RoverHeight.Text, .groundheight.Text, .lever_x.Text, .lever_y.Text})
                End With
                b.Close()
            End Sub)
            File.WriteAllLines(old, {"Projection,WGSGG", "Geoid,Ellipsoid", "Base,1,2,3,4"})
            AnswerFile(old)
            Ui.Run(Sub() Click(f.LoadSettingsButton))
            Assert.True(Saw("Old setting files are not supported"))
        End Using
        File.Delete(psf)
        File.Delete(old)
    End Sub

    <Fact>
    Public Sub ConversionTabRestoresAHatanakaFile()
        Using fl As New TestFlight("--seconds 90 --photos 3 --no-jpeg")
            ' The base file as Compact RINEX 3 (each value a new order-0 arc, each epoch line whole).
            Dim lines = File.ReadAllLines(fl.BaseObs), crx = Path.Combine(fl.Folder, "base", "base1.crx"), i = 0
            Dim sb As New Text.StringBuilder("3.0".PadRight(20) & "COMPACT RINEX FORMAT".PadRight(40) & "CRINEX VERS   / TYPE" & vbLf & "test".PadRight(60) & "CRINEX PROG / DATE" & vbLf)
            Do : sb.Append(lines(i) & vbLf) : i += 1 : Loop Until lines(i - 1).Contains("END OF HEADER")
            While i < lines.Length
                Dim n = CInt(lines(i).Substring(32, 3)), recs = lines.Skip(i + 1).Take(n).ToList()
                sb.Append(lines(i).PadRight(41) & String.Concat(recs.Select(Function(r) r.Substring(0, 3))) & vbLf & vbLf)
                For Each r In recs
                    Dim blocks = Enumerable.Range(0, (r.Length - 3 + 15) \ 16).Select(Function(k) r.Substring(3 + 16 * k).PadRight(16).Substring(0, 16)).ToList()
                    sb.Append(String.Join(" ", blocks.Select(Function(o) If(o.Substring(0, 14).Trim() = "", "", "0&" & CLng(Decimal.Parse(o.Substring(0, 14), Globalization.CultureInfo.InvariantCulture) * 1000)))) & " " &
                              String.Concat(blocks.Select(Function(o) o.Substring(14, 2).Replace(" "c, "&"c))) & vbLf)
                Next
                i += n + 1
            End While
            File.WriteAllText(crx, sb.ToString())
            Dim f = Start()
            ImportLog(f, fl.RoverObs)
            Dim b = BaseDialog(f)
            AnswerFile(crx)
            Ui.Run(Sub()
                Click(b.network_radio)
                b.TabControl1.SelectedTab = b.TabPage6
                Click(b.Button1)
            End Sub)
            Assert.True(Saw("Successfully converted to rinex file"))
            Assert.Equal(lines.Select(Function(l) l.TrimEnd()), File.ReadAllLines(Path.ChangeExtension(crx, ".rnx")))
            Ui.Run(Sub() b.Close())
        End Using
    End Sub
End Class
