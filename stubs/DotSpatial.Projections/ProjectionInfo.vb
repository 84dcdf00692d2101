' Stand-in for the DotSpatial.Projections library (not served by any registry here), with only the members
' PhotoPPK calls. Map projections are computed by ProjNET 2.0.0; datum shifts are +towgs84 (7-parameter
' Helmert through geocentric XYZ, heights included). NTv2 grid shifts (@OSTN15_2, @A66_NAT, @germany ...)
' are not available: NadGrids/DatumType.GridShift are kept but ignored and the datum's towgs84 is used.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace DotSpatial.Projections
    Public Enum DatumType
        Unknown
        WGS84
        Param3
        Param7
        GridShift
    End Enum

    Public Class Datum
        Public Property DatumType As DatumType = DatumType.WGS84
        Public Property NadGrids As String()
    End Class

    Public Class GeographicInfo
        Public Property Name As String = ""
        Public Property Datum As New Datum
    End Class

    Public Class LinearUnit
        Public Property Name As String = "Meter"
        Public Property Meters As Double = 1
    End Class

    Public Class ProjectionTransform
        Public Property Proj4Name As String
    End Class

    Public Class GridShift
        ''' <summary>No grid files are read by the stand-in (see the top comment).</summary>
        Public Shared Sub InitializeExternalGrids(path As String, recursive As Boolean)
        End Sub
    End Class

    Public Class ProjectionInfo
        Public Property Name As String
        Public Property GeographicInfo As New GeographicInfo
        Public Property Transform As ProjectionTransform
        Public Property Unit As New LinearUnit
        Friend A As Double = 6378137, F As Double = 1 / 298.257223563
        Friend ToWgs84 As Double() = New Double(6) {}
        Friend Pcs As ProjectedCoordinateSystem
        Private _fwd, _inv As MathTransform
        Private _text As String

        Private Shared ReadOnly Ellipsoids As New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase) From {
            {"WGS84", {6378137, 298.257223563}}, {"GRS80", {6378137, 298.257222101}}, {"intl", {6378388, 297}},
            {"aust_SA", {6378160, 298.25}}, {"clrk66", {6378206.4, 294.978698213898}}, {"clrk80", {6378249.145, 293.465}},
            {"bessel", {6377397.155, 299.1528128}}, {"airy", {6377563.396, 299.3249646}}, {"mod_airy", {6377340.189, 299.3249646}},
            {"krass", {6378245, 298.3}}, {"WGS72", {6378135, 298.26}}, {"GRS67", {6378160, 298.247167427}}}
        ' +datum=: ellipsoid, towgs84, GCS name
        Private Shared ReadOnly Datums As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
            {"WGS84", {"WGS84", "0,0,0", "GCS_WGS_1984"}}, {"NAD83", {"GRS80", "0,0,0", "GCS_North_American_1983"}},
            {"NAD27", {"clrk66", "-8,160,176", "GCS_North_American_1927"}},
            {"OSGB36", {"airy", "446.448,-125.157,542.06,0.15,0.247,0.842,-20.489", "GCS_OSGB_1936"}},
            {"potsdam", {"bessel", "598.1,73.7,418.2,0.202,0.045,-2.455,6.7", "GCS_Deutsches_Hauptdreiecksnetz"}},
            {"nzgd49", {"intl", "59.47,-5.04,187.44,0.47,-0.1,1.024,-4.5993", "GCS_New_Zealand_1949"}}}
        ' proj4 name -> ProjNET projection class
        Private Shared ReadOnly Projections As New Dictionary(Of String, String) From {
            {"tmerc", "Transverse_Mercator"}, {"utm", "Transverse_Mercator"}, {"etmerc", "Transverse_Mercator"},
            {"lcc", "Lambert_Conformal_Conic_2SP"}, {"sterea", "Oblique_Stereographic"}, {"merc", "Mercator_1SP"},
            {"aea", "Albers_Conic_Equal_Area"}, {"laea", "Lambert_Azimuthal_Equal_Area"}, {"cass", "Cassini_Soldner"}, {"poly", "Polyconic"}}

        Public Shared Function FromProj4String(proj4 As String) As ProjectionInfo
            Dim p As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each t In proj4.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim kv = t.TrimStart("+"c).Split({"="c}, 2)
                If kv(0) <> "" Then p(kv(0)) = If(kv.Length > 1, kv(1), "")
            Next
            Dim r As New ProjectionInfo With {._text = proj4, .Name = ""}
            Dim v = Function(key As String, def As Double) If(p.ContainsKey(key), N(p(key)), def)
            Dim ell = "WGS84", tow = "0,0,0"
            If p.ContainsKey("datum") AndAlso Datums.ContainsKey(p("datum")) Then
                Dim dt = Datums(p("datum"))
                ell = dt(0) : tow = dt(1) : r.GeographicInfo.Name = dt(2)
            End If
            If p.ContainsKey("ellps") Then ell = p("ellps")
            If p.ContainsKey("towgs84") Then tow = p("towgs84")
            ' Only the twelve ellipsoid names in Ellipsoids are known here. The lookup runs before
            ' +a or +rf is read, so any other +ellps name throws KeyNotFoundException.
            ' DotSpatial's own list of proj4 ellipsoid names is much longer.
            r.A = v("a", Ellipsoids(ell)(0))
            r.F = If(p.ContainsKey("b"), 1 - v("b", 0) / r.A, 1 / v("rf", Ellipsoids(ell)(1)))
            Dim tw = tow.Split(","c).Select(AddressOf N).ToArray()
            Array.Copy(tw, r.ToWgs84, tw.Length)
            r.GeographicInfo.Datum.DatumType = If(tw.Any(Function(x) x <> 0), If(tw.Length > 3, DatumType.Param7, DatumType.Param3), DatumType.WGS84)
            Dim proj = If(p.ContainsKey("proj"), p("proj"), "longlat")
            r.Transform = New ProjectionTransform With {.Proj4Name = If(proj = "latlong" OrElse proj = "lonlat", "longlat", proj)}
            If r.Transform.Proj4Name = "longlat" Then Return r
            ' Any +proj other than longlat, latlong, lonlat or the ten names in Projections throws
            ' NotSupportedException here. DotSpatial itself implements many more projections.
            If Not Projections.ContainsKey(proj) Then Throw New NotSupportedException("Projection not supported by the stand-in: " & proj)

            Dim m = v("to_meter", If(p.ContainsKey("units") AndAlso p("units") = "us-ft", 1200 / 3937, If(p.ContainsKey("units") AndAlso p("units") = "ft", 0.3048, 1)))
            r.Unit = New LinearUnit With {.Meters = m, .Name = If(Math.Abs(m - 1200 / 3937) < 0.000000001, "Foot_US", If(Math.Abs(m - 0.3048) < 0.000000001, "Foot", "Meter"))}
            Dim lat0 = v("lat_0", 0), lon0 = v("lon_0", 0), k = v("k", v("k_0", 1)), x0 = v("x_0", 0), y0 = v("y_0", 0)
            If proj = "utm" Then
                Dim zone = CInt(v("zone", 1))
                lon0 = zone * 6 - 183 : k = 0.9996 : x0 = 500000 : y0 = If(p.ContainsKey("south"), 10000000, 0)
            End If
            Dim cls = Projections(proj), um = m
            Dim lat1 = v("lat_1", v("lat_ts", lat0))
            If proj = "lcc" Then um = m / k : k = 1 ' 1SP scale factor: ProjNET output scaled through the unit
            If proj = "merc" AndAlso p.ContainsKey("lat_ts") Then cls = "Mercator_2SP"
            Dim prm = {"latitude_of_origin", lat0, "latitude_of_center", lat0, "central_meridian", lon0, "longitude_of_center", lon0,
                       "standard_parallel_1", lat1, "standard_parallel_2", v("lat_2", lat1), "scale_factor", k,
                       "false_easting", x0 / m, "false_northing", y0 / m}
            Dim w As New Text.StringBuilder($"PROJCS[""p"",GEOGCS[""g"",DATUM[""d"",SPHEROID[""s"",{D(r.A)},{D(1 / r.F)}]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""{cls}""]")
            For i = 0 To prm.Length - 1 Step 2
                w.Append($",PARAMETER[""{prm(i)}"",{D(prm(i + 1))}]")
            Next
            w.Append($",UNIT[""u"",{D(um)}]]")
            r.Pcs = CType(New CoordinateSystemFactory().CreateFromWkt(w.ToString()), ProjectedCoordinateSystem)
            Return r
        End Function

        Public Shared Function FromEsriString(wkt As String) As ProjectionInfo
            ' ESRI writes a one-parallel Lambert with a scale factor; ProjNET wants two parallels, so it
            ' becomes a tangent cone and the scale factor goes into the unit, as in FromProj4String.
            Dim unit = Regex.Match(wkt, "UNIT\[""([^""]*)"",([\d.]+)\]\]$"), kf = Regex.Match(wkt, "Scale_Factor"",([\d.]+)\]")
            If wkt.Contains("PROJECTION[""Lambert_Conformal_Conic""]") AndAlso Not wkt.Contains("Standard_Parallel_2") AndAlso kf.Success Then
                wkt = wkt.Substring(0, unit.Groups(2).Index) & D(N(unit.Groups(2).Value) / N(kf.Groups(1).Value)) & "]]"
                wkt = wkt.Replace("PROJECTION[""Lambert_Conformal_Conic""]", $"PROJECTION[""Lambert_Conformal_Conic_2SP""],PARAMETER[""Standard_Parallel_2"",{Regex.Match(wkt, "Standard_Parallel_1"",([-\d.]+)\]").Groups(1).Value}]")
            End If
            Dim cs = New CoordinateSystemFactory().CreateFromWkt(wkt)
            Dim r As New ProjectionInfo With {._text = wkt, .Name = cs.Name}
            Dim gcs = TryCast(cs, GeographicCoordinateSystem)
            r.Pcs = TryCast(cs, ProjectedCoordinateSystem)
            If r.Pcs IsNot Nothing Then
                gcs = r.Pcs.GeographicCoordinateSystem
                r.Unit = New LinearUnit With {.Name = unit.Groups(1).Value, .Meters = N(unit.Groups(2).Value)}
            End If
            r.Transform = New ProjectionTransform With {.Proj4Name = If(r.Pcs Is Nothing, "longlat", r.Pcs.Projection.ClassName.ToLowerInvariant())}
            r.GeographicInfo.Name = gcs.Name
            r.A = gcs.HorizontalDatum.Ellipsoid.SemiMajorAxis
            r.F = 1 / gcs.HorizontalDatum.Ellipsoid.InverseFlattening
            Dim t = gcs.HorizontalDatum.Wgs84Parameters
            If t IsNot Nothing Then r.ToWgs84 = {t.Dx, t.Dy, t.Dz, t.Ex, t.Ey, t.Ez, t.Ppm}
            Return r
        End Function

        ''' <summary>Systems of the stand-in catalogue by EPSG (or ESRI) code, plus 4326.</summary>
        Public Shared Function FromEpsgCode(code As Integer) As ProjectionInfo
            If code = 4326 Then Return KnownCoordinateSystems.Geographic.World.WGS1984
            Return KnownCoordinateSystems.Projected.ByCode(code)
        End Function

        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Name), _text, Name)
        End Function

        Private Shared Function N(s As String) As Double
            Return Double.Parse(s, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function D(x As Double) As String
            Return x.ToString("0.###############", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Grid coordinates to longitude/latitude in degrees on this system's own datum.</summary>
        Friend Function ToGeographic(x As Double, y As Double) As Double()
            If Pcs Is Nothing Then Return {x, y}
            If _inv Is Nothing Then _inv = New CoordinateTransformationFactory().CreateFromCoordinateSystems(Pcs, Pcs.GeographicCoordinateSystem).MathTransform
            Return _inv.Transform(New Double() {x, y})
        End Function

        Friend Function FromGeographic(lon As Double, lat As Double) As Double()
            If Pcs Is Nothing Then Return {lon, lat}
            If _fwd Is Nothing Then _fwd = New CoordinateTransformationFactory().CreateFromCoordinateSystems(Pcs.GeographicCoordinateSystem, Pcs).MathTransform
            Return _fwd.Transform(New Double() {lon, lat})
        End Function

        Friend Function SameDatum(o As ProjectionInfo) As Boolean
            Return A = o.A AndAlso F = o.F AndAlso ToWgs84.SequenceEqual(o.ToWgs84)
        End Function
    End Class

    Public NotInheritable Class Reproject
        ''' <summary>Transforms numPoints points in place: xy holds x,y pairs (degrees when geographic), z heights.</summary>
        Public Shared Sub ReprojectPoints(xy As Double(), z As Double(), source As ProjectionInfo, dest As ProjectionInfo, startIndex As Integer, numPoints As Integer)
            For i = startIndex To startIndex + numPoints - 1
                Dim g = source.ToGeographic(xy(2 * i), xy(2 * i + 1))
                Dim h = If(z Is Nothing, 0.0, z(i))
                If Not source.SameDatum(dest) Then
                    Dim c = Helmert(ToEcef(g(0), g(1), h, source.A, source.F), source.ToWgs84, False)
                    g = ToGeodetic(Helmert(c, dest.ToWgs84, True), dest.A, dest.F)
                    h = g(2)
                End If
                Dim p = dest.FromGeographic(g(0), g(1))
                xy(2 * i) = p(0) : xy(2 * i + 1) = p(1)
                If z IsNot Nothing Then z(i) = h
            Next
        End Sub

        Private Shared Function ToEcef(lon As Double, lat As Double, h As Double, a As Double, f As Double) As Double()
            Dim e2 = f * (2 - f), la = lat * Math.PI / 180, lo = lon * Math.PI / 180
            Dim n = a / Math.Sqrt(1 - e2 * Math.Sin(la) ^ 2)
            Return {(n + h) * Math.Cos(la) * Math.Cos(lo), (n + h) * Math.Cos(la) * Math.Sin(lo), (n * (1 - e2) + h) * Math.Sin(la)}
        End Function

        Private Shared Function ToGeodetic(c As Double(), a As Double, f As Double) As Double()
            Dim e2 = f * (2 - f), p = Math.Sqrt(c(0) ^ 2 + c(1) ^ 2), lat = Math.Atan2(c(2), p * (1 - e2)), n = a
            For i = 1 To 8
                n = a / Math.Sqrt(1 - e2 * Math.Sin(lat) ^ 2)
                lat = Math.Atan2(c(2) + e2 * n * Math.Sin(lat), p)
            Next
            Dim h = p * Math.Cos(lat) + c(2) * Math.Sin(lat) - a * a / n
            Return {Math.Atan2(c(1), c(0)) * 180 / Math.PI, lat * 180 / Math.PI, h}
        End Function

        ''' <summary>Position-vector Helmert to WGS84 (rotations in arc-seconds, scale in ppm), or its inverse.</summary>
        Private Shared Function Helmert(c As Double(), t As Double(), inverse As Boolean) As Double()
            Dim s = Math.PI / 180 / 3600, rx = t(3) * s, ry = t(4) * s, rz = t(5) * s, m = 1 + t(6) / 1000000.0
            If Not inverse Then Return {t(0) + m * (c(0) - rz * c(1) + ry * c(2)), t(1) + m * (rz * c(0) + c(1) - rx * c(2)), t(2) + m * (-ry * c(0) + rx * c(1) + c(2))}
            Dim x = (c(0) - t(0)) / m, y = (c(1) - t(1)) / m, z = (c(2) - t(2)) / m
            Return {x + rz * y - ry * z, -rz * x + y + rx * z, ry * x - rx * y + z}
        End Function
    End Class
End Namespace
