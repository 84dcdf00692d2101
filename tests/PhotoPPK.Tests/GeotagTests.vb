Imports System.Globalization
Imports System.IO

' Step 5 and the geotag screen on a gnss-sim flight processed from the program's start (steps 1-4 through
' the Ppk helpers); each test opens the photo folder through OpenImageFolder and leaves by "<< Back to Processing".
Public Class ProcessedFlight
    Implements IDisposable
    Public ReadOnly Service As New StandInService()
    Public ReadOnly Flight As New TestFlight()
    Public ReadOnly Main As Form1
    Public ReadOnly Photos As String = Path.Combine(Flight.Folder, "100_0001")

    Public Sub New()
        Main = Start()
        ImportLog(Main, Flight.RoverObs)
        Ui.Answer("BaseStationCoordinateSystemPrompt", Sub(p) p.DialogResult = DialogResult.No)
        ImportBase(Main, Flight.BaseObs, Sub(b) Click(b.rnx_hdr_projected))
        Ui.Run(Sub() Click(Main.ProcessButton))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Flight.Dispose()
        Service.Dispose()
    End Sub
End Class

' The geotag screen's steps shared by the classes of tests on a processed flight.
Public MustInherit Class GeotagScreen
    Protected ReadOnly fx As ProcessedFlight, f As Form1, inv As CultureInfo = CultureInfo.InvariantCulture
    Protected g As geotg_form

    Protected Sub New(fixture As ProcessedFlight)
        fx = fixture
        f = fixture.Main
    End Sub

    ' Step 5 on this folder (the reuse question is answered No); waits for the geotag screen and its reprojection unless a refusal is expected.
    Protected Sub Open(Optional folder As String = Nothing, Optional refused As String = Nothing)
        Ui.Reset()
        Ui.Answer("DialogForm", Sub(d)
                                    CType(Priv(d, "owner"), FolderBrowserDialog).SelectedPath = If(folder, fx.Photos)
                                    d.DialogResult = DialogResult.OK
                                End Sub)
        ClickLater(f.OpenImageFolderButton)
        Wait(Function()
                 g = My.MyProject.Forms.geotg_form
                 Return If(refused Is Nothing, g.Visible AndAlso g.DataGridView2.RowCount > 0 AndAlso g.DataGridView2(3, 0).Value IsNot Nothing AndAlso g.imu_panel.Enabled, Saw(refused) OrElse g.Visible)
             End Function)
        If refused Is Nothing Then Return
        If g.Visible Then Back()
        Assert.True(Saw(refused), String.Join(" | ", Ui.Shown))
    End Sub

    ' WaitFor telling the dialogs seen when it times out.
    Protected Sub Wait(cond As Func(Of Boolean))
        Try
            WaitFor(cond)
        Catch ex As TimeoutException
            Throw New TimeoutException(String.Join(" | ", Ui.Shown))
        End Try
    End Sub

    ' Waits until ShowDialog has returned too: Mono ends the modal loop only on a later message.
    Protected Sub Back()
        Ui.Run(Sub() Click(g.Button1))
        Wait(Function() Not g.Visible AndAlso Not g.Modal)
    End Sub

    ' Grid cell as a number; processed camera i of Form1 as lat, lon, h, accuracy.
    Protected Function Cell(c As Integer, r As Integer) As Double
        Dim v As Double
        Ui.Run(Sub() v = Convert.ToDouble(g.DataGridView2(c, r).Value, inv))
        Return v
    End Function

    Protected Function Names() As String()
        Dim n As String() = Nothing
        Ui.Run(Sub() n = g.DataGridView2.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray())
        Return n
    End Function

    ' A copy of the photos (by number, keeping their capture times) under new names, in a new folder.
    Protected Function CopyPhotos(name As String, numbers As IEnumerable(Of Integer), rename As Func(Of Integer, String)) As String
        Dim d = Path.Combine(fx.Flight.Folder, name)
        Directory.CreateDirectory(d)
        For Each k In numbers
            Dim src = Path.Combine(fx.Photos, $"DJI_{k:0000}.JPG"), dst = Path.Combine(d, rename(k))
            File.Copy(src, dst, True)
            File.SetLastWriteTime(dst, File.GetLastWriteTime(src))
        Next
        Return d
    End Function

    Protected Sub Near(expected As Double, actual As Double, tol As Double, what As String)
        Assert.True(Math.Abs(expected - actual) <= tol, $"{what}: expected {expected}, got {actual}")
    End Sub

    ' CS_form opened by reproject_btn (or a label): the chosen system is applied and the grid reprojected.
    Protected Sub Reproject(choose As Action(Of CS_form), done As Func(Of Boolean), Optional via As Control = Nothing)
        Ui.Answer("CS_form", Sub(d)
                                 choose(CType(d, CS_form))
                                 Click(CType(d, CS_form).Button7)
                             End Sub)
        Ui.Run(Sub() Click(If(via, g.reproject_btn)))
        Wait(Function() g.imu_panel.Enabled AndAlso done())
    End Sub

    ' The grid exported as a semicolon-separated TXT file; its lines.
    Protected Function ExportTxt(file As String) As String()
        Ui.Answer("separtor_form", Sub(d)
                                       CType(Priv(d, "fmt"), ComboBox).SelectedItem = "TXT"
                                       CType(Priv(d, "sep"), ComboBox).SelectedItem = "Semicolon"
                                       d.DialogResult = DialogResult.OK
                                   End Sub)
        AnswerFile(file)
        Ui.Run(Sub() Click(g.export))
        Return IO.File.ReadAllLines(file)
    End Function

End Class

Public Class GeotagTests
    Inherits GeotagScreen
    Implements IClassFixture(Of ProcessedFlight)

    Public Sub New(fixture As ProcessedFlight)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub OpenImageFolderShowsOnePhotoPerEventAtItsProcessedPosition()
        Open()
        Try
            Dim cams = Cameras(f), truth = fx.Flight.Truth()
            Assert.Equal(truth.Select(Function(t) t("photo")), Names())
            For i = 0 To 7
                For c = 0 To 3
                    Near(cams(i)(c), Cell(3 + c, i), 0.000000005, $"row {i} column {3 + c}")
                Next
                Dim m = Miss({Cell(3, i), Cell(4, i), Cell(5, i)}, truth(i))
                Assert.True(m(0) < 0.03 AndAlso m(1) < 0.05, $"photo {i + 1} is {m(0):F3} m / {m(1):F3} m off")
                Near(CDbl(truth(i)("yaw")), Cell(8, i), 0.001, "EXIF yaw")
            Next
            Ui.Run(Sub()
                       Assert.Equal(f.eventEpochs.Select(Function(t) CObj(t Mod 604800)), geotg_form.tsg.Cast(Of Object))
                       Assert.Equal("Coordinate System : WGS84 Latitude/Longitude", g.geotag_label.Text)
                       Assert.True(g.geotag.Enabled AndAlso g.export.Enabled)
                   End Sub)
        Finally
            Back()
        End Try
    End Sub

    <Fact>
    Public Sub FewerPhotosThanEventsAreMatchedToTheirEventsByExposureTime()
        Open(CopyPhotos("seven", {1, 2, 4, 5, 6, 7, 8}, Function(k) $"DJI_{k:0000}.JPG"))
        Try
            Assert.True(Saw("The number of photos (7) does not match the number of GPS events (8)"))
            Assert.Equal({"DJI_0001.JPG", "DJI_0002.JPG", "DJI_0004.JPG", "DJI_0005.JPG", "DJI_0006.JPG", "DJI_0007.JPG", "DJI_0008.JPG"}, Names())
            Dim cams = Cameras(f)
            Near(cams(3)(0), Cell(3, 2), 0.000000005, "latitude of DJI_0004")
            Near(cams(3)(1), Cell(4, 2), 0.000000005, "longitude of DJI_0004")
            Ui.Run(Sub() Assert.Equal({0, 1, 3, 4, 5, 6, 7}, f.photoEventIndex))
        Finally
            Back()
        End Try
    End Sub

    ' The height reference chosen in the geoid tree: the model is not on disk and is fetched from the stand-in.
    <Fact>
    Public Sub HeightsAboveAGeoidModelThatIsDownloaded()
        CoordinateTests.WriteGrid(Path.Combine(fx.Service.Data, "geoids", "EGM2008"), "EGM2008")
        Open()
        Dim lat = Cell(3, 0), lon = Cell(4, 0), h = Cell(5, 0)
        Dim pick = Sub(model As String, done As Func(Of Boolean))
                       Ui.Answer("CS_form", Sub(d) d.BeginInvoke(Sub()
                                                                     CoordinateTests.PickGeoid(CType(d, CS_form), model)
                                                                     Click(CType(d, CS_form).Button7)
                                                                 End Sub))
                       Ui.Run(Sub() Click(g.reproject_btn))
                       Wait(Function() g.imu_panel.Enabled AndAlso done())
                   End Sub
        Try
            pick("EGM2008", Function() CDbl(g.DataGridView2(5, 0).Value) < h - 1)
            Near(h - (20 + 2 * (lon - 150) + 4 * (lat + 33)), Cell(5, 0), 0.001, "height above EGM2008") ' bilinear on a plane is exact
        Finally
            pick("No Geoid Model - Use Ellipsoid", Function() CDbl(g.DataGridView2(5, 0).Value) = h)
            Back()
            If Directory.Exists("Geoids") Then Directory.Delete("Geoids", True)
        End Try
    End Sub

    <Fact>
    Public Sub ReprojectShowsTheGridInTheChosenSystemAndGeotaggingThenIsRefused()
        Open()
        Dim lat = Cell(3, 0)
        Try
            Reproject(Sub(c)
                          Click(c.epsg_radio)
                          c.epsg_text.Text = "32756"
                      End Sub, Function() CDbl(g.DataGridView2(3, 7).Value) > 1000000)
            ' UTM 56S of the cameras' true positions (cs2cs EPSG:4326 EPSG:32756): events 1 and 8.
            Near(6252181.852, Cell(3, 0), 0.03, "northing 1") : Near(334788.177, Cell(4, 0), 0.03, "easting 1")
            Near(6252206.844, Cell(3, 7), 0.03, "northing 8") : Near(334787.88, Cell(4, 7), 0.03, "easting 8")
            Ui.Run(Sub()
                       Assert.Contains("EPSG:32756", g.geotag_label.Text)
                       Click(g.geotag)
                   End Sub)
            Assert.True(Saw("Geotagging only enabled for geographic coordinates."))
            ' Standard parallels on both sides of the equator: the system is taken, but no point can be transformed, and the
            ' rows get the conversion's failure mark (-1), not zeros.
            Reproject(Sub(c)
                          Click(c.Proj4_radio)
                          c.proj4_string_txt.Text = "+proj=lcc +lat_1=30 +lat_2=-30 +ellps=WGS84"
                      End Sub, Function() CDbl(g.DataGridView2(3, 0).Value) = -1 AndAlso CDbl(g.DataGridView2(4, 7).Value) = -1)
        Finally
            Reproject(Sub(c) Click(c.geographic_radio), Function() CDbl(g.DataGridView2(3, 7).Value) < 0, g.geotag_lbl2) ' the height reference label
            Near(lat, Cell(3, 0), 0.000000005, "latitude back in WGS84")
            Back()
        End Try
    End Sub

    <Fact>
    Public Sub ExportWritesTheProcessedCoordinatesAndTheInfoReport()
        Open()
        Dim file = Path.Combine(fx.Flight.Folder, "cams.txt")
        Try
            Dim lines = ExportTxt(file), cams = Cameras(f)
            Assert.Equal(8, lines.Length)
            For i = 0 To 7
                Dim p = lines(i).Split(";"c)
                Assert.Equal($"DJI_{i + 1:0000}.JPG", p(0))
                For c = 0 To 3
                    Near(cams(i)(c), Double.Parse(p(c + 1), inv), 0.000000005, $"line {i + 1} field {c + 1}")
                Next
            Next
            Dim info = IO.File.ReadAllText(Path.Combine(fx.Flight.Folder, "cams_info.txt"))
            Assert.Contains("Base station Log File: " & fx.Flight.BaseObs, info)
            Assert.Contains("Image_Name Lat Long Elevation", info)
            Assert.Contains(lines(0).Split(";"c)(0) & ";" & lines(0).Split(";"c)(1), info)
        Finally
            Back()
        End Try
    End Sub

    ' Each photo with a band image (name_time_number_MS_band) exposed 0.05 s later: the band image is exported right after
    ' its photo, moved along the flight by the exposure offset (6 m/s here).
    <Fact>
    Public Sub MultispectralBandImagesFollowTheirPhotoShiftedByTheirExposureOffset()
        Dim latin = Text.Encoding.GetEncoding(28591), truth = fx.Flight.Truth(), file = Path.Combine(fx.Flight.Folder, "ms.txt")
        Dim d = CopyPhotos("ms", Enumerable.Range(1, 8), Function(k) $"DJI_20260302010000_{k:0000}_D.JPG")
        For k = 1 To 8
            Dim utc = Date.Parse(truth(k - 1)("utc"), inv), jpg = Path.Combine(d, $"DJI_20260302010000_{k:0000}_D.JPG")
            IO.File.WriteAllBytes(Path.ChangeExtension(jpg.Replace("_D.", "_MS_G."), ".TIF"), latin.GetBytes(latin.GetString(IO.File.ReadAllBytes(jpg)).Replace(
                utc.ToString("HH:mm:ss.ffffff", inv), utc.AddMilliseconds(50).ToString("HH:mm:ss.ffffff", inv))))
        Next
        Open(d)
        Try
            Dim lines = ExportTxt(file).Select(Function(l) l.Split(";"c)).ToList()
            Assert.Equal(Enumerable.Range(1, 8).SelectMany(Function(k) {$"DJI_20260302010000_{k:0000}_D.JPG", $"DJI_20260302010000_{k:0000}_MS_G.TIF"}), lines.Select(Function(p) p(0)))
            Dim dn = (Double.Parse(lines(1)(1), inv) - Double.Parse(lines(0)(1), inv)) * 110925, de = (Double.Parse(lines(1)(2), inv) - Double.Parse(lines(0)(2), inv)) * 92440
            Near(0.3, Math.Sqrt(dn * dn + de * de), 0.02, "shift of the first band image")
        Finally
            Back()
        End Try
    End Sub

    <Fact>
    Public Sub GroundTargetsAreExportedAtTheGroundBelowTheCamera()
        Open()
        Dim file = Path.Combine(fx.Flight.Folder, "gcp.csv")
        Try
            Ui.Run(Sub() Click(g.exportgroundphotos))
            Assert.True(Saw("Please check one or more photos as ground targets"))
            Ui.Run(Sub() g.DataGridView2(7, 2).Value = True)
            Dim height = Sub(h As String) Ui.Answer("CameraGroundHeight", Sub(d)
                                                                              CType(d, CameraGroundHeight).CameraToGroundHeightTextBox.Text = h
                                                                              Click(CType(d.AcceptButton, Button))
                                                                          End Sub)
            height("1.5")
            Ui.Answer("separtor_form", Sub(d)
                                           CType(Priv(d, "fmt"), ComboBox).SelectedItem = "CSV" ' the dialog keeps an earlier choice
                                           CType(Priv(d, "sep"), ComboBox).SelectedItem = "Comma"
                                           d.DialogResult = DialogResult.OK
                                       End Sub)
            AnswerFile(file)
            Ui.Run(Sub() Click(g.exportgroundphotos))
            Dim p = IO.File.ReadAllLines(file).Single().Split(","c)
            Assert.Equal("0003", p(0))
            Near(Cell(3, 2), Double.Parse(p(1), inv), 0.00000006, "latitude")
            Near(Cell(4, 2), Double.Parse(p(2), inv), 0.00000006, "longitude")
            Near(Math.Round(Cell(5, 2), 2) - 1.5, Double.Parse(p(3), inv), 0.0005, "ground height")
            ' A blank height counts as 0: the target is exported at the camera.
            height("")
            AnswerFile(file & ".csv")
            Ui.Run(Sub() Click(g.exportgroundphotos))
            Near(Math.Round(Cell(5, 2), 2), Double.Parse(IO.File.ReadAllLines(file & ".csv").Single().Split(","c)(3), inv), 0.0005, "camera height")
        Finally
            Back()
        End Try
    End Sub

    <Fact>
    Public Sub GeotagWritesTheProcessedPositionsIntoThePhotos()
        Open()
        Try
            Ui.Run(Sub() Click(g.geotag))
            Assert.True(Saw("Processing is finished."))
            Dim et = Process.Start(New ProcessStartInfo("exiftool", $"-n -G1 -csv -Composite:GPSLatitude -Composite:GPSLongitude -GPS:GPSAltitude -XMP-exif:GPSLatitude -XMP-drone-dji:AbsoluteAltitude -XMP-drone-dji:RtkStdLat ""{fx.Photos}""") With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim lines = et.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(","c)).ToList()
            et.WaitForExit()
            Dim rows = lines.Skip(1).OrderBy(Function(r) r(0)).Select(Function(r) lines(0).Zip(r, Function(k, v) (k, v)).ToDictionary(Function(kv) kv.k, Function(kv) kv.v)).ToList()
            Assert.Equal(8, rows.Count)
            For i = 0 To 7
                Dim t = Function(tag As String) Double.Parse(rows(i)(tag), inv)
                Near(Cell(3, i), t("Composite:GPSLatitude"), 0.00000002, "GPSLatitude") : Near(Cell(4, i), t("Composite:GPSLongitude"), 0.00000002, "GPSLongitude")
                Near(Cell(3, i), t("XMP-exif:GPSLatitude"), 0.00000002, "XMP GPSLatitude") : Near(Cell(5, i), t("GPS:GPSAltitude"), 0.0005, "GPSAltitude")
                Near(Cell(5, i), t("XMP-drone-dji:AbsoluteAltitude"), 0.005, "AbsoluteAltitude")
                Assert.Equal(Cell(6, i), t("XMP-drone-dji:RtkStdLat"))
            Next
        Finally
            Back()
        End Try
    End Sub

    <Fact>
    Public Sub KmlHasOnePlacemarkPerPhotoAtItsLongitudeAndLatitude()
        Open()
        Dim file = Path.Combine(fx.Flight.Folder, "cams.kml")
        Try
            AnswerFile(file)
            Ui.Run(Sub() Click(g.export_to_kml_btn))
            Dim k As XNamespace = "http://www.opengis.net/kml/2.2"
            Dim marks = XDocument.Load(file).Descendants(k + "Placemark").ToList()
            Assert.Equal(Names(), marks.Select(Function(m) m.Element(k + "name").Value))
            For i = 0 To 7
                Assert.Equal({Cell(4, i), Cell(3, i), Cell(5, i)}, marks(i).Descendants(k + "coordinates").Single().Value.Split(","c).Select(Function(v) Double.Parse(v, inv)))
            Next
        Finally
            Back()
        End Try
    End Sub

    <Fact>
    Public Sub InfoIconsShowTheirHelpAndBackReturnsToProcessing()
        Open()
        Ui.Run(Sub()
                   For Each pb In {g.reproj_info, g.csv_info, g.chkpoints_info, g.geotag_info, g.mapper_info} ' imu_info: ImuTests
                       Click(pb)
                   Next
               End Sub)
        For Each t In {"Change the coordinate system", "comma separated CSV", "collect check points", "photo's header EXIF", "to a KML file"}
            Assert.True(Saw(t), t)
        Next
        Back()
        Ui.Run(Sub() Assert.True(f.Visible AndAlso f.OpenImageFolderButton.IconToggled))
    End Sub

    ' Same photo count as events: a photo named in the marker file goes to that event, the others in capture order;
    ' fewer photos go by exposure time, and are refused when no clock offset puts every photo on its own event.
    <Theory, InlineData("order"), InlineData("name"), InlineData("mixed"), InlineData("time")>
    Public Sub PhotosPairWithEventsByNameElseCaptureOrderElseExposureTime(rule As String)
        Dim refs As Object() = Nothing
        Ui.Run(Sub() refs = f.marks_offset.Cast(Of Object()).Select(Function(m) m(6)).ToArray())
        Try
            Select Case rule
                Case "order" ' names sort opposite to capture time
                    Open(CopyPhotos(rule, Enumerable.Range(1, 8), Function(k) $"IMG_{9 - k}.JPG"))
                    Assert.Equal(Enumerable.Range(1, 8).Select(Function(k) $"IMG_{9 - k}.JPG"), Names())
                Case "name" ' the marker file names each event's photo, in reverse capture order
                    Dim d = CopyPhotos(rule, Enumerable.Range(1, 8), Function(k) $"M_X_{k:0000}_V.JPG")
                    Ui.Run(Sub()
                               For j = 0 To 7
                                   CType(f.marks_offset(j), Object())(6) = $"{8 - j:0000}_V"
                               Next
                           End Sub)
                    Open(d)
                    Assert.Equal(Enumerable.Range(0, 8).Select(Function(j) $"M_X_{8 - j:0000}_V.JPG"), Names())
                Case "mixed" ' two events name no photo: they take, in capture order, the photos that no event names
                    Dim d = CopyPhotos(rule, Enumerable.Range(1, 8), Function(k) $"M_X_{k:0000}_V.JPG")
                    Ui.Run(Sub()
                               For j = 0 To 7
                                   CType(f.marks_offset(j), Object())(6) = If(j < 2, "", $"{8 - j:0000}_V")
                               Next
                           End Sub)
                    Open(d)
                    Assert.Equal({7, 8, 6, 5, 4, 3, 2, 1}.Select(Function(k) $"M_X_{k:0000}_V.JPG"), Names())
                Case "time" ' photo 5 was exposed 1 s later than its event
                    Dim d = CopyPhotos(rule, {1, 2, 3, 5, 6}, Function(k) $"DJI_{k:0000}.JPG")
                    Dim p = Path.Combine(d, "DJI_0005.JPG")
                    Dim latin = Text.Encoding.GetEncoding(28591)
                    File.WriteAllBytes(p, latin.GetBytes(latin.GetString(File.ReadAllBytes(p)).Replace("01:00:46.256253", "01:00:47.256253")))
                    Open(d, "Number of selected photos(5) does not match with the number of GPS events(8)")
                    Return
            End Select
            Back()
        Finally
            Ui.Run(Sub()
                       For j = 0 To 7
                           CType(f.marks_offset(j), Object())(6) = refs(j)
                       Next
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub ExposureOffsetMovesAPositionAlongTheFlight()
        Dim cams = Cameras(f)
        Ui.Run(Sub()
                   Dim dt = f.eventEpochs(1) - f.eventEpochs(0)
                   Dim v = {cams(0)(0).ToString("F8", inv), cams(0)(1).ToString("F8", inv), cams(0)(2).ToString("F3", inv)}
                   ' The first two events lie on one straight line flown at constant speed.
                   Dim s = f.ShiftForExposureOffset(v, 0, dt)
                   Near(cams(1)(0), Double.Parse(s(0), inv), 0.000001, "latitude") : Near(cams(1)(1), Double.Parse(s(1), inv), 0.000001, "longitude")
                   Near(cams(1)(2), Double.Parse(s(2), inv), 0.1, "height")
                   Assert.Same(v, f.ShiftForExposureOffset(v, 0, 0.0))
                   Assert.Same(v, f.ShiftForExposureOffset(v, 8, dt))
                   Dim saved = f.msExifData
                   f.msExifData = New Dictionary(Of String, String()) From {{"a.JPG", {"2026:03:02 01:00:19.37"}}, {"a_MS.TIF", {"2026:3:2 1:0:19.42"}}, {"b.TIF", {"19.42"}}}
                   Near(0.05, f.MsExposureOffsetSeconds("a.JPG", "a_MS.TIF"), 0.000001, "offset")
                   Assert.Equal(0.0, f.MsExposureOffsetSeconds("a.JPG", "b.TIF"))
                   Assert.Equal(0.0, f.MsExposureOffsetSeconds("a.JPG", "c.TIF"))
                   f.msExifData = saved
               End Sub)
    End Sub

    <Theory, InlineData("1/4", "0.25"), InlineData("-181/2", "-90.5"), InlineData("-", "-"), InlineData("12.5", "12.5"), InlineData("", "")>
    Public Sub EvalRationalReadsExiftoolRationals(text As String, expected As String)
        Assert.Equal(expected, geotg_form.EvalRational(text))
    End Sub
End Class

' The IMU / lever-arm correction on the geotag screen (its own process, as it reprocesses the flight): the camera
' and its lever arm loaded from a settings file, photos without DJI's tags, the IMU file chosen through the button.
Public Class ImuTests
    Inherits GeotagScreen
    Implements IClassFixture(Of ProcessedFlight)

    Public Sub New(fixture As ProcessedFlight)
        MyBase.New(fixture)
    End Sub

    ' Load Settings with this camera (type, antenna-to-camera height, camera-to-ground height, lever arm x, y).
    Private Sub LoadCamera(camera As String)
        Dim psf = Path.Combine(fx.Flight.Folder, "camera.psf")
        File.WriteAllLines(psf, {"Projection,WGSGG", "Geoid,Ellipsoid", "Camera," & camera, "Base,-33.86,151.21,50,0,0"})
        AnswerFile(psf)
        Ui.Run(Sub() Click(f.LoadSettingsButton))
    End Sub

    ' The camera loaded, then Step 4 again.
    Private Sub Reprocess(camera As String)
        LoadCamera(camera)
        Ui.Answer("MessageBoxForm", Sub(m) m.DialogResult = DialogResult.OK) ' re-process the data
        Ui.Run(Sub() Click(f.ProcessButton))
    End Sub

    ' A copy of the photos retagged as Freefly's (make and model, no DJI tags), their capture times kept.
    Private Function FreeflyPhotos() As String
        Dim d = CopyPhotos("freefly", Enumerable.Range(1, 8), Function(k) $"FF_{k:0000}.JPG")
        Process.Start(New ProcessStartInfo("exiftool", $"-q -P -overwrite_original -Make=Freefly -Model=Astro -XMP-tiff:Make=Freefly -XMP-tiff:Model=Astro -XMP-drone-dji:all= ""{d}""") With {.UseShellExecute = False}).WaitForExit()
        Return d
    End Function

    ' The IMU file chosen through the button, by its type in the open dialog: 0 DJI CSV log, 2 text, 3 VectorNav CSV.
    ' The program shows this dialog on its worker thread: the file is handed over as chosen (Mono's name box, typed into
    ' from there, waits for an X event that the UI thread takes).
    Private Sub ImportImu(file As String, type As Integer)
        Ui.Answer("DialogForm", Sub(d)
                                    Dim fd = CType(Priv(d, "owner"), FileDialog)
                                    fd.FilterIndex = type + 1
                                    GetType(FileDialog).GetField("fileNames", Any).SetValue(fd, {file})
                                    GetType(FileDialog).GetField("disable_form_closed_event", Any).SetValue(fd, True)
                                    d.DialogResult = DialogResult.OK
                                End Sub)
        Ui.Run(Sub() Click(g.IMU_Button))
    End Sub

    Private Function Positions() As List(Of Double())
        Return Enumerable.Range(0, 8).Select(Function(i) {Cell(3, i), Cell(4, i), Cell(5, i)}).ToList()
    End Function

    ' A text file's yaw of 90 moves the camera by the lever arm (x 0.3 m, y 0.4 m) to the north 0.3 m and the west 0.4 m.
    <Fact>
    Public Sub TextFileMovesEachCameraByTheLeverArmRotatedByItsYaw()
        ' DJI photos have their own angles applied in Step 5: reopened for another camera, the IMU file is refused.
        Reprocess("DJI Phantom4P RTK,0.1,1,0,0")
        Open()
        Back()
        LoadCamera("Other,0.2,1,0.3,0.4")
        Ui.Answer("MessageBoxForm", Sub(m) m.DialogResult = DialogResult.Yes) ' keep using the current image folder
        ClickLater(f.OpenImageFolderButton)
        Wait(Function() g.Visible AndAlso g.imu_panel.Visible AndAlso g.imu_panel.Enabled)
        Ui.Run(Sub() Click(g.IMU_Button))
        Assert.True(Saw("IMU corrections already applied."))
        Back()
        Open(FreeflyPhotos())
        Try
            Ui.Run(Sub() Click(g.imu_info))
            Assert.True(Saw("External IMU data"))
            Dim before = Positions(), truth = fx.Flight.Truth(), imu = Path.Combine(fx.Flight.Folder, "imu.txt")
            Dim lines = Enumerable.Range(0, 8).Select(Function(i) $"{i + 1} {truth(i)("cam_lat")} {truth(i)("cam_lon")} {truth(i)("cam_h")} 0 0 {If(i Mod 2 = 0, 90, 270)}").ToList()
            File.WriteAllLines(imu, lines.Take(7))
            ImportImu(imu, 2)
            Wait(Function() Saw("Number of IMU records does not match with the number of photos.") AndAlso g.imu_panel.Visible)
            File.WriteAllLines(imu, lines)
            ImportImu(imu, 2)
            Wait(Function() CStr(g.IMU_Button.Tag) = "1" AndAlso g.imu_panel.Visible AndAlso Not g.PictureBox8.Visible) ' shown again once reprojected
            Dim exported = ExportTxt(Path.Combine(fx.Flight.Folder, "imu_cams.txt")).Select(Function(l) l.Split(";"c).Skip(1).Take(3).Select(Function(v) Double.Parse(v, inv)).ToArray()).ToList()
            For i = 0 To 7
                Dim sign = If(i Mod 2 = 0, 1, -1)
                Near(0.3 * sign, (exported(i)(0) - before(i)(0)) * 110920, 0.01, $"north shift of camera {i + 1}")
                Near(-0.4 * sign, (exported(i)(1) - before(i)(1)) * 92530, 0.01, $"east shift of camera {i + 1}")
                Near(before(i)(2), exported(i)(2), 0.01, $"height of camera {i + 1}")
            Next
        Finally
            Back()
        End Try
    End Sub

    ' The logs are matched to the photos by time (GPS seconds of week); their yaw turns the 0.5 m lever arm.
    <Theory, InlineData(0), InlineData(3)>
    Public Sub LogMovesEachCameraByTheLeverArm(type As Integer)
        Reprocess("Other,0.2,1,0.3,0.4")
        Open(FreeflyPhotos())
        Try
            Dim before = Positions(), imu = Path.Combine(fx.Flight.Folder, $"imu{type}.txt"), t0 = fx.Flight.Truth()(0)
            Dim sow0 = Math.Floor(Double.Parse(t0("gps_sow"), inv)), utc0 = Date.Parse(t0("utc"), inv)
            Dim seconds = Enumerable.Range(-5, 60).Select(Function(k) sow0 + k) ' the events span 32 s
            If type = 0 Then
                File.WriteAllLines(imu, {"GPS:dateTimeStamp,IMU_ATTI(0):roll,IMU_ATTI(0):pitch,IMU_ATTI(0):yaw"}.Concat(
                    seconds.Select(Function(t) $"{utc0.AddSeconds(t - sow0):yyyy-MM-ddTHH:mm:ss}Z,0,0,{t Mod 360}")))
            Else
                File.WriteAllLines(imu, {String.Join(",", Enumerable.Range(0, 66).Select(Function(c) $"c{c}"))}.Concat(
                    seconds.Select(Function(t) $"0,{t Mod 360},0,0" & String.Concat(Enumerable.Repeat(",0", 59)) & $",{t.ToString(inv)},0,2408")))
            End If
            ImportImu(imu, type)
            Wait(Function() CStr(g.IMU_Button.Tag) = "1" AndAlso g.imu_panel.Visible AndAlso Not g.PictureBox8.Visible)
            Assert.True(Saw("applied the IMU corrections."))
            For i = 0 To 7
                Dim dn = (Cell(3, i) - before(i)(0)) * 110920, de = (Cell(4, i) - before(i)(1)) * 92530
                Near(0.5, Math.Sqrt(dn * dn + de * de), 0.01, $"shift of camera {i + 1}")
                Near(before(i)(2), Cell(5, i), 0.0015, $"height of camera {i + 1}")
            Next
        Finally
            Back()
        End Try
    End Sub
End Class

' Step 5 on a two-flight mission whose flights both name their photos DJI_0001..3 (its own process, as each class).
Public Class MultiFlightGeotagTests
    Implements IClassFixture(Of StandInService)

    <Fact>
    Public Sub PhotoNamesRepeatedAcrossFlightsAreRenamedWithTheirFlightPrefix()
        Using fl As New TestFlight("--seconds 90 --photos 3 --base-margin 400"), other As New TestFlight("--seconds 90 --photos 3 --start 2026-03-02T01:03:00")
            Directory.Move(Path.Combine(other.Folder, "100_0001"), Path.Combine(fl.Folder, "100_0002"))
            Dim f = Start(), g As geotg_form = Nothing
            Ui.Answer("MultiFlightPrompt", Sub(p) p.DialogResult = DialogResult.OK)
            ImportLog(f, fl.RoverObs)
            Ui.Answer("BaseStationCoordinateSystemPrompt", Sub(p) p.DialogResult = DialogResult.No)
            ImportBase(f, fl.BaseObs, Sub(b) Click(b.rnx_hdr_projected))
            Ui.Run(Sub() Click(f.ProcessButton))
            Dim cams = Cameras(f)
            Ui.Reset()
            Ui.Answer("MessageBoxForm", Sub(m) m.DialogResult = DialogResult.OK) ' "Photo Name Conflict": rename
            Ui.Answer("DialogForm", Sub(d)
                                        CType(Priv(d, "owner"), FolderBrowserDialog).SelectedPath = fl.Folder
                                        d.DialogResult = DialogResult.OK
                                    End Sub)
            ClickLater(f.OpenImageFolderButton)
            WaitFor(Function()
                        g = My.MyProject.Forms.geotg_form
                        Return g.Visible AndAlso g.DataGridView2.RowCount = 6 AndAlso g.DataGridView2(3, 5).Value IsNot Nothing
                    End Function)
            Assert.True(Saw("6 photos across 2 flight folders share 3 filenames"), String.Join(" | ", Ui.Shown))
            Ui.Run(Sub()
                       Dim names = g.DataGridView2.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToList()
                       Assert.Equal(6, names.Distinct().Count())
                       Assert.All(names, Sub(n) Assert.EndsWith("DJI_000" & (names.IndexOf(n) Mod 3 + 1) & ".JPG", n))
                       Assert.Equal(6, Directory.GetFiles(fl.Folder, "*_DJI_000?.JPG", SearchOption.AllDirectories).Length)
                       For i = 0 To 5
                           Assert.Equal(cams(i)(0), CDbl(g.DataGridView2(3, i).Value), 8)
                       Next
                       Click(g.Button1)
                   End Sub)
            Assert.True(File.Exists(Path.Combine(fl.Folder, "photo_renames.csv")))
        End Using
    End Sub
End Class
