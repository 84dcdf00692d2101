Imports System.IO
Imports System.Reflection

' The PPK workflow from the main window on flights made by gnss-sim, click by click from the program's start.
Public Module Ppk
    Public Const Any = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Function Priv(o As Object, name As String) As Object
        Dim t = o.GetType()
        While t.GetField(name, Any) Is Nothing : t = t.BaseType : End While
        Return t.GetField(name, Any).GetValue(o)
    End Function

    ' The program started afresh: new default forms, Form1 shown (its Load runs).
    Public Function Start() As Form1
        Ui.Reset()
        Dim f As Form1 = Nothing
        Ui.Run(Sub()
            With My.MyProject.Forms
                .Form1 = Nothing : .Base_station_frm = Nothing : .CS_form = Nothing : .Camera_form = Nothing : .geotg_form = Nothing
                f = .Form1
            End With
            f.Show()
        End Sub)
        Return f
    End Function

    ' Answers Mono's file dialogs (CommonDialog's DialogForm): the path typed and confirmed.
    Public Sub AnswerFile(ParamArray paths As String())
        Ui.Answer("DialogForm", Sub(d)
            Dim fd = Priv(d, "owner"), box = CType(Priv(fd, "fileNameComboBox"), ComboBox), ok = CType(Priv(fd, "openSaveButton"), Button)
            If paths.Length > 1 Then ' Mono's name box takes one file: several are handed over as chosen
                GetType(FileDialog).GetField("fileNames", Any).SetValue(fd, paths)
                GetType(FileDialog).GetField("disable_form_closed_event", Any).SetValue(fd, True)
                d.DialogResult = DialogResult.OK
                Return
            End If
            box.Text = paths(0)
            d.BeginInvoke(Sub() Click(ok))
        End Sub)
    End Sub

    ' Clicks c after the current UI work, so a dialog it opens stays open while the test goes on.
    Public Sub ClickLater(c As Control)
        Ui.Run(Sub() Clickable(c))
        Ui.Run(Sub() c.BeginInvoke(Sub()
                                        Try
                                            Click(c)
                                        Catch ex As Exception
                                            Ui.Shown.Add("exception: " & If(ex.InnerException, ex).Message) ' else lost in BeginInvoke
                                        End Try
                                    End Sub))
    End Sub

    ' A user's click: only on a control that is enabled and shown, with all its parents.
    Public Sub Click(c As Control)
        Clickable(c)
        GetType(Control).GetMethod("OnClick", Any).Invoke(c, {EventArgs.Empty})
    End Sub

    Public Sub Clickable(c As Control)
        Dim p = c
        While p IsNot Nothing
            Assert.True(p.Enabled AndAlso p.Visible, $"{c.Name} can't be clicked: {p.Name} is {If(p.Enabled, "hidden", "disabled")}")
            p = p.Parent
        End While
    End Sub

    Public Sub WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 120)
        Dim ok = False, until = Date.Now.AddSeconds(seconds)
        Do
            Ui.Run(Sub() ok = cond())
            If ok Then Return
            Threading.Thread.Sleep(100)
        Loop While Date.Now < until
        Throw New TimeoutException()
    End Sub

    Public Function Saw(text As String) As Boolean
        Return Ui.Shown.Any(Function(s) s.Contains(text))
    End Function

    Public Sub ImportLog(f As Form1, log As String)
        AnswerFile(log)
        Ui.Run(Sub() Click(f.ImportLogButton))
    End Sub

    Public Function BaseDialog(f As Form1) As Base_station_frm
        Dim b As Base_station_frm = Nothing
        Ui.Run(Sub() b = My.MyProject.Forms.Base_station_frm)
        ClickLater(f.ImportBaseButton)
        WaitFor(Function() b.Visible)
        Return b
    End Function

    ' Step 3: the base file opened in rinex mode (several: a|b; none: standalone mode), set() run, OK clicked (or the window closed).
    Public Sub ImportBase(f As Form1, baseObs As String, Optional [set] As Action(Of Base_station_frm) = Nothing)
        Dim b = BaseDialog(f)
        Ui.Run(Sub() If baseObs Is Nothing Then Click(b.single_radio) Else Click(b.rinex_radio))
        If baseObs IsNot Nothing Then
            AnswerFile(baseObs.Split("|"c))
            ClickLater(b.OpenBase)
            WaitFor(Function() f.ImportBaseButton.IconToggled)
        End If
        If [set] IsNot Nothing Then Ui.Run(Sub() [set](b))
        If baseObs Is Nothing Then Ui.Run(Sub() b.Close()) Else ClickLater(b.Ok_btn) ' standalone: OK is in the disabled base panel, the window is closed
        WaitFor(Function() Not b.Visible)
    End Sub

    Public Function Cameras(f As Form1) As List(Of Double()) ' lat, lon, h, accuracy
        Dim rows As List(Of Double()) = Nothing
        Ui.Run(Sub() rows = f.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) Enumerable.Range(1, 4).Select(Function(i) CDbl(r.Cells(i).Value)).ToArray()).ToList())
        Return rows
    End Function

    ' Step 4's 8 cameras within 3 cm horizontally and 5 cm vertically of the flight's truth.
    Public Sub CamerasNearTruth(f As Form1, fl As TestFlight)
        Dim cams = Cameras(f), truth = fl.Truth()
        Assert.Equal(8, cams.Count)
        For i = 0 To 7
            Dim m = Miss(cams(i), truth(i))
            Assert.True(m(0) < 0.03 AndAlso m(1) < 0.05, $"camera {i + 1} is {m(0):F3} m / {m(1):F3} m off")
        Next
    End Sub

    ' Horizontal and vertical miss (m) of a grid camera from the camera truth.
    Public Function Miss(cam As Double(), truth As Dictionary(Of String, String)) As Double()
        Dim lat = CDbl(truth("cam_lat")), lon = CDbl(truth("cam_lon"))
        Dim dn = (cam(0) - lat) * 111320, de = (cam(1) - lon) * 111320 * Math.Cos(lat * Math.PI / 180)
        Return {Math.Sqrt(dn * dn + de * de), Math.Abs(cam(2) - CDbl(truth("cam_h")))}
    End Function
