' Converts survey points between WGS84 longitude/latitude and a range of projected, grid-shifted
' and site-local coordinate systems, and reduces heights to a geoid or keeps them ellipsoidal.
' coords_to_projected is the forward entry point: it picks a path from the shared Projection
' string and the shared projections object, then calls to_projected, to_local or one of the
' site-specific to_* functions. Each *_to_geo function undoes a matching to_* function through
' to_geographic. All of them rely on DotSpatial's Reproject.ReprojectPoints, which writes its
' results back into the arrays passed in. The file also saves the current setup to conf.txt,
' fetches broadcast ephemeris files and converts ECEF coordinates to geodetic ones.
Imports System.IO
Imports DotSpatial.Projections
Imports MathNet.Numerics.LinearAlgebra
Imports System.Math
Imports System.Numerics
Imports RestSharp.Serialization
Imports System.IO.Compression

Partial Public Class Form1


    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes a WGS84 easting/longitude e, northing/latitude n and ellipsoidal height h, and returns
    ''' a three-element Double array of x, y and height in the selected system. The height is
    ''' rounded to millimetres. Any exception inside the Try block returns {-1, -1, -1} instead.
    ''' Several branches change the shared projections object as a side effect, so later calls see
    ''' those changes.
    ''' </summary>
    Public Function coords_to_projected(e As Double, n As Double, h As Double) As Object
        Dim c_h As Double
        Dim loc_array As String = ""
        Dim result_array() As Double
        Dim coord_array(1) As Double
        Dim geoid_array(0) As Double
        coord_array(0) = e
        coord_array(1) = n
        geoid_array(0) = h
        result_array = New Double(2) {}
        Dim IsNull = False
        ' The datum blocks below change the shared projections in place: a name match switches its
        ' datum to a grid shift that uses the named NAD grid file.
        If projections IsNot Nothing Then
            If projections.Name IsNot Nothing Then
                If projections.Name.Contains("DHDN") Then

                    Dim grid(0) As String
                    grid(0) = "@germany"
                    projections.GeographicInfo.Datum.DatumType = DatumType.GridShift
                    projections.GeographicInfo.Datum.NadGrids = grid
                End If
                If projections.Name.Contains("AGD_1966") Then

                    Dim grid(0) As String
                    grid(0) = "@A66_NAT"
                    projections.GeographicInfo.Datum.DatumType = DatumType.GridShift
                    projections.GeographicInfo.Datum.NadGrids = grid
                End If
                If projections.Name.Contains("AGD_1984") Then
                    Dim grid(0) As String
                    grid(0) = "@A84_NAT"
                End If
                If projections.Name.Contains("NZGD_1949") Then

                    Dim grid(0) As String
                    grid(0) = "@NZGD2KGR"
                    projections.GeographicInfo.Datum.DatumType = DatumType.GridShift
                    projections.GeographicInfo.Datum.NadGrids = grid
                End If
                ' BL72 replaces projections with a Lambert conformal definition plus a Lb72 grid
                ' shift and projects at once; no later branch matches "BL72", so this result
                ' reaches the height step unchanged.
                If Projection = "BL72" Then
                    projections = DotSpatial.Projections.ProjectionInfo.FromProj4String("+proj=lcc +lat_1=49.83333333333334 +lat_2=51.16666666666666 +lat_0=90 +lon_0=4.356939722222222 +x_0=150000.01256 +y_0=5400088.4378 +ellps=intl +towgs84=-106.869,52.2978,-103.724,0.3366,-0.457,1.8422,-1.2747 +units=m +no_defs")
                    Dim grid(0) As String
                    grid(0) = "@Lb72"
                    projections.GeographicInfo.Datum.DatumType = DatumType.GridShift
                    projections.GeographicInfo.Datum.NadGrids = grid
                    loc_array = ""
                    result_array = to_projected(loc_array, coord_array, geoid_array)
                End If


                ' When both flags are set OSTN15 wins, because its assignment runs last; with
                ' neither flag set the ENGLAND grid is used.
                If projections.GeographicInfo.Name.Contains("OSGB_1936") Then

                    Dim grid(0) As String
                    grid(0) = "@ENGLAND"

                    If OSTN02 Then grid(0) = "@OSTN02"
                    If OSTN15 Then grid(0) = "@OSTN15_2"
                    projections.GeographicInfo.Datum.DatumType = DatumType.GridShift
                    projections.GeographicInfo.Datum.NadGrids = grid
                End If
            End If
            ' A plain longitude/latitude target needs no reprojection, so the input coordinates
            ' are passed straight through.
            If projections.Transform IsNot Nothing Then
                If projections.Transform.Proj4Name = "longlat" Then
                    result_array(0) = coord_array(0)
                    result_array(1) = coord_array(1)
                    Custom_CS = False
                End If
            End If
        End If
        ' ReprojectPoints overwrites coord_array and geoid_array, so after this call h holds the
        ' transformed height, and coord_array no longer holds longitude/latitude.
        If Projection.Contains("GDA2020") Then
            loc_array = "+proj=utm +zone=" & UTM_zone.ToString & " +south +ellps=GRS80 +towgs84=-0.06155,0.01087,0.04019,-0.0394924,-0.0327221,-0.0328979,9.994e-3 +units=m +no_defs"
            result_array = to_projected(loc_array, coord_array, geoid_array)
            h = result_array(2)
        End If
        Try
            ' check_local runs before the Local_CS and XML branches below, which read state it
            ' prepares.
            If Projection = "Local_CS" Or Projection = "XML" Then check_local()
            If Projection = "WGS84" Then
                result_array(0) = coord_array(0)
                result_array(1) = coord_array(1)
                Custom_CS = False
            End If
            ' JGD results are not computed here; they are read in sequence from geotg_form.jgdlst
            ' through the shared counter cnt. Calls must therefore come in the same order as that
            ' list was filled, one call per point.
            If Projection = "JGD" Then
                result_array(1) = geotg_form.jgdlst(cnt)(1)
                result_array(0) = geotg_form.jgdlst(cnt)(0)
                Custom_CS = True
                cnt += 1
            End If
            If Projection = "EPSG" Then
                loc_array = ""
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If
            If Projection = "Proj4" Then
                loc_array = ""
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If
            If Projection = "Global" Then
                loc_array = ""
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If

            ' These fixed UTM definitions take the zone from the shared UTM_zone and use a
            ' seven-parameter towgs84 datum shift.
            If Projection = "BW66s" Then
                loc_array = "+proj=utm +zone=" & UTM_zone.ToString & " +south +ellps=aust_SA +towgs84=-122.14,-62.098,133.948,0.48055,0.452782,-0.10243,2.180868 +units=m +no_defs"
                result_array = to_projected(loc_array, coord_array, geoid_array)
            ElseIf Projection = "BW66" Then
                loc_array = "+proj=utm +zone=" & UTM_zone.ToString & " +south +ellps=aust_SA +towgs84=-79.735,-41.514,75.491,1.110166,2.485573,1.070099,2.182305 +units=m +no_defs"
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If
            If Projection = "Pcg94" Then
                loc_array = "+proj=tmerc +lat_0=0 +lon_0=115.8166666666667 +k=0.9999990600000001 +x_0=50000 +y_0=3800000 +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If
            If Projection = "Barron" Then
                loc_array = "+proj=tmerc +lat_0=45.13333333333333 +lon_0=-91.85 +k=1.0000486665 +x_0=93150 +y_0=0.003048006096012192 +ellps=GRS80 +datum=NAD83 +to_meter=0.3048006096012192 +no_defs"
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If

            If Projection = "WCCS" Then
                loc_array = "+proj=tmerc +lat_0=45.1333333333333333 +lon_0=-91.85 +k=0.999996 +x_0=93150 +y_0=0 +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +to_meter=0.3048006096012192 +no_defs "
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If
            If Projection = "Higgins" Then
                loc_array = "+proj=utm +zone=" & UTM_zone.ToString & " +south + ellps=aust_SA +towgs84=-116,-50.47,141.69,0.23,0.39,0.344,0.0983 +units=m +no_defs"
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If

            ' to_local also overwrites coord_array, and its third element already includes the
            ' local height correction, which becomes the new h.
            If Projection = "Local_CS" Then
                result_array = to_local(coord_array, geoid_array)
                h = result_array(2)
            End If
            If Projection = "XML" Then
                loc_array = get_xml()
                result_array = to_projected(loc_array, coord_array, geoid_array)
            End If
            If Projection = "Spartanburg" Then
                result_array = to_spartanburg("", coord_array, geoid_array)
            End If
            If Projection = "Harbor" Then
                result_array = to_harbor("", coord_array, geoid_array)
            End If
            If Projection = "Tezak" Then
                result_array = to_Tezak("", coord_array, geoid_array)
            End If
            If Projection = "TTI" Then
                result_array = to_TTI("", coord_array, geoid_array)
            End If
            If Projection = "Valmy" Then
                result_array = to_valmy("", coord_array, geoid_array)
            End If
            If Projection = "Ontario" Then
                result_array = to_Ontario(coord_array, geoid_array)
            End If
            ' "Ellipsoid" keeps h as is. Other geoid names subtract the interpolated separation at
            ' the original n, e arguments; coord_array may already hold projected values by this
            ' point.
            If geoid_name = "Ellipsoid" Then
                c_h = h

            Else
                If Not geoid_name.Contains("GSIGEO2011") Then
                    Dim geoid_def = interpolate_geoid(n, e)
                    Dim geoid As GeoidInfo = Geoids.FindGeoid(geoid_name)
                    ' When the interpolated value equals the geoid's NoDataValue, that marker is
                    ' stored as the height unchanged. The IsNull flag also stops the feet
                    ' conversion below from scaling it.
                    IsNull = geoid.NoDataValue.HasValue AndAlso geoid_def = geoid.NoDataValue
                    If IsNull Then
                        c_h = geoid_def
                    Else
                        c_h = h - geoid_def
                    End If

                End If
            End If
            ' Heights are kept in metres up to here. For example, 10 m becomes 10 / 0.3048 ≈
            ' 32.808 ft.
            If is_feet Then
                If Not IsNull Then
                    c_h = c_h / 0.3048
                End If
            End If

            result_array(2) = c_h
            ' Rounds the height to three decimals, with halves rounded away from zero; x and y are
            ' not rounded.
            result_array(2) = Math.Round(result_array(2), 3, MidpointRounding.AwayFromZero)
        Catch ex As Exception
            result_array = {-1, -1, -1}
            Return result_array
        End Try
        Return result_array
    End Function

    ''' <summary>
    ''' Projects WGS84 input into lcs_proj, optionally in feet, and then applies a fitted local
    ''' transformation centred on (xshift, yshift). X_G_L gives the planar part and Z_G_L a height
    ''' correction plane.
    ''' </summary>
    Private Function to_local(xy() As Double, z() As Double) As Object

        Dim local_cords(2) As Double
        Dim loc_array, prj As String
        Dim b2 As Integer
        b2 = get_utm_zone(xy(1), xy(0))
        prj = loc_array
        Dim nord As Double
        nord = xy(1)
        ' The caller's xy and z arrays are changed in place by the reprojection, and xy is
        ' overwritten again below.
        local_cords = to_projected(lcs_proj, xy, z)
        If is_feet Then
            local_cords(1) = local_cords(1) / 0.3048
            local_cords(0) = local_cords(0) / 0.3048
        End If
        xy(0) = local_cords(0)
        xy(1) = local_cords(1)
        ' The 2×6 design matrix times X_G_L gives, in column 0, x' = p0·dx + p1·dy + p2 and y' =
        ' p3·dx + p4·dy + p5. Here p0..p5 are the first six rows of X_G_L, dx = x − xshift and dy
        ' = y − yshift.
        Dim temp_result = Matrix(Of Double).Build.DenseOfArray(New Double(,) {
                {xy(0) - xshift, xy(1) - yshift, 1, 0, 0, 0},
                {0, 0, 0, xy(0) - xshift, xy(1) - yshift, 1}}) * X_G_L

        ' The offsets are added back so the output is in absolute local coordinates rather than
        ' relative to the shift origin.
        local_cords(0) = temp_result.Item(0, 0) + xshift
        local_cords(1) = temp_result.Item(1, 0) + yshift
        ' Z_G_L is evaluated at the same shifted position, giving a planar height correction c0·dx
        ' + c1·dy + c2.
        Dim result_height = Matrix(Of Double).Build.DenseOfArray(New Double(,) {{xy(0) - xshift, xy(1) - yshift, 1}}) * Z_G_L
        result_height = result_height.Item(0, 0)
        ' In feet mode the correction is scaled by 0.3048 before it is added to the height from
        ' to_projected.
        If is_feet = True Then
            result_height *= 0.3048
        End If
        result_height += (z(0))
        result_height = Math.Round(result_height, 3, MidpointRounding.AwayFromZero)
        local_cords(2) = result_height
        Return local_cords
    End Function


    ''' <summary>
    ''' Makes sure broadcast ephemeris files cover the observation period. A .bin file with
    ''' downloadNav False is handed to the single-argument rtcmConvert overload instead. Failures
    ''' are logged, not raised.
    ''' </summary>
    Private Sub rtcmConvert(ByVal file As String, ByVal downloadNav As Boolean)
        Try
            Application.DoEvents()

            If Path.GetExtension(file).ToLower = ".bin" And downloadNav = False Then
                rtcmConvert(file)
            Else
                ' The observation start is derived from the shared GPS week and seconds of week.
                Dim ora_start As DateTime = Helper.GpsToUtc(gpsWeek, gpsSecondsOfWeek)

                ' Comparing with Nothing tests against DateTime's default value, so the window
                ' counts as present only when both t_start and t_end have been set.
                Dim haveTimeWindow As Boolean = t_start > Nothing AndAlso t_end > Nothing
                Dim rinexHelper As New Rinex()
                Dim navOnePath As String = folder_path & "\nav.nav"
                ' nav.nav is reused when it exists and, if a window is known, it covers the window
                ' and is current relative to t_end and the present UTC time.
                Dim localNavValid = My.Computer.FileSystem.FileExists(navOnePath) AndAlso (Not haveTimeWindow OrElse (rinexHelper.NavigationFileCoversWindow(navOnePath, t_start, t_end) AndAlso rinexHelper.DownloadedNavigationFileIsCurrent(navOnePath, t_end, DateTime.UtcNow)))
                ' When the start and end fall on different UTC dates, a second file, nav1.nav,
                ' must also exist, overlap the window and be current.
                If localNavValid AndAlso haveTimeWindow AndAlso Not ora_start.Date = t_end.Date Then
                    Dim navTwoPath As String = folder_path & "\nav1.nav"
                    localNavValid = My.Computer.FileSystem.FileExists(navTwoPath) AndAlso rinexHelper.NavigationFileOverlapsWindow(navTwoPath, t_start, t_end) AndAlso rinexHelper.DownloadedNavigationFileIsCurrent(navTwoPath, t_end, DateTime.UtcNow)
                End If
                If Not localNavValid Then
                    ShowProcessingSpinner("Getting Broadcast Ephemeris Data")
                    Application.DoEvents()
                    Dim line As String = """" & folder_path & "\nav.nav" & """"
                    'gets one set of  broadcast ephemeris data for each day spanned by the image takes.
                    Dim s As String = ora_start.DayOfYear.ToString
                    ' Day of year is padded to three digits for the download, e.g. 7 → "007", 45 →
                    ' "045", 123 unchanged.
                    If s.Length = 1 Then s = "00" & s
                    If s.Length = 2 Then s = "0" & s
                    Dim e As String = t_end.DayOfYear.ToString
                    If e.Length = 1 Then e = "00" & e
                    If e.Length = 2 Then e = "0" & e

                    ' nav1 is fetched for the end day only when the padded day strings differ; nav
                    ' is always fetched for the start day.
                    If e <> s Then
                        EphemerisData.Download(Application.StartupPath, folder_path, t_end.Year, e, "nav1")
                    End If

                    EphemerisData.Download(Application.StartupPath, folder_path, ora_start.Year, s, "nav")
                End If
            End If
        Catch ex As Exception
            Logging.Logger.[Error](ex)
        End Try

    End Sub
    ''' <summary>
    ''' Overwrites conf.txt in the startup folder with four comma-separated records: Projection,
    ''' Geoid, Camera and Base. Any exception is logged; since the file was opened for overwrite, it
    ''' then keeps only the lines written before the failure.
    ''' </summary>
    Private Sub save_config()
        Dim projtxt As String = ""
        Dim result_tag As String
        Dim objWriter As System.IO.StreamWriter = Nothing
        Try

            objWriter = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath & "\conf.txt", False)
            ' Each projection kind gets a tag plus the value that identifies it. Every Projection
            ' value not listed falls to the final branch, which reads the selected item of
            ' local_cslist.
            If Projection = "WGS84" Then
                projtxt = "WGSGG"
            ElseIf Projection = "Global" Then
                projtxt = "Projected," + CS_form.selected_global_proiection.Text
            ElseIf Projection = "EPSG" Then
                projtxt = "EPSG," + CS_form.epsg_text.Text
            ElseIf Projection = "Proj4" Then
                projtxt = "Proj4," + CS_form.proj4_string_txt.Text

            ElseIf Projection = "Local_CS" Then
                projtxt = "Local_CS," + local_projection
            Else
                projtxt = "Local," + CS_form.local_cslist.SelectedItem.ToString

            End If
            objWriter.WriteLine("Projection," & projtxt)
            objWriter.WriteLine("Geoid," & CS_form.datum_text.Text)

            Dim sensor_type As String = Camera_form.cameratype.SelectedItem.ToString
            Dim rover_id As String = Camera_form.RoverHeight.Text
            Dim ground_height As String = Camera_form.groundheight.Text
            Dim lever_x As String = Camera_form.lever_x.Text
            Dim lever_y As String = Camera_form.lever_y.Text
            Dim base_height As String = Base_station_frm.BaseHeight.Text
            ' Numbers are stored with "." as decimal separator whatever the locale; with
            ' decimal_char "," the text "1,85" is written as "1.85".
            If decimal_char <> "." Then
                sensor_type = sensor_type.Replace(decimal_char, ".")
                rover_id = rover_id.Replace(decimal_char, ".")
                ground_height = ground_height.Replace(decimal_char, ".")
                lever_x = lever_x.Replace(decimal_char, ".")
                lever_y = lever_y.Replace(decimal_char, ".")
                base_height = base_height.Replace(decimal_char, ".")

            End If
            objWriter.WriteLine("Camera," & sensor_type & "," & rover_id & "," & ground_height & "," & lever_x & "," & lever_y)
            objWriter.WriteLine("Base," & base_height & "," & Base_station_frm.apc_text.Text)

            objWriter.Close()
        Catch ex As Exception
            Logging.Logger.[Error](ex)
        Finally
            ' The Finally block closes the writer on the exception path too; closing an already
            ' closed StreamWriter does nothing.
            If objWriter IsNot Nothing Then objWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of to_spartanburg: converts feet to metres and applies a rotation-scale-offset fit.
    ''' It then removes the 35.95 m height offset and reprojects from the shared projections to
    ''' WGS84.
    ''' </summary>
    Private Function spartanburg_to_geo(x As Double, y As Double, z As Double)


        x = x * 0.3048
        y = y * 0.3048
        Dim temp_x As Double
        Dim temp_y As Double
        temp_x = 1.0000060526708199 * x + 0.00000786482841739 * y - 6.554476343464647
        temp_y = -0.00000786482841739 * x + 1.0000060526708199 * y + 2.8185098138660623
        Dim result_array(1) As Double
        Dim result_array_geo(0) As Double
        result_array(0) = temp_x
        result_array(1) = temp_y

        ' Subtracts the same constant that to_spartanburg adds, so a round trip returns the
        ' original height.
        result_array_geo(0) = z - 35.95
        Dim geo_array() As Double
        geo_array = to_geographic("", result_array, result_array_geo)
        Return geo_array
    End Function

    ''' <summary>
    ''' Inverse of to_harbor: same pattern as spartanburg_to_geo, with its own fit and a 43.55 m
    ''' height offset.
    ''' </summary>
    Private Function harbor_to_geo(x As Double, y As Double, z As Double)
        x = x * 0.3048
        y = y * 0.3048
        Dim temp_x As Double
        Dim temp_y As Double
        temp_x = 0.9998769834054141 * x - 0.00009761263596264 * y + 118.75140189467656
        temp_y = 0.00009761263596264 * x + 0.9998769834054141 * y - 37.892403022801396
        Dim result_array(1) As Double
        Dim result_array_geo(0) As Double
        result_array(0) = temp_x
        result_array(1) = temp_y

        result_array_geo(0) = z - 43.55
        Dim geo_array() As Double
        geo_array = to_geographic("", result_array, result_array_geo)
        Return geo_array
    End Function
    ''' <summary>
    ''' Unlike the other inverses, the Tezak fit is applied to the feet values first and the result
    ''' is converted to metres afterwards, matching to_Tezak's order.
    ''' </summary>
    Private Function Tezak_to_geo(x As Double, y As Double, z As Double)
        Dim temp_x As Double
        Dim temp_y As Double
        temp_x = 0.9997205264182454 * x - 0.00262285490451322 * y + 3060259.1789260176
        temp_y = 0.00262285490451322 * x + 0.9997205264182454 * y + 1195610.3971838937
        Dim result_array(1) As Double
        Dim result_array_geo(0) As Double
        result_array(0) = temp_x * 0.3048
        result_array(1) = temp_y * 0.3048

        result_array_geo(0) = z
        Dim geo_array() As Double
        geo_array = to_geographic("", result_array, result_array_geo)
        Return geo_array
    End Function
    ''' <summary>
    ''' Applies the fit in feet, converts to metres, and reprojects from NAD83 UTM zone 17N. It
    ''' assigns that system to the shared projections, so later calls that use projections,
    ''' including to_TTI, work in it.
    ''' </summary>
    Private Function TTI_to_geo(x As Double, y As Double, z As Double)
        Dim temp_x As Double
        Dim temp_y As Double
        temp_x = 0.9999487689789374 * x + 0.00040159830845792 * y - 359793.0621337845
        temp_y = -0.00040159830845792 * x + 0.9999487689789374 * y + 11555422.507930612
        temp_x = temp_x * 0.3048
        temp_y = temp_y * 0.3048
        Dim proj As DotSpatial.Projections.ProjectionInfo
        proj = DotSpatial.Projections.KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone17N
        projections = proj
        Dim result_array(1) As Double
        Dim result_array_geo(0) As Double
        result_array(0) = temp_x
        result_array(1) = temp_y

        result_array_geo(0) = z
        Dim geo_array() As Double
        geo_array = to_geographic("", result_array, result_array_geo)
        Return geo_array
    End Function
    ''' <summary>
    ''' Converts feet to metres before the fit, the reverse of to_valmy, which fits in metres and
    ''' then divides by 0.3048.
    ''' </summary>
    Private Function valmy_to_geo(x As Double, y As Double, z As Double)


        x = x * 0.3048
        y = y * 0.3048
        Dim temp_x As Double
        Dim temp_y As Double
        temp_x = 0.9996930678203189 * x - 0.01605042645996623 * y + 913992.5197272908
        temp_y = 0.01605042645996623 * x + 0.9996930678203189 * y + 4659949.459629766
        Dim result_array(1) As Double
        Dim result_array_geo(0) As Double
        result_array(0) = temp_x
        result_array(1) = temp_y

        result_array_geo(0) = z
        Dim geo_array() As Double
        geo_array = to_geographic("", result_array, result_array_geo)
        Return geo_array
    End Function

    ''' <summary>
    ''' Reprojects from a fixed NAD83 transverse Mercator definition instead of the shared
    ''' projections; to_Ontario uses the same string.
    ''' </summary>
    Private Function Ontario_to_geo(x As Double, y As Double, z As Double)
        x = x * 0.3048
        y = y * 0.3048
        Dim temp_x As Double
        Dim temp_y As Double
        temp_x = 0.9766848872250251 * x - 0.2160897869125759 * y + 205866.29094063706
        temp_y = 0.2160897869125759 * x + 0.9766848872250251 * y + 313986.97936689574
        Dim result_array(1) As Double
        Dim result_array_geo(0) As Double
        result_array(0) = temp_x
        result_array(1) = temp_y

        result_array_geo(0) = z
        Dim geo_array() As Double
        geo_array = to_geographic("+proj=tmerc +lat_0=40 +lon_0=-76.58333333333333 +k=0.9999375 +x_0=249999.9998983998 +y_0=0 +ellps=GRS80 +datum=NAD83 +no_defs", result_array, result_array_geo)


        Return geo_array
    End Function
    ''' <summary>
    ''' Reprojects one projected point to WGS84 longitude/latitude and height. It uses prj when
    ''' given, otherwise the shared projections. Returns a new three-element array; xy and z are
    ''' also overwritten.
    ''' </summary>
    Public Function to_geographic(prj As String, xy() As Double, z() As Double) As Object
        Dim target As DotSpatial.Projections.ProjectionInfo
        Dim geo_r(2) As Double
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        ' For AGD_1984 the source is replaced by an aust_SA longitude/latitude definition with a
        ' seven-parameter towgs84 shift, not the shared object itself.
        If prj = "" Then
            If projections.ToString.Contains("AGD_1984") Then
                Dim proj_test As DotSpatial.Projections.ProjectionInfo
                proj_test = ProjectionInfo.FromProj4String("+proj=longlat +ellps=aust_SA +towgs84=-117.763,-51.51,139.061,0.292,0.443,0.277,-0.191 +no_defs")
                Reproject.ReprojectPoints(xy, z, proj_test, target, 0, 1)
            Else
                Reproject.ReprojectPoints(xy, z, projections, target, 0, 1)
            End If

        Else
            Dim local_proj As DotSpatial.Projections.ProjectionInfo
            local_proj = ProjectionInfo.FromProj4String(prj)
            Reproject.ReprojectPoints(xy, z, local_proj, target, 0, 1)
            'https://github.com/DotSpatial/DotSpatial
        End If
        geo_r(0) = xy(0)
        geo_r(1) = xy(1)
        geo_r(2) = z(0)
        Return geo_r

    End Function
    ''' <summary>
    ''' Mirror of to_geographic: reprojects WGS84 longitude/latitude and height in place to
    ''' proj_out, or to the shared projections when proj_out is empty, with the same AGD_1984
    ''' substitution. Returns copies of the results.
    ''' </summary>
    Public Function to_projected(proj_out As String, xy() As Double, z() As Double) As Object
        Dim res_val(2) As Double
        Dim target As DotSpatial.Projections.ProjectionInfo
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        If proj_out = "" Then
            If projections.ToString.Contains("AGD_1984") Then
                Dim proj_test As DotSpatial.Projections.ProjectionInfo
                proj_test = ProjectionInfo.FromProj4String("+proj=longlat +ellps=aust_SA +towgs84=-117.763,-51.51,139.061,0.292,0.443,0.277,-0.191 +no_defs")
                Reproject.ReprojectPoints(xy, z, target, proj_test, 0, 1)
            Else


                Reproject.ReprojectPoints(xy, z, target, projections, 0, 1)
            End If
        Else
            Dim local_proj As DotSpatial.Projections.ProjectionInfo
            local_proj = ProjectionInfo.FromProj4String(proj_out)
            Reproject.ReprojectPoints(xy, z, target, local_proj, 0, 1)

            'https://github.com/DotSpatial/DotSpatial

        End If
        res_val(0) = xy(0)
        res_val(1) = xy(1)
        res_val(2) = z(0)

        Return res_val
    End Function

    ''' <summary>
    ''' Projects into the shared projections, applies a rotation-scale-offset fit in metres and adds
    ''' 35.95 m to the height. It returns x and y in feet; proj_out is not read.
    ''' </summary>
    Public Function to_spartanburg(proj_out As String, xy() As Double, z() As Double) As Object
        Dim res_val(2) As Double
        Dim target As DotSpatial.Projections.ProjectionInfo
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        Reproject.ReprojectPoints(xy, z, target, projections, 0, 1)
        Dim x_res, y_res As Double
        x_res = 0.9999805164743243 * xy(0) + 0.00001737189502357 * xy(1) + 4.846654359803734
        y_res = -0.00001737189502357 * xy(0) + 0.9999805164743243 * xy(1) + 15.244225155699395
        z(0) = z(0) + 35.95
        res_val(0) = x_res / 0.3048
        res_val(1) = y_res / 0.3048
        res_val(2) = z(0)
        Return res_val
    End Function
    ''' <summary>
    ''' Same pattern as to_spartanburg, with the harbor fit and a +43.55 m height offset; output x
    ''' and y are in feet.
    ''' </summary>
    Public Function to_harbor(proj_out As String, xy() As Double, z() As Double) As Object
        Dim target As DotSpatial.Projections.ProjectionInfo
        Dim res_val(2) As Double
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        Reproject.ReprojectPoints(xy, z, target, projections, 0, 1)
        Dim x_res, y_res As Double
        x_res = 1.0001245594553707 * xy(0) + 0.00009907988292706 * xy(1) - 120.33937409324317
        y_res = -0.00009907988292706 * xy(0) + 1.0001245594553707 * xy(1) + 38.55702717535414
        z(0) = z(0) + 43.55
        res_val(0) = x_res / 0.3048
        res_val(1) = y_res / 0.3048
        res_val(2) = z(0)
        Return res_val
    End Function

    ''' <summary>
    ''' Converts the projected metres to feet before the fit, so the returned x and y are feet and
    ''' the height stays in metres.
    ''' </summary>
    Public Function to_Tezak(proj_out As String, xy() As Double, z() As Double) As Object
        Dim res_val(2) As Double
        Dim target As DotSpatial.Projections.ProjectionInfo
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        Reproject.ReprojectPoints(xy, z, target, projections, 0, 1)
        xy(0) = xy(0) / 0.3048
        xy(1) = xy(1) / 0.3048
        Dim x_res, y_res As Double
        x_res = 1.00027266702264 * xy(0) + 0.00262430375023297 * xy(1) - 3064231.255543223
        y_res = -0.00262430375023297 * xy(0) + 1.00027266702264 * xy(1) - 1187905.3510797059

        res_val(0) = x_res
        res_val(1) = y_res
        res_val(2) = z(0)
        Return res_val
    End Function
    Public Function to_TTI(proj_out As String, xy() As Double, z() As Double) As Object
        Dim res_val(2) As Double
        Dim target As DotSpatial.Projections.ProjectionInfo
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        Reproject.ReprojectPoints(xy, z, target, projections, 0, 1)
        xy(0) = xy(0) / 0.3048
        xy(1) = xy(1) / 0.3048
        Dim x_res, y_res As Double
        ' Exact inverse of the fit in TTI_to_geo.
        Dim a As Double = 0.9999487689789374
        Dim b As Double = 0.00040159830845792
        ' With the forward fit X = a·x + b·y − C1 and Y = −b·x + a·y + C2, dx and dy remove the
        ' offsets. Dividing by a² + b² undoes the rotation and scale.
        Dim det As Double = a * a + b * b
        Dim dx As Double = xy(0) + 359793.0621337845
        Dim dy As Double = xy(1) - 11555422.507930612
        x_res = (a * dx - b * dy) / det
        y_res = (b * dx + a * dy) / det

        res_val(0) = x_res
        res_val(1) = y_res
        res_val(2) = z(0)
        Return res_val
    End Function

    ''' <summary>
    ''' Uses the fixed transverse Mercator definition rather than projections, fits in metres, then
    ''' returns x and y in feet and the height unchanged.
    ''' </summary>
    Public Function to_Ontario(xy() As Double, z() As Double) As Object
        Dim res_val(2) As Double
        Dim proj As DotSpatial.Projections.ProjectionInfo
        proj = ProjectionInfo.FromProj4String("+proj=tmerc +lat_0=40 +lon_0=-76.58333333333333 +k=0.9999375 +x_0=249999.9998983998 +y_0=0 +ellps=GRS80 +datum=NAD83 +no_defs")
        Dim target As DotSpatial.Projections.ProjectionInfo
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        Reproject.ReprojectPoints(xy, z, target, proj, 0, 1)
        Dim x_res, y_res As Double
        x_res = 0.9761029373564736 * xy(0) + 0.2159637934228554 * xy(1) - 268756.55935970286
        y_res = -0.2159637934228554 * xy(0) + 0.9761029373564736 * xy(1) - 262023.96669886657
        x_res = x_res / 0.3048
        y_res = y_res / 0.3048
        res_val(0) = x_res
        res_val(1) = y_res
        res_val(2) = z(0)
        Return res_val
    End Function

    ''' <summary>
    ''' Projects into the shared projections, applies the valmy fit in metres, and converts x and y
    ''' to feet.
    ''' </summary>
    Public Function to_valmy(proj_out As String, xy() As Double, z() As Double) As Object
        Dim res_val(2) As Double
        Dim target As DotSpatial.Projections.ProjectionInfo
        Dim x_res, y_res As Double
        target = DotSpatial.Projections.KnownCoordinateSystems.Geographic.World.WGS1984
        Reproject.ReprojectPoints(xy, z, target, projections, 0, 1)
        x_res = 1.000049400165118 * xy(0) + 0.01605636952771173 * xy(1) - 988859.551319489
        y_res = -0.01605636952771173 * xy(0) + 1.000049400165118 * xy(1) - 4645504.25918348
        x_res = x_res / 0.3048
        y_res = y_res / 0.3048
        res_val(0) = x_res
        res_val(1) = y_res
        res_val(2) = z(0)
        Return res_val
    End Function


    ''' <summary>
    ''' Returns an ArrayList of longitude and latitude in degrees followed by height in the units of
    ''' a. Defaults are the WGS84 semi-major axis and flattening. For example, (a, 0, 0) gives th =
    ''' 0, lon = 0, lat = 0 and N = a, so the height is 0.
    ''' </summary>
    Function from_ecef(ByVal x As Double, ByVal y As Double, ByVal z As Double, Optional ByVal a As Double = 6378137, Optional ByVal f As Double = 1 / 298.257223563) As ArrayList
        'convert WGS84 ellipsoid cartesian to geodetic
        'x,y,z are cartesian coordinate in ellipsoid aligned with the coordinate frame
        'a is semi major axis
        'f is flattening
        'all angular units in radians
        Dim asquared As Double = Math.Pow(a, 2)
        ' e2 is the first eccentricity squared, and ep is the second eccentricity, √((a² −
        ' b²)/b²).
        Dim e2 As Double = 2 * f - Math.Pow(f, 2)
        Dim b As Double = Math.Sqrt(asquared * (1 - e2))
        Dim bsquared As Double = Math.Pow(b, 2)
        Dim ep As Double = Math.Sqrt((asquared - bsquared) / bsquared)
        Dim p As Double = Math.Sqrt(x * x + y * y)
        ' th is an auxiliary angle from the scaled z and the distance from the polar axis, p; it
        ' lets latitude be computed in one step without iteration.
        Dim th As Double = Math.Atan2(a * z, b * p)
        Dim lon As Double = Math.Atan2(y, x)
        Dim lat As Double = Math.Atan2((z + ep * ep * b * Math.Pow(Math.Sin(th), 3)), (p - e2 * a * Math.Pow(Math.Cos(th), 3)))
        Dim N As Double = a / (Math.Sqrt(1 - e2 * Math.Pow(Math.Sin(lat), 2)))
        ' N is the prime vertical radius of curvature at that latitude, so p / cos(lat) − N is the
        ' height above the ellipsoid.
        Dim alt As Double = p / Math.Cos(lat) - N
        Dim ar As New ArrayList
        ar.Add(lon * 180 / Math.PI)
        ar.Add(lat * 180 / Math.PI)
        ar.Add(alt)
        Return ar

    End Function

End Class
