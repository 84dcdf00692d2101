Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Globalization
Imports System.Text.RegularExpressions

' Coordinate systems and geoids: CS_form as the program opens it, then the program's conversions.
' Expected values are from PROJ's cs2cs with the same definitions.
Public Class CoordinateTests
    Implements IClassFixture(Of StandInService), IDisposable
    Private ReadOnly standIn As StandInService
    Const Lon = 151.2093, Lat = -33.8688

    Private Shared started As Boolean
    Private Shared flight As TestFlight

    Public Sub New(fixture As StandInService)
        standIn = fixture
        If Not started Then Start()
        started = True
    End Sub

    ' The program's start: a fresh Form1 (its Load fills the pickers and resets the coordinate system), a flight's log
    ' imported (Step 1) so that the base dialog opens.
    Private Shared Sub Start()
        If flight Is Nothing Then
            flight = New TestFlight("--seconds 90 --photos 3 --no-jpeg")
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() flight.Dispose()
        End If
        Dim f As Form1 = Nothing
        Ui.Run(Sub()
                   With My.MyProject.Forms
                       .Form1 = Nothing : .CS_form = Nothing : .geoid_form = Nothing : .Projections_form = Nothing : .Base_station_frm = Nothing : .geotg_form = Nothing
                       f = .Form1
                       f.Show()
                   End With
               End Sub)
        ImportLog(f, flight.RoverObs)
    End Sub

    ' The base dialog closed, back to WGS84 with ellipsoidal heights, no base datum, for the tests that follow.
    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.Reset()
        Ui.Run(Sub() If Fs.Base_station_frm.Visible Then Fs.Base_station_frm.Close())
        WaitFor(Function() Not Fs.Base_station_frm.Modal)
        Ui.Run(Sub()
                   Fs.CS_form.ResetCoordinateSystem()
                   Fs.CS_form.datum_list.SelectedIndex = 0
                   Fs.Base_station_frm.datum = Nothing
               End Sub)
    End Sub

    Private Shared ReadOnly Property Fs As My.MyProject.MyForms
        Get
            Return My.MyProject.Forms
        End Get
    End Property

    ' A user's click (or double-click on a tree node) on a control.
    Private Shared Sub Click(c As Control, Optional node As TreeNode = Nothing)
        If node Is Nothing Then
            Ppk.Click(c)
        Else
            Clickable(c)
            GetType(TreeView).GetMethod("OnNodeMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 2, 0, 0)})
        End If
    End Sub

    ' Clicks opener (a button of the program that opens CS_form), sets CS_form with choose as a user would, clicks APPLY.
    Private Shared Sub SetCs(opener As Func(Of Control), choose As Action(Of CS_form))
        Dim err As Exception = Nothing
        ' Posted, so that dialogs it opens are answered by the next timer tick.
        Ui.Answer("CS_form", Sub(f) f.BeginInvoke(New MethodInvoker(Sub()
                                                                       Try
                                                                           choose(DirectCast(f, CS_form))
                                                                           Click(DirectCast(f, CS_form).Button7)
                                                                       Catch ex As Exception
                                                                           err = ex
                                                                       End Try
                                                                       f.Close()
                                                                   End Sub)))
        Dim c = opener()
        Ui.Run(Sub() Click(c))
        If err IsNot Nothing Then Throw New Exception(err.ToString())
    End Sub

    ' In CS_form: the projection picker, filtered to name, double-click on its first system.
    Private Shared Sub PickProjection(cs As CS_form, name As String)
        Ui.Answer("Projections_form", Sub(f)
                                          Dim p = DirectCast(f, Projections_form)
                                          p.filter_text.Text = name
                                          Click(p.tree, p.tree.Nodes(0).Nodes(0))
                                      End Sub)
        Click(cs.pick_projection)
    End Sub

    ' A button of the base dialog, opened by Step 3 unless it is open.
    Private Shared Function BaseButton(name As String) As Func(Of Control)
        Return Function()
                   Dim b As Base_station_frm = Nothing, f As Form1 = Nothing
                   Ui.Run(Sub()
                              b = Fs.Base_station_frm ' the UI thread's default forms
                              f = Fs.Form1
                          End Sub)
                   If Not b.Visible Then ClickLater(f.ImportBaseButton) : WaitFor(Function() b.Visible)
                   Return b.Controls.Find(name, True)(0)
               End Function
    End Function

    Private Shared Function ToProjected(e As Double, n As Double, h As Double) As Double()
        Dim r As Double() = Nothing
        Ui.Run(Sub() r = Fs.Form1.coords_to_projected(e, n, h))
        Return r
    End Function

    Private Shared Function ToWgs(x As Double, y As Double, h As Double) As Double()
        Dim r As Double() = Nothing
        Ui.Run(Sub() r = Fs.Form1.coords_to_wgs(x, y, h))
        Return r
    End Function

    ' Horizontal values within tol, heights (third value) within 1 mm (they are rounded to mm or 0.001 ft).
    Private Shared Sub Near(expected As Double(), actual As Double(), tol As Double)
        For i = 0 To expected.Length - 1
            Dim t = If(i = 2, 0.001, tol)
            Assert.InRange(actual(i), expected(i) - t, expected(i) + t)
        Next
    End Sub

    ' In CS_form: the height reference tree, double-click on the model name (or the ellipsoid's node).
    Friend Shared Sub PickGeoid(cs As CS_form, name As String)
        Ui.Answer("geoid_form", Sub(f)
                                    Dim t = DirectCast(f, geoid_form).geoid_list
                                    Click(t, t.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode).Prepend(n)).First(Function(n) n.Text = name))
                                End Sub)
        Click(cs.pick_geoid)
    End Sub

    ' A geoid grid in the program's layout (lon,lat,N column by column from the north-west corner), 150..152.5 E,
    ' -33..-35 S every 0.5 degree, N = 20 + 2(lon - 150) + 4(lat + 33), no data (-9999) at 152.5 E.
    Friend Shared Sub WriteGrid(folder As String, name As String)
        Directory.CreateDirectory(folder)
        File.WriteAllLines(Path.Combine(folder, name & "_1.dat"),
            From i In Enumerable.Range(0, 6) From j In Enumerable.Range(0, 5) Let lo = 150 + i * 0.5, la = -33 - j * 0.5
            Select String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", lo, la, If(lo > 152, -9999, 20 + 2 * (lo - 150) + 4 * (la + 33))))
    End Sub

    ' Base station typed in UTM (picker, set_prjs_btn) converts back to WGS84 (Label15).
    <Fact>
    Public Sub BaseInUtm56SFromPickerConvertsToWgs84()
        SetCs(BaseButton("set_prjs_btn"), Sub(cs) PickProjection(cs, "WGS1984UTMZone56S"))
        Near({334368.634, 6250948.345, 50}, ToProjected(Lon, Lat, 50), 0.001)
        Dim shown = ""
        Ui.Run(Sub()
                   Assert.Equal("Northing", Fs.Base_station_frm.Label11.Text)
                   Fs.Base_station_frm.E_cs.Text = "334368.634" : Fs.Base_station_frm.N_cs.Text = "6250948.345" : Fs.Base_station_frm.H_cs.Text = "50"
                   Click(Fs.Base_station_frm.Label15)
                   shown = Fs.Base_station_frm.calculated_cs.Text
               End Sub)
        Dim m = Regex.Match(shown, "Long: (\S+)\s+Lat: (\S+)\s+H: (\S+) Ellipsoid")
        Near({Lon, Lat, 50}, {CDbl(m.Groups(1).Value), CDbl(m.Groups(2).Value), CDbl(m.Groups(3).Value)}, 0.00000001)
    End Sub

    ' GDA2020 MGA (its own branch with a Helmert to WGS84; height carried through), and back.
    <Fact>
    Public Sub Gda2020MgaAndBack()
        SetCs(BaseButton("base_station_cs_change_button"), Sub(cs) PickProjection(cs, "GDA2020 MGA Zone 56"))
        Assert.Equal("GDA2020", Form1.Projection)
        Dim r = ToProjected(Lon, Lat, 50)
        Near({334369.111, 6250949.761}, r, 0.001)
        Near({Lon, Lat, 50}, ToWgs(r(0), r(1), r(2)), 0.00000001)
    End Sub

    ' State Plane in US feet: easting, northing and height in feet.
    <Fact>
    Public Sub StatePlaneFeetAndBack()
        SetCs(BaseButton("set_prjs_btn"), Sub(cs) PickProjection(cs, "TexasCentralFeet"))
        Assert.True(Form1.is_feet)
        Dim r = ToProjected(-97.7431, 30.2672, 150)
        Near({3114226.2145, 10070436.1313, 150 / 0.3048}, r, 0.001)
        Near({-97.7431, 30.2672, 150}, ToWgs(r(0), r(1), r(2)), 0.0000001)
    End Sub

    <Fact>
    Public Sub EpsgCode()
        SetCs(BaseButton("set_prjs_btn"), Sub(cs)
                                              Click(cs.epsg_radio)
                                              cs.epsg_text.Text = "28356"
                                          End Sub)
        Near({334368.634, 6250948.345, 50}, ToProjected(Lon, Lat, 50), 0.001)
    End Sub

    ' A proj4 string with a 7-parameter +towgs84 (DHDN Gauss-Krüger 3), and back.
    <Fact>
    Public Sub Proj4WithTowgs84AndBack()
        SetCs(BaseButton("set_prjs_btn"), Sub(cs)
                                              Click(cs.Proj4_radio)
                                              cs.proj4_string_txt.Text = "+proj=tmerc +lat_0=0 +lon_0=9 +k=1 +x_0=3500000 +y_0=0 +ellps=bessel +towgs84=598.1,73.7,418.2,0.202,0.045,-2.455,6.7 +units=m +no_defs"
                                          End Sub)
        Dim r = ToProjected(9.1, 48.8, 300)
        Near({3507422.085, 5406950.853, 300}, r, 0.001)
        Near({9.1, 48.8, 300}, ToWgs(r(0), r(1), r(2)), 0.00000001)
    End Sub

    ' Geographic with base coordinates typed as ECEF X, Y, Z (the change button shows the datum choice).
    <Fact>
    Public Sub BaseGeographicTypedAsEcefConvertsToWgs84()
        SetCs(BaseButton("base_station_cs_change_button"), Sub(cs)
                                                               Click(cs.geographic_radio)
                                                               cs.datum_list.SelectedIndex = 1
                                                           End Sub)
        Near({Lon, Lat, 50}, ToProjected(Lon, Lat, 50), 0)
        Dim shown = ""
        Ui.Run(Sub()
                   With Fs.Base_station_frm
                       Assert.Equal({"X", "Y", "Z"}, { .Label11.Text, .Label10.Text, .Label14.Text})
                       .N_cs.Text = "-4646087.6559" : .E_cs.Text = "2553226.3367" : .H_cs.Text = "-3534400.2526"
                       Click(.Label15)
                       shown = .calculated_cs.Text
                   End With
               End Sub)
        Dim m = Regex.Match(shown, "Long: (\S+)\s+Lat: (\S+)\s+H: (\S+) Ellipsoid")
        Near({Lon, Lat, 50}, {CDbl(m.Groups(1).Value), CDbl(m.Groups(2).Value), CDbl(m.Groups(3).Value)}, 0.00000001)
    End Sub

    ' A local system from Local_CS\custom.xml, listed at start; its Lon0 is packed D MM SS (1155130 = 115°51'30").
    <Fact>
    Public Sub LocalSystemFromCustomXml()
        Dim dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Local_CS")
        Directory.CreateDirectory(dir)
        File.WriteAllLines(Path.Combine(dir, "custom.xml"), {"<Projection>", "<Name>Perth Local</Name>", "<Type>TMERC</Type>", "<Lon0>1155130</Lon0>",
                           "<Lat0>0</Lat0>", "<Scale>0.9999</Scale>", "<East0>50000</East0>", "<North0>3800000</North0>", "</Projection>"})
        Try
            Start()
            SetCs(BaseButton("set_prjs_btn"), Sub(cs)
                                                  Click(cs.local_radio)
                                                  cs.local_cslist.SelectedItem = "Perth Local"
                                              End Sub)
            Near({50157.558, 264045.514, 20}, ToProjected(115.86, -31.95, 20), 0.001)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Geoid interpolation over a bundled Geoids\<model>.zip: between nodes, on a node, and where the grid has no data.
    <Fact>
    Public Sub BundledGeoidGridInterpolation()
        Dim tmp = Path.Combine(Path.GetTempPath(), "geo-" & Guid.NewGuid().ToString("N"))
        WriteGrid(tmp, "AusGeoid2020")
        Directory.CreateDirectory("Geoids")
        ZipFile.CreateFromDirectory(tmp, Path.Combine("Geoids", "AusGeoid2020.zip"))
        Directory.Delete(tmp, True)
        Try
            Ui.Run(Sub()
                       Form1.geoid_name = "AusGeoid2020"
                       Fs.Form1.define_geoid()
                       Assert.Equal(18.9434, CDbl(Fs.Form1.interpolate_geoid(Lat, Lon)), 6)
                       Assert.Equal(21.0, CDbl(Fs.Form1.interpolate_geoid(-33.5, 151.5)), 6)
                       Assert.Equal(-9999.0, CDbl(Fs.Form1.interpolate_geoid(Lat, 152.4)))
                       Assert.Equal(-1.0, Fs.Form1.coords_to_wgs(152.4, Lat, 10)(0))
                   End Sub)
        Finally
            If Directory.Exists("Geoids") Then Directory.Delete("Geoids", True)
        End Try
    End Sub

    ' UTM zone from longitude; the picker's names with codes (ProjectionCatalogue) as Form1's start lists them.
    <Fact>
    Public Sub UtmZoneAndPickerNamesWithCodes()
        Ui.Run(Sub()
                   With Fs.Form1
                       Assert.Equal({"1", "31", "56", "60"}, { .get_utm_zone(0, -180), .get_utm_zone(0, 3), .get_utm_zone(Lat, Lon), .get_utm_zone(0, 179.9)})
                   End With
                   Dim g = Fs.Projections_form.Groups.ToDictionary(Function(x) x.Name, Function(x) x.Items)
                   Assert.Contains("GDA2020 MGA Zone 56 [EPSG:7856]", g("Australia"))
                   Assert.Contains("JapanZone_19 [EPSG:6687]", g("JGD_2011 Japan"))
                   Assert.Equal({"British Ordnance Survey National Grid 2002 [EPSG:27700]", "British Ordnance Survey National Grid 2015 [EPSG:27700]"}, g("UK_OSTN2/OSTN15"))
               End Sub)
        Assert.Equal("GDA2020 MGA Zone 56", ProjectionCatalogue.StripCodeSuffix("GDA2020 MGA Zone 56 [EPSG:7856]"))
        Assert.Equal("X [EPSG:1]", ProjectionCatalogue.StripCodeSuffix("X [EPSG:1] [ESRI:102022]"))
        Assert.True(ProjectionCatalogue.IsFeetUnit("Foot_US"))
        Assert.False(ProjectionCatalogue.IsFeetUnit("Meter"))
    End Sub
End Class
