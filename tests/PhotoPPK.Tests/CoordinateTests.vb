Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Text.RegularExpressions

' Coordinate systems and geoids (issue 5): CS_form as the program opens it, then the program's conversions.
' Expected values are from PROJ's cs2cs with the same definitions.
Public Class CoordinateTests
    Implements IClassFixture(Of StandInService)
    Private ReadOnly standIn As StandInService
    Const Lon = 151.2093, Lat = -33.8688

    Public Sub New(fixture As StandInService)
        standIn = fixture
        Ui.Reset()
        Ui.Run(Sub()
                   With My.MyProject.Forms
                       .Form1 = Nothing : .CS_form = Nothing : .geoid_form = Nothing : .Projections_form = Nothing : .Base_station_frm = Nothing : .geotg_form = Nothing
                       .Form1.Show()
                   End With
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
            GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
        Else
            GetType(TreeView).GetMethod("OnNodeMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 2, 0, 0)})
        End If
    End Sub

    ' Clicks opener (a button of the program that opens CS_form), sets CS_form with choose as a user would, clicks APPLY.
    Private Shared Sub SetCs(opener As Func(Of Control), choose As Action(Of CS_form))
        Dim err As Exception = Nothing
        Ui.Answer("CS_form", Sub(f)
                                 Try
                                     choose(DirectCast(f, CS_form))
                                     Click(DirectCast(f, CS_form).Button7)
                                 Catch ex As Exception
                                     err = ex : f.Close()
                                 End Try
                             End Sub)
        Ui.Run(Sub() Click(opener()))
        If err IsNot Nothing Then Throw err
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

    Private Shared Function BaseButton(name As String) As Func(Of Control)
        Return Function()
                   Fs.Base_station_frm.Show()
                   Return Fs.Base_station_frm.Controls.Find(name, True)(0)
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

    Private Shared Sub Near(expected As Double(), actual As Double(), tol As Double)
        For i = 0 To expected.Length - 1
            Assert.InRange(actual(i), expected(i) - tol, expected(i) + tol)
        Next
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
        Near({3114226.2145, 10070436.1313, 150 / 0.3048}, r, 0.003)
        Near({-97.7431, 30.2672, 150}, ToWgs(r(0), r(1), r(2)), 0.0000001)
    End Sub

    <Fact>
    Public Sub EpsgCode()
        SetCs(BaseButton("set_prjs_btn"), Sub(cs)
                                              cs.epsg_radio.Checked = True
                                              cs.epsg_text.Text = "28356"
                                          End Sub)
        Near({334368.634, 6250948.345, 50}, ToProjected(Lon, Lat, 50), 0.001)
    End Sub

    ' A proj4 string with a 7-parameter +towgs84 (DHDN Gauss-Krüger 3), and back.
    <Fact>
    Public Sub Proj4WithTowgs84AndBack()
        SetCs(BaseButton("set_prjs_btn"), Sub(cs)
                                              cs.Proj4_radio.Checked = True
                                              cs.proj4_string_txt.Text = "+proj=tmerc +lat_0=0 +lon_0=9 +k=1 +x_0=3500000 +y_0=0 +ellps=bessel +towgs84=598.1,73.7,418.2,0.202,0.045,-2.455,6.7 +units=m +no_defs"
                                          End Sub)
        Dim r = ToProjected(9.1, 48.8, 300)
        Near({3507422.085, 5406950.853, 300}, r, 0.001)
        Near({9.1, 48.8, 300}, ToWgs(r(0), r(1), r(2)), 0.00000001)
    End Sub
End Class
