' Lists the catalogue's CORS stations nearest to the flight that operated during it; distances in km, or miles for the US.
Public Class CorsStationResolver
    Private Const MaxStations As Integer = 20
    Private ReadOnly cache As CorsService

    Public Sub New(cache As CorsService)
        Me.cache = cache
    End Sub

    Public Function ResolveStations(providersPath As String, stationsPath As String, lat As Double, lon As Double, tStart As Date, tEnd As Date, isUS As Boolean) As List(Of CorsStation)
        cache.LoadData(providersPath, stationsPath)
        ' A station qualifies only if its dates cover the whole window, from tStart to tEnd.
        Return cache.Stations.Where(Function(s) s.FirstDay <= tStart AndAlso s.LastDay >= tEnd).
            Select(Function(s) s.WithDistance(Math.Round(DistanceKm(lat, lon, s.Latitude, s.Longitude) / If(isUS, 1.609344, 1.0), 1))).
            OrderBy(Function(s) s.Distance).Take(MaxStations).ToList()
    End Function

    Private Shared Function DistanceKm(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim r = Math.PI / 180
        Dim a = Math.Sin((lat2 - lat1) * r / 2) ^ 2 + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Sin((lon2 - lon1) * r / 2) ^ 2
        ' Haversine formula; 12742 km is twice the mean Earth radius of 6371 km.
        Return 12742 * Math.Asin(Math.Sqrt(a))
    End Function
End Class
