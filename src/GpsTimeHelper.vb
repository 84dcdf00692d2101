Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters
Imports Rebex.Text
Imports MathNet.Numerics.LinearAlgebra

Public Class GpsTimeHelper
    ' GPS epoch starts on January 6, 1980, at 00:00:00 UTC
    Private Shared ReadOnly gpsEpoch As DateTime = New DateTime(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Converts GPS time (seconds since January 6, 1980, 00:00:00 UTC) to local time.
    ''' </summary>
    ''' <param name="gpsSeconds">The GPS time in seconds since January 6, 1980, 00:00:00 UTC.</param>
    ''' <returns>The converted local time as a DateTime.</returns>
    Public Shared Function GPSEpochToLocalTime(gpsSeconds As Double) As DateTime
        ' Define the GPS epoch as UTC
        Dim gpsEpoch As New DateTime(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc)

        ' Add the GPS seconds to the GPS epoch
        Dim utcTime As DateTime = gpsEpoch.AddSeconds(gpsSeconds)

        ' Convert UTC time to local time
        Dim localTime As DateTime = utcTime.ToLocalTime()

        ' Return the local time
        Return localTime
    End Function

    ''' <summary>
    ''' The date ignores leap seconds. In the seconds just after New Year UTC, the year can come out
    ''' one ahead.
    ''' </summary>
    Public Shared Function ConvertGpsEpochToGpsWeekTime(gpsSeconds As Double) As (Integer, Double)
        ' Calculate the date corresponding to the GPS epoch
        Dim date1 As DateTime = gpsEpoch.AddSeconds(gpsSeconds)

        ' Take the year of that date
        Dim year As Integer = date1.Year

        ' Seconds within the GPS week
        Dim decimalDays As Double = gpsSeconds Mod (7 * 24 * 60 * 60)

        ' Example: 1,000,000 s gives 1,000,000 mod 604,800 = 395,200 s into the week.
        Return (year, decimalDays)
    End Function
End Class
