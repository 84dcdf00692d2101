' Reads a whitespace-delimited text file of position records into a list of epochs, one per usable
' line. ReadPosFile streams the file line by line, skips blank lines and lines starting with "%",
' and passes each remaining line to ParsePosLine. ParsePosLine returns Nothing for any line it
' cannot parse, and that line is silently dropped. The accuracy flag only decides whether the
' seventh column is read into Ns.
Imports System.IO

Public Class PosFileReader

    Public Shared Function ReadPosFile(filePath As String, Optional isMakeItAccuratePos As Boolean = False) As List(Of ProcessedPositionEpoch)
        Dim epochs = New List(Of ProcessedPositionEpoch)

        Using reader = New StreamReader(filePath)
            Dim line = reader.ReadLine()
            While line IsNot Nothing
                ' The "%" check runs after trimming leading whitespace, so indented header lines
                ' are skipped too.
                If Not String.IsNullOrWhiteSpace(line) AndAlso Not line.TrimStart().StartsWith("%") Then
                    Dim epoch = ParsePosLine(line, isMakeItAccuratePos)
                    If epoch IsNot Nothing Then
                        epochs.Add(epoch)
                    End If
                End If
                line = reader.ReadLine()
            End While
        End Using

        Return epochs
    End Function

    Private Shared Function ParsePosLine(line As String, isMakeItAccuratePos As Boolean) As ProcessedPositionEpoch
        Try
            Dim parts = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            ' A line with fewer than seven fields is dropped, even when the flag leaves the
            ' seventh column unused.
            If parts.Length < 7 Then Return Nothing

            Dim epoch = New ProcessedPositionEpoch()

            ' Parse GPS time (week and time of week)
            Dim gpsWeek As Integer
            Dim gpsWeekValue As Double
            Dim gpsTow As Double
            If Not Double.TryParse(parts(0), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, gpsWeekValue) Then Return Nothing
            ' The week is truncated toward zero, so "2200.9" becomes week 2200.
            gpsWeek = CInt(Fix(gpsWeekValue))
            If Not Double.TryParse(parts(1), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, gpsTow) Then Return Nothing

            ' A week has 604800 seconds, so week 2 with a time of week of 100 gives 1209700.
            Dim gpsTime = gpsTow + (gpsWeek * 604800) ' Convert week to seconds

            epoch.GpsTime = gpsTime
            epoch.Latitude = Double.Parse(parts(2), Globalization.CultureInfo.InvariantCulture)
            epoch.Longitude = Double.Parse(parts(3), Globalization.CultureInfo.InvariantCulture)
            epoch.Height = Double.Parse(parts(4), Globalization.CultureInfo.InvariantCulture)
            epoch.Q = Integer.Parse(parts(5))
            If Not isMakeItAccuratePos Then epoch.Ns = Integer.Parse(parts(6))

            ' The eighth column is optional, and Sdn keeps its default when it is absent.
            If parts.Length > 7 Then epoch.Sdn = Double.Parse(parts(7), Globalization.CultureInfo.InvariantCulture)

            Return epoch
        Catch ex As Exception
            ' A bad number in any later column throws and lands here, so the whole line is dropped
            ' and never half-filled.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts the input to UTC first, so Local and Unspecified kinds are shifted by the machine's
    ''' offset; the plain time subtraction adds no leap seconds.
    ''' </summary>
    Private Shared Function ConvertToGpsSeconds(dt As DateTime) As Double
        Dim gpsEpoch As New DateTime(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc)
        Return (dt.ToUniversalTime() - gpsEpoch).TotalSeconds
    End Function
End Class
