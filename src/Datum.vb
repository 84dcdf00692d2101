''' <summary>
''' How typed base-station coordinates are given (Base_station_frm.datum; Nothing means the chosen
''' coordinate system's own easting/northing or longitude/latitude).
''' </summary>
Public Class Datum
    Public Property Name As String
    Public Property Format As DatumFormat
End Class

''' <summary>Axis order of a registered datum's coordinates: XY is easting first, YX northing first.</summary>
Public Enum ProjectionFormat
    XY
    YX
End Enum

Public Class DatumDefinition
    Public Property Name As String
    Public Property Proj4String As String
    Public Property Format As ProjectionFormat
End Class

Public Module DatumRegistry
    Private ReadOnly Datums As DatumDefinition() = {
        New DatumDefinition With {.Name = "WGS84", .Proj4String = "+proj=longlat +datum=WGS84 +no_defs"},
        New DatumDefinition With {.Name = "GDA2020", .Proj4String = "+proj=longlat +ellps=GRS80 +towgs84=-0.06155,0.01087,0.04019,-0.0394924,-0.0327221,-0.0328979,9.994e-3 +no_defs"}}

    ''' <summary>The registered datum with this name (case-insensitive), or Nothing.</summary>
    Public Function GetDatumByName(name As String) As DatumDefinition
        Return Datums.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Module
