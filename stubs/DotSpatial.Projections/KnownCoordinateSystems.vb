' Stand-in for DotSpatial's KnownCoordinateSystems: a small catalogue (Catalogue.txt plus generated UTM/MGA/NTM
' zones) with the category names PhotoPPK lists. Each entry is a proj4 definition read by ProjectionInfo.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace DotSpatial.Projections
    Public Class CoordinateSystemCategory
        Private ReadOnly _defs As New Dictionary(Of String, String)
        Private ReadOnly _cache As New Dictionary(Of String, ProjectionInfo)
        Friend ReadOnly Codes As New Dictionary(Of Integer, String)

        Public ReadOnly Property Names As String()
            Get
                Return _defs.Keys.ToArray()
            End Get
        End Property

        ''' <summary>The named system (the same object on every call), or Nothing if the category has no such name.</summary>
        Public Function GetProjection(name As String) As ProjectionInfo
            Dim p As ProjectionInfo = Nothing
            SyncLock _cache
                If Not _cache.TryGetValue(name, p) AndAlso _defs.ContainsKey(name) Then
                    p = ProjectionInfo.FromProj4String(_defs(name))
                    ' ESRI-style name, e.g. AGD1966AMGZone55 -> AGD_1966_AMG_Zone_55
                    p.Name = Regex.Replace(name, "(?<=[a-z])(?=[A-Z0-9])|(?<=[0-9])(?=[A-Za-z])|(?<=[A-Z])(?=[0-9]|[A-Z][a-z])", "_")
                    _cache(name) = p
                End If
            End SyncLock
            Return p
        End Function

        Friend Sub Add(name As String, code As Integer, proj4 As String)
            _defs(name) = proj4
            If code <> 0 Then Codes(code) = name
        End Sub
    End Class

    Public Class UtmNad1983
        Inherits CoordinateSystemCategory
        ''' <summary>
        ''' Only zone 17N has a property here. The other zones added in ProjectedSystems are reached
        ''' only by name through GetProjection, whereas DotSpatial's class has a member for each
        ''' zone.
        ''' </summary>
        Public ReadOnly Property NAD1983UTMZone17N As ProjectionInfo
            Get
                Return GetProjection("NAD1983UTMZone17N")
            End Get
        End Property
    End Class

    Public Class WorldSystems
        Public ReadOnly WGS1984 As ProjectionInfo = ProjectionInfo.FromProj4String("+proj=longlat +datum=WGS84 +no_defs")
        Public Sub New()
            WGS1984.Name = "GCS_WGS_1984"
        End Sub
    End Class

    Public Class GeographicSystems
        Public ReadOnly World As New WorldSystems
    End Class

    Public Class ProjectedSystems
        ''' <summary>
        ''' Each category here is a plain CoordinateSystemCategory filled from the catalogue and
        ''' reached through Names and GetProjection; in DotSpatial each category is its own class
        ''' with a member for each system.
        ''' </summary>
        Public ReadOnly Africa, Asia, Europe, NationalGrids, NationalGridsAustralia, NationalGridsCanada, NationalGridsIndia,
            NationalGridsNewZealand, NationalGridsNorway, NationalGridsSweden, NorthAmerica, Wisconsin, Nad1983IntlFeet,
            StatePlaneNad1983, StatePlaneNad1983Feet, StatePlaneNad1927, Polar, SouthAmerica, UtmWgs1984, WorldSpheroid As New CoordinateSystemCategory
        Public ReadOnly UtmNad1983 As New UtmNad1983
        ' Systems reachable only by code (JGD2011 plane zones, GDA2020 MGA)
        Private ReadOnly Other As New CoordinateSystemCategory
        Private ReadOnly All As New Dictionary(Of String, CoordinateSystemCategory)

        Public Sub New()
            For Each f In GetType(ProjectedSystems).GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If TypeOf f.GetValue(Me) Is CoordinateSystemCategory Then All(f.Name) = DirectCast(f.GetValue(Me), CoordinateSystemCategory)
            Next
            Dim cat As CoordinateSystemCategory = Nothing, tail = ""
            Using r As New StreamReader(GetType(ProjectedSystems).Assembly.GetManifestResourceStream("Catalogue.txt"))
                Do
                    Dim line = r.ReadLine()
                    If line Is Nothing Then Exit Do
                    If line.StartsWith("[") Then
                        cat = All(line.Substring(1, line.IndexOf("]"c) - 1)) : tail = line.Substring(line.IndexOf("]"c) + 1)
                    ElseIf line <> "" AndAlso Not line.StartsWith("#") Then
                        Dim f = line.Split("|"c), p = f(f.Length - 1) & tail
                        If f.Length = 5 Then ' State Plane NAD83: metres, US survey feet, international feet
                            StatePlaneNad1983.Add("NAD1983StatePlane" & f(0), CInt(f(1)), p)
                            StatePlaneNad1983Feet.Add("NAD1983StatePlane" & f(0) & "Feet", CInt(f(2)), p & " +units=us-ft")
                            If f(3) <> "0" Then Nad1983IntlFeet.Add("NAD1983StatePlane" & f(0) & "FeetIntl", CInt(f(3)), p & " +units=ft")
                        Else
                            cat.Add(f(0), CInt(f(1)), p)
                        End If
                    End If
                Loop
            End Using
            For z = 1 To 60
                UtmWgs1984.Add("WGS1984UTMZone" & z & "N", 32600 + z, $"+proj=utm +zone={z} +datum=WGS84")
            Next
            For z = 1 To 60
                UtmWgs1984.Add("WGS1984UTMZone" & z & "S", 32700 + z, $"+proj=utm +zone={z} +south +datum=WGS84")
            Next
            For z = 1 To 23
                UtmNad1983.Add("NAD1983UTMZone" & z & "N", 26900 + z, $"+proj=utm +zone={z} +datum=NAD83")
            Next
            For z = 48 To 58
                NationalGridsAustralia.Add("AGD1966AMGZone" & z, 20200 + z, $"+proj=utm +zone={z} +south +ellps=aust_SA +towgs84=-117.808,-51.681,137.784,0.303,0.446,0.234,-0.29")
                NationalGridsAustralia.Add("AGD1984AMGZone" & z, 20300 + z, $"+proj=utm +zone={z} +south +ellps=aust_SA +towgs84=-117.763,-51.51,139.061,0.292,0.443,0.277,-0.191")
                NationalGridsAustralia.Add("GDA1994MGAZone" & z, 28300 + z, $"+proj=utm +zone={z} +south +ellps=GRS80")
                Other.Add("GDA2020MGAZone" & z, 7800 + z, $"+proj=utm +zone={z} +south +ellps=GRS80")
            Next
            For z = 7 To 22
                NationalGridsCanada.Add("NAD1983CSRSUTMZone" & z & "N", 0, $"+proj=utm +zone={z} +ellps=GRS80")
            Next
            For z = 28 To 38
                Europe.Add("ETRS1989UTMZone" & z & "N", 25800 + z, $"+proj=utm +zone={z} +ellps=GRS80")
            Next
            For z = 5 To 30
                NationalGridsNorway.Add("ETRS1989NTMZone" & z, 5100 + z, $"+proj=tmerc +lat_0=58 +lon_0={z}.5 +k=1 +x_0=100000 +y_0=1000000 +ellps=GRS80")
            Next
            For z = 17 To 25
                SouthAmerica.Add("SIRGAS2000UTMZone" & z & "S", 31960 + z, $"+proj=utm +zone={z} +south +ellps=GRS80")
            Next
        End Sub

        ''' <summary>Finds a system by its catalogue name in any category, or Nothing.</summary>
        Public Function GetProjection(name As String) As ProjectionInfo
            Return All.Values.Select(Function(c) c.GetProjection(name)).FirstOrDefault(Function(p) p IsNot Nothing)
        End Function

        Friend Function ByCode(code As Integer) As ProjectionInfo
            Dim c = All.Values.FirstOrDefault(Function(x) x.Codes.ContainsKey(code))
            Return c?.GetProjection(c.Codes(code))
        End Function
    End Class

    Public NotInheritable Class KnownCoordinateSystems
        Public Shared ReadOnly Geographic As New GeographicSystems
        Public Shared ReadOnly Projected As New ProjectedSystems
    End Class
End Namespace
