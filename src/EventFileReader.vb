' Turns camera trigger logs into lists of EventData records, each holding a time in both UTC and
' GPS seconds, a position and the lever-arm offsets. JsonImageLogFileReader parses the "ImageLog"
' array of a JSON log, and MrkFileReader parses tab-separated lines. Both throw only when the file
' is absent. Both return their events sorted by UtcTime and then TriggerIndex. The JSON reader
' returns an empty list on any failure, while the MRK reader skips lines it cannot parse and keeps
' what it has already read.
Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class EventData

    Public TriggerIndex As Integer

    Public Reference As String

    Public UtcTime As DateTime

    ''' <summary>
    ''' Number of seconds since start of GPS epoch (Jan 6 1980)
    ''' </summary>
    Public GpsTimeInSeconds As Double

    Public Latitude As Double

    Public Longitude As Double

    Public Height As Double

    ''' <summary>
    ''' North offset of camera sensor from antenna phase center (lever arm, in millimeters)
    ''' </summary>
    Public AntennaOffsetNorth As Double
    ''' <summary>
    ''' East offset of camera sensor from antenna phase center (lever arm, in millimeters)
    ''' </summary>
    Public AntennaOffsetEast As Double
    ''' <summary>
    ''' Vertical offset of camera sensor from antenna phase center (lever arm, in millimeters)
    ''' </summary>
    Public AntennaOffsetVertical As Double

    ''' <summary>
    ''' Length of one GPS week in seconds (7 × 86400), the divisor used for splitting
    ''' GpsTimeInSeconds.
    ''' </summary>
    Const secondsInWeek As Double = 604800

    ''' <summary>
    ''' Whole weeks since the GPS epoch, rounded down. For example, 1,300,000 s / 604,800 ≈ 2.149
    ''' gives week 2.
    ''' </summary>
    Public Function GetGpsWeek() As Integer
        Return CInt(Math.Floor(Me.GpsTimeInSeconds / secondsInWeek))
    End Function

    ''' <summary>
    ''' Remainder left after removing the whole weeks. For the 1,300,000 s example this is 1,300,000
    ''' − 2 × 604,800 = 90,400 s.
    ''' </summary>
    Public Function GetGpsSecondsOfWeek() As Double
        Return Me.GpsTimeInSeconds - Me.GetGpsWeek() * secondsInWeek
    End Function

End Class

