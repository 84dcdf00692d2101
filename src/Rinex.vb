Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Reads RINEX 2/3 observation and navigation files (and Compact RINEX through RinexHelper):
''' header facts, observation window and interval, navigation coverage.
''' </summary>
Public Class Rinex
    Public Property RinexInfo As RinexInfo

    ''' <summary>First header record: format version, file type (column 21) and satellite system (column 41).</summary>
    Public Class VersionType
        Public Version As Double
        Public FileType As Char
        Public SatelliteSystem As Char
        Public Compact As Boolean
        Public Function IsObs() As Boolean
            Return FileType = "O"c
        End Function
        ' RINEX 3/4 "N"; RINEX 2 also G (GLONASS), H (SBAS), L (Galileo), Q (QZSS), F (BeiDou).
        Public Function IsNav() As Boolean
            Return "NGHLQF".IndexOf(FileType) >= 0
        End Function
    End Class

    Private Shared ReadOnly NavExtension As New Regex("\.([a-z]?nav|rnx|\d\d[nglqfhp])$", RegexOptions.IgnoreCase)
    ' Navigation record line: RINEX 3/4 "G01 2026 03 02 00 00 00", RINEX 2 " 1 26  3  2  0  0  0.0".
    Private Shared ReadOnly NavEpoch As New Regex("^(?:[A-Z]\d\d (?<y>\d{4})|[ \d]\d (?<y>[ \d]\d)) (?<mo>[ \d]\d) (?<d>[ \d]\d) (?<h>[ \d]\d) (?<mi>[ \d]\d) ?(?<s>[ \d]?\d(?:\.\d+)?)")
    ' RINEX 2 observation epoch line " 26  3  2  0 59 30.0000000  0  9G03...".
    Private Shared ReadOnly ObsEpoch2 As New Regex("^ (?<y>[ \d]\d) (?<mo>[ \d]\d) (?<d>[ \d]\d) (?<h>[ \d]\d) (?<mi>[ \d]\d) (?<s>[ \d]\d\.\d{7})  [0-6]")

    Private Shared Function Label(line As String) As String
        Return If(line.Length > 60, line.Substring(60).Trim(), "")
    End Function

    Private Shared Function Num(s As String) As Double
        Dim v As Double
        Double.TryParse(s.Trim().Replace("D", "E"), NumberStyles.Float, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    Private Shared Function Field(line As String, start As Integer, length As Integer) As String
        Return If(line.Length > start, line.Substring(start, Math.Min(length, line.Length - start)), "")
    End Function

    ''' <summary>Header lines up to END OF HEADER, the Compact RINEX lines left out.</summary>
    Private Shared Iterator Function HeaderLines(path As String) As IEnumerable(Of String)
        For Each line In File.ReadLines(path)
            If Label(line).StartsWith("CRINEX") Then Continue For
            Yield line
            If Label(line) = "END OF HEADER" Then Return
        Next
    End Function

    Private Shared Function ToDate(m As Match) As DateTime
        Dim y = CInt(m.Groups("y").Value)
        If y < 100 Then y += If(y < 80, 2000, 1900)
        Return New DateTime(y, CInt(m.Groups("mo").Value), CInt(m.Groups("d").Value), CInt(m.Groups("h").Value), CInt(m.Groups("mi").Value), 0).AddSeconds(Num(m.Groups("s").Value))
    End Function

    ''' <summary>Nothing when the file is missing or does not start with a RINEX VERSION / TYPE record.</summary>
    Public Function GetVersionAndType(path As String) As VersionType
        Try
            Dim first = File.ReadLines(path).FirstOrDefault()
            Dim line = HeaderLines(path).FirstOrDefault()
            If line Is Nothing OrElse Label(line) <> "RINEX VERSION / TYPE" Then Return Nothing
            Dim version As Double
            If Not Double.TryParse(line.Substring(0, 9), NumberStyles.Float, CultureInfo.InvariantCulture, version) Then Return Nothing
            Return New VersionType With {.Version = version, .FileType = Char.ToUpper(line(20)), .SatelliteSystem = line(40),
                .Compact = Label(first).StartsWith("CRINEX")}
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the header and the epoch times of an observation file into RinexInfo (Nothing when the
    ''' file is not a readable observation file). Compact RINEX is converted first. Only the header
    ''' and epoch lines are read, for any base_only.
    ''' </summary>
    Public Function Read(path As String, Optional base_only As Integer = 0) As Rinex
        RinexInfo = Nothing
        Dim vt = GetVersionAndType(path)
        If vt Is Nothing OrElse Not vt.IsObs() Then Return Me
        If vt.Compact Then path = RinexHelper.ConvertCompactRinexToRinex(path)
        If path Is Nothing Then Return Me
        Dim info As New RinexInfo With {.Datum = "WGS84"}
        Dim headerInterval = 0.0, inHeader = True
        Dim first As DateTime? = Nothing, last As DateTime? = Nothing
        For Each line In File.ReadLines(path)
            If inHeader Then
                Select Case Label(line)
                    Case "APPROX POSITION XYZ"
                        Dim p As New PositionXYZ(Num(Field(line, 0, 14)), Num(Field(line, 14, 14)), Num(Field(line, 28, 14)))
                        If p.X <> 0 OrElse p.Y <> 0 OrElse p.Z <> 0 Then info.PositionXYZ = p
                    Case "ANT # / TYPE" : info.AntennaType = Field(line, 20, 20).Trim()
                    Case "ANTENNA: DELTA H/E/N" : info.AntennaHeight = Num(Field(line, 0, 14))
                    Case "ANTENNA: PHASECENTER" : If info.PhaseCenterUp = 0 Then info.PhaseCenterUp = Num(Field(line, 28, 14))
                    Case "INTERVAL" : headerInterval = Num(Field(line, 0, 10))
                    Case "LEAP SECONDS" : info.LeapSeconds = CInt(Num(Field(line, 0, 6)))
                    Case "END OF HEADER" : inHeader = False
                End Select
                If Field(line, 0, 60).Contains("GDA2020") Then info.Datum = "GDA2020"
                Continue For
            End If
            Dim t As DateTime? = Nothing
            If vt.Version >= 3 Then
                If line.StartsWith(">") Then t = RinexObsMerger.ParseEpochLine(line)
            Else
                Dim m = ObsEpoch2.Match(line)
                If m.Success Then t = ToDate(m)
            End If
            If Not t.HasValue Then Continue For
            If last.HasValue AndAlso t.Value > last.Value Then
                Dim stepSeconds = Math.Round((t.Value - last.Value).TotalSeconds, 3)
                If info.Interval = 0 OrElse stepSeconds < info.Interval Then info.Interval = stepSeconds
            End If
            If Not first.HasValue Then first = t
            last = t
        Next
        If info.Interval = 0 Then info.Interval = headerInterval
        info.FirstEpoch = If(first, DateTime.MinValue)
        info.LastEpoch = If(last, DateTime.MinValue)
        If first.HasValue Then
            info.UtcStartTime = first.Value.AddSeconds(-info.LeapSeconds)
            info.UtcEndTime = last.Value.AddSeconds(-info.LeapSeconds)
        End If
        RinexInfo = info
        Return Me
    End Function

    ''' <summary>Observation codes per satellite system ("G", "R", "E", "C", "J" ...); RINEX 2 types go under the header's system (GPS when mixed).</summary>
    Public Function GetObservationCodes(path As String) As Dictionary(Of String, List(Of String))
        Dim codes As New Dictionary(Of String, List(Of String))
        Dim vt = GetVersionAndType(path)
        If vt Is Nothing OrElse Not vt.IsObs() Then Return codes
        Dim system = ""
        For Each line In HeaderLines(path)
            If Label(line) = "SYS / # / OBS TYPES" Then
                If line(0) <> " "c Then system = line(0).ToString()
            ElseIf Label(line) = "# / TYPES OF OBSERV" Then
                system = If(vt.SatelliteSystem = " "c OrElse vt.SatelliteSystem = "M"c, "G", vt.SatelliteSystem.ToString())
            Else
                Continue For
            End If
            If Not codes.ContainsKey(system) Then codes(system) = New List(Of String)
            codes(system).AddRange(Field(line, 6, 54).Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        Next
        Return codes
    End Function

    ''' <summary>True when the header declares a SYS / PHASE SHIFT correction for GPS L2X.</summary>
    Public Function HasGpsL2XPhaseShift(path As String) As Boolean
        Try
            Return HeaderLines(path).Any(Function(l) Label(l) = "SYS / PHASE SHIFT" AndAlso l.StartsWith("G L2X") AndAlso Field(l, 6, 8).Trim() <> "")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rover and base both log GPS L2X phase, one of them also another L2 phase (rnx2rtkp would then
    ''' pair different L2 signals), and the L2X phase alignment is not declared in both headers.
    ''' </summary>
    Public Shared Function ShouldPreferGpsL2X(rvr As List(Of String), bse As List(Of String), rvrShift As Boolean, bseShift As Boolean) As Boolean
        Dim otherL2 As Func(Of List(Of String), Boolean) = Function(c) c.Any(Function(x) x.StartsWith("L2") AndAlso x <> "L2X")
        Return rvr.Contains("L2X") AndAlso bse.Contains("L2X") AndAlso (otherL2(rvr) OrElse otherL2(bse)) AndAlso Not (rvrShift AndAlso bseShift)
    End Function

    ''' <summary>The navigation file a DJI drone logs beside its observations (name ending "_PPKNAV").</summary>
    Public Shared Function IsDroneNavFile(path As String) As Boolean
        Return IO.Path.GetFileNameWithoutExtension(path).EndsWith("_PPKNAV", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Navigation files among the given files and beside them that belong to the same session: the
    ''' same name, or a name whose part before its last "_" starts the observation name
    ''' (base.obs/base.nav, 100_0001_Rinex.obs/100_0001_PPKNAV.nav, long RINEX 3 names).
    ''' </summary>
    Public Function GetNavigationFilePaths(obs As String(), extra As String()) As List(Of String)
        Dim result As New List(Of String)
        For Each f In obs.Concat(If(extra, {})).Where(Function(x) Not String.IsNullOrEmpty(x) AndAlso File.Exists(x))
            Dim stem = Path.GetFileNameWithoutExtension(f)
            Dim near = Directory.GetFiles(Path.GetDirectoryName(Path.GetFullPath(f))).OrderBy(Function(c) c).Where(Function(c)
                Dim navStem = Path.GetFileNameWithoutExtension(c)
                Dim cut = navStem.LastIndexOf("_"c)
                Return String.Equals(navStem, stem, StringComparison.OrdinalIgnoreCase) OrElse
                    (cut > 0 AndAlso stem.StartsWith(navStem.Substring(0, cut + 1), StringComparison.OrdinalIgnoreCase))
            End Function)
            For Each c In {f}.Concat(near).Where(Function(x) NavExtension.IsMatch(x) AndAlso Not result.Contains(Path.GetFullPath(x), StringComparer.OrdinalIgnoreCase))
                ' rnx2rtkp reads RINEX 3 navigation at most, so a RINEX 4 file is rewritten as RINEX 3 first.
                Dim vt = GetVersionAndType(c)
                If vt IsNot Nothing AndAlso vt.IsNav() AndAlso (vt.Version < 4 OrElse RinexHelper.DowngradeRinex4NavToRinex3(c) IsNot Nothing) Then result.Add(Path.GetFullPath(c))
            Next
        Next
        Return result
    End Function

    ''' <summary>Earliest and latest ephemeris epoch (time of clock) in a navigation file, Nothing if none.</summary>
    Private Function NavigationEpochs(path As String) As Tuple(Of DateTime, DateTime)
        If Not If(GetVersionAndType(path)?.IsNav(), False) Then Return Nothing
        Dim first = DateTime.MaxValue, last = DateTime.MinValue, inHeader = True
        For Each line In File.ReadLines(path)
            If inHeader Then
                inHeader = Label(line) <> "END OF HEADER"
                Continue For
            End If
            Dim m = NavEpoch.Match(line)
            If Not m.Success Then Continue For
            Dim t = ToDate(m)
            If t < first Then first = t
            If t > last Then last = t
        Next
        Return If(first > last, Nothing, Tuple.Create(first, last))
    End Function

    ' Broadcast ephemerides are used up to 2 hours either side of their epoch.
    Private Shared ReadOnly EphemerisValidity As TimeSpan = TimeSpan.FromHours(2)

    Public Function NavigationFileCoversWindow(path As String, tStart As DateTime, tEnd As DateTime) As Boolean
        Dim r = NavigationEpochs(path)
        Return r IsNot Nothing AndAlso r.Item1 - EphemerisValidity <= tStart AndAlso r.Item2 + EphemerisValidity >= tEnd
    End Function

    Public Function NavigationFileOverlapsWindow(path As String, tStart As DateTime, tEnd As DateTime) As Boolean
        Dim r = NavigationEpochs(path)
        Return r IsNot Nothing AndAlso r.Item1 - EphemerisValidity <= tEnd AndAlso r.Item2 + EphemerisValidity >= tStart
    End Function

    ''' <summary>
    ''' A downloaded daily broadcast file is complete once written after the day of tEnd has ended;
    ''' one written earlier counts as current for an hour, after which the archive holds a fuller copy.
    ''' </summary>
    Public Function DownloadedNavigationFileIsCurrent(path As String, tEnd As DateTime, nowUtc As DateTime) As Boolean
        Dim written = File.GetLastWriteTimeUtc(path)
        Return written >= tEnd.Date.AddDays(1) OrElse (nowUtc - written).TotalHours < 1
    End Function
End Class
