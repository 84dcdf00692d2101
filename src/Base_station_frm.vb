' Base-station setup form that chooses the base coordinate source (RINEX header, stored settings
' or manual entry) and the processing mode, and can query a network station service. RINEX header
' positions, which are ECEF, are converted to geodetic longitude/latitude/height with WGS84
' ellipsoid constants. For GDA2020 they are then projected to a southern-hemisphere UTM/MGA zone,
' and the result is written into the coordinate boxes and into shared state on Form1 and CS_form.
' The three checkboxes act as mutually exclusive choices, and the three mode radios restyle each
' other. The two HTTP functions send the same client/auth headers and return parsed JSON fields or
' throw typed exceptions.
Imports System.IO
Imports System.Net
Imports System.Math
Imports System.Runtime.CompilerServices
Imports System.Web.Script.Serialization
Imports DotSpatial.Projections

Partial Public Class Base_station_frm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' True when coordinates are to be shown as GDA2020 MGA grid values rather than geographic
    ''' degrees. It is reset at the start of rnx_header_wgs and read again after the Australian-area
    ''' prompt closes, so whatever value it holds then picks the projection branch.
    ''' </summary>
    Public gda20 As Boolean
    ''' <summary>
    ''' Cleared to Nothing each time the projection dialog is opened from set_prjs_btn.
    ''' </summary>
    Public datum As Datum
    ''' <summary>
    ''' Last geodetic result as {longitude, latitude, ellipsoidal height}. It is set whenever header
    ''' coordinates are converted and set back to Nothing when the RINEX-header option is unchecked.
    ''' </summary>
    Public geodeticCoords As Double()
    ''' <summary>
    ''' Cached header of the first observation file. Parsing only happens while this is Nothing, so
    ''' later toggles reuse the same header.
    ''' </summary>
    Private firstObsRinexInfo As RinexInfo

    Friend WithEvents TabControl1 As TabControl

    ''' <summary>
    ''' Fills the N/E/H boxes from a parsed RINEX header. A Nothing header clears the boxes, and any
    ''' exception along the way shows a warning instead of propagating.
    ''' </summary>
    Public Sub rnx_header_wgs(rinexInfo As RinexInfo)
        CS_form.datum_text.Text = "Ellipsoid"
        gda20 = False
        Dim xEcef, yEcef, zEcef As Double
        Try
            If rinexInfo IsNot Nothing Then
                dd.Checked = True
                ' Only the exact string "GDA2020" turns on the projected path; any other datum
                ' value leaves the output geographic unless the prompt below sets gda20.
                If rinexInfo.Datum = "GDA2020" Then
                    gda20 = True
                End If

                If rinexInfo.PositionXYZ.HasValue Then
                    xEcef = rinexInfo.PositionXYZ.Value.X
                    yEcef = rinexInfo.PositionXYZ.Value.Y
                    zEcef = rinexInfo.PositionXYZ.Value.Z
                End If

                ' 6378137 and 0.0033528106647474805 are the WGS84 semi-major axis (m) and
                ' flattening. The result is indexed 0 = longitude, 1 = latitude, 2 = height, as
                ' the is_aus call and prompt assignments below show.
                Dim geo = Form1.from_ecef(xEcef, yEcef, zEcef, 6378137, 0.0033528106647474805)
                ' Height is rounded to millimetres before it is cached, e.g. 42.12345 becomes
                ' 42.123.
                geo(2) = Math.Round(geo(2), 3, MidpointRounding.AwayFromZero)
                geodeticCoords = {geo(0), geo(1), geo(2)}
                ' The prompt is only shown when the header did not already declare GDA2020 and the
                ' point passes is_aus. It is modal, so gda20 is read only after the user answers.
                If (Not gda20) AndAlso Form1.is_aus(geo(1), geo(0)) Then
                    BaseStationCoordinateSystemPrompt.Latitude = geo(1)
                    BaseStationCoordinateSystemPrompt.Longitude = geo(0)
                    BaseStationCoordinateSystemPrompt.ShowDialog()
                End If
                If gda20 = True Then
                    Dim geodeticCoordinates(2), heightOrthometric() As Double
                    ReDim heightOrthometric(0)

                    ' Built as {longitude, latitude} to match the order to_projected receives
                    ' below, with the height in its own one-element array.
                    geodeticCoordinates(1) = geo(1)
                    geodeticCoordinates(0) = geo(0)
                    heightOrthometric(0) = geo(2).ToString
                    'Convert co-ordinates to projected GDA2020
                    Dim utm_eastern As String = Form1.get_utm_zone(geodeticCoordinates(1), geodeticCoordinates(0))
                    ' UTM zone string on the GRS80 ellipsoid with +south, so northings use the
                    ' southern false northing.
                    Dim cs As String = "+proj=utm +zone=" + utm_eastern.ToString + " +south +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
                    Dim projected = Form1.to_projected(cs, geodeticCoordinates, heightOrthometric)
                    ' After this step geo holds easting, northing and height in place of
                    ' longitude, latitude and height, which is why N_cs below reads geo(1).
                    geo(0) = projected(0)
                    geo(1) = projected(1)
                    geo(2) = projected(2)
                    geo(2) = Math.Round(geo(2), 3, MidpointRounding.AwayFromZero)
                    coords_label.Text = $"GDA2020 MGA Zone {utm_eastern.ToString()}"
                    coord_label_base_station.Text = $"(Coordinates are in {coords_label.Text})"
                    ' Publishes the chosen grid to Form1 and CS_form so the rest of the program
                    ' uses the same zone and projection label.
                    Form1.Custom_CS = True
                    Form1.Projection = "GDA2020"
                    Form1.UTM_zone = utm_eastern
                    Label11.Text = "Northing"
                    Label10.Text = "Easting"
                    CS_form.projected_radio.Checked = True
                    CS_form.selected_global_proiection.Text = coords_label.Text
                End If
                ' gda20 is passed so the formatter can choose metre or degree precision for the
                ' horizontal values.
                N_cs.Text = BaseCoordinateFormatting.FormatHorizontal(geo(1), gda20)
                E_cs.Text = BaseCoordinateFormatting.FormatHorizontal(geo(0), gda20)
                H_cs.Text = BaseCoordinateFormatting.FormatHeight(geo(2))
            Else
                N_cs.Text = ""
                E_cs.Text = ""
                H_cs.Text = ""
            End If
        Catch
            MessageBox.Show("Can not read coordinates from Rinex Header.", "Warning!")
        End Try
    End Sub

    ''' <summary>
    ''' When checked, unticks the other two sources and loads coordinates from the base RINEX
    ''' header. When unchecked, only the cached geodetic result is dropped.
    ''' </summary>
    Private Sub rnx_hdr_projected_CheckedChanged(sender As Object, e As EventArgs) Handles rnx_hdr_projected.CheckedChanged
        Dim coords_conv(1), hell(0) As Double

        Form1.geo_cnt = 0
        ' A GDA2020 flag survives only while Form1 is still set to the GDA2020 projection; any
        ' other projection forces geographic output.
        gda20 = If(Form1.Projection = "GDA2020", gda20, False)
        If rnx_hdr_projected.Checked = True Then
            enter_base_coords_chk.Checked = False
            load_st_box.Checked = False
            ' With no custom coordinate system and a known file list, the work goes to
            ' rnx_header_wgs and the method returns early. The longer path below runs only when a
            ' custom system is active or the list is Nothing.
            If Not Form1.Custom_CS Then
                If CS_form.datum_text.Text <> "Ellipsoid" Then
                    CS_form.datum_text.Text = "Ellipsoid"
                    Height_label.Text = "Ellipsoid"
                    Form1.geoid_name = "Ellipsoid"
                    Form1.dat_name = "Ellipsoid"
                End If
                If Form1.base_rinex_files IsNot Nothing Then
                    ' Double quotes are stripped from the stored path. A trailing "*" marks a
                    ' multi-file selection, so the first listed file stands in for the header.
                    Dim rnx = Replace(Form1.base_rinex, Chr(34), "")
                    If rnx.EndsWith("*") AndAlso Form1.base_rinex_files.Length > 0 Then
                        rnx = Form1.base_rinex_files(0)
                    End If
                    If firstObsRinexInfo Is Nothing Then
                        ParseObservationFiles({rnx})
                    End If
                    rnx_header_wgs(firstObsRinexInfo)
                    Return
                End If
            End If
            Form1.update_labels()
            Try
                ' And evaluates both sides; the conversion runs only when a base log has been
                ' loaded, otherwise the boxes are cleared.
                If rnx_hdr_projected.Checked = True And BaseLog.Text <> "" Then
                    enter_base_coords_chk.Checked = False
                    load_st_box.Checked = False
                    Dim rnx = Replace(Form1.base_rinex, Chr(34), "")
                    If rnx.EndsWith("*") AndAlso Form1.base_rinex_files.Length > 0 Then 'get rinex coordinates from file
                        rnx = Form1.base_rinex_files(0)
                    End If
                    If firstObsRinexInfo Is Nothing Then
                        ParseObservationFiles({rnx})
                    End If
                    dd.Checked = True
                    Dim cs_app As ArrayList
                    ' A header without a position gives 0.0 for each axis through the
                    ' null-conditional fallback.
                    cs_app = Form1.from_ecef(If(firstObsRinexInfo.PositionXYZ?.X, 0.0), If(firstObsRinexInfo.PositionXYZ?.Y, 0.0), If(firstObsRinexInfo.PositionXYZ?.Z, 0.0), 6378137, 0.0033528106647474805)
                    geodeticCoords = {cs_app(0), cs_app(1), cs_app(2)}
                    coords_conv(0) = cs_app(0)
                    coords_conv(1) = cs_app(1)
                    hell(0) = cs_app(2)
                    ' Same modal GDA2020 prompt as in rnx_header_wgs; the gda20 test below reads
                    ' the field after the dialog closes.
                    If (Not gda20) AndAlso Form1.is_aus(coords_conv(1), coords_conv(0)) Then
                        BaseStationCoordinateSystemPrompt.Latitude = coords_conv(1)
                        BaseStationCoordinateSystemPrompt.Longitude = coords_conv(0)
                        BaseStationCoordinateSystemPrompt.ShowDialog()
                    End If
                    'Convert co-ordinates to projected GDA2020
                    If gda20 = True Then
                        Dim utm_eastern As String = Form1.get_utm_zone(coords_conv(1), coords_conv(0))
                        ' Only the horizontal pair is replaced by the projection; hell(0) keeps
                        ' the ellipsoidal height.
                        Dim cs As String = $"+proj=utm +zone={utm_eastern} +south +ellps=GRS80 +units=m +no_defs"
                        Dim projected = Form1.to_projected(cs, coords_conv, hell)
                        coords_conv(0) = projected(0)
                        coords_conv(1) = projected(1)
                        coords_label.Text = $"GDA2020 MGA Zone {utm_eastern.ToString()}"
                        coord_label_base_station.Text = $"(Coordinates are in {coords_label.Text})"
                        Form1.Custom_CS = True
                        Form1.Projection = "GDA2020"
                        Form1.UTM_zone = utm_eastern
                        CS_form.projected_radio.Checked = True
                        CS_form.selected_global_proiection.Text = coords_label.Text
                    End If
                    ' For plain WGS84 output the custom-system and feet flags are cleared, which
                    ' also hides the calculated label below.
                    If Form1.Projection = "WGS84" Then
                        Form1.Custom_CS = False
                        Form1.is_feet = False
                    End If
                    ' The same decimal count is applied to both horizontal values, so grid metres
                    ' and degrees are rounded by gda20 rather than by a fixed number.
                    Dim horizontalDecimals = BaseCoordinateFormatting.HorizontalDecimalPlaces(gda20)
                    Label15.Visible = Form1.Custom_CS
                    calculated_cs.Visible = Form1.Custom_CS
                    Dim roundDecimals As Integer = horizontalDecimals
                    coords_conv(0) = Math.Round(coords_conv(0), roundDecimals, MidpointRounding.AwayFromZero)
                    coords_conv(1) = Math.Round(coords_conv(1), roundDecimals, MidpointRounding.AwayFromZero)
                    hell(0) = Math.Round(hell(0), 3, MidpointRounding.AwayFromZero)
                    ' Shows the unprojected geodetic values whatever the projection: degrees to 8
                    ' places and height to 3, e.g. 151.2093 prints as 151.20930000.
                    calculated_cs.Text = "Long:" + Convert.ToDouble(cs_app(0)).ToString("F8") + " Lat:" + Convert.ToDouble(cs_app(1)).ToString("F8") + " H:" + Convert.ToDouble(cs_app(2)).ToString("F3")
                    E_cs.Text = coords_conv(0).ToString()
                    N_cs.Text = coords_conv(1).ToString()
                    H_cs.Text = hell(0).ToString()

                Else
                    E_cs.Text = ""
                    N_cs.Text = ""
                    H_cs.Text = ""
                    N_cs.Text = ""
                    E_cs.Text = ""
                    H_cs.Text = ""
                End If
            Catch
                MessageBox.Show("Can not read coordinates from Rinex Header.", "Warning!")
            End Try
        Else
            geodeticCoords = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loading stored settings excludes the other two coordinate sources before Form1.load_settings
    ''' runs.
    ''' </summary>
    Private Sub load_st_box_CheckedChanged(sender As Object, e As EventArgs) Handles load_st_box.CheckedChanged
        If load_st_box.Checked = True Then
            enter_base_coords_chk.Checked = False
            rnx_hdr_projected.Checked = False
            Form1.load_settings()
        End If
    End Sub

    ''' <summary>
    ''' Manual entry unticks the other two sources. Unticking rnx_hdr_projected in turn fires its
    ''' handler, which clears geodeticCoords.
    ''' </summary>
    Private Sub enter_base_coords_chk_CheckedChanged(sender As Object, e As EventArgs) Handles enter_base_coords_chk.CheckedChanged
        If enter_base_coords_chk.Checked = True Then
            load_st_box.Checked = False
            rnx_hdr_projected.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Converts the values typed in the boxes back to WGS84 geographic coordinates and shows them
    ''' as text. Nothing in the boxes is changed.
    ''' </summary>
    Private Sub Label15_Click(sender As Object, e As EventArgs) Handles Label15.Click
        'convert rinex coords
        Dim rnx_pos(1), rnx_hell(0) As Double
        Dim conv_coords() As Double
        ' A failed TryParse leaves 0, so text such as "12a" turns into a zero value and is caught
        ' by the nonzero test below.
        Double.TryParse(E_cs.Text, rnx_pos(0))
        Double.TryParse(N_cs.Text, rnx_pos(1))
        Double.TryParse(H_cs.Text, rnx_hell(0))
        ReDim conv_coords(1)
        If rnx_pos(0) <> 0 And rnx_pos(1) <> 0 Then
            ' Reached only after both horizontal values parsed to nonzero numbers, so in practice
            ' this mainly catches an empty height box.
            If E_cs.Text = "" Or N_cs.Text = "" Or H_cs.Text = "" Then
                MessageBox.Show("Invalid base station coordinates.", "Warning")
                Exit Sub
            End If
            conv_coords = Form1.coords_to_wgs(rnx_pos(0), rnx_pos(1), rnx_hell(0))
            ' coords_to_wgs signals bad input with -1 in its first element.
            If conv_coords(0) = -1 Then
                MessageBox.Show("Please check your base station coordinates and make sure they contain digits only.")
                Exit Sub
            End If
            ' Height is shown to centimetres, e.g. 45.125 rounds away from zero to 45.13.
            conv_coords(2) = Math.Round(conv_coords(2), 2, MidpointRounding.AwayFromZero)
            calculated_cs.Text = "Long: " + conv_coords(0).ToString() + "   Lat: " + conv_coords(1).ToString() + "   H: " + conv_coords(2).ToString() + " Ellipsoid"
        Else
            MessageBox.Show("Please check your base station coordinates and make sure they contain digits only.")
        End If
    End Sub

    ''' <summary>
    ''' RINEX mode enables the base panel, hides the network tabs, highlights this radio in orange
    ''' and greys the other two.
    ''' </summary>
    Private Sub rinex_radio_CheckedChanged(sender As Object, e As EventArgs) Handles rinex_radio.CheckedChanged
        base_panel.Enabled = rinex_radio.Checked
        dd.Checked = True
        If rinex_radio.Checked = True Then
            TabControl1.Visible = False
            rinex_radio.BackColor = Color.FromArgb(255, 108, 0)
            single_radio.BackColor = Color.Transparent
            network_radio.BackColor = Color.Transparent
            rinex_radio.ForeColor = Color.WhiteSmoke
            single_radio.ForeColor = Color.Gray
            network_radio.ForeColor = Color.Gray
        Else
            rinex_radio.BackColor = Color.Transparent
            rinex_radio.ForeColor = Color.Gray
        End If
    End Sub

    Private Sub single_radio_CheckedChanged(sender As Object, e As EventArgs) Handles single_radio.CheckedChanged
        base_panel.Visible = True
        ' Single-point mode needs no base station, so the base panel stays visible but disabled.
        base_panel.Enabled = If(single_radio.Checked = True, False, True)
        TabControl1.Visible = False
        ' Processing is allowed in single mode once an aircraft log exists and no run is shown as
        ' active. In the other modes a base log is also required.
        If Form1.AircraftLog.Text <> "" And single_radio.Checked = True And Not Form1.ProcessingPictureBox.Visible Then
            Form1.ProcessButton.Enabled = True
        Else
            Form1.ProcessButton.Enabled = False
        End If
        If Form1.AircraftLog.Text <> "" And single_radio.Checked = False Then
            If BaseLog.Text <> "" And Not Form1.ProcessingPictureBox.Visible Then
                Form1.ProcessButton.Enabled = True
            Else
                Form1.ProcessButton.Enabled = False
            End If
        End If
        If single_radio.Checked = True Then
            net_box.Visible = False
            single_radio.BackColor = Color.FromArgb(255, 108, 0)
            rinex_radio.BackColor = Color.Transparent
            network_radio.BackColor = Color.Transparent
            single_radio.ForeColor = Color.WhiteSmoke
            network_radio.ForeColor = Color.Gray
            rinex_radio.ForeColor = Color.Gray
        Else
            single_radio.BackColor = Color.Transparent
            single_radio.ForeColor = Color.Gray
        End If
    End Sub

    ''' <summary>
    ''' Decimal-degree view shows only the E/N boxes and hides the six DMS boxes. DMS_CheckedChanged
    ''' handles the reverse.
    ''' </summary>
    Private Sub dd_CheckedChanged(sender As Object, e As EventArgs) Handles dd.CheckedChanged
        If dd.Checked = True Then
            TextBox1.Visible = False
            TextBox2.Visible = False
            TextBox3.Visible = False
            TextBox4.Visible = False
            TextBox5.Visible = False
            TextBox6.Visible = False
            E_cs.Visible = True
            N_cs.Visible = True
        Else
            TextBox1.Visible = True
            TextBox2.Visible = True
            TextBox3.Visible = True
            TextBox4.Visible = True
            TextBox5.Visible = True
            TextBox6.Visible = True
            E_cs.Visible = False
            N_cs.Visible = False
        End If
    End Sub

    Private Sub DMS_CheckedChanged(sender As Object, e As EventArgs) Handles DMS.CheckedChanged
        If DMS.Checked = True Then
            TextBox1.Visible = True
            TextBox2.Visible = True
            TextBox3.Visible = True
            TextBox4.Visible = True
            TextBox5.Visible = True
            TextBox6.Visible = True
        Else
            TextBox1.Visible = False
            TextBox2.Visible = False
            TextBox3.Visible = False
            TextBox4.Visible = False
            TextBox5.Visible = False
            TextBox6.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The checks run in order and later ones override earlier ones. An active run always disables
    ''' processing, and single mode re-enables it only when no run is active. Only a complete
    ''' decimal entry also calls UpdateBaselineInfo.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Ok_btn.Click
        If single_radio.Checked = False And E_cs.Text <> "" And N_cs.Text <> "" And H_cs.Text <> "" And BaseLog.Text <> "" Then
            Form1.ProcessButton.Enabled = True
            UpdateBaselineInfo()
        Else
            Form1.ProcessButton.Enabled = False
            Form1.ImportBaseButton.IconToggled = False
        End If
        ' Lets a DMS entry enable processing, with TextBox1 and TextBox6 standing for the two
        ' horizontal parts.
        If single_radio.Checked = False And TextBox1.Text <> "" And TextBox6.Text <> "" And H_cs.Text <> "" And BaseLog.Text <> "" Then
            Form1.ProcessButton.Enabled = True
        End If
        If Form1.ProcessingPictureBox.Visible = True Then
            Form1.ProcessButton.Enabled = False
            Form1.ImportBaseButton.IconToggled = False
        End If
        If single_radio.Checked = True And Not Form1.ProcessingPictureBox.Visible Then
            Form1.ProcessButton.Enabled = True
        End If
        Close()
    End Sub

    Private Sub set_prjs_btn_Click(sender As Object, e As EventArgs) Handles set_prjs_btn.Click
        ' The flag is set before the modal dialog opens, so CS_form can tell that it was opened
        ' for the base station.
        Form1.base_cs = True
        datum = Nothing
        CS_form.ShowDialog()
    End Sub

    Private Sub base_info_Click(sender As Object, e As EventArgs) Handles base_info.Click
        MessageBox.Show("The rinex file should include minimum one second interval L1/L2 GPS/Glonass data. Optionally VRS or CORS rinex files can be automatically downloaded from the nearest station to your project area. For multiple rinex files copy them to a seperate folder without any other rinex files then hold the CTRL key to select multiple files.", "Info")
    End Sub

    ''' <summary>
    ''' Network mode shows the network tabs and resets the shared coordinate state to WGS84
    ''' ellipsoidal in decimal degrees before Form1 refreshes its labels.
    ''' </summary>
    Private Sub network_radio_CheckedChanged(sender As Object, e As EventArgs) Handles network_radio.CheckedChanged
        If network_radio.Checked = True Then
            TabControl1.Visible = True
            network_radio.BackColor = Color.FromArgb(255, 108, 0)
            single_radio.BackColor = Color.Transparent
            rinex_radio.BackColor = Color.Transparent
            network_radio.ForeColor = Color.WhiteSmoke
            single_radio.ForeColor = Color.Gray
            rinex_radio.ForeColor = Color.Gray
            CS_form.ResetCoordinateSystem()
            CS_form.datum_text.Text = "Ellipsoid"
            Form1.geoid_name = "Ellipsoid"
            Form1.Projection = "WGS84"
            dd.Checked = True
            Form1.update_labels()
        Else
            network_radio.BackColor = Color.Transparent
            network_radio.ForeColor = Color.Gray
        End If
    End Sub

    ''' <summary>
    ''' GET request that returns either an empty String array, when the body is exactly "[]", or the
    ''' first result's siteId, siteName, longitude, latitude and height as five strings in that
    ''' order.
    ''' </summary>
    Public Function getsite(url As String, ap As String, st As String) As Object
        Dim site As String() = New String() {}
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Headers.Add("X-SDC-Client", ap)
        request.Headers.Add("X-SDC-Auth", st)
        ' TCP keep-alive is set with a 1000 ms idle time and a 5000 ms probe interval; the whole
        ' request times out after 30000 ms.
        request.ServicePoint.SetTcpKeepAlive(True, 1000, 5000)
        request.ContentType = "application/json"
        request.Method = "GET"
        request.KeepAlive = True
        request.Timeout = 30000
        Dim siteId As Integer = 0
        Try
            Dim response As WebResponse = request.GetResponse()
            Using dataStream As Stream = response.GetResponseStream()
                Dim reader As New StreamReader(dataStream)
                Dim responseText As String = reader.ReadToEnd()
                reader.Close()
                response.Close()
                If responseText <> "[]" Then
                    Dim serializer As New JavaScriptSerializer()
                    Dim result As Object = serializer.Deserialize(Of Object)(responseText)
                    ' Only element 0 of the JSON array is read; any further stations in the
                    ' response are ignored.
                    siteId = CInt(result(0)("siteId"))
                    Dim siteName As Object = result(0)("siteName")
                    Dim longitude As Object = result(0)("longitude")
                    Dim latitude As Object = result(0)("latitude")
                    Dim height As Object = result(0)("height")
                    site = {siteId.ToString(), siteName.ToString(), longitude.ToString(), latitude.ToString(), height.ToString()}
                End If
                Return site
            End Using
        Catch ex As Exception
            ' Every failure, whether network, missing key or bad JSON, is rethrown as
            ' WellarelException with the original message appended.
            Throw New WellarelException(String.Format("Sorry, SmartNet reported the following error when locating SmartNet stations: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' GET request whose JSON body must be an object with a "files" array. Each element's "fileId"
    ''' is collected in array order, and an empty array gives an empty list.
    ''' </summary>
    Public Function getfileid(url As String, ap As String, st As String) As Object
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Headers.Add("X-SDC-Client", ap)
        request.Headers.Add("X-SDC-Auth", st)
        request.ServicePoint.SetTcpKeepAlive(True, 1000, 5000)
        request.ContentType = "application/json"
        request.Method = "GET"
        request.KeepAlive = True
        request.Timeout = 30000
        Dim fileIds As New ArrayList
        Dim responseText As String = String.Empty
        Try
            Using response As WebResponse = request.GetResponse()
                Using dataStream As Stream = response.GetResponseStream()
                    Dim reader As New StreamReader(dataStream)
                    responseText = reader.ReadToEnd()
                    reader.Close()
                    response.Close()
                    Dim serializer As New JavaScriptSerializer()
                    Dim files As Object = serializer.DeserializeObject(responseText)("files")
                    ' files comes back from the deserializer as an object array and is accessed
                    ' late-bound, so its length and indexing are resolved at run time.
                    For index = 0 To files.length - 1
                        Dim fileId As Object = files(index)("fileId")
                        fileIds.Add(fileId)
                    Next
                End Using
            End Using
        Catch ex As WebException
            Dim errorResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
            ' HTTP 403 is raised as WellarelException carrying just the server's status
            ' description.
            If errorResponse IsNot Nothing AndAlso errorResponse.StatusCode = HttpStatusCode.Forbidden Then
                Throw New WellarelException(errorResponse.StatusDescription)
            End If
            ' Any other web failure keeps the URL and the status code, or 0 when there was no
            ' response. responseText is still empty here because the body is read only on success.
            Throw New SmartNetException(ex.Message, ex, url, If(errorResponse IsNot Nothing, CInt(errorResponse.StatusCode), 0), responseText)
        End Try
        Return fileIds
    End Function

End Class
