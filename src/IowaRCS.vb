' Holds a fixed table of fourteen Iowa regional zones, each pairing a display name, an EPSG code
' and an ESRI WKT definition, and turns a zone's WKT into a DotSpatial ProjectionInfo on request.
' DisplayNames and DisplayNamesWithCodes walk the table in its declared order so a caller can
' offer the choices. TryGetProjection takes one of the plain names back, finds the matching row
' and parses its WKT. Parsed results are kept in a module-level dictionary keyed by display name,
' so after a zone's first successful lookup its projection comes from the dictionary instead of
' being parsed again. The public functions need no particular call order.
Imports DotSpatial.Projections

''' <summary>
''' Iowa Regional Coordinate System (IaRCS) zones on NAD83-2011 using US survey feet.
''' </summary>
Public Module IowaRCS
    ''' <summary>
    ''' One immutable table row; all three fields are read-only and set only by the constructor, so
    ''' a zone never changes after the Zones array is built.
    ''' </summary>
    Private Class IarcsZone
        Public ReadOnly Name As String
        Public ReadOnly EpsgCode As Integer
        ''' <summary>
        ''' Text handed unchanged to ProjectionInfo.FromEsriString. In the table every
        ''' Lambert_Conformal_Conic entry uses a single standard parallel equal to its latitude of
        ''' origin, every Transverse_Mercator entry uses latitude of origin 40.25, and all end in
        ''' the US survey foot unit. False easting grows by one million per zone: zone n has
        ''' 10,500,000 + n × 1,000,000, so zone 01 gets 11,500,000 and zone 14 gets 24,500,000.
        ''' </summary>
        Public ReadOnly EsriWkt As String

        Public Sub New(name As String, epsgCode As Integer, esriWkt As String)
            Me.Name = name
            Me.EpsgCode = epsgCode
            Me.EsriWkt = esriWkt
        End Sub
    End Class

    ' ESRI-format WKT - DotSpatial reads ESRI WKT and exposes a ProjectionInfo straight away
    Private ReadOnly Zones As IarcsZone() = {
        New IarcsZone("IaRCS Zone 01 Spencer (NAD83-2011 US ft)", 7057, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_1"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",11500000.0],PARAMETER[""False_Northing"",9600000.0],PARAMETER[""Central_Meridian"",-95.25],PARAMETER[""Standard_Parallel_1"",43.2],PARAMETER[""Scale_Factor"",1.000052],PARAMETER[""Latitude_Of_Origin"",43.2],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 02 Mason City (NAD83-2011 US ft)", 7058, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_2"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",12500000.0],PARAMETER[""False_Northing"",9800000.0],PARAMETER[""Central_Meridian"",-92.75],PARAMETER[""Standard_Parallel_1"",43.1666666666667],PARAMETER[""Scale_Factor"",1.000043],PARAMETER[""Latitude_Of_Origin"",43.1666666666667],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 03 Elkader (NAD83-2011 US ft)", 7059, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_3"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",13500000.0],PARAMETER[""False_Northing"",8300000.0],PARAMETER[""Central_Meridian"",-91.2],PARAMETER[""Scale_Factor"",1.000035],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 04 Sioux City-Iowa Falls (NAD83-2011 US ft)", 7060, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_4"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",14500000.0],PARAMETER[""False_Northing"",8600000.0],PARAMETER[""Central_Meridian"",-94.8333333333333],PARAMETER[""Standard_Parallel_1"",42.5333333333333],PARAMETER[""Scale_Factor"",1.000045],PARAMETER[""Latitude_Of_Origin"",42.5333333333333],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 05 Waterloo (NAD83-2011 US ft)", 7061, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_5"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",15500000.0],PARAMETER[""False_Northing"",8900000.0],PARAMETER[""Central_Meridian"",-92.25],PARAMETER[""Standard_Parallel_1"",42.65],PARAMETER[""Scale_Factor"",1.000032],PARAMETER[""Latitude_Of_Origin"",42.65],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 06 Council Bluffs (NAD83-2011 US ft)", 7062, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_6"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",16500000.0],PARAMETER[""False_Northing"",6600000.0],PARAMETER[""Central_Meridian"",-95.7333333333333],PARAMETER[""Scale_Factor"",1.000039],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 07 Carroll-Atlantic (NAD83-2011 US ft)", 7063, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_7"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",17500000.0],PARAMETER[""False_Northing"",6800000.0],PARAMETER[""Central_Meridian"",-94.6333333333333],PARAMETER[""Scale_Factor"",1.000045],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 08 Ames-Des Moines (NAD83-2011 US ft)", 7064, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_8"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",18500000.0],PARAMETER[""False_Northing"",7000000.0],PARAMETER[""Central_Meridian"",-93.7166666666667],PARAMETER[""Scale_Factor"",1.000033],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 09 Newton (NAD83-2011 US ft)", 7065, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_9"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",19500000.0],PARAMETER[""False_Northing"",7200000.0],PARAMETER[""Central_Meridian"",-92.8166666666667],PARAMETER[""Scale_Factor"",1.000027],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 10 Cedar Rapids (NAD83-2011 US ft)", 7066, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_10"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",20500000.0],PARAMETER[""False_Northing"",8000000.0],PARAMETER[""Central_Meridian"",-91.6666666666667],PARAMETER[""Standard_Parallel_1"",41.8333333333333],PARAMETER[""Scale_Factor"",1.00002],PARAMETER[""Latitude_Of_Origin"",41.8333333333333],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 11 Dubuque-Davenport (NAD83-2011 US ft)", 7067, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_11"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",21500000.0],PARAMETER[""False_Northing"",7600000.0],PARAMETER[""Central_Meridian"",-90.5333333333333],PARAMETER[""Scale_Factor"",1.000027],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 12 Red Oak-Ottumwa (NAD83-2011 US ft)", 7068, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_12"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",22500000.0],PARAMETER[""False_Northing"",6200000.0],PARAMETER[""Central_Meridian"",-93.75],PARAMETER[""Standard_Parallel_1"",40.9166666666667],PARAMETER[""Scale_Factor"",1.000037],PARAMETER[""Latitude_Of_Origin"",40.9166666666667],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 13 Fairfield (NAD83-2011 US ft)", 7069, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_13"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",23500000.0],PARAMETER[""False_Northing"",6400000.0],PARAMETER[""Central_Meridian"",-91.9166666666667],PARAMETER[""Scale_Factor"",1.00002],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]"),
        New IarcsZone("IaRCS Zone 14 Burlington (NAD83-2011 US ft)", 7070, "PROJCS[""NAD_1983_(2011)_IaRCS_zone_14"",GEOGCS[""GCS_NAD_1983_2011"",DATUM[""D_NAD_1983_2011"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",24500000.0],PARAMETER[""False_Northing"",6200000.0],PARAMETER[""Central_Meridian"",-91.25],PARAMETER[""Scale_Factor"",1.000018],PARAMETER[""Latitude_Of_Origin"",40.25],UNIT[""US survey foot"",0.304800609601219]]")
    }

    ''' <summary>
    ''' Filled lazily by TryGetProjection and never cleared. Keys are display names, not EPSG codes,
    ''' and only names that matched a table row are added, so it holds at most fourteen entries.
    ''' Later lookups return the instance that was stored, so every caller shares one ProjectionInfo
    ''' object per zone.
    ''' </summary>
    Private ReadOnly ProjectionCache As New Dictionary(Of String, ProjectionInfo)

    ''' <summary>
    ''' Lazy iterator in table order. These exact strings are the keys TryGetProjection accepts.
    ''' </summary>
    Public Iterator Function DisplayNames() As IEnumerable(Of String)
        For Each zone In Zones
            Yield zone.Name
        Next
    End Function

    ''' <summary>
    ''' Passes each name and EPSG code to ProjectionCatalogue.FormatWithCode, again in table order.
    ''' TryGetProjection matches only against the plain Name field, not against these formatted
    ''' strings.
    ''' </summary>
    Public Iterator Function DisplayNamesWithCodes() As IEnumerable(Of String)
        For Each zone In Zones
            Yield ProjectionCatalogue.FormatWithCode(zone.Name, zone.EpsgCode)
        Next
    End Function

    ''' <summary>
    ''' Returns False when no zone has this name; in that case projection is never assigned and
    ''' keeps whatever the caller passed. Returns True with a parsed or cached ProjectionInfo
    ''' otherwise. If parsing throws, the exception reaches the caller and nothing is cached.
    ''' </summary>
    Public Function TryGetProjection(displayName As String, ByRef projection As ProjectionInfo) As Boolean
        ' Linear scan over the fourteen rows using VB string equality. It runs on every call, even
        ' when the projection is already cached.
        Dim zone = Zones.FirstOrDefault(Function(z) z.Name = displayName)
        If zone Is Nothing Then Return False

        ' TryGetValue writes straight into the ByRef argument. On a miss it sets projection to
        ' Nothing, which the next line then overwrites.
        If Not ProjectionCache.TryGetValue(displayName, projection) Then
            projection = ProjectionInfo.FromEsriString(zone.EsriWkt)
            ' Stored only after FromEsriString returns, so a WKT that fails to parse is retried on
            ' the next call.
            ProjectionCache(displayName) = projection
        End If

        Return True
    End Function
End Module
