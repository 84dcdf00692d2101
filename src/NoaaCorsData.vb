' Downloads NOAA CORS coordinate listings, keeps the operational stations, attaches their sampling
' rates and writes them as a tab-separated list next to the executable. UpdateAsync runs the steps
' in order. The three coordinate files go into the shared corsStations list, and a site already in
' the list is skipped. The sampling-rate file then updates only stations already collected.
' Finally the list is written to disk and Form1.fetchedCors is set. Any exception stops the
' remaining steps without reporting anything, so the file and the flag change only when every step
' succeeds.
Imports System.Net
Imports System.Text.RegularExpressions
Public Class NoaaCorsData
    ''' <summary>
    ''' Accumulates stations across all fetch calls; it is never cleared, so repeated updates keep
    ''' earlier entries.
    ''' </summary>
    Dim corsStations As New List(Of CorsStation)

    ''' <summary>
    ''' Drops every character except digits, dots and whitespace, then reads three space-separated
    ''' parts as degrees, minutes and seconds. For example, "105 15 36.0 W" gives 105 + 0.25 + 0.01
    ''' = 105.26, negated to -105.26 because of the W. Fewer than three parts throws.
    ''' </summary>
    Private Function ConvertDegreesMinutesSecondsToDecimal(point As String) As Double
        Dim Multiplier = IIf(point.Contains("S") Or point.Contains("W"), -1, 1)
        point = Regex.Replace(point, "[^0-9.\s]", "").Trim
        Dim strs() As String = point.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
        Dim Degrees As Double = Double.Parse(strs(0), System.Globalization.CultureInfo.InvariantCulture)
        Dim Minutes As Double = Double.Parse(strs(1), System.Globalization.CultureInfo.InvariantCulture) / 60.0
        Dim Seconds As Double = Double.Parse(strs(2), System.Globalization.CultureInfo.InvariantCulture) / 3600.0
        Return Math.Round((Degrees + Minutes + Seconds) * Multiplier, 8)
    End Function
    Private Sub WriteDataToLocalFile()
        ' Opened with append set to False, so each run overwrites crs.lst.
        Dim crsFileName As String = Application.StartupPath & "\crs.lst"

        Using writer As New IO.StreamWriter(crsFileName, False)
            For Each station In corsStations
                writer.WriteLine(String.Join(vbTab, station.SiteId, station.Latitude, station.Longitude, station.Height, station.SamplingRate))
            Next
            writer.Close()
        End Using
    End Sub
    Private Class CorsStation
        Public Property SiteId As String
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Height As Double
        Public Property SamplingRate As String
    End Class

    Public Async Function UpdateAsync() As Task
        Try
            Await FetchCorsDataAsync("https://noaa-cors-pds.s3.amazonaws.com/coord/coord_14/nad83_2011_geo.comp.txt")
            Await FetchCorsDataAsync("https://noaa-cors-pds.s3.amazonaws.com/coord/coord_14/nad83_2011_geo.htdp.txt")
            Await FetchCorsDataAsync("https://noaa-cors-pds.s3.amazonaws.com/coord/coord_14/itrf2014_geo.comp.txt")
            Await FetchCorsSamplingRateDataAsync()
            WriteDataToLocalFile()
            Form1.fetchedCors = True
        Catch
        End Try

    End Function

    Private Async Function FetchCorsDataAsync(address As String) As Task(Of List(Of CorsStation))
        Using stream As IO.Stream = Await New WebClient().OpenReadTaskAsync(address)
            Using reader As New IO.StreamReader(stream)

                Dim hasStarted As Boolean = False
                Dim hasPassedHeader As Boolean = False
                While Not reader.EndOfStream
                    Dim line As String = reader.ReadLine
                    ' The first line containing "_____" marks the start and the second marks the
                    ' end of the header; only lines after the second are parsed as stations.
                    If Not hasStarted Or Not hasPassedHeader Then
                        If line.Contains("_____") Then
                            If hasStarted Then
                                hasPassedHeader = True
                            Else
                                hasStarted = True
                            End If
                        End If
                    Else
                        If Not String.IsNullOrEmpty(line.Trim) Then
                            ' Fields are read from fixed character columns, so each line must
                            ' follow the file's column layout.
                            Dim siteID As String = line.Substring(0, 4)

                            If corsStations.Find(Function(s) s.SiteId = siteID) IsNot Nothing Then
                                Continue While
                            End If

                            Dim newSite As New CorsStation
                            newSite.SiteId = siteID
                            Try
                                ' If the coordinates fail to parse, Latitude and Longitude stay 0
                                ' and the station is still kept.
                                newSite.Latitude = ConvertDegreesMinutesSecondsToDecimal(line.Substring(15, 16).Trim)
                                newSite.Longitude = ConvertDegreesMinutesSecondsToDecimal(line.Substring(33, 17).Trim)
                            Catch ex As Exception

                            End Try

                            ' The height text is converted implicitly to Double; non-numeric text
                            ' throws and ends the whole update.
                            newSite.Height = line.Substring(52, 8).Trim
                            newSite.SamplingRate = "Unknown"

                            ' The status is read from column 100 onward. A non-operational site is
                            ' not added, so a later file can still supply it.
                            If line.Substring(100).Trim.ToUpper = "OPERATIONAL" Then
                                corsStations.Add(newSite)
                            End If
                        End If
                    End If

                End While
            End Using
        End Using
    End Function
    Private Async Function FetchCorsSamplingRateDataAsync() As Task

        Dim address As String = "https://geodesy.noaa.gov/CORS/dates_sites.txt"

        Using stream As IO.Stream = Await New WebClient().OpenReadTaskAsync(address)
            Using reader As New IO.StreamReader(stream)
                While Not reader.EndOfStream
                    ' Fields are split on runs of two or more spaces. Only rows with exactly ten
                    ' fields are used, with the site id in field 4 and the rate in field 7.
                    Dim line() As String = Regex.Split(reader.ReadLine.Trim, "\s{2,}")

                    If line.Count = 10 Then
                        Dim siteID As String = line(3)
                        Dim sampleRate As String = line(6)

                        Dim correspondingCors As CorsStation = corsStations.Find(Function(s) s.SiteId = siteID)
                        If correspondingCors IsNot Nothing Then
                            ' For example, a rate of "30" becomes "30 second". Stations with no
                            ' matching row keep "Unknown".
                            correspondingCors.SamplingRate = String.Format("{0} second", sampleRate)
                        End If

                    End If


                End While
            End Using
        End Using

    End Function


End Class
