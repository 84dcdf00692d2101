Imports System.IO
Imports System.Net

' Broadcast ephemeris of one day from the archive in My.Settings.EphemerisUrl (tokens as CorsService.ExpandUrl),
' saved as <destFolder>\<baseName>.nav (RINEX 3 navigation).
Public Class EphemerisData
    Public Shared Sub Download(startupPath As String, destFolder As String, year As Integer, dayOfYear As String, baseName As String)
        Dim url = CorsService.ExpandUrl(My.Settings.EphemerisUrl, "", New Date(year, 1, 1).AddDays(CInt(dayOfYear) - 1))
        Dim local = Path.Combine(destFolder, Path.GetFileName(New Uri(url).LocalPath))
        Using client As New WebClient()
            client.DownloadFile(url, local)
        End Using
        Dim nav = CorsService.Unpack(local)
        Dim target = Path.Combine(destFolder, baseName & ".nav")
        File.Delete(target)
        File.Move(nav, target)
        If File.ReadLines(target).First().TrimStart().StartsWith("4") Then RinexHelper.DowngradeRinex4NavToRinex3(target)
    End Sub
End Class
