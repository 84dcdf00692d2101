Imports System.Text.RegularExpressions
Imports DotSpatial.Projections

''' <summary>
''' Coordinate-system and height-reference picker. APPLY writes the choice into Form1's shared state
''' (Projection, projections, UTM_zone, Custom_CS, is_feet, geoid_name, dat_name) for the base station
''' (Form1.base_cs) or for the results, which are then reprojected. Values set from code while the
''' dialog is closed (settings file, RINEX header) take effect at once.
''' </summary>
Public Class CS_form
    Inherits Form

    Friend WithEvents geographic_radio As New RadioButton With {.Text = "WGS84 Latitude/Longitude", .Checked = True}
    Friend WithEvents projected_radio As New RadioButton With {.Text = "Projected"}
    Friend WithEvents epsg_radio As New RadioButton With {.Text = "EPSG code"}
    Friend WithEvents Proj4_radio As New RadioButton With {.Text = "Proj4 string"}
    Friend WithEvents local_radio As New RadioButton With {.Text = "Local"}
    Friend WithEvents selected_global_proiection As New TextBox With {.ReadOnly = True}
    Friend WithEvents epsg_text As New TextBox
    Friend WithEvents proj4_string_txt As New TextBox
    Friend WithEvents local_cslist As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents datum_text As New TextBox With {.ReadOnly = True, .Text = "Ellipsoid"}
    Friend WithEvents datum_list As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Visible = False}
    Friend WithEvents pick_projection As New Button With {.Text = "..."}
    Friend WithEvents pick_geoid As New Button With {.Text = "..."}
    Friend WithEvents Button7 As New Button With {.Text = "APPLY"}
    Public geo_coords As ArrayList

    ''' <summary>Shows the choice of how base coordinates are typed (grid/geographic or ECEF X, Y, Z).</summary>
    Public Property ShowAllDatums As Boolean

    Public Sub New()
        Text = "Coordinate System"
        ClientSize = New Size(470, 260)
        FormBorderStyle = FormBorderStyle.FixedDialog
        datum_list.Items.AddRange({"Grid or geographic coordinates", "Cartesian ECEF (X, Y, Z)"})
        datum_list.SelectedIndex = 0
        Dim rows As Control()() = {
            New Control() {geographic_radio}, New Control() {projected_radio, selected_global_proiection, pick_projection},
            New Control() {epsg_radio, epsg_text}, New Control() {Proj4_radio, proj4_string_txt}, New Control() {local_radio, local_cslist},
            New Control() {New Label With {.Text = "Height reference"}, datum_text, pick_geoid}, New Control() {datum_list}}
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                rows(r)(c).SetBounds(If(c = 0, 12, If(c = 1, 130, 420)), 12 + r * 30, If(rows(r).Length = 1, 300, If(c = 0, 115, If(c = 1, 285, 35))), 24)
                Controls.Add(rows(r)(c))
            Next
        Next
        Button7.SetBounds(370, 222, 88, 28)
        Controls.Add(Button7)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        datum_list.Visible = ShowAllDatums
        MyBase.OnShown(e)
    End Sub

    ''' <summary>Back to WGS84 latitude/longitude with ellipsoidal heights.</summary>
    Public Sub ResetCoordinateSystem()
        geographic_radio.Checked = True
        datum_text.Text = "Ellipsoid"
        Form1.Projection = "WGS84"
        Form1.projections = KnownCoordinateSystems.Geographic.World.WGS1984
        Form1.Custom_CS = False
        Form1.is_feet = False
        Form1.geoid_name = "Ellipsoid"
        Form1.dat_name = "Ellipsoid"
    End Sub

    Private Sub pick_projection_Click(sender As Object, e As EventArgs) Handles pick_projection.Click
        Projections_form.ShowDialog()
    End Sub

    Private Sub pick_geoid_Click(sender As Object, e As EventArgs) Handles pick_geoid.Click
        geoid_form.ShowDialog()
    End Sub

    Private Sub Selection_Changed(sender As Object, e As EventArgs) Handles selected_global_proiection.TextChanged, epsg_text.TextChanged, proj4_string_txt.TextChanged, local_cslist.SelectedIndexChanged
        If Not Visible Then ApplyCoordinateSystem(False)
    End Sub

    ''' <summary>Sets Form1's projection state from the controls; returns the system's description, or Nothing on failure.</summary>
    Private Function ApplyCoordinateSystem(showErrors As Boolean) As String
        Try
            Dim p As ProjectionInfo = KnownCoordinateSystems.Geographic.World.WGS1984, proj = "WGS84", desc = "WGS84 Latitude/Longitude", feet = False
            If projected_radio.Checked Then
                desc = ProjectionCatalogue.StripCodeSuffix(selected_global_proiection.Text)
                Dim zone = Regex.Match(desc, "^(GDA2020 MGA Zone |JapanZone_)(\d+)$")
                proj = If(desc.StartsWith("GDA2020"), "GDA2020", "Global")
                If zone.Success Then
                    Form1.UTM_zone = CInt(zone.Groups(2).Value)
                    p = ProjectionInfo.FromEpsgCode(If(proj = "GDA2020", 7800, 6668) + Form1.UTM_zone)
                ElseIf desc.StartsWith("British Ordnance Survey National Grid") Then
                    Form1.OSTN02 = desc.EndsWith("2002")
                    Form1.OSTN15 = desc.EndsWith("2015")
                    p = ProjectionInfo.FromEpsgCode(27700)
                ElseIf Not IowaRCS.TryGetProjection(desc, p) Then
                    p = KnownCoordinateSystems.Projected.GetProjection(desc)
                End If
            ElseIf epsg_radio.Checked Then
                p = ProjectionInfo.FromEpsgCode(CInt(epsg_text.Text))
                proj = "EPSG" : desc = "EPSG:" & epsg_text.Text
            ElseIf Proj4_radio.Checked Then
                p = ProjectionInfo.FromProj4String(proj4_string_txt.Text)
                proj = "Proj4" : desc = proj4_string_txt.Text
            ElseIf local_radio.Checked Then
                desc = local_cslist.SelectedItem.ToString()
                Dim zone = Regex.Match(desc, "Zone(\d+)")
                If zone.Success Then Form1.UTM_zone = CInt(zone.Groups(1).Value)
                proj = If(desc.Contains("Higgins"), "Higgins", If(desc.StartsWith("BW66"), If(desc.EndsWith("South"), "BW66s", "BW66"),
                       If(desc.Contains("Barron"), "Barron", If(desc.Contains("WCCS"), "WCCS", If(desc = "Belgian Lambert 72", "BL72", "Local_CS")))))
                feet = proj = "Barron" OrElse proj = "WCCS"
                p = If(proj <> "BL72", New ProjectionInfo(), ProjectionInfo.FromProj4String("+proj=lcc +lat_1=49.83333333333334 +lat_2=51.16666666666666 +lat_0=90 +lon_0=4.356939722222222 +x_0=150000.01256 +y_0=5400088.4378 +ellps=intl +towgs84=-106.869,52.2978,-103.724,0.3366,-0.457,1.8422,-1.2747 +units=m +no_defs"))
                If proj = "Local_CS" Then Form1.local_projection = desc
            End If
            If p Is Nothing Then Throw New ArgumentException("Unknown coordinate system: " & desc)
            Form1.projections = p
            Form1.Projection = proj
            Form1.Custom_CS = proj <> "WGS84" AndAlso p.Transform?.Proj4Name <> "longlat"
            Form1.is_feet = feet OrElse ProjectionCatalogue.IsFeetUnit(p.Unit.Name)
            Return desc
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Coordinate system not applied")
            If showErrors Then MessageBox.Show(ex.Message, "Coordinate System")
            Return Nothing
        End Try
    End Function

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Button7.Enabled = False
        Dim desc = ApplyCoordinateSystem(True)
        If desc IsNot Nothing Then
            Form1.geoid_name = datum_text.Text
            Form1.dat_name = datum_text.Text
            With Base_station_frm
                If Form1.base_cs AndAlso ShowAllDatums Then .datum = If(datum_list.SelectedIndex = 1, New Datum With {.Name = "WGS84", .Format = DatumFormat.Cartesian}, Nothing)
                .coords_label.Text = desc
                .coord_label_base_station.Text = $"(Coordinates are in {desc})"
                .Height_label.Text = Form1.dat_name
                If Form1.base_cs Then
                    Dim xyz = .datum IsNot Nothing AndAlso .datum.Format <> DatumFormat.Geographic
                    .Label11.Text = If(xyz, "X", If(Form1.Custom_CS, "Northing", "Latitude"))
                    .Label10.Text = If(xyz, "Y", If(Form1.Custom_CS, "Easting", "Longitude"))
                    .Label14.Text = If(xyz, "Z", "Height")
                    .dd.Enabled = Not Form1.Custom_CS
                    .DMS.Enabled = Not Form1.Custom_CS
                    .Label15.Visible = Form1.Custom_CS OrElse xyz ' the check of typed coordinates in WGS84, as for the header's
                    .calculated_cs.Visible = .Label15.Visible
                Else
                    geotg_form.update_prjs()
                End If
            End With
            Form1.update_labels()
            Close()
        End If
        Button7.Text = "APPLY"
        Button7.Enabled = True
    End Sub
End Class