End Module

Public Class PpkTests
    Implements IClassFixture(Of StandInService)

    <Fact>
    Public Sub ImportBaseFromHeaderAndProcessGivesCamerasNearTruthOnTheMap()
        Using fl As New TestFlight()
            Dim f = Start()
            ImportLog(f, fl.RoverObs)
            Ui.Run(Sub()
                Assert.Equal({New Date(2026, 3, 2, 1, 0, 0), New Date(2026, 3, 2, 1, 2, 0)}, {f.t_start, f.t_end})
                Assert.True(f.obsInterval = 1 AndAlso f.events_label.Text = "8" AndAlso f.ImportLogButton.IconToggled AndAlso f.ImportTimestampButton.IconToggled)
                Assert.True(f.ImportBaseButton.Enabled AndAlso f.MissionDurationWarningLabel.Visible) ' 2 min < 15 min
            End Sub)
            Ui.Answer("BaseStationCoordinateSystemPrompt", Sub(p) p.DialogResult = DialogResult.No) ' WGS84, not GDA2020
            ImportBase(f, fl.BaseObs, Sub(b) Click(b.rnx_hdr_projected))
            Ui.Run(Sub()
                Dim b = My.MyProject.Forms.Base_station_frm
                Assert.Equal({"-33.86000000", "151.21000000", "50.000", "0.5 km"}, {b.N_cs.Text, b.E_cs.Text, b.H_cs.Text, f.BaselineDistanceDescriptionLabel.Text})
                Assert.True(f.ProcessButton.Enabled AndAlso Not f.BaselineDistanceWarningLabel.Visible)
            End Sub)
            Ui.Run(Sub() Click(f.ProcessButton))
            CamerasNearTruth(f, fl)
            Ui.Run(Sub()
                Assert.Equal("8 (100%)", f.Fixed03StatLabel.Text)
                Dim points = CType(Priv(f.VisualMapControl, "Points"), IList).Cast(Of MapControl.MapPoint).ToList()
                Assert.Equal(8, points.Count)
                Assert.All(points, Sub(p) Assert.Equal(Color.Green.ToArgb(), p.MarkerColor.ToArgb()))
                f.DataGridView1.CurrentCell = f.DataGridView1(1, 2)
                Clickable(f.DataGridView1)
                GetType(DataGridView).GetMethod("OnCellClick", Any).Invoke(f.DataGridView1, {New DataGridViewCellEventArgs(1, 2)})
                Assert.True(points(2).Blinking)
                Dim m = f.VisualMapControl, call_ = Function(name As String, args As Object()) GetType(MapControl).GetMethod(name, Any).Invoke(m, args)
                Dim at = CType(call_("WorldToScreen", {call_("LatLonToMeters", {points(0).Latitude, points(0).Longitude})}), PointF)
                call_("OnMouseClick", {New MouseEventArgs(MouseButtons.Left, 1, CInt(at.X), CInt(at.Y), 0)})
                Assert.StartsWith(String.Format("{0:F6}°S {1:F6}°E", -points(0).Latitude, points(0).Longitude), CType(Priv(m, "popupLabel"), Label).Text)
                Assert.True(File.Exists(Path.Combine(fl.Folder, "100_0001", "_processing", "PPK_Out.pos")))
                ' The SNR masks of the preferences reach rnx2rtkp: the rover's mask is on in the run's configuration.
                Dim conf = File.ReadAllText(Directory.GetFiles(Path.Combine(fl.Folder, "100_0001", "_processing"), "temp_config_*.conf").First())
                Assert.Matches("pos1-snrmask_r *=on", conf)
                Assert.Matches("pos1-snrmask_L1 *=" & f.preferences.SnrMaskL1, conf)
                Click(f.view_graph)
                Dim plot = CType(Priv(f, "_Plot_Process"), Process) ' the flight-path plot
                Assert.False(plot.HasExited)
                plot.Kill()
            End Sub)
        End Using
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub ImportLogOffersSiblingFlightsOfTheMission(together As Boolean)
        Using fl As New TestFlight("--seconds 90 --photos 3 --no-jpeg"), other As New TestFlight("--seconds 90 --photos 3 --no-jpeg --start 2026-03-02T01:20:00")
            Directory.Move(Path.Combine(other.Folder, "100_0001"), Path.Combine(fl.Folder, "100_0002"))
            Dim f = Start()
            Ui.Answer("MultiFlightPrompt", Sub(p) p.DialogResult = If(together, DialogResult.OK, DialogResult.No))
            ImportLog(f, fl.RoverObs)
            Assert.True(Saw("MultiFlightPrompt"))
            Ui.Run(Sub()
                Assert.Equal({If(together, 2, 1), If(together, 6, 3)}, {f.flightSet.Flights.Count, f.eventEpochs.Count})
                Assert.Equal(If(together, New Date(2026, 3, 2, 1, 21, 30), New Date(2026, 3, 2, 1, 1, 30)), f.t_end)
                Assert.Equal(fl.RoverObs, f.AircraftLog.Text)
            End Sub)
            ' A mission takes its timestamps from each flight's marker file: a manual Step 2 is refused.
            If together Then ClickLater(f.ImportTimestampButton) : WaitFor(Function() Saw("In a multi-flight mission"))
        End Using
    End Sub

    <Fact>
    Public Sub DroneLogWhoseTimesCannotBeReadIsRefused()
        Dim junk = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".obs")
        File.WriteAllText(junk, "not a RINEX file")
        Try
            Dim f = Start()
            ImportLog(f, junk)
            Assert.True(Saw("The observation times could not be read from the drone log file."))
            Ui.Run(Sub() Assert.True(f.AircraftLog.Text = "" AndAlso Not f.ImportBaseButton.Enabled AndAlso Not f.ImportLogButton.IconToggled))
        Finally
            File.Delete(junk)
        End Try
    End Sub

    <Theory, InlineData("mrk"), InlineData("json"), InlineData("empty")>
    Public Sub TimestampFileGivesTheEventsAndOneWithoutEventsIsRefused(kind As String)
        Using fl As New TestFlight("--seconds 90 --photos 3 --no-jpeg")
            Dim file = fl.Mrk, t = fl.Truth()
            If kind = "json" Then
                file = Path.Combine(fl.Folder, "imagelog.json")
                IO.File.WriteAllText(file, "{""ImageLog"":[{""trigger_index"":1,""time_utc"":1772413219370210,""lat"":-33.85,""lon"":151.21,""alt"":130,""gps_to_camera_offset"":{""north_m"":0.001,""east_m"":0.002,""down_m"":0.194}}]}")
            ElseIf kind = "empty" Then
                IO.File.WriteAllText(file, "")
            End If
            Dim f = Start()
            AnswerFile(file)
            Ui.Run(Sub() Click(f.ImportTimestampButton))
            Ui.Run(Sub()
                Dim n = If(kind = "mrk", 3, If(kind = "json", 1, 0))
                Assert.Equal(n.ToString(), f.events_label.Text)
                Assert.Equal(n, f.eventEpochs.Count)
                Assert.Equal(n > 0, f.ImportTimestampButton.IconToggled)
                If n = 0 Then Return
                ' GPS seconds and N/E/V offsets (mm) of the first event (the JSON one at 01:00:19.37021 UTC).
                Dim e = If(kind = "json", {"2408", "90037.37021", "1", "2", "194"}, {t(0)("gps_week"), t(0)("gps_sow"), t(0)("off_n_mm"), t(0)("off_e_mm"), t(0)("off_v_mm")}).Select(Function(x) CDbl(x)).ToArray()
                Assert.Equal(e(0) * 604800 + e(1), f.eventEpochs(0), 2)
                Assert.Equal(e.Skip(2), CType(f.marks_offset(0), Object()).Take(3).Select(Function(v) Math.Round(CDbl(v))))
            End Sub)
            If kind <> "empty" Then Return
            ImportLog(f, fl.RoverObs)
            ImportBase(f, Nothing)
            Ui.Answer("MessageBoxForm", Sub(m) m.DialogResult = DialogResult.Cancel)
            Ui.Run(Sub() Click(f.ProcessButton))
            Assert.True(Saw("No timestamps detected. Did you complete Step 2?"))
            Assert.False(Directory.Exists(Path.Combine(fl.Folder, "100_0001", "_processing")))
        End Using
    End Sub

    <Fact>
    Public Sub PreferencesAreSavedBesideTheProgramAndReadAtStart()
        Dim file = Path.Combine(Application.StartupPath, "preferences.json")
        Dim kept = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Try
            Dim f = Start(), l1 = ""
            Ui.Answer("PreferencesForm", Sub(p)
                CType(Priv(p, "elevationMask"), NumericUpDown).Value = 25
                Click(CType(Priv(p, "glonass"), CheckBox))
                Dim snr = CType(Priv(p, "snrMask"), SnrMaskControl)
                snr.SetSnrValue(10, 30)
                l1 = snr.GetSnrValuesAsString()
                p.BeginInvoke(Sub() Click(CType(p.AcceptButton, Button)))
            End Sub)
            Ui.Run(Sub() Click(f.PreferencesButton))
            Dim saved = PreferencesForm.LoadFromFile(file)
            Assert.True(saved.ElevationMask = 25 AndAlso Not saved.GlonassEnabled AndAlso saved.GpsEnabled)
            Assert.NotEqual(New PreferencesData().SnrMaskL1, l1)
            Assert.Equal(l1, saved.SnrMaskL1)
            f = Start()
            Ui.Run(Sub() Assert.True(f.preferences.ElevationMask = 25 AndAlso f.preferences.SnrMaskL1 = l1 AndAlso Not f.preferences.GlonassEnabled))
        Finally
            If kept Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, kept)
        End Try
    End Sub

    <Fact>
    Public Sub WildcardPatternTakesExactlyTheSelectedFiles()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Try
            Dim p = Function(names As String) names.Split(","c).Select(Function(n) Path.Combine(dir, n)).ToArray()
            For Each n In p("a_1.obs,a_2.obs,a_3.obs,a.nav") : File.WriteAllText(n, "") : Next
            Assert.Equal("a_*.obs", BaseStationSelectionHelper.FindWildcardPattern(p("a_1.obs,a_2.obs,a_3.obs")))
            Assert.Equal("", BaseStationSelectionHelper.FindWildcardPattern(p("a_1.obs,a_3.obs"))) ' a_2.obs would be taken too
            Assert.Equal("", BaseStationSelectionHelper.FindWildcardPattern(p("a_1.obs").Concat({Path.Combine(Path.GetTempPath(), "a_2.obs")}).ToArray()))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub RoverWindowIntervalAndTheNavigationFilesOfTheSession()
        Using fl As New TestFlight("--seconds 90 --photos 3 --no-jpeg --rate 0.5")
            File.WriteAllText(Path.Combine(fl.Folder, "base", "other.nav"), File.ReadAllText(Path.ChangeExtension(fl.BaseObs, ".nav")))
            Dim f = Start()
            Ui.Run(Sub()
                f.ProcessRinexFile(fl.RoverObs)
                Assert.Equal({New Date(2026, 3, 2, 1, 0, 0), New Date(2026, 3, 2, 1, 1, 30)}, {f.t_start, f.t_end})
                Assert.Equal(2, f.obsInterval)
                Assert.True(f.ObsIntervalWarningLabel.Visible AndAlso f.MissionDurationWarningLabel.Visible)
            End Sub)
            Dim r As New Rinex(), navs = r.GetNavigationFilePaths({fl.BaseObs}, {fl.RoverObs})
            Assert.Equal({Path.ChangeExtension(fl.BaseObs, ".nav"), Path.Combine(fl.Folder, "100_0001", "100_0001_PPKNAV.nav")}, navs)
            Dim t0 = New Date(2026, 3, 2, 1, 0, 0)
            Assert.True(r.NavigationFileCoversWindow(navs(0), t0, t0.AddMinutes(2)))
            Assert.False(r.NavigationFileCoversWindow(navs(0), t0, t0.AddHours(6)))
            Assert.True(r.NavigationFileOverlapsWindow(navs(0), t0.AddHours(-3), t0))
            Assert.False(r.NavigationFileOverlapsWindow(navs(0), t0.AddDays(1), t0.AddDays(1).AddHours(1)))
        End Using
    End Sub

    <Fact>
    Public Sub BaselineDistanceRangeInKilometresOrMiles()
        Dim f = Start()
        Ui.Run(Sub()
            f.marks_offset.Clear()
            f.marks_offset.Add(New Object() {0, 0, 0, 0.0, 0.1, 0, ""})
            f.marks_offset.Add(New Object() {0, 0, 0, 0.2, 0.0, 0, ""})
            f.marks_offset.Add(New Object() {0, 0, 0, 0.0, 0.0, 0, ""}) ' no position: left out
            Dim km = f.GetDistanceRange(0, 0)
            Assert.Equal({11.1195, 22.239}, {Math.Round(km.Item1, 4), Math.Round(km.Item2, 3)})
            f.isUS = True
            Assert.Equal(13.819, Math.Round(f.GetDistanceRange(0, 0).Item2, 3))
        End Sub)
    End Sub

    <Fact>
    Public Sub GpsTimeConversions()
        Dim gps = 2408 * 604800.0 + 90037.37, e As New EventData With {.GpsTimeInSeconds = gps} ' 2026-03-02 01:00:37.37 GPS, 01:00:19.37 UTC
        Dim wt = GpsTimeHelper.ConvertGpsEpochToGpsWeekTime(gps)
        Assert.Equal({2026, 90037.37, 2408, 90037.37}, {wt.Item1, Math.Round(wt.Item2, 4), e.GetGpsWeek(), Math.Round(e.GetGpsSecondsOfWeek(), 4)})
        Assert.Equal(New Date(2026, 3, 2, 1, 0, 37, 370), GpsTimeHelper.GPSEpochToLocalTime(gps).ToUniversalTime())
        Assert.Equal(New Date(2026, 3, 2, 1, 0, 19, 370), Helper.GpsToUtc(2408, 90037.37))
        Assert.Equal(gps, New JsonImageLogFileReader().ConvertUtcMicrosecondsToGpsSeconds(1772413219370000), 3)
    End Sub
End Class
