' Loads a tab-separated catalogue of CORS providers and stations and downloads one station's
' observation files for a time window. Until LoadData runs, Stations is empty, so GetStation
' returns Nothing and DownloadCorsDataAsync fails. A download tries each provider in turn and
' returns the file list of the first provider that gets through every URL without an exception.
' Each file is unpacked as it arrives; Unpack and ExpandUrl are shared so other code can fetch and
' expand archives the same way.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions

' One line of Data\providers.kgu: name <TAB> interval (s) <TAB> URL templates (space separated).
Public Class CorsProvider
    Public Property Name As String
    Public Property Interval As Integer
    Public Property UrlTemplates As String()
End Class

' One line of Data\stations.kgu: code <TAB> lat <TAB> lon <TAB> ellipsoidal height <TAB> providers (comma separated)
' [<TAB> first day <TAB> last day]. Also a row of the CORS grid.
Public Class CorsStation
    Public Property StationCode As String
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property Height As Double
    Public Property Providers As List(Of CorsProvider)
    Public Property FirstDay As Date = Date.MinValue
    ''' <summary>
    ''' MinValue and MaxValue mean no limit; a parsed last day is stored as midnight of the
    ''' following day.
    ''' </summary>
    Public Property LastDay As Date = Date.MaxValue
    ''' <summary>
    ''' Zero in catalogue entries; only copies made by WithDistance carry a value.
    ''' </summary>
    Public Property Distance As Double

    Public ReadOnly Property ProviderNames As String
        Get
            Return String.Join(", ", Providers.Select(Function(p) p.Name))
        End Get
    End Property

    Public ReadOnly Property IntervalsString As String
        Get
            ' Providers with intervals 30, 1 and 30 give "1, 30".
            Return String.Join(", ", Providers.Select(Function(p) p.Interval).Distinct().OrderBy(Function(i) i))
        End Get
    End Property

    Public Function WithDistance(d As Double) As CorsStation
        ' MemberwiseClone makes a shallow copy, so the copy shares the Providers list while the
        ' cached station keeps Distance 0.
        Dim copy = DirectCast(MemberwiseClone(), CorsStation)
        copy.Distance = d
        Return copy
    End Function
End Class

Public Class CorsService
    Public Property Stations As New List(Of CorsStation)
    Private loadedFrom As String

    Public Sub LoadData(providersPath As String, stationsPath As String)
        ' The key is both paths joined, so the same pair is not read again even if the files
        ' change on disk.
        If loadedFrom = providersPath & "|" & stationsPath Then Return
        ' Duplicate provider names make ToDictionary throw, and a station naming an unknown
        ' provider throws at the lookup below; in both cases Stations and loadedFrom keep their
        ' old values.
        Dim providers = Rows(providersPath).ToDictionary(Function(f) f(0), Function(f) New CorsProvider With {
            .Name = f(0), .Interval = CInt(f(1)), .UrlTemplates = f(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)})
        Stations = Rows(stationsPath).Select(Function(f) New CorsStation With {
            .StationCode = f(0), .Latitude = Num(f(1)), .Longitude = Num(f(2)), .Height = Num(f(3)),
            .Providers = f(4).Split(","c).Select(Function(n) providers(n.Trim())).ToList(),
            .FirstDay = If(f.Length > 5 AndAlso f(5) <> "", Date.Parse(f(5), CultureInfo.InvariantCulture), Date.MinValue),
            .LastDay = If(f.Length > 6 AndAlso f(6) <> "", Date.Parse(f(6), CultureInfo.InvariantCulture).AddDays(1), Date.MaxValue)}).ToList()
        loadedFrom = providersPath & "|" & stationsPath
    End Sub

    Private Shared Function Rows(path As String) As IEnumerable(Of String())
        ' Lines starting with "#" are skipped, but a "#" after leading spaces is not, because
        ' StartsWith looks at the untrimmed line.
        Return File.ReadAllLines(path).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split(ControlChars.Tab))
    End Function

    Private Shared Function Num(s As String) As Double
        ' Invariant culture keeps "151.2" valid on systems whose decimal separator is a comma.
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Public Function GetStation(name As String) As CorsStation
        Return Stations.FirstOrDefault(Function(s) String.Equals(s.StationCode, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Tries the station's providers in order; one file per hour ({h}/{HH} in the template) or per day otherwise.
    Public Async Function DownloadCorsDataAsync(stationName As String, startTime As Date, endTime As Date, exportPath As String) As Task(Of OperationResult(Of List(Of String)))
        Dim station = GetStation(stationName)
        If station Is Nothing Then Return OperationResult(Of List(Of String)).Failure($"Unknown station {stationName}")
        Directory.CreateDirectory(exportPath)
        Dim errors As New List(Of String)
        For Each provider In station.Providers
            Try
                Dim files As New List(Of String)
                For Each template In provider.UrlTemplates
                    Dim hourly = template.Contains("{h}") OrElse template.Contains("{HH}")
                    ' Hourly files start at the top of the start hour and daily files at midnight;
                    ' with a start at 13:47 and an end at 15:10, the hourly loop fetches 13, 14
                    ' and 15, since t <= endTime keeps the file that holds the end.
                    Dim t = If(hourly, startTime.Date.AddHours(startTime.Hour), startTime.Date)
                    While t <= endTime
                        Dim url = ExpandUrl(template, station.StationCode, t)
                        ' The local name is the last segment of the URL path; an existing file of
                        ' that name is overwritten.
                        Dim local = Path.Combine(exportPath, Path.GetFileName(New Uri(url).LocalPath))
                        Using web = Await HttpClientHelper.GetStreamWithRetryAsync(url), out = File.Create(local)
                            Await web.CopyToAsync(out)
                        End Using
                        files.Add(Unpack(local))
                        t = If(hourly, t.AddHours(1), t.AddDays(1))
                    End While
                Next
                ' Later providers are not tried once one succeeds; files already written by a
                ' failed provider stay in exportPath.
                Return OperationResult(Of List(Of String)).Success(files)
            Catch ex As Exception
                errors.Add($"{provider.Name}: {ex.Message}")
            End Try
        Next
        ' The message holds one "provider: error" entry per provider, joined with "; ".
        Return OperationResult(Of List(Of String)).Failure(String.Join("; ", errors))
    End Function

    ' Tokens: {site} {SITE} {yyyy} {yy} {ddd} {HH} {h} (hour letter a-x).
    Public Shared Function ExpandUrl(template As String, site As String, t As Date) As String
        ' Site "ABCD" at 2021-02-03 14:00 gives abcd, ABCD, 2021, 21, 034, 14 and "o" (a plus 14);
        ' hour 23 gives "x".
        Return template.Replace("{site}", site.ToLowerInvariant()).Replace("{SITE}", site.ToUpperInvariant()).
            Replace("{yyyy}", t.Year.ToString("0000")).Replace("{yy}", (t.Year Mod 100).ToString("00")).
            Replace("{ddd}", t.DayOfYear.ToString("000")).Replace("{HH}", t.Hour.ToString("00")).Replace("{h}", ChrW(AscW("a"c) + t.Hour))
    End Function

    ' .gz is inflated in place of the archive, then compact (Hatanaka) RINEX is expanded; returns the resulting path.
    Public Shared Function Unpack(file As String) As String
        If file.EndsWith(".gz", StringComparison.OrdinalIgnoreCase) Then
            ' "x.21o.gz" inflates to "x.21o", and the archive is then deleted.
            Dim target = file.Substring(0, file.Length - 3)
            Using gz As New GZipStream(IO.File.OpenRead(file), CompressionMode.Decompress), out = IO.File.Create(target)
                gz.CopyTo(out)
            End Using
            IO.File.Delete(file)
            file = target
        End If
        ' This matches ".crx" or two digits plus "d", such as ".21d"; when the conversion returns
        ' Nothing, the compact path is returned unchanged.
        If Regex.IsMatch(file, "\.(crx|\d{2}d)$", RegexOptions.IgnoreCase) Then file = If(RinexHelper.ConvertCompactRinexToRinex(file), file)
        Return file
    End Function
End Class