Public Class JsonImageLogFileReader
    Inherits EventReader

    Public Property Quiet As Boolean
    Public Overrides Function Read(fileName As String) As List(Of EventData)

        ' A missing file raises FileNotFoundException. Errors after this point are caught and
        ' logged rather than thrown.
        If Not File.Exists(fileName) Then
            Throw New FileNotFoundException("File not found", fileName)
        End If

        Dim eventDataList As New List(Of EventData)

        Try
            ' Freefly JSON, new file format
            Dim uavLogFile As JObject = JObject.Parse(File.ReadAllText(fileName))
            ' If "ImageLog" is absent, this is Nothing and the For Each below throws. The Catch
            ' then returns an empty list.
            Dim imageLogBlock As JToken = uavLogFile.Item("ImageLog")

            For Each element As JToken In imageLogBlock
                ' A missing key and an explicit JSON null are treated alike. One event without
                ' offsets rejects the whole file.
                If element.Item("gps_to_camera_offset") Is Nothing OrElse element.Item("gps_to_camera_offset").Type = JTokenType.Null Then
                    ' Quiet mode logs a warning instead of showing a modal message box, so
                    ' unattended runs do not block.
                    If Me.Quiet Then
                        Logging.Logger.Warn(String.Format("JsonImageLogFileReader: gps_to_camera_offset missing in {0}", fileName))
                    Else
                        MsgBox("The expected GPS-to-camera offsets are missing from the data, which is common in older Freefly datasets. Unfortunately, this prevents us from processing the data.", MsgBoxStyle.SystemModal, "Error")
                    End If
                    ' Events gathered before the bad element are dropped, so the caller gets an
                    ' empty list rather than a partial one.
                    eventDataList.Clear()
                    Exit For
                End If

                Dim newEvent = New EventData() With {
                        .TriggerIndex = CInt(element.Item("trigger_index")),
                        .UtcTime = New Date(1970, 1, 1).AddMilliseconds(element.Item("time_utc").Value(Of Long)() / 1000),
                        .GpsTimeInSeconds = ConvertUtcMicrosecondsToGpsSeconds(element.Item("time_utc").Value(Of Long)()),
                        .Latitude = CDbl(element.Item("lat")),
                        .Longitude = CDbl(element.Item("lon")),
                        .Height = CDbl(element.Item("alt")),
                        .AntennaOffsetNorth = element.Item("gps_to_camera_offset").Item("north_m").Value(Of Double)() * 1000,
                        .AntennaOffsetEast = element.Item("gps_to_camera_offset").Item("east_m").Value(Of Double)() * 1000,
                        .AntennaOffsetVertical = element.Item("gps_to_camera_offset").Item("down_m").Value(Of Double)() * 1000
                    }

                eventDataList.Add(newEvent)
            Next
        Catch ex As Exception

            ' Any parse or conversion failure lands here, and the events read so far are
            ' discarded.
            Logging.Logger.Error(ex, String.Format("JsonImageLogFileReader failed to read {0} - discarding partial events", fileName))
            eventDataList.Clear()

        End Try

        ' Sorting makes the output order independent of file order. Events with equal times are
        ' ordered by trigger index.
        Return eventDataList _
            .OrderBy(Function(e) e.UtcTime) _
            .ThenBy(Function(e) e.TriggerIndex) _
            .ToList()
    End Function

    ''' <summary>
    ''' Converts Unix microseconds to seconds, measures from the GPS epoch, and adds a fixed 18 s
    ''' leap offset. For example, 315,964,800,000,000 µs is exactly the GPS epoch, so the result is
    ''' 0 + 18 = 18. Helper.GpsToUtc subtracts the same 18 s.
    ''' </summary>
    Public Function ConvertUtcMicrosecondsToGpsSeconds(utcMicroseconds As Long) As Double
        ' Convert microseconds to seconds
        Dim utcSeconds As Double = utcMicroseconds / 1000000.0

        ' Define the UTC epoch (January 1, 1970) in UTC
        Dim utcEpoch As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ' Calculate the moment as seconds after the Unix epoch (January 1, 1970)
        Dim secondsSinceUtcEpoch As DateTime = utcEpoch.AddSeconds(utcSeconds)

        ' Define the GPS epoch (January 6, 1980) in UTC
        Dim gpsEpoch As DateTime = New DateTime(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc)

        ' Calculate the number of seconds since the GPS epoch
        Dim secondsSinceGpsEpoch As Double = (secondsSinceUtcEpoch - gpsEpoch).TotalSeconds

        ' Adjust for leap seconds
        Dim leapSeconds As Double = 18 ' Adjust this value if there have been changes in leap seconds

        ' Calculate the GPS seconds
        Dim gpsSeconds As Double = secondsSinceGpsEpoch + leapSeconds

        Return gpsSeconds
    End Function

End Class

Public Class MrkFileReader
    Inherits EventReader

    ' This is the decimal character which should be used for the current regional settings
    Private decimalChar As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

    ' change any '.' characters to the expected decimalChar
    Private Function NormaliseDecimal(value As String) As String
        ' For example, under a culture using ",", "12.5" becomes "12,5" so that Double.TryParse in
        ' the current culture reads it as 12.5.
        If decimalChar <> "." Then
            Return value.Replace(".", decimalChar)
        Else
            Return value
        End If
    End Function

    Public Overrides Function Read(fileName As String) As List(Of EventData)
        If Not File.Exists(fileName) Then
            Throw New FileNotFoundException("File not found", fileName)
        End If

        Dim eventDataList As New List(Of EventData)

        Try
            ' The file is read with the system default encoding, one event per line.
            For Each line As String In File.ReadAllLines(fileName, System.Text.Encoding.Default)
                line = line.Trim()
                If String.IsNullOrEmpty(line) Then
                    Continue For
                End If

                Dim columns() = line.Split(ControlChars.Tab)
                ' Lines with fewer than four tab-separated columns are skipped without a log
                ' entry.
                If columns.Length < 4 Then
                    Continue For
                End If

                ' The default index is the 1-based position among accepted events. For example,
                ' the third kept line gets 3 unless column 0 holds an integer.
                Dim triggerIndex As Integer = eventDataList.Count + 1
                Dim reference As String = Nothing
                Dim parsedIndex As Integer
                ' A non-numeric first column is kept as Reference, and the positional index is
                ' used for ordering.
                If Not Integer.TryParse(columns(0).Trim(), parsedIndex) Then
                    ' A reference may be used instead of a sequence number
                    reference = columns(0).Trim()
                Else
                    triggerIndex = parsedIndex
                End If
                Dim gpsSeconds As Double
                If Not Double.TryParse(NormaliseDecimal(columns(1)), gpsSeconds) Then
                    Logging.Logger.Warn(String.Format("MrkFileReader: could not parse GPS seconds '{0}' on line: {1}", columns(1), line))
                    Continue For
                End If
                Dim gpsWeek As Double
                ' The week may be wrapped in brackets. For example, "[2210]" is read as 2210. The
                ' decimal separator is not normalised here.
                If Not Double.TryParse(columns(2).Replace("[", "").Replace("]", "").Trim(), gpsWeek) Then
                    Logging.Logger.Warn(String.Format("MrkFileReader: could not parse GPS week '{0}' on line: {1}", columns(2), line))
                    Continue For
                End If
                ' A zero week or zero seconds marks the line as unusable, and it is skipped.
                If gpsSeconds = 0 OrElse gpsWeek = 0 Then
                    Logging.Logger.Warn(String.Format("MrkFileReader: GPS seconds or week is zero on line: {0}", line))
                    Continue For
                End If
                ' Helper.GpsToUtc adds week × 604,800 + seconds to the GPS epoch and subtracts 18
                ' s.
                Dim utcTime As DateTime = Helper.GpsToUtc(CInt(gpsWeek), gpsSeconds)
                ' Absolute GPS seconds. For example, week 2210 and 345,600 s give 2210 × 604,800 +
                ' 345,600 = 1,336,953,600.
                Dim gpsTime As Double = gpsSeconds + gpsWeek * 604800
                ' Offsets stay at these defaults (0, 0, 0.25) when a column is missing or fails to
                ' parse. They are taken as written, without unit conversion.
                Dim antennaOffsetNorth As Double = 0.0
                Dim antennaOffsetEast As Double = 0.0
                Dim antennaOffsetVertical As Double = 0.25
                Dim latitude As Double = 0.0
                Dim longitude As Double = 0.0
                Dim height As Double = 0.0

                If columns.Length >= 4 Then
                    ' Only the text before the first comma is parsed. TryParse's result is
                    ' ignored, so an unreadable value leaves 0.
                    Double.TryParse(NormaliseDecimal(columns(3).Split(","c)(0)), antennaOffsetNorth)
                End If
                If columns.Length >= 5 Then
                    Double.TryParse(NormaliseDecimal(columns(4).Split(","c)(0)), antennaOffsetEast)
                End If
                If columns.Length >= 6 Then
                    Double.TryParse(NormaliseDecimal(columns(5).Split(","c)(0)), antennaOffsetVertical)
                End If
                If columns.Length >= 7 Then
                    Double.TryParse(NormaliseDecimal(columns(6).Split(","c)(0)), latitude)
                End If
                If columns.Length >= 8 Then
                    Double.TryParse(NormaliseDecimal(columns(7).Split(","c)(0)), longitude)
                End If
                If columns.Length >= 9 Then
                    Double.TryParse(NormaliseDecimal(columns(8).Split(","c)(0)), height)
                End If

                Dim evnt = New EventData() With {
                    .TriggerIndex = triggerIndex,
                    .Reference = reference,
                    .UtcTime = utcTime,
                    .GpsTimeInSeconds = gpsTime,
                    .AntennaOffsetNorth = antennaOffsetNorth,
                    .AntennaOffsetEast = antennaOffsetEast,
                    .AntennaOffsetVertical = antennaOffsetVertical,
                    .Latitude = latitude,
                    .Longitude = longitude,
                    .Height = height
                }

                eventDataList.Add(evnt)
            Next
        Catch ex As Exception
            ' Unlike the JSON reader, the events already collected are kept and returned sorted.
            Logging.Logger.Error(ex, String.Format("MrkFileReader failed to read file: {0}", fileName))
        End Try

        Return eventDataList _
            .OrderBy(Function(e) e.UtcTime) _
            .ThenBy(Function(e) e.TriggerIndex) _
            .ToList()
    End Function

End Class
