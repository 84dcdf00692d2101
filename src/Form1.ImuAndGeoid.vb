' Georeferencing helpers for the main form: they project camera positions to a UTM zone, apply a
' lever-arm offset rotated by the camera's yaw, pitch and roll, and convert the result back to
' geographic coordinates. They also read local coordinate-system and XML projection definitions,
' and look up geoid heights either by nearest neighbour or by interpolating gridded geoid files.
' apply_imu reads and rewrites the shared coords_geo array and copies it to the coordinate-system
' and geotag forms. The geoid routines share the cached geoid_lines, fn1, geoid_0/geoid0 and
' counter fields between calls. load_settings fills the lever-arm and height fields (x_lev, y_lev,
' rh, gh) that apply_imu later uses, so settings must be loaded before offsets are applied.
Imports Rebex.Security.Cryptography
Imports System.Security.Cryptography
Imports NLog
Imports MathNet.Numerics.LinearAlgebra
Imports System.Xml.Serialization
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Security.Permissions
Imports Newtonsoft.Json
Imports System.Management
Imports System.Net.Http

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses in the class can attach to this process's
    ''' events.
    ''' </summary>
    Private WithEvents Plot_Process As Process

    ''' <summary>
    ''' Moves camera position id in coords_geo from the antenna to the lever-arm-corrected point,
    ''' working in UTM metres so the offset can be added linearly, then writes the rounded result
    ''' back and copies the array to the other forms.
    ''' </summary>
    Public Sub apply_imu(yaw As Double, pitch As Double, roll As Double, id As Integer) 'yaw, pitch and roll in degrees, id: index of the camera position
        'yaw (z rotation), pitch (y rotation), roll(x rotation) type as produced by pix4D

        'variable declarations
        Dim local_cs As Double() = New Double(1) {}
        Dim local_h As Double() = New Double(0) {}
        ' Sign multiplier applied to pitch and roll before building the rotation; 1 keeps the
        ' input angles as given.
        Dim ryr As Integer = 1

        'Transform phase from WGS84 to LOCAL_CS 
        'inputs: phase (location in wgs84 geographic coords)
        'Outputs: phase (location in LOCAL_CS projected coords)
        Dim coord_height0 As Double = rh

        ' coords_geo holds flat triples of longitude, latitude and height, so camera 2 starts at
        ' index 6 and uses indexes 6, 7 and 8.
        id *= 3

        'initalising geographic coordinates of camera phase
        Dim p_lng As Double = coords_geo(id)
        Dim p_lat As Double = coords_geo(id + 1)
        ' The rover height rh is added to the stored height before the offset is applied.
        Dim p_h As Double = coords_geo(id + 2) + rh

        Dim temp As String = ""
        ' The UTM definition needs the +south flag for negative latitudes; otherwise a single
        ' space keeps the string well formed.
        If p_lat < 0 Then
            temp = " +south "
        Else
            temp = " "
        End If

        'remove leverarms
        local_cs(0) = p_lng
        local_cs(1) = p_lat
        local_h(0) = p_h

        Dim cs_out As Double()
        Dim local_proj As String = get_utm_zone(p_lat, p_lng)
        ' The zone is chosen from the position itself, so each camera is projected in its own zone
        ' with GRS80 and a zero datum shift.
        Dim utm_projection As String = "+proj=utm +zone=" & local_proj & temp & "+ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"

        ' Only the horizontal components of the projected result are kept; the height stays in
        ' local_h.
        cs_out = to_projected(utm_projection, local_cs, local_h)
        local_cs(0) = cs_out(0)
        local_cs(1) = cs_out(1)


        'Remove leverarms
        Dim xx As Matrix(Of Double) = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{local_cs(0), local_cs(1), local_h(0)}})

        ' Angles are converted from degrees to radians with 3.1415/180 before the pitch and roll
        ' matrix is built.
        Dim omega As Object = rotmat(ryr * pitch * 3.1415 / 180, ryr * roll * 3.1415 / 180)
        ' The lever-arm row vector is built from the y and x lever values and the rover height,
        ' all negated, then multiplied on the right by the pitch/roll matrix.
        Dim arm_rotationx As Object = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{-y_lev, -x_lev, -coord_height0}}) * omega
        ' The tilted arm is then rotated about the vertical axis by the negated yaw, giving
        ' easting, northing and height offsets.
        Dim arm_rotationz As Object = arm_rotationx * rotmaty(-yaw * 3.1415 / 180)

        p_lat = local_cs(1) + arm_rotationz(0, 0)
        p_lng = local_cs(0) + arm_rotationz(0, 1)
        p_h += arm_rotationz.Item(0, 2)


        'From Local Coordinate system to wgs84
        local_cs(0) = p_lng
        local_cs(1) = p_lat
        cs_out = to_geographic(utm_projection, local_cs, local_h)
        p_lng = local_cs(0)
        p_lat = local_cs(1)


        ' Longitude and latitude are rounded to 8 decimals and height to 3, midpoints away from
        ' zero; for example 174.123456785 becomes 174.12345679.
        p_lng = Math.Round((p_lng), 8, MidpointRounding.AwayFromZero)
        p_lat = Math.Round((p_lat), 8, MidpointRounding.AwayFromZero)
        p_h = Math.Round((p_h), 3, MidpointRounding.AwayFromZero)

        ' Any failure while writing back or copying leaves the method silently, and the other
        ' forms then keep their previous copies.
        Try
            coords_geo(id) = p_lng
            coords_geo(id + 1) = p_lat
            coords_geo(id + 2) = p_h

            ' Clone gives each form its own array, so later changes to coords_geo do not reach
            ' them until apply_imu runs again.
            CS_form.geo_coords = coords_geo.Clone
            geotg_form.geo_coords = coords_geo.Clone
        Catch
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Returns the roll (x axis) rotation multiplied by the pitch (y axis) rotation; with row
    ''' vectors on the left, roll acts first, then pitch.
    ''' </summary>
    Function rotmat(pitch, roll)
        Dim rx As Matrix(Of Double) = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{1, 0, 0}, {0, Math.Cos(roll), -Math.Sin(roll)}, {0, Math.Sin(roll), Math.Cos(roll)}})
        Dim ry As Matrix(Of Double) = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{Math.Cos(pitch), 0, Math.Sin(pitch)}, {0, 1, 0}, {-Math.Sin(pitch), 0, Math.Cos(pitch)}})

        rotmat = rx * ry
    End Function

    ''' <summary>
    ''' Builds a rotation about the z axis (the vertical), used for yaw despite its name.
    ''' </summary>
    Function rotmaty(yaw)
        rotmaty = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{Math.Cos(yaw), -Math.Sin(yaw), 0}, {Math.Sin(yaw), Math.Cos(yaw), 0}, {0, 0, 1}})
    End Function

    Private Sub rinex_radio_CheckedChanged(sender As Object, e As EventArgs)
    End Sub



    ''' <summary>
    ''' Looks up local_projection first among Local_CS\*.dat files and then among the name/XML pairs
    ''' in custom_xml, setting Projection to "Local_CS" or "XML"; if neither matches, Projection and
    ''' the transform fields are left unchanged.
    ''' </summary>
    Sub check_local()

        'This will check the local directory and will find the local_projection object for transfortation if one exists
        Dim userDir As New IO.DirectoryInfo(Application.StartupPath & "\" & "Local_CS")
        ' The match compares the part of each file name before its first dot, so "Site.A.dat"
        ' would be compared as "Site".
        Dim matches As IO.FileInfo() = userDir.GetFiles("*.dat")
        Dim files_name As String() = matches.Select(Function(x) x.Name).ToArray

        Dim deliminator As String = ","

        For Each File In files_name
            If File.Substring(0, File.IndexOf(".")) = local_projection Then 'Check if projection exsists
                Dim projection_data As String() = IO.File.ReadAllLines(Application.StartupPath & "\" & "Local_CS" & "\" & File)
                'Find the deliminator first
                If projection_data(0).Contains("Feet") Then
                    is_feet = True
                Else
                    is_feet = False
                End If
                If projection_data(0).Contains(",") Then
                    deliminator = ","
                Else : deliminator = " "
                End If
                Dim line1 As String() = projection_data(1).Split(CChar(deliminator))
                lcs_proj = projection_data(5)
                ' The shifts are read only when the line has more than eight fields; otherwise
                ' xshift and yshift keep their earlier values.
                If line1.Count > 8 Then
                    xshift = line1(7)
                    yshift = line1(8)
                End If
                ' String fields are converted implicitly to Double, so parsing follows the current
                ' culture and a bad value throws here.
                X_L_G = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{line1(0)}, {line1(1)}, {line1(2)}, {line1(3)}, {line1(4)}, {line1(5)}})
                Dim line2 As String() = projection_data(2).Split(CChar(deliminator))
                X_G_L = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{line2(0)}, {line2(1)}, {line2(2)}, {line2(3)}, {line2(4)}, {line2(5)}})
                Dim line3 As String() = projection_data(3).Split(CChar(deliminator))
                Z_L_G = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{line3(0)}, {line3(1)}, {line3(2)}})
                Dim line4 As String() = projection_data(4).Split(CChar(deliminator))
                Z_G_L = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{line4(0)}, {line4(1)}, {line4(2)}})

                Custom_CS = True
                Projection = "Local_CS"
                Exit Sub
            End If
        Next
        ' custom_xml alternates name and XML text, so stepping by 2 visits only the names.
        For i = 0 To custom_xml.Count - 1 Step 2 'Names sit on even indexes 'Examines xml list
            If custom_xml(i) = local_projection Then
                Projection = "XML"
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the XML stored right after the entry whose name equals local_projection, or an empty
    ''' string when there is no such entry.
    ''' </summary>
    Function get_xml() 'Gets xml from arraylist custom_xml when called by index
        For i = 0 To custom_xml.Count - 1 Step 2
            If custom_xml(i) = local_projection Then
                Return custom_xml(i + 1) 'XML located directly after name
            End If
        Next

        Return "" 'If local_projection isn't in the list

    End Function

    ''' <summary>
    ''' Copies the selected camera model and the datum name into the display labels; it needs a
    ''' camera to be selected, since SelectedItem is dereferenced directly.
    ''' </summary>
    Sub update_labels()
        model_label.Text = Camera_form.cameratype.SelectedItem.ToString
        geotg_form.geotag_label.Text = "Coordinate System: " & Base_station_frm.coords_label.Text & "   Height Reference: " & dat_name
        geotg_form.geotag_lbl2.Text = "Height Reference: " & dat_name
    End Sub

    ''' <summary>
    ''' Returns a geoid height found by nearest-neighbour search over geoid_lines, but recomputes it
    ''' only on some calls and otherwise returns the cached geoid_0.
    ''' </summary>
    Public Function get_geoid_ht(n As Double, e As Double) As Double 'Calulates the nearest geoid height to be subtracted from geoid height. If only one future this will be redunant

        Dim temp As Double
        Dim min_geoh As Integer = 0
        Dim greater_res2 As Boolean = False

        ' The test uses the count before it is incremented, so the first call (count 0) recomputes
        ' and so do calls 110, 220 and so on; calls 1 to 109 reuse the cached value.
        If geo_cnt Mod 110 = 0 Then
            greater_res2 = True
        Else : greater_res2 = False
        End If

        Dim h As Double() = New Double(0) {}
        ' The counter increases on every call, including cached ones and ones that later fail.
        geo_cnt += 1
        Dim xy_mes As String()

        Dim geoid_xy As Double() = New Double(1) {}
        Dim el As New ArrayList
        Dim local_cs As Double() = New Double(2) {}
        Dim geo_temp As Double() = New Double(1) {}
        Dim temp_dist As Double
        Dim geoidht As Double = 0

        geo_temp(0) = e : geo_temp(1) = n
        Try
            If greater_res2 Then
                'convert geog_temp to wgs84 utmx utmy
                Dim local_proj As String = "+proj=utm +zone=59 +south +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
                ' A fixed southern UTM projection string is used here for both the query point and
                ' every geoid node, so distances are compared in that one projected plane; the
                ' height passed is a placeholder.
                h(0) = 100

                local_cs = to_projected(local_proj, geo_temp, h)
                geo_temp(0) = local_cs(0)
                geo_temp(1) = local_cs(1)

                ' Linear scan for the closest node: each line with at least three space-separated
                ' fields is projected and its distance compared with the running minimum.
                For i = 0 To geoid_lines.Length - 1
                    'for each line in document, check distance
                    xy_mes = geoid_lines(i).Split(" ")
                    ' Lines with two or fewer fields are skipped and cannot become the minimum.
                    If xy_mes.Count > 2 Then
                        Double.TryParse(xy_mes(0), geoid_xy(0))
                        Double.TryParse(xy_mes(1), geoid_xy(1))

                        'convert to lclocal cs format
                        local_cs = to_projected(local_proj, geoid_xy, h) 'convert to lcl cs
                        geoid_xy(0) = local_cs(0)
                        geoid_xy(1) = local_cs(1)

                        temp_dist = Dist_NoSquare(geo_temp, geoid_xy) 'Compare each line to emp_ comparision 

                        ' The first line seeds the running minimum, so the search starts from its
                        ' distance instead of zero.
                        If i = 0 Then
                            temp = Dist_NoSquare(geo_temp, geoid_xy)
                        End If
                        If temp > temp_dist Then 'If distance is less than current min
                            temp = temp_dist 'Make the stiored min the new mdistance
                            min_geoh = i 'Also storing point as line number
                        End If
                        ' The scan stops at the first node closer than 600 projected units, even
                        ' if a later node is closer still.
                        If temp_dist < 600 Then 'Stops the algorithm without comparing the remaining values
                            Exit For
                        End If

                    End If
                Next
                ' The third field of the chosen line is the geoid height; if it fails to parse,
                ' TryParse leaves 0.
                xy_mes = geoid_lines(min_geoh).Split(" ")

                Double.TryParse(xy_mes(2), geoidht)
                ' NaN or zero are both reported as 0 and also cached as 0.
                If Double.IsNaN(geoidht) Or geoidht = 0 Then geoidht = 0

                geoid_0 = geoidht
                Return geoid_0
            Else

                ' On cached calls only the grid is refreshed and the last computed height is
                ' returned unchanged.
                geotg_form.DataGridView2.Update() 'updates labels for every other point along the trajectory and returns same (largest) geoid

                Return geoid_0
            End If
        Catch
            ' Any failure, such as a projection error or a short line, returns the last cached
            ' height.
            Return geoid_0
        End Try

    End Function

    ''' <summary>
    ''' Plain Euclidean distance in the x/y plane, square root included; for (0,0) and (3,4) it
    ''' returns 5.
    ''' </summary>
    Function Dist_NoSquare(ixy As Double(), xy As Double()) As Double 'Work out the distance between two points

        Dim dx As Double = ixy(0) - xy(0)
        Dim dy As Double = ixy(1) - xy(1)
        Dist_NoSquare = Math.Sqrt(Math.Pow(dx, 2) + Math.Pow(dy, 2))


    End Function

    ''' <summary>
    ''' Loads a .psf settings file chosen by the user and pushes its values into the
    ''' coordinate-system, camera and base-station forms in the order they would be entered by hand.
    ''' </summary>
    Sub load_settings()
        'Reads the settings saved to file and feeds them back into each of the forms controls. Each settings is loaded in the order it would be manually entered.

        OpenFileDialog4.FileName = ""
        OpenFileDialog4.Filter = "PPK Setting File (*.psf)|*.psf" 'OpemFileDialog4 is the tool used here.
        Dim result = OpenFileDialog4.ShowDialog() 'Opens the dialog box

        ' If the dialog is cancelled, only the base-coordinate entry page is switched on.
        If result = DialogResult.OK Then 'The file has been selected
            Dim file As String = OpenFileDialog4.FileName
            Dim settings_file As String() = IO.File.ReadAllLines(file)

            KeyPreview = True

            Try
                If settings_file(2).Split(","c)(0) <> "Camera" Then
                    MessageBox.Show("Old setting files are not supported, please create a new setting file and try again.")
                    Base_station_frm.load_st_box.Checked = False
                    Exit Sub
                End If

                Dim setting_part() As String = settings_file(0).Split(","c) 'Splits the first line of setting file into components. This sets up for the CS load
                Base_station_frm.enter_base_coords_chk.Checked = True 'Automatics the BaseStation settings
                ' For geographic systems the base labels switch to latitude and longitude; for
                ' projected ones they switch to northing and easting.
                If setting_part(1).Contains("WGSGG") Then 'Sets up the Coordinate system Oject in the WGSGG
                    CS_form.ResetCoordinateSystem()
                    Custom_CS = False

                    Base_station_frm.Label11.Text = "Latitude"
                    Base_station_frm.Label10.Text = "Longitude"
                End If

                If setting_part(1).Contains("Projected") Then
                    CS_form.projected_radio.Checked = True
                    CS_form.selected_global_proiection.Text = setting_part(2)
                    Custom_CS = True

                    Base_station_frm.Label11.Text = "Northing"
                    Base_station_frm.Label10.Text = "Easting"
                End If
                If setting_part(1).Contains("EPSG") Then
                    CS_form.epsg_radio.Checked = True
                    CS_form.epsg_text.Text = setting_part(2)
                End If
                If setting_part(1).Contains("Proj4") Then
                    CS_form.Proj4_radio.Checked = True
                    CS_form.proj4_string_txt.Text = setting_part(2)
                End If
                If setting_part(1).Contains("Local") Then
                    CS_form.local_radio.Checked = True
                    CS_form.local_cslist.SelectedItem = setting_part(2)
                End If

                Dim hts() As String = settings_file(1).Split(","c)

                CS_form.datum_text.Text = hts(1)
                dat_name = hts(1)
                geoid_name = hts(1)

                Dim model_data() As String = settings_file(2).Split(","c)
                Dim basestation_data() As String = settings_file(3).Split(","c)

                Camera_form.cameratype.SelectedItem = model_data(1)

                ' Values are saved with "." decimals; on cultures with another separator they are
                ' rewritten so that the text boxes and TryParse read them correctly, e.g. "1.25"
                ' becomes "1,25".
                If decimal_char <> "." Then
                    model_data(2) = model_data(2).Replace(".", decimal_char)
                    model_data(3) = model_data(3).Replace(".", decimal_char)
                    model_data(4) = model_data(4).Replace(".", decimal_char)
                    model_data(5) = model_data(5).Replace(".", decimal_char)

                    basestation_data(1) = basestation_data(1).Replace(".", decimal_char)
                    basestation_data(2) = basestation_data(2).Replace(".", decimal_char)
                    basestation_data(3) = basestation_data(3).Replace(".", decimal_char)
                    basestation_data(4) = basestation_data(4).Replace(".", decimal_char)
                    ' Field 5 of the base-station line is optional, so a missing value is ignored
                    ' here; the later read of it still fails into the outer handler.
                    Try
                        basestation_data(5) = basestation_data(5).Replace(".", decimal_char)
                    Catch ex As Exception

                    End Try

                End If
                Camera_form.RoverHeight.Text = model_data(2)
                Camera_form.groundheight.Text = model_data(3)
                Camera_form.lever_x.Text = model_data(4)
                Camera_form.lever_y.Text = model_data(5)

                Base_station_frm.BaseHeight.Text = basestation_data(4)
                Base_station_frm.N_cs.Text = basestation_data(1)
                Base_station_frm.E_cs.Text = basestation_data(2)
                Base_station_frm.H_cs.Text = basestation_data(3)
                Base_station_frm.dd.Checked = True
                ' These parsed fields feed apply_imu; a value that does not parse leaves the field
                ' at 0.
                Double.TryParse(model_data(4), x_lev)
                Double.TryParse(model_data(5), y_lev)
                Double.TryParse(model_data(2), rh)
                Double.TryParse(model_data(3), gh)

                Base_station_frm.apc_text.Text = basestation_data(5)

                ' Recomputes the baseline display once all base-station fields are filled.
                Base_station_frm.UpdateBaselineInfo()

            Catch ex As Exception
                MessageBox.Show("The setting file could not be loaded completely: " & ex.Message)
                Exit Sub
            End Try

        Else : Base_station_frm.enter_base_coords_chk.Checked = True 'Displays the coordinate entry page on the opening screen
        End If

    End Sub

    ''' <summary>
    ''' Interpolates the geoid height for the given lat/lng from the loaded geoid grid files.
    ''' Samples up to six grid nodes around the position and keeps those within two grid steps
    ''' that hold data. The geoid height is obtained via bilinear interpolation when the four
    ''' corners are available, otherwise via inverse distance weighting of the available samples.
    ''' </summary>
    ''' <param name="lat">The latitude in decimal degrees</param>
    ''' <param name="lng">The longitude in decimal degrees</param>
    ''' <returns>Interpolated geoid height, 0 when lat or lng is 0, or the geoid no-data value (-10000 if none) when fewer than three samples are found.</returns>
    Public Function interpolate_geoid(lat As Double, lng As Double)
        ' A zero latitude or longitude is treated as no position and returns 0 without reading any
        ' file.
        If lat = 0 Or lng = 0 Then Return 0
        Dim linesToSample As New List(Of Integer)
        Dim geoidValues As New ArrayList
        ' The grid description (resolution, extents, row count, no-data value) comes from the
        ' geoid named by geoid_name, which load_settings sets.
        Dim geoidInfo As GeoidInfo = Geoids.FindGeoid(geoid_name)
        ' Decimal places of the resolution set the truncation used in the proximity test; for a
        ' resolution of 0.25 this gives 2, so differences are truncated to hundredths.
        Dim decimals = GetSignificantDecimalPlaces(geoidInfo.Res)

        Dim nodeInd1 As Integer
        ' Upper bound on the global line index; candidates at or beyond it are dropped before any
        ' file is read.
        Dim longestFileLines = Math.Floor(Math.Abs(geoidInfo.WestMostLongitude - geoidInfo.EastMostLongitude) / geoidInfo.Res * geoidInfo.Rows) + geoidInfo.Rows
        ' The grid is stored column by column: each longitude column holds Rows lines, so the
        ' column index times Rows gives the first line of that column.
        nodeInd1 = CInt(Math.Abs(geoidInfo.WestMostLongitude - lng) / geoidInfo.Res) * geoidInfo.Rows ' X

        Dim nodeInd2 = nodeInd1 - geoidInfo.Rows
        Dim nodeInd3 = nodeInd1 + geoidInfo.Rows
        ' Row offset counted southwards from the northern edge, rounded up; the six candidates are
        ' this row and the one above it in the column and its two neighbours.
        Dim nodeInd4 As Decimal = CDec(Math.Ceiling(Math.Abs(geoidInfo.NorthMostLatitude - lat) / geoidInfo.Res)) 'Y

        ' Each candidate is kept only when it falls inside the file range; near the grid edges
        ' fewer than six remain.
        If nodeInd1 + nodeInd4 >= 0 AndAlso CDbl(nodeInd1 + nodeInd4) < longestFileLines Then linesToSample.Add(CInt(nodeInd1 + nodeInd4))
        If nodeInd2 + nodeInd4 >= 0 AndAlso CDbl(nodeInd2 + nodeInd4) < longestFileLines Then linesToSample.Add(CInt(nodeInd2 + nodeInd4))
        If nodeInd3 + nodeInd4 >= 0 AndAlso CDbl(nodeInd3 + nodeInd4) < longestFileLines Then linesToSample.Add(CInt(nodeInd3 + nodeInd4))
        If nodeInd1 + nodeInd4 - 1 >= 0 AndAlso CDbl(nodeInd1 + nodeInd4 - 1) < longestFileLines Then linesToSample.Add(CInt(nodeInd1 + nodeInd4 - 1))
        If nodeInd2 + nodeInd4 - 1 >= 0 AndAlso CDbl(nodeInd2 + nodeInd4 - 1) < longestFileLines Then linesToSample.Add(CInt(nodeInd2 + nodeInd4 - 1))
        If nodeInd3 + nodeInd4 - 1 >= 0 AndAlso CDbl(nodeInd3 + nodeInd4 - 1) < longestFileLines Then linesToSample.Add(CInt(nodeInd3 + nodeInd4 - 1))

        Dim temp As Double
        ' Scale factor for truncating coordinate differences to the resolution's decimal places,
        ' e.g. 100 for two decimals.
        temp = Math.Pow(10, decimals)

        Const eastLimit As Double = 200000
        Dim overflow As Double
        Dim temp2 As String()
        Dim testFile As String
        Dim fileLine As Double

        For Each lineInd In linesToSample
            'File array (200,000 cut off per file) - 1 
            'Deduce file name from ind array - only read file if different from last. 
            'Find relevant line
            overflow = Int((lineInd / eastLimit)) + 1

            testFile = "Geoids\" & geoid_name & "\" & geoid_name & "_" & overflow.ToString & ".dat"

            ' A file is read only when its name is not already within fn1, so consecutive samples
            ' from the same file reuse geoid_lines.
            If Not fn1.Contains(testFile) Then
                geoid_lines = IO.File.ReadAllLines(testFile)
            End If
            fn1 = testFile

            ' Converts the global index to a 0-based line within the selected file.
            fileLine = lineInd - ((overflow - 1) * 200000)
            temp2 = geoid_lines(fileLine).Split(",")

            ' Coordinates in the files use "." decimals, so they are parsed with the invariant
            ' culture; differences are truncated rather than rounded.
            Dim longitude As Decimal = CDec(Math.Truncate(Math.Abs(lng - Double.Parse(temp2(0), System.Globalization.CultureInfo.InvariantCulture)) * temp)) / CDec(temp)
            Dim latitude As Decimal = CDec(Math.Truncate(Math.Abs(lat - Double.Parse(temp2(1), System.Globalization.CultureInfo.InvariantCulture)) * temp)) / CDec(temp)

            ' A node is kept only if it lies within two grid steps in both axes and its value is
            ' not the grid's no-data marker.
            If longitude <= geoidInfo.Res * 2 AndAlso latitude <= geoidInfo.Res * 2 AndAlso
                         Not IsUnknownValue(geoidInfo, geoid_lines(fileLine).Split(",")(2)) Then
                geoidValues.Add(geoid_lines(fileLine))
            End If
        Next

        Dim groundHeight As Double

        ' Parse the sampled lines into usable data points
        Dim dataPoints As New List(Of Double())
        Dim formatProvider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        For Each line As String In geoidValues
            Dim fields As String() = line.Split(","c)
            If fields.Length >= 3 Then
                Dim lngVal As Double
                Dim latVal As Double
                Dim geoidVal As Double
                If Double.TryParse(fields(0), System.Globalization.NumberStyles.Float, formatProvider, lngVal) AndAlso
                   Double.TryParse(fields(1), System.Globalization.NumberStyles.Float, formatProvider, latVal) AndAlso
                   Double.TryParse(fields(2), System.Globalization.NumberStyles.Float, formatProvider, geoidVal) Then
                    dataPoints.Add(New Double() {lngVal, latVal, geoidVal})
                End If
            End If
        Next

        ' With fewer than three usable nodes the grid's no-data value is returned, or -10000 when
        ' the grid defines none.
        If dataPoints.Count < 3 Then
            Return IIf(geoidInfo.NoDataValue.HasValue, geoidInfo.NoDataValue, -10000)
        End If

        ' Bilinear interpolation is tried first; when any corner of the bracketing cell is
        ' missing, inverse-distance weighting of the same nodes is used instead.
        If Not TryBilinearGeoid(lng, lat, dataPoints, geoidInfo.Res, groundHeight) Then
            groundHeight = InverseDistanceGeoid(lng, lat, dataPoints)
        End If

        ' Counts successful interpolations and caches the last height for other callers.
        geoidCount += 1
        geoid0 = groundHeight

        Return groundHeight
    End Function

    ''' <summary>
    ''' Counts digits after the current culture's decimal separator, after trailing zeros are
    ''' trimmed; for 0.250 the text "0.25" gives 4 - 1 - 1 = 2.
    ''' </summary>
    Private Function GetSignificantDecimalPlaces(number As Decimal, Optional trimTrailingZeros As Boolean = True) As Integer
        Dim numberString = Convert.ToString(number)
        If trimTrailingZeros Then numberString = numberString.TrimEnd("0")

        Return numberString.Length - 1 - numberString.IndexOf(Application.CurrentCulture.NumberFormat.NumberDecimalSeparator)
    End Function

    ''' <summary>
    ''' Finds the nearest node coordinates on each side of the query point, fetches the four corner
    ''' values and blends them; returns False without setting result if a side or corner is missing.
    ''' </summary>
    Private Function TryBilinearGeoid(qlng As Double, qlat As Double,
                                      nodes As List(Of Double()),
                                      res As Double, ByRef result As Double) As Boolean
        ' Corner lookup tolerance is a quarter of the grid step, so nearby nodes with small
        ' coordinate noise still match.
        Dim tol As Double = res * 0.25
        Dim west = Double.MinValue, east = Double.MaxValue
        Dim south = Double.MinValue, north = Double.MaxValue

        ' West and south take the largest coordinates not above the query, east and north the
        ' smallest not below it, so a query exactly on a node uses that node for both sides.
        For Each n In nodes
            If n(0) <= qlng AndAlso n(0) > west Then west = n(0)
            If n(0) >= qlng AndAlso n(0) < east Then east = n(0)
            If n(1) <= qlat AndAlso n(1) > south Then south = n(1)
            If n(1) >= qlat AndAlso n(1) < north Then north = n(1)
        Next

        ' A query outside the nodes' extent on any side leaves a sentinel in place and gives up.
        If west = Double.MinValue OrElse east = Double.MaxValue OrElse
           south = Double.MinValue OrElse north = Double.MaxValue Then Return False

        Dim v00, v10, v01, v11 As Double

        ' The bracketing coordinates may come from different nodes, so each corner must be matched
        ' to an actual node.
        If Not TryNodeAt(nodes, west, south, tol, v00) Then Return False
        If Not TryNodeAt(nodes, east, south, tol, v10) Then Return False
        If Not TryNodeAt(nodes, west, north, tol, v01) Then Return False
        If Not TryNodeAt(nodes, east, north, tol, v11) Then Return False

        ' Fractions run from 0 at the west/south edge to 1 at the east/north edge; with west 170,
        ' east 170.5 and query 170.125, tx is 0.25. A zero-width side gives 0, so the west or
        ' south value is used.
        Dim tx = If(east > west, (qlng - west) / (east - west), 0.0)
        Dim ty = If(north > south, (qlat - south) / (north - south), 0.0)

        ' Standard bilinear blend: each corner is weighted by the area opposite it, and the four
        ' weights sum to 1.
        result = v00 * (1 - tx) * (1 - ty) +
                 v10 * tx * (1 - ty) +
                 v01 * (1 - tx) * ty +
                 v11 * tx * ty

        Return True
    End Function

    ''' <summary>
    ''' Returns the value of the first node within tol of (x, y) on both axes, in list order.
    ''' </summary>
    Private Function TryNodeAt(nodes As List(Of Double()), x As Double, y As Double,
                               tol As Double, ByRef und As Double) As Boolean
        For Each n In nodes
            If Math.Abs(n(0) - x) <= tol AndAlso Math.Abs(n(1) - y) <= tol Then
                und = n(2) : Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Weights each node by 1 over its squared distance; a node within unit distance is returned
    ''' directly to avoid a near-infinite weight.
    ''' </summary>
    Private Function InverseDistanceGeoid(qlng As Double, qlat As Double,
                                          nodes As List(Of Double())) As Double
        ' Longitude differences are scaled by the cosine of the latitude so both axes use
        ' comparable distances.
        Dim cosLat = Math.Cos(qlat * Math.PI / 180.0)
        Dim sw = 0.0, wu = 0.0
        For Each n In nodes
            Dim dx = (n(0) - qlng) * 111196.0 * cosLat, dy = (n(1) - qlat) * 111196.0
            Dim dsq = dx * dx + dy * dy
            ' Unit distance in the scaled plane, so a node almost on top of the query wins
            ' outright.
            If dsq < 1.0 Then Return n(2)
            Dim w = 1.0 / dsq : sw += w : wu += w * n(2)
        Next
        ' Weighted mean of the node values; the caller passes at least three nodes, so the sum of
        ' weights is never zero.
        Return wu / sw
    End Function

    Private Sub ActivationLabel_Click(sender As Object, e As EventArgs) Handles ActivationLabel.Click
        'In trial mode the activation screen is opened, otherwise the user is asked to confirm deactivation
        If trial Then
            ' In trial mode, after a successful activation the licence details are fetched and
            ' applied; if none come back, the display is left as it is.
            Activation.ShowDialog()
            If Activation.WasActivationSuccessful = True Then
                Dim service As LicenceService = New LicenceService()
                Dim d = service.GetLicenceInfo()
                If d IsNot Nothing Then
                    SetLicenceInfo(d, -1)
                End If
            End If
        Else
            ' Outside trial mode the deactivation dialog decides the outcome: only an Abort result
            ' closes the application.
            Dim result As DialogResult = ConfirmDeactivation.ShowDialog()
            If result = DialogResult.Abort Then
                Application.Exit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the grid defines a no-data value and the text parses to that exact
    ''' number; parsing here uses the current culture.
    ''' </summary>
    Private Function IsUnknownValue(geoidInfo As GeoidInfo, value As String) As Boolean
        If Not geoidInfo.NoDataValue.HasValue Then Return False
        Dim number = 0.0

        If Double.TryParse(value, number) Then
            Return number = geoidInfo.NoDataValue
        Else
            ' Is not a number
            Return False
        End If
    End Function

    ''' <summary>
    ''' Opens the help page with the system's default handler for the address.
    ''' </summary>
    Private Sub TroubleshootResultsLinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles TroubleshootResultsLinkLabel.LinkClicked
        Process.Start("https://support.example/help/")
    End Sub
End Class
