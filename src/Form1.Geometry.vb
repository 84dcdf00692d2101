' Geodetic helpers and the photo-import step for the main form. Coordinates are converted to ECEF
' or to a UTM zone picked from longitude, and planar distances between photo positions are
' measured there. HTTP helpers send a byte body and return the response text. dji reads each
' photo's attitude and capture time with exiftool, fills geotg_form's grids, and then calls
' apply_lever, which copies values from DataGridView1 and opens the geotag dialog modally.
' coords_geo is a flat list of lon, lat, alt triples, indexed as photo number × 3, shared by
' get_gps_distance, reproject_grid and apply_imu_marks.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Globalization
Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports NLog
Imports System.Math
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Net.Sockets
Imports System.Linq
Imports PhotoPPK.geotg_form
Imports System.ComponentModel
Imports MathNet.Numerics.LinearAlgebra
Imports System.Web.Script.Serialization
Imports RestSharp
Imports RestSharp.Extensions
Imports System.Threading.Thread
Imports PhotoPPK.Form1
Imports System.Text.RegularExpressions.Regex
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PhotoPPK.keys_form
Imports System.Runtime.Serialization.Json
Imports Hashids.net
Imports Rebex.IO.Compression


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Converts a geodetic point to earth-centred X, Y, Z in metres on the ellipsoid given by
    ''' semi-major axis a and flattening f. lon and lat go straight into Math.Sin and Math.Cos, so
    ''' they must be in radians, not degrees. The result is an ArrayList of three Doubles.
    ''' </summary>
    Function to_ecef(lon As Double, lat As Double, alt As Double, Optional a As Double = 6378137, Optional f As Double = 0.0033528106647474805) As ArrayList
        Dim h As New ArrayList
        Dim b As Double
        b = a ^ 2
        Dim e As Double
        ' e here is the squared first eccentricity, 2f − f², not the eccentricity itself; the
        ' formulas below use it that way.
        e = 2 * f - f ^ 2
        Dim N As Double
        ' N is the prime-vertical radius of curvature at this latitude. It equals a at the
        ' equator, where Sin(lat) is 0, and grows toward the poles.
        N = a / Sqrt(1 - e * Sin(lat) ^ 2)
        Dim X As Double
        X = (N + alt) * Cos(lat) * Cos(lon)
        Dim Y As Double
        Y = (N + alt) * Cos(lat) * Sin(lon)
        Dim Z As Double
        ' Z scales N by (1 − e) because the ellipsoid is flattened along the polar axis.
        Z = ((1 - e) * N + alt) * Sin(lat)
        h.Add(X)
        h.Add(Y)
        h.Add(Z)
        Return h
    End Function

    ''' <summary>
    ''' Writes the whole byte array as the request body and returns the response text. Any
    ''' WebException from GetResponse ends in an empty string, so callers cannot tell a failed call
    ''' from an empty reply. Errors from Create or GetRequestStream happen before the Try and reach
    ''' the caller.
    ''' </summary>
    Private Function SendRequest(
         ByVal uri As Uri,
         ByVal jsonDataBytes As Byte(),
         ByVal contentType As String,
         ByVal method As String) As String

        Dim response As String
        Dim request As WebRequest = WebRequest.Create(uri)
        request.ContentType = contentType
        request.Method = method
        request.ContentLength = jsonDataBytes.Length
        Dim requestStream = request.GetRequestStream()
        requestStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
        requestStream.Close()
        Try
            Using responseStream = request.GetResponse().GetResponseStream()
                Dim reader As New StreamReader(responseStream)
                response = reader.ReadToEnd()
                reader.Close()
                responseStream.Close()
                Return response
            End Using
        Catch e As WebException
            ' The error body is only opened when the server sent one, and the function still
            ' returns an empty string.
            If e.Response IsNot Nothing AndAlso e.Response.ContentLength <> 0 Then
                Using errorResponse = e.Response.GetResponseStream()
                    Using reader = New StreamReader(errorResponse)
                    End Using
                End Using
            End If
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Same request flow as SendRequest, plus the auth value in an X-Authentication header. There
    ''' is no Try here, so a WebException from a non-success status goes to the caller.
    ''' </summary>
    Private Function post(
         ByVal uri As Uri,
         ByVal jsonDataBytes As Byte(),
         ByVal contentType As String,
         ByVal method As String, auth As String) As String

        Dim responseStream As IO.Stream
        Dim request As WebRequest = WebRequest.Create(uri)
        request.ContentType = contentType
        request.Method = method
        request.Headers.Add("X-Authentication", auth)
        request.ContentLength = jsonDataBytes.Length
        Dim requestStream = request.GetRequestStream()
        requestStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
        requestStream.Close()
        responseStream = request.GetResponse().GetResponseStream()


        Dim reader As New StreamReader(responseStream)
        Dim response = reader.ReadToEnd()
        reader.Close()
        responseStream.Close()
        Return response
    End Function

    ''' <summary>
    ''' lat is not used, so the zone depends only on longitude. Example: lng 151.2 becomes 331.2,
    ''' and Int(331.2 / 6) + 1 gives zone 56.
    ''' </summary>
    Function get_utm_zone(ByVal lat As Double, ByVal lng As Double) As String
        lng = 180 + lng 'Normalise lontitude domain to [0 360].
        Dim zone_at_lng = Int(lng / 6) + 1
        Return zone_at_lng.ToString

    End Function

    ''' <summary>
    ''' A rough latitude/longitude box test with strict bounds, so a point exactly on an edge, such
    ''' as lng = 105, counts as outside.
    ''' </summary>
    Function is_aus(ByVal lat As Double, ByVal lng As Double) As Boolean
        Dim res = (lng > 105 AndAlso lng < 163 AndAlso lat < -9 AndAlso lat > -44)
        Return res
    End Function

    ''' <summary>
    ''' Takes strings shaped like "lat,lon", possibly quoted, and returns the planar distance in
    ''' metres from each entry to the next. idx stops advancing at Count − 2, so the last entry is
    ''' paired with itself and adds a 0. For example, 4 entries give pairs 0-1, 1-2, 2-3, 3-3. With
    ''' one entry pos(1) does not exist, the catch runs and the Integer 0 is returned instead of a
    ''' list.
    ''' </summary>
    Private Function get_img_distance(pos As ArrayList)
        Dim distances As New ArrayList
        Dim p1 As Object
        Dim p2 As Object
        Dim south As String = ""
        Dim points(1) As Double
        Dim elev(0) As Double
        Dim tran As Object
        Dim epochs As New ArrayList
        Dim idx As Integer = 1
        Dim distance As Double
        epochs.Add(0)
        Try
            For i As Integer = 0 To pos.Count - 1

                p1 = pos(i).replace("'", "").split(",")
                p2 = pos(idx).replace("'", "").split(",")

                Dim x1 As Double
                Dim y1 As Double
                Dim x2 As Double
                Dim y2 As Double
                ' Entries whose first field is empty are skipped without adding a distance, so the
                ' list can be shorter than pos.
                If p1(0) <> "" Then
                    ' Double.TryParse without a culture uses the current culture, so the dot is
                    ' swapped for decimal_char first. A field that still fails to parse leaves its
                    ' variable at 0.
                    If decimal_char <> "." Then
                        p1(0) = p1(0).replace(".", decimal_char)
                        p1(1) = p1(1).replace(".", decimal_char)
                        p2(0) = p2(0).replace(".", decimal_char)
                        p2(1) = p2(1).replace(".", decimal_char)
                    End If
                    Double.TryParse(p1(0), y1)
                    Double.TryParse(p1(1), x1)
                    Double.TryParse(p2(0), y2)
                    Double.TryParse(p2(1), x2)

                    ' An out-of-range latitude stops the whole run and returns epochs, which holds
                    ' only the single 0 added above.
                    If Not (y1 <= 90 And y1 >= -90) Then
                        Return epochs
                    End If

                    If y1 < 0 Then
                        south = " +south "
                    Else
                        south = " "
                    End If


                    ' Zone and hemisphere come from the first point only, and both points are
                    ' projected with the same proj4 string. This keeps each pair in one metric
                    ' frame even when the second point lies past a zone edge.
                    Dim ZONE_AT_LNG = get_utm_zone(y1, x1)

                    Dim proj4 As String
                    proj4 = "+proj=utm +zone=" + ZONE_AT_LNG + south + "+ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
                    points(0) = x1
                    points(1) = y1
                    elev(0) = 100
                    tran = to_projected(proj4, points, elev)
                    x1 = tran(0)
                    y1 = tran(1)


                    points(0) = x2
                    points(1) = y2


                    tran = to_projected(proj4, points, elev)
                    x2 = tran(0)
                    y2 = tran(1)


                    ' Plain Euclidean distance in UTM metres. The fixed elevation of 100 does not
                    ' affect it, because only easting and northing are compared.
                    distance = Sqrt((x2 - x1) * (x2 - x1) + (y2 - y1) * (y2 - y1))
                    distances.Add(distance)
                End If
                If i < pos.Count - 2 Then
                    idx += 1
                End If
            Next
            Dim writer As System.IO.StreamWriter
            ' Overwrites img.txt in the current working directory with one distance per line each
            ' time the function succeeds.
            writer = My.Computer.FileSystem.OpenTextFileWriter("img.txt", False)
            For Each line In distances
                writer.WriteLine(line)
            Next
            writer.Close()
            Return distances
        Catch
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Returns the UTM distance in metres between photos i and j from coords_geo. The indices are
    ''' scaled by 3 to reach each triple's longitude and latitude.
    ''' </summary>
    Private Function get_gps_distance(i As Integer, j As Integer)
        Dim ProjectileDistance As New ArrayList
        Dim south As String = ""
        i = i * 3
        j = j * 3
        Dim points(1) As Double
        Dim elev(0) As Double
        ' These reads come before the Try, so an index past the end of coords_geo is not turned
        ' into the 0 returned below.
        Dim lng1 As Double = coords_geo(i)
        Dim lat1 As Double = coords_geo(i + 1)
        Dim lng2 As Double = coords_geo(j)
        Dim lat2 As Double = coords_geo(j + 1)

        Try
            
            If lat1 < 0 Then
                south = " +south "
            Else
                south = " "
            End If
            Dim ZONE_AT_LNG = get_utm_zone(lat1, lng1)
            Dim proj4 As String
            proj4 = "+proj=utm +zone=" + ZONE_AT_LNG + south + "+ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
            points(0) = lng1
            points(1) = lat1
            elev(0) = 100
            Dim tran As Double() = to_projected(proj4, points, elev)
            lng1 = tran(0)
            lat1 = tran(1)

            points(0) = lng2
            points(1) = lat2


            tran = to_projected(proj4, points, elev)
            lng2 = tran(0)
            lat2 = tran(1)


            Dim res As Double
            res = Math.Sqrt((lng2 - lng1) * (lng2 - lng1) + (lat2 - lat1) * (lat2 - lat1))
            Return res
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Builds the photo table for geotg_form. Each photo's name, capture time in seconds, and yaw,
    ''' pitch and roll are read with exiftool and bound through SortGridView. They are then copied
    ''' into DataGridView2 columns 0, 1 and 8–10, and apply_lever runs. Freefly files get attitude
    ''' from one batch CSV call, and other makes from per-file XMP tags.
    ''' </summary>
    Private Sub dji(ByVal orderedfiles As List(Of FileInfo), folder As String, make As String)
        Dim startDate As DateTime
        Dim dx As DataTable
        Try
            ' An initialisation failure is only shown; processing continues and the Cmd/Execute
            ' calls below will then be the ones that fail.
            ExifToolIO.Initialize()
        Catch ex As Exception
            MessageBox.Show(If(ex.InnerException, ex).ToString())
        End Try

        geotg_form.DataGridView2.Rows.Clear()
        freeflyCS.Clear()
        img_path = folder
        delta = 0
        sline = 0
        ProgressBar1.Visible = True
        ProgressBar1.Maximum = orderedfiles.Count


        status_lbl.Text = "Sorting Photos and Applying IMU..."
        ' An empty list only shows the message; the loops then do nothing and apply_lever still
        ' runs and opens the dialog.
        If orderedfiles.Count = 0 Then
            MessageBox.Show(String.Format("No suitable photos found in: {0}. Please try again", folder))
        End If
        ' Capture times are stored as whole seconds elapsed since this fixed reference instant.
        ' They are computed straight from the DateTimeOriginal text, with no time-zone adjustment.
        startDate = New DateTime(1980, 1, 6, 0, 0, 0)
        ProgressBar1.Value = 0
        dx = New DataTable()
        dx.Columns.Add("C1", GetType(String))

        dx.Columns.Add("C2", GetType(Double))
        dx.Columns.Add("C3", GetType(Double))
        dx.Columns.Add("C4", GetType(Double))
        dx.Columns.Add("C5", GetType(Double))
        geotg_form.SortGridView.DataSource = Nothing

        Dim freefly = New Dictionary(Of String, String())()

        ' One exiftool run over all photo folders returns CSV. Its header is skipped, and its
        ' columns are read as file, yaw, pitch, roll, horizontal CS and vertical CS.
        If make.ToLower() = "freefly" Then
            Dim photoDirs = String.Join(" ", PhotoFolders.Select(Function(d) """" & d & """"))

            ' The second config is tried only if the first left some photos without a usable
            ' entry. A file already found keeps the first config's values, because of the
            ' ContainsKey check.
            For Each configName As String In {"pix4d_https.config", "pix4d.config"}
                Dim psi = New ProcessStartInfo()
                psi.FileName = Application.StartupPath & "\bin\exiftool.exe"
                psi.Arguments = "-config """ & Application.StartupPath & "\" & configName &
                               """ -csv -XMP-Camera:Yaw -XMP-Camera:Pitch -XMP-Camera:Roll -XMP-Camera:HorizCS -XMP-Camera:VertCS " & photoDirs

                psi.UseShellExecute = False
                psi.RedirectStandardOutput = True
                psi.CreateNoWindow = True
                Dim exiftoolProcess = Process.Start(psi)
                Dim fuck_user_config = exiftoolProcess.StandardOutput.ReadToEnd()
                exiftoolProcess.WaitForExit()
                Dim lines As String() = fuck_user_config.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 1 To lines.Length - 1
                    Dim cols As String() = lines(i).Split(","c)
                    If cols.Length >= 6 Then
                        Dim fname As String = System.IO.Path.GetFileName(cols(0))

                        If Not freefly.ContainsKey(fname) Then
                            Dim yaw = geotg_form.EvalRational(cols(1).Trim().Trim(""""c))
                            Dim pitch = geotg_form.EvalRational(cols(2).Trim().Trim(""""c))
                            Dim roll = geotg_form.EvalRational(cols(3).Trim().Trim(""""c))
                            Dim hcs = cols(4).Trim().Trim(""""c)
                            Dim vcs = cols(5).Trim().Trim(""""c)

                            ' Rows whose yaw is empty or "-" are not stored, so the next config
                            ' can still supply that file.
                            If Not String.IsNullOrEmpty(yaw) AndAlso yaw <> "-" Then
                                freefly(fname) = New String() {yaw, pitch, roll, hcs, vcs}
                            End If
                        End If
                    End If
                Next
                ' freefly holds one entry per distinct file name, so reaching the photo count
                ' means no further config run is needed.
                If freefly.Count >= orderedfiles.Count Then Exit For
            Next
        End If

        For Each file_Renamed As FileInfo In orderedfiles
            Dim datetime_Renamed As String
            If make.ToLower() = "freefly" Then
                ' Freefly capture time is read per file even though attitude came from the batch
                ' call. A file missing from the CSV gets zero attitude and an empty CS pair.
                ExifToolIO.Cmd("-s -s -s -T -ExifIFD:DateTimeOriginal", True)
                datetime_Renamed = ExifToolIO.Execute(file_Renamed.FullName, 0).Trim()

                If freefly.ContainsKey(file_Renamed.Name) Then
                    Dim vals = freefly(file_Renamed.Name)
                    fyaw = vals(0)
                    fpitch = vals(1)
                    froll = vals(2)
                    freeflyCS(file_Renamed.Name) = New String() {vals(3), vals(4)}
                Else
                    fyaw = 0
                    fpitch = 0
                    froll = 0
                    freeflyCS(file_Renamed.Name) = New String() {"", ""}
                End If
            Else
                Dim roll As String
                Dim pitch As String
                Dim yaw As String
                ' Only the XMP tag names differ per make. Any make not listed uses the
                ' Flight*Degree names.
                Select Case make.ToLower()
                    Case "autel robotics"
                        roll = "Roll"
                        pitch = "Pitch"
                        yaw = "Yaw"
                    Case "skydio"
                        roll = "VehicleOrientationNEDRoll"
                        pitch = "VehicleOrientationNEDPitch"
                        yaw = "VehicleOrientationNEDYaw"
                    Case Else
                        roll = "FlightRollDegree"
                        pitch = "FlightPitchDegree"
                        yaw = "FlightYawDegree"
                End Select

                ' With -T the four values come back tab-separated in the order requested: roll,
                ' pitch, yaw, then DateTimeOriginal, which fixes the indices below.
                ExifToolIO.Cmd($"-s -s -s -xmp:{roll} -xmp:{pitch} -xmp:{yaw} -T -ExifIFD:DateTimeOriginal", True)
                Dim ds3 = ExifToolIO.Execute(file_Renamed.FullName, 0).Split(vbTab)

                froll = ds3(0)
                fpitch = ds3(1)
                fyaw = ds3(2)
                datetime_Renamed = ds3(3).Trim()
            End If

            ' A date not in the form year:month:day hour:minute:second makes ParseExact throw, and
            ' nothing in dji catches it.
            Dim dz = (DateTime.ParseExact(datetime_Renamed, "yyyy:M:d HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo) - startDate).TotalSeconds
            dx.Rows.Add(file_Renamed.Name, dz, fyaw, fpitch, froll)
            Me.ProgressBar1.Value += 1
        Next
        ' DataGridView2 rows are filled from SortGridView by row position, so its row order
        ' decides the photo order. Columns 8–10 first receive yaw, pitch and roll here.
        geotg_form.SortGridView.DataSource = dx
        For i As Integer = 0 To orderedfiles.Count - 1
            geotg_form.DataGridView2.Rows.Add(New String() {geotg_form.SortGridView(0, i).Value, geotg_form.SortGridView(1, i).Value})
            geotg_form.DataGridView2.Item(8, i).Value = geotg_form.SortGridView(2, i).Value
            geotg_form.DataGridView2.Item(9, i).Value = geotg_form.SortGridView(3, i).Value
            geotg_form.DataGridView2.Item(10, i).Value = geotg_form.SortGridView(4, i).Value

        Next
        ExifToolIO.Close(True)
        ' apply_lever ends with a modal ShowDialog, so dji does not return until the geotag form
        ' is closed.
        apply_lever()

    End Sub


    ''' <summary>
    ''' Copies column 4 of DataGridView1 into column 6 of each DataGridView2 row. It then enables
    ''' the export controls, hands row-aligned coordinates and epochs to the forms, resets geoid
    ''' state, and shows geotg_form modally.
    ''' </summary>
    Sub apply_lever()
        Dim index As Integer
        status_lbl.Text = "Applying IMU corrections..."

        Application.DoEvents()
        For i = 0 To geotg_form.DataGridView2.RowCount - 1

            ' When photoEventIndex is filled, it maps photo row i to its DataGridView1 row and
            ' needs at least one entry per DataGridView2 row. When it is empty, rows are matched
            ' one-to-one.
            index = If(photoEventIndex.Count > 0, photoEventIndex(i), i)
            geotg_form.DataGridView2.Rows(i).Cells(6).Value = DataGridView1.Item(4, index).Value
            geotg_form.DataGridView2.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(254, 250, 240)
            ' DoEvents on each row keeps the form repainting and the status text visible during
            ' long loops.
            Application.DoEvents()

        Next
        status_lbl.Text = ""
        geotg_form.DataGridView2.Update()
        geotg_form.geotag.Enabled = True

        geotg_form.export.Enabled = True
        geotg_form.exportgroundphotos.Enabled = True
        geotg_form.UpdateExportGroundButtonState()


        geotg_form.geo_coords = RowAlignedCoords(coords_geo)
        CS_form.geo_coords = RowAlignedCoords(coords_geo)
        geotg_form.tsg = RowAlignedEpochs()

        OpenImageFolderButton.IconToggled = True
        If Not Camera_form.cameratype.SelectedItem.ToString().Contains("DJI") Then
            geotg_form.imu_panel.Visible = True
        Else
            geotg_form.imu_panel.Visible = False
        End If

        ' This second check can only turn the panel on, so the panel is hidden only when both the
        ' selected item and the combo text contain "DJI".
        If Not Camera_form.cameratype.Text.Contains("DJI") Then
            geotg_form.imu_panel.Visible = True

        End If

        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        geoidCount = 0
        geoid0 = 0
        ' geoidCount and geoid0 are reset before the dialog opens.
        geotg_form.ShowDialog()


    End Sub
    ''' <summary>
    ''' Switches the current thread's UI culture to Spanish and reapplies the form's resources. Only
    ''' controls directly in Me.Controls are updated, not controls nested inside containers.
    ''' </summary>
    Private Sub lang()
        Dim culture_info As CultureInfo
        culture_info = New System.Globalization.CultureInfo("es-ES")
        Thread.CurrentThread.CurrentUICulture = culture_info
        Dim resources As New System.ComponentModel.ComponentResourceManager(Me.GetType())


        For Each c As Control In Me.Controls
            resources.ApplyResources(c, c.Name)
        Next

    End Sub
    ''' <summary>
    ''' Projects each coords_geo triple and writes the result into DataGridView2 columns 8–10, one
    ''' row per triple. There must be at least coords_geo.Count / 3 rows. Each cell write goes
    ''' through Invoke, so this can run off the UI thread.
    ''' </summary>
    Private Sub reproject_grid()
        Dim form_count = 0
        Dim res As New ArrayList
        Dim i As Integer
        Dim tmp_x As Double
        Dim tmp_y As Double
        Dim tmp_z As Double
        Dim z_dec As Integer
        ' Horizontal values keep 3 decimals for a custom CS and 8 otherwise. Height is always
        ' rounded to 3 decimals.
        If Custom_CS = True Then

            z_dec = 3
        Else
            z_dec = 8
        End If
        Dim cart_coords(2) As Double
        For i = 0 To coords_geo.Count - 1 Step 3
            tmp_x = coords_geo(i)
            tmp_y = coords_geo(i + 1)
            tmp_z = coords_geo(i + 2)


            cart_coords = coords_to_projected(tmp_x, tmp_y, tmp_z)
            cart_coords(1) = Math.Round(cart_coords(1), z_dec, MidpointRounding.AwayFromZero)
            cart_coords(0) = Math.Round(cart_coords(0), z_dec, MidpointRounding.AwayFromZero)
            cart_coords(2) = Math.Round(cart_coords(2), 3, MidpointRounding.AwayFromZero)
            ' Invoke waits for the UI thread to finish before the loop continues, so cart_coords
            ' and form_count are not changed while the cells are being set.
            geotg_form.DataGridView2.Invoke(Sub()
                                                geotg_form.DataGridView2.Item(8, form_count).Value = cart_coords(0)
                                                geotg_form.DataGridView2.Item(9, form_count).Value = cart_coords(1)
                                                geotg_form.DataGridView2.Item(10, form_count).Value = cart_coords(2)
                                            End Sub)
            form_count = form_count + 1


        Next
    End Sub
    ''' <summary>
    ''' Shifts photo id's stored position by a lever-arm offset. The position is projected to the
    ''' UTM zone of its own longitude, dx and dy are added to easting and northing, and dz is taken
    ''' off the height. The result is written back to coords_geo and copied to both forms.
    ''' </summary>
    Public Sub apply_imu_marks(dx As Double, dy As Double, dz As Double, id As Integer)
        Dim tmp_x As Double
        Dim tmp_y As Double
        Dim tmp_z As Double
        Dim points(1) As Double
        Dim elev(0) As Double

        id = id * 3
        tmp_x = coords_geo(id)
        tmp_y = coords_geo(id + 1)
        tmp_z = coords_geo(id + 2)

        Dim tran As Double()

        Dim south As String = ""

        If tmp_y < 0 Then
            south = " +south "
        Else
            south = " "
        End If
        points(0) = tmp_x
        points(1) = tmp_y
        elev(0) = tmp_z

        Dim ZONE_AT_LNG = get_utm_zone(tmp_y, tmp_x)
        Dim proj As String = "+proj=utm +zone=" + ZONE_AT_LNG + south +
            "+ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"

        tran = to_projected(proj, points, elev)
        points(0) = tran(0)
        points(1) = tran(1)
        ' The offsets are divided by 1000 before being added to metre coordinates, so they are
        ' taken in thousandths of a metre. Example: dx = 250 moves the point 0.25 m east, and dz =
        ' 120 lowers the height by 0.12.
        tmp_y = points(1) + dy / 1000
        tmp_x = points(0) + dx / 1000
        tmp_z = tmp_z - (dz / 1000)

        points(0) = tmp_x
        points(1) = tmp_y
        tran = to_geographic(proj, points, elev)
        tmp_x = points(0)
        tmp_y = points(1)

        ' 8 decimal places in degrees is about a millimetre on the ground. Height keeps 3
        ' decimals, the same as in reproject_grid.
        tmp_x = Math.Round(tmp_x, 8, MidpointRounding.AwayFromZero)
        tmp_y = Math.Round(tmp_y, 8, MidpointRounding.AwayFromZero)

        tmp_z = Math.Round(tmp_z, 3, MidpointRounding.AwayFromZero)

        ' Both forms receive clones of the updated coords_geo. Any exception while writing is
        ' ignored, so a failed update leaves no message.
        Try
            coords_geo(id) = tmp_x
            coords_geo(id + 1) = tmp_y
            coords_geo(id + 2) = tmp_z
            CS_form.geo_coords = coords_geo.Clone
            geotg_form.geo_coords = coords_geo.Clone

        Catch
        End Try
    End Sub

End Class
