Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' The reverse of coords_to_projected: x, y (easting/northing, or longitude/latitude for WGS84) and
    ''' h (height above the chosen geoid, in feet when is_feet) in the chosen system, or ECEF X, Y, Z when
    ''' the base datum is Cartesian, to WGS84 longitude, latitude and ellipsoidal height in metres.
    ''' Returns {-1, -1, -1} when the point cannot be converted.
    ''' </summary>
    Public Function coords_to_wgs(x As Double, y As Double, h As Double) As Double()
        Try
            If Base_station_frm.datum IsNot Nothing AndAlso Base_station_frm.datum.Format <> DatumFormat.Geographic Then
                Dim g = from_ecef(y, x, h) ' X is typed in the northing box (Label11), Y in the easting box
                Return {g(0), g(1), g(2)}
            End If
            Dim xy = {x, y}, z = {h}, r As Double()
            If Projection = "Local_CS" Or Projection = "XML" Then check_local()
            If is_feet AndAlso Projection <> "Local_CS" Then z(0) *= 0.3048
            Dim hm = z(0)
            Select Case Projection
                Case "WGS84" : r = {x, y, z(0)}
                Case "Local_CS" : r = to_global(xy, z)
                Case "XML" : r = to_geographic(get_xml(), xy, z)
                Case "GDA2020" : r = to_geographic("+proj=utm +zone=" & UTM_zone.ToString & " +south +ellps=GRS80 +towgs84=-0.06155,0.01087,0.04019,-0.0394924,-0.0327221,-0.0328979,9.994e-3 +units=m +no_defs", xy, z)
                Case "BW66s" : r = to_geographic("+proj=utm +zone=" & UTM_zone.ToString & " +south +ellps=aust_SA +towgs84=-122.14,-62.098,133.948,0.48055,0.452782,-0.10243,2.180868 +units=m +no_defs", xy, z)
                Case "BW66" : r = to_geographic("+proj=utm +zone=" & UTM_zone.ToString & " +south +ellps=aust_SA +towgs84=-79.735,-41.514,75.491,1.110166,2.485573,1.070099,2.182305 +units=m +no_defs", xy, z)
                Case "Higgins" : r = to_geographic("+proj=utm +zone=" & UTM_zone.ToString & " +south +ellps=aust_SA +towgs84=-116,-50.47,141.69,0.23,0.39,0.344,0.0983 +units=m +no_defs", xy, z)
                Case "Pcg94" : r = to_geographic("+proj=tmerc +lat_0=0 +lon_0=115.8166666666667 +k=0.9999990600000001 +x_0=50000 +y_0=3800000 +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs", xy, z)
                Case "Barron" : r = to_geographic("+proj=tmerc +lat_0=45.13333333333333 +lon_0=-91.85 +k=1.0000486665 +x_0=93150 +y_0=0.003048006096012192 +ellps=GRS80 +datum=NAD83 +to_meter=0.3048006096012192 +no_defs", xy, z)
                Case "WCCS" : r = to_geographic("+proj=tmerc +lat_0=45.1333333333333333 +lon_0=-91.85 +k=0.999996 +x_0=93150 +y_0=0 +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +to_meter=0.3048006096012192 +no_defs ", xy, z)
                Case "Spartanburg" : r = spartanburg_to_geo(x, y, z(0))
                Case "Harbor" : r = harbor_to_geo(x, y, z(0))
                Case "Tezak" : r = Tezak_to_geo(x, y, z(0))
                Case "TTI" : r = TTI_to_geo(x, y, z(0))
                Case "Valmy" : r = valmy_to_geo(x, y, z(0))
                Case "Ontario" : r = Ontario_to_geo(x, y, z(0))
                Case Else : r = to_geographic("", xy, z) ' Global, EPSG, Proj4, BL72, JGD: the shared projections
            End Select
            ' As in coords_to_projected, only GDA2020 and Local_CS carry the height through the
            ' transformation; the others keep the given height.
            Dim hEll As Double = If(Projection = "GDA2020" OrElse Projection = "Local_CS", r(2), hm)
            If geoid_name <> "Ellipsoid" AndAlso geoid_name <> "楕円体高" AndAlso Not geoid_name.Contains("GSIGEO2011") AndAlso Geoids.FindGeoid(geoid_name) Is Nothing Then define_geoid() ' the base's model, as update_prjs does for the photos
            If geoid_name <> "Ellipsoid" AndAlso geoid_name <> "楕円体高" AndAlso Not geoid_name.Contains("GSIGEO2011") Then
                Dim n As Double = interpolate_geoid(r(1), r(0))
                Dim geoid = Geoids.FindGeoid(geoid_name)
                If geoid.NoDataValue.HasValue AndAlso n = geoid.NoDataValue Then Return {-1, -1, -1}
                hEll += n
            End If
            Return {r(0), r(1), hEll}
        Catch ex As Exception
            Logging.Logger.Warn(ex, "coords_to_wgs failed")
            Return {-1, -1, -1}
        End Try
    End Function
End Class
