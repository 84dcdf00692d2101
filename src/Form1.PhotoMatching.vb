Imports System.Globalization
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Time of each GPS event in GPS seconds.

    ' Parallel to geotg_form.DataGridView2 rows after the time-matching pass in
    ' OpenImageFolder_Click(). photoEventIndex(n) is the index into eventEpochs
    ' of the GPS event that photo row n was matched to.
    ' Empty means the "photos == events" fast path was taken and everything
    ' downstream can treat rows and events as identical.

    ' Built during photo scanning: JPEG filename -> list of sibling TIFF
    ' filenames, and filename -> exposure data strings.

    ' Filename -> full path for every recognised photo in the mission, built
    ' once during folder scanning.

    ''' <summary>
    ''' Re-aligns an event-based list (three values per event: X, Y, Z) to
    ''' photo rows. Returns a fresh ArrayList so the caller owns the copy.
    ''' </summary>
    Public Function RowAlignedCoords(ByVal source As ArrayList) As ArrayList
        ' An empty index list means rows and events already line up one to one. The clone still
        ' hands back a separate list, so callers never share the source.
        If photoEventIndex.Count = 0 Then
            Return CType(source.Clone(), ArrayList)
        End If
        Dim aligned As New ArrayList()
        ' Each event takes three slots, so event idx lives at source(idx*3) to source(idx*3+2).
        ' Example: idx 4 reads source(12), source(13) and source(14).
        For Each idx As Integer In photoEventIndex
            aligned.Add(source(idx * 3))
            aligned.Add(source(idx * 3 + 1))
            aligned.Add(source(idx * 3 + 2))
        Next
        Return aligned
    End Function

    ''' <summary>
    ''' The GPS-time epoch matched to each photo row, in seconds of the GPS week (the scale of
    ''' the IMU logs that geotg_form matches against it).
    ''' </summary>
    Public Function RowAlignedEpochs() As ArrayList
        If photoEventIndex.Count = 0 Then
            Return New ArrayList(eventEpochs.Select(Function(t) t Mod 604800).ToArray())
        End If
        Dim aligned As New ArrayList()
        For Each idx As Integer In photoEventIndex
            aligned.Add(eventEpochs(idx) Mod 604800)
        Next
        Return aligned
    End Function

    ''' <summary>
    ''' Seconds between the UTCAtExposure values of a JPEG and its TIFF sibling
    ''' (TIFF minus JPEG). Returns 0 when either exposure is missing or
    ''' cannot be parsed.
    ''' </summary>
    Public Function MsExposureOffsetSeconds(ByVal jpgName As String, ByVal tifName As String) As Double
        If Not msExifData.ContainsKey(jpgName) OrElse Not msExifData.ContainsKey(tifName) Then Return 0.0
        Dim jSeconds As Double = ParseUtcAtExposureToGpsSeconds(msExifData(jpgName)(0))
        Dim tSeconds As Double = ParseUtcAtExposureToGpsSeconds(msExifData(tifName)(0))
        ' Any unreadable side gives 0, which ShiftForExposureOffset treats as no shift.
        If Double.IsNaN(jSeconds) OrElse Double.IsNaN(tSeconds) Then Return 0.0
        ' Example: JPEG exposure at 10.20 s and TIFF at 10.25 s give +0.05. A later TIFF gives a
        ' positive value.
        Return tSeconds - jSeconds
    End Function

    ''' <summary>
    ''' Moves WGS84 coordinates along the velocity of the given event by
    ''' deltaSeconds. The values are returned unchanged for a zero shift, other
    ''' projections, an unknown event or values that cannot be parsed.
    ''' </summary>
    Public Function ShiftForExposureOffset(ByVal values As String(), ByVal eventIndex As Integer, ByVal deltaSeconds As Double) As String()
        ' Values come back as the same array instance whenever nothing is shifted, so callers must
        ' not assume a copy.
        If deltaSeconds = 0.0 OrElse Projection <> "WGS84" Then Return values
        If eventIndex < 0 OrElse eventIndex >= event_velocities.Count Then Return values

        Dim velocity As Double() = event_velocities(eventIndex)
        Dim lat As Double
        Dim lon As Double
        Dim height As Double
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        If Not Double.TryParse(values(0), NumberStyles.Float, inv, lat) Then Return values
        If Not Double.TryParse(values(1), NumberStyles.Float, inv, lon) Then Return values
        If Not Double.TryParse(values(2), NumberStyles.Float, inv, height) Then Return values

        ' The velocity is added straight onto degrees, so velocity(0) and velocity(1) must be
        ' degrees per second for latitude and longitude. Example: lat 45.0, velocity(0) 0.00001
        ' and delta 0.05 give "45.00000050".
        Return {(lat + velocity(0) * deltaSeconds).ToString("F8", inv),
                (lon + velocity(1) * deltaSeconds).ToString("F8", inv),
                (height + velocity(2) * deltaSeconds).ToString("F3", inv)}
    End Function

    Private Sub OpenImageFolder_Click(sender As Object, e As EventArgs) Handles OpenImageFolderButton.Click
        ProgressBar1.Value = 0

        If DataGridView1.RowCount = 0 Then
            MessageBox.Show("GPS data processing was not successful, check the base station data/coordinates and try again.", "Warning!")
            Return
        End If
        is_geotagged = False
        If geotg_form.DataGridView2.RowCount <> 0 Then
            If MessageBox.Show("Would you like to keep using the current image folder, or choose a different one?" & vbNewLine & vbNewLine &
                               $"Current folder: {img_path}", "Image Folder", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' The reuse path relies on photoEventIndex, coords_geo and eventEpochs from the
                ' last successful run. Each form gets its own aligned copy.
                geotg_form.geo_coords = RowAlignedCoords(coords_geo)
                CS_form.geo_coords = RowAlignedCoords(coords_geo)
                Dim btnText As String = OpenImageFolderButton.Text
                OpenImageFolderButton.Text = "Please Wait..."
                OpenImageFolderButton.Enabled = False
                geotg_form.tsg = RowAlignedEpochs()
                OpenImageFolderButton.IconToggled = True
                If Not Camera_form.cameratype.SelectedItem.ToString.Contains("DJI") Then
                    geotg_form.imu_panel.Visible = True
                Else
                    geotg_form.imu_panel.Visible = False
                End If
                If Not Camera_form.cameratype.Text.Contains("DJI") Then
                    geotg_form.imu_panel.Visible = True
                End If
                OpenImageFolderButton.Text = btnText
                OpenImageFolderButton.Enabled = True
                geoidCount = 0
                geoid0 = 0.0
                geotg_form.ShowDialog()
                Return
            End If
        End If
        FolderBrowserDialog1.SelectedPath = folder_path
        If flightSet.IsMultiFlight Then
            FolderBrowserDialog1.Description = "Select the folder that contains all flights' photos - photos in subfolders are included. The suggested folder already covers every flight of this mission."
        Else
            FolderBrowserDialog1.Description = "Select the folder containing this mission's photos."
        End If

        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

            Try
                ' ExifTool must be initialised before the Cmd and Execute calls below. A failure
                ' shows the exception and stops the run.
                ExifToolIO.Initialize()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Return
            End Try

            Dim filePath As String = FolderBrowserDialog1.SelectedPath
            Dim photoFiles As FileInfo() = CollectMissionPhotos(filePath)

            If photoFiles.Count = 0 Then
                MessageBox.Show("No image files found in: " & filePath & ". Please check you selected the correct folder and try again")
                Return
            End If

            ' Multi-flight sets must resolve photo names that repeat across flights.
            If flightSet.IsMultiFlight AndAlso Not ResolvePhotoNameCollisions(filePath, photoFiles) Then
                Return
            End If

            ' Index every photo by filename.
            Dim photoPaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each photoFile As FileInfo In photoFiles
                If Not photoPaths.ContainsKey(photoFile.Name) Then
                    photoPaths.Add(photoFile.Name, photoFile.FullName)
                Else
                    Logging.Logger.Warn($"Duplicate photo filename ignored: {photoFile.FullName}")
                End If
            Next

            ' JPEG filename -> multispectral TIFF siblings.
            Dim msSiblings As Dictionary(Of String, List(Of String)) = FindMultispectralSiblingsForPhotos(photoFiles, photoPaths)

            ' Photos in capture (last write) time order.
            Dim orderedFiles As List(Of FileInfo) = (From x In photoFiles Order By x.LastWriteTime Ascending).ToList

            'Setting up all variables needed for Geotag
            ProgressBar1.Visible = True
            ProgressBar1.Maximum = photoFiles.Count
            'End of Progress bar stuff

            'Get camera /at least some exif/gps data from first file
            ExifToolIO.Cmd("-s -s -s -xmp:Make -xmp:Model", True)
            Dim output As String = ExifToolIO.Execute(orderedFiles(0).FullName, 0)

            geotg_form.DataGridView2.Update()

            'Doesn't seem to be returning xmp exif data on ALL photos, so now calling exif data if XMP data didn't return anything.
            If output.Replace(vbNewLine, "").Trim = "" Then
                ExifToolIO.Cmd("-s -s -s -exif:Make -exif:Model", True)
                output = ExifToolIO.Execute(orderedFiles(0).FullName, 0)
            End If

            ' Lines become tabs so a single split yields make and model. A missing model leaves it
            ' empty.
            Dim strings() As String = output.Replace(vbNewLine, vbTab).Trim.Split(vbTab)
            ' This local shadows the make field. Me.make is used below to reach the field.
            Dim make As String = strings(0)
            Dim model As String = ""
            If strings.Length >= 2 Then
                model = strings(1)
            End If
            Dim supported As String() = {"dji", "autel robotics", "freefly", "skycatch", "skydio", "anzu"}

            ' A photo with no make tag is treated as DJI.
            If make = "" Then
                make = "DJI"
            End If
            If Not supported.Contains(make.ToLower) Then
                MessageBox.Show("Sorry the photos appear to be from a manufacturer we don't currently support")
                Return
            End If

            ' Batch-read DJI exposure data only when multispectral siblings exist
            ' or the photo count differs from the GPS event count.
            Dim exposureBatch As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            ' Without this batch the exposure map stays empty, so a count mismatch always ends in
            ' the mismatch message.
            If make.ToLower = "dji" AndAlso (msSiblings.Count > 0 OrElse DataGridView1.RowCount <> photoFiles.Count) Then
                Me.status_lbl.Text = "Reading photo timestamps..."
                Application.DoEvents()
                exposureBatch = ReadDjiExposureDataForPhotos(photoFiles)
                Me.status_lbl.Text = ""
            End If

            ' Pair photos with GPS events: by name when the counts match,
            ' otherwise by exposure time.
            Dim orderedPhotos As New List(Of FileInfo)()
            Dim alignedEventIdx As New List(Of Integer)()

            ' Only this branch leaves alignedEventIdx empty. Downstream code reads that as the
            ' rows-equal-events fast path, so it must stay empty here.
            If DataGridView1.RowCount = photoFiles.Count Then
                ' Photos keyed by the last two underscore-separated parts of their name.
                Dim photosByKey As New Dictionary(Of String, FileInfo)(StringComparer.OrdinalIgnoreCase)
                For Each photoFile As FileInfo In photoFiles
                    Dim nameParts() As String = System.IO.Path.GetFileNameWithoutExtension(photoFile.Name).Split("_")
                    ' Names need at least four underscore parts, and the key is the last two.
                    ' Example: "A_B_0012_V" gives "0012_V". Photos sharing a key keep the first
                    ' one.
                    If nameParts.Length >= 4 Then
                        Dim photoKey As String = nameParts(nameParts.Length - 2) & "_" & nameParts(nameParts.Length - 1)
                        If Not photosByKey.ContainsKey(photoKey) Then
                            photosByKey.Add(photoKey, photoFile)
                        End If
                    End If
                Next

                ' Photos that some mark names directly are not handed out in time order.
                Dim claimedPhotos As New HashSet(Of FileInfo)()
                For Each mark_line As Object In marks_offset
                    Dim mark_number As String = TryCast(mark_line(6), String)
                    If Not String.IsNullOrEmpty(mark_number) AndAlso photosByKey.ContainsKey(mark_number) Then
                        claimedPhotos.Add(photosByKey(mark_number))
                    End If
                Next

                Dim nextPhoto As Integer = 0
                For Each event_line As Object In marks_offset
                    ' Column 6 of a mark names its photo.
                    Dim event_number As String = TryCast(event_line(6), String)

                    ' Marks without a known photo take the next photo in time order.
                    If String.IsNullOrEmpty(event_number) OrElse Not photosByKey.ContainsKey(event_number) Then
                        ' Marks with no named photo use the photos in time order. Running out of
                        ' photos ends the run before any state changes.
                        While nextPhoto < orderedFiles.Count AndAlso claimedPhotos.Contains(orderedFiles(nextPhoto))
                            nextPhoto += 1
                        End While
                        If nextPhoto >= orderedFiles.Count Then
                            MessageBox.Show("Number of selected photos(" & photoFiles.Count.ToString & ") does not match with the number of GPS events(" & DataGridView1.RowCount.ToString & "), please check your image counts and folder.")
                            Return
                        End If
                        orderedPhotos.Add(orderedFiles(nextPhoto))
                        nextPhoto += 1
                    Else
                        ' Use the photo matching the event-number
                        orderedPhotos.Add(photosByKey(event_number))
                    End If
                Next
            ElseIf TryMatchPhotosToEventsByTime(orderedFiles, exposureBatch, orderedPhotos, alignedEventIdx) Then
                MessageBox.Show("The number of photos (" & photoFiles.Count.ToString & ") does not match the number of GPS events (" & DataGridView1.RowCount.ToString & ")." & vbNewLine & vbNewLine &
                                "Each photo was matched to its GPS event by exposure time instead, and only the matched events will be used.", "Photo/Event Count Mismatch")
            Else
                MessageBox.Show("Number of selected photos(" & photoFiles.Count.ToString & ") does not match with the number of GPS events(" & DataGridView1.RowCount.ToString & "), please check your image counts and folder.")
                Return
            End If
            'End of geotag
            ProgressBar1.Maximum = orderedPhotos.Count

            img_path = filePath
            isdji_missing = False
            Me.make = make
            Me.model = model
            dj = Camera_form.cameratype.SelectedItem.ToString.Contains("DJI")
            img_dist.Clear()
            ' All run state is stored only after matching has succeeded. Every earlier Return
            ' leaves the previous folder's state, including photoEventIndex, in place for the
            ' reuse path.
            photoEventIndex = alignedEventIdx
            Me.msSiblings = msSiblings
            Me.msExifData = exposureBatch
            Me.photoPaths = photoPaths
            dji(orderedPhotos, filePath, Me.make)

        End If

    End Sub

    ''' <summary>
    ''' Finds the multispectral TIFFs (name_time_number_MS_band.tif) in the folder
    ''' that belong to each JPEG, matched by base number and by the capture time
    ''' in the file names. Returns JPEG filename -> sibling TIFF filenames.
    ''' </summary>
    Private Function FindMultispectralSiblings(ByVal folder As String, ByVal primaryFiles As System.IO.FileInfo()) _
            As Dictionary(Of String, List(Of String))
        Dim result As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        ' Only the first file's extension is checked, so the primary files are taken to be all
        ' JPEGs or none.
        If Not primaryFiles(0).Extension.ToLower.StartsWith(".jp") Then Return result

        'Candidate TIFFs in the folder, grouped by base number.
        Dim candidates As New Dictionary(Of String, List(Of Tuple(Of String, DateTime)))(StringComparer.OrdinalIgnoreCase)
        ' Only the top level of the folder is searched. Parts are time at index 1, base number at
        ' index 2 and "MS" at index 3.
        For Each fInfo As System.IO.FileInfo In New DirectoryInfo(folder).GetFiles().Where(Function(f) f.Extension.ToLower() = ".tif")
            Dim fn_parts() As String = System.IO.Path.GetFileNameWithoutExtension(fInfo.Name).Split("_")
            If fn_parts.Length >= 5 AndAlso fn_parts(3).Equals("MS", StringComparison.OrdinalIgnoreCase) Then
                Dim msTime As DateTime
                If DateTime.TryParseExact(fn_parts(1), "yyyyMMddHHmmss",
                                          Globalization.CultureInfo.InvariantCulture,
                                          Globalization.DateTimeStyles.None, msTime) Then
                    If Not candidates.ContainsKey(fn_parts(2)) Then
                        candidates(fn_parts(2)) = New List(Of Tuple(Of String, DateTime))()
                    End If
                    candidates(fn_parts(2)).Add(Tuple.Create(fInfo.Name, msTime))
                End If
            End If
        Next
        If candidates.Count = 0 Then Return result

        For Each jpgInfo As System.IO.FileInfo In primaryFiles
            Dim jpgParts() As String = System.IO.Path.GetFileNameWithoutExtension(jpgInfo.Name).Split("_")
            If jpgParts.Length < 4 OrElse Not candidates.ContainsKey(jpgParts(2)) Then Continue For

            Dim jpgTime As DateTime
            If Not DateTime.TryParseExact(jpgParts(1), "yyyyMMddHHmmss",
                                          Globalization.CultureInfo.InvariantCulture,
                                          Globalization.DateTimeStyles.None, jpgTime) Then Continue For

            'Siblings must be captured close in time to the JPEG.
            Dim siblings = (From c In candidates(jpgParts(2)) Where Math.Abs((c.Item2 - jpgTime).TotalSeconds) <= 3.0).
                Select(Function(c) c.Item1).ToList()

            If siblings.Count > 0 Then
                result(jpgInfo.Name) = siblings
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Batch-reads exposure data for the whole folder by running the bundled
    ''' exiftool once (-csv). Returns a map of filename -> [UTCAtExposure,
    ''' FlightYawDegree, FlightPitchDegree, FlightRollDegree] from the DJI XMP data.
    ''' </summary>
    Private Function ReadDjiExposureData(ByVal folder As String) As Dictionary(Of String, String())
        Dim result As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        Try
            Dim psi As New ProcessStartInfo() With {
                .FileName = Application.StartupPath & "\bin\exiftool.exe",
                .Arguments = "-csv -XMP-drone-dji:UTCAtExposure -XMP-drone-dji:FlightYawDegree" &
                             " -XMP-drone-dji:FlightPitchDegree -XMP-drone-dji:FlightRollDegree """ & folder & """",
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .CreateNoWindow = True
            }

            Dim output As String
            Using proc As Process = Process.Start(psi)
                ' Read all of the output before WaitForExit. Waiting first can block once the
                ' redirected output buffer fills.
                output = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
            End Using

            Dim lines() As String = output.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If lines.Length < 2 Then Return result

            Dim header() As String = lines(0).Split(",")
            Dim idxExposureTime As Integer = Array.FindIndex(header, Function(h) h.Trim() = "UTCAtExposure")
            Dim idxYaw As Integer = Array.FindIndex(header, Function(h) h.Trim() = "FlightYawDegree")
            Dim idxPitch As Integer = Array.FindIndex(header, Function(h) h.Trim() = "FlightPitchDegree")
            Dim idxRoll As Integer = Array.FindIndex(header, Function(h) h.Trim() = "FlightRollDegree")
            If idxExposureTime < 0 Then Return result

            For i As Integer = 1 To lines.Length - 1
                Dim cols() As String = lines(i).Split(",")
                If cols.Length > idxExposureTime Then
                    ' Column 0 of exiftool CSV output is the source file path. Only its file name
                    ' is kept, so the first row wins for names that repeat.
                    Dim filename As String = System.IO.Path.GetFileName(cols(0))
                    ' A missing column or tag gives an empty string instead of an exception.
                    Dim g = Function(k As Integer) If(k >= 0 AndAlso cols.Length > k, cols(k), "")
                    If Not result.ContainsKey(filename) Then
                        result(filename) = {g(idxExposureTime), g(idxYaw), g(idxPitch), g(idxRoll)}
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure is logged and returns the rows parsed so far, possibly none.
            Logging.Logger.Error(ex, "Failed to batch-read DJI exposure data")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a DJI UTCAtExposure value ("yyyy:MM:dd HH:mm:ss" with optional
    ''' fractional seconds) to seconds since the GPS epoch 1980-01-06, so exposure
    ''' values can be put on the same axis as the GPS event epochs. The fraction
    ''' is parsed separately and added back in after the date conversion.
    ''' Returns NaN when the value cannot be parsed.
    ''' </summary>
    Private Shared Function ParseUtcAtExposureToGpsSeconds(ByVal value As String) As Double
        If String.IsNullOrWhiteSpace(value) Then Return Double.NaN

        Dim text As String = value.Trim()
        Dim extraFraction As Double = 0.0
        ' The fraction is split off because the exact formats take whole seconds only. Example: a
        ' value ending ".25" gives extraFraction 0.25, which is added back after the conversion.
        Dim dot As Integer = text.LastIndexOf("."c)
        If dot > 0 Then
            If Not Double.TryParse("0" & text.Substring(dot), Globalization.NumberStyles.Float,
                            Globalization.CultureInfo.InvariantCulture, extraFraction) Then
                Return Double.NaN
            End If
            text = text.Substring(0, dot)
        End If

        Dim dt As DateTime
        ' The second format accepts fields without zero padding.
        If Not DateTime.TryParseExact(text, {"yyyy:MM:dd HH:mm:ss", "yyyy:M:d H:m:s"},
                            Globalization.CultureInfo.InvariantCulture,
                            Globalization.DateTimeStyles.None, dt) Then
            Return Double.NaN
        End If

        ' This is plain calendar subtraction. No leap-second term is applied, so any constant
        ' difference from event time is left to the shift search in TryMatchPhotosToEventsByTime.
        Return (dt - New DateTime(1980, 1, 6, 0, 0, 0)).TotalSeconds + extraFraction
    End Function

    ''' <summary>
    ''' Fallback for the "photos != GPS events" case. Matches each photo to its GPS
    ''' event by exposure time using the supplied pre-batched exposure-data map, so
    ''' photos and GPS event rows are paired explicitly rather than assumed to line up 1:1.
    ''' </summary>
    ''' <param name="photos">Photos selected by the user, in capture time order.</param>
    ''' <param name="exposureData">Map of filename -> exposure data, batch-read
    ''' for all the photos. May be empty.</param>
    ''' <param name="orderedFiles">Filled with the matched photos in event order.</param>
    ''' <param name="eventIdxs">Filled with the event index of each matched photo.</param>
    ''' <returns>True on a complete, unambiguous match, or False if any photo cannot
    ''' be matched to a unique event.</returns>
    Private Function TryMatchPhotosToEventsByTime(photos As List(Of FileInfo),
                                                 exposureData As Dictionary(Of String, String()),
                                                 orderedFiles As List(Of FileInfo),
                                                 eventIdxs As List(Of Integer)) As Boolean
        ' A photo cannot match more events than exist, so more photos than events fails at once.
        ' So does an empty exposure map, which is what a non-DJI make or an unread batch leaves
        ' behind.
        If exposureData.Count = 0 OrElse photos.Count = 0 OrElse photos.Count > eventEpochs.Count Then Return False

        ' Exposure time of each photo in GPS seconds.
        Dim photoGpsTimes As New List(Of Double)
        For Each photo In photos
            If Not exposureData.ContainsKey(photo.Name) Then Return False
            Dim gpsTime As Double = ParseUtcAtExposureToGpsSeconds(exposureData(photo.Name)(0))
            If Double.IsNaN(gpsTime) Then Return False
            photoGpsTimes.Add(gpsTime)
        Next

        ' Candidate clock offsets within 60 seconds, smallest first. A candidate
        ' holds only if every photo lands on its own event.
        Dim candidates As List(Of Double) = (From t In eventEpochs
                                             Select f = t - photoGpsTimes(0)
                                             Where Math.Abs(f) <= 60.0
                                             Order By Math.Abs(f)).ToList

        For Each shift In candidates
            Dim occupied As New HashSet(Of Integer)
            Dim placements As New List(Of Tuple(Of Integer, FileInfo))
            Dim matched As Boolean = True
            For i As Integer = 0 To photoGpsTimes.Count - 1
                Dim photoEpoch As Double = photoGpsTimes(i) + shift
                ' BinarySearch needs eventEpochs in ascending time order. On a miss it returns the
                ' complement of the insertion index, and Not turns that back into the index of the
                ' first later event.
                Dim j As Integer = eventEpochs.BinarySearch(photoEpoch)
                If j < 0 Then j = Not j
                ' Pull back a step to the nearest event of the two flanking it.
                If j >= eventEpochs.Count OrElse
                   (j > 0 AndAlso photoEpoch - eventEpochs(j - 1) < eventEpochs(j) - photoEpoch) Then
                    j -= 1
                End If
                ' The photo must fall within 0.1 s of an unoccupied event.
                If j < 0 OrElse Math.Abs(eventEpochs(j) - photoEpoch) > 0.1 OrElse occupied.Contains(j) Then
                    matched = False
                    Exit For
                End If
                occupied.Add(j)
                placements.Add(Tuple.Create(j, photos(i)))
            Next
            If matched Then
                ' Placements are sorted by event index so the rows come out in event order, and
                ' eventIdxs stays ascending and parallel to orderedFiles.
                placements.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
                ' The output lists are cleared and filled only on success. When no shift fits,
                ' they keep whatever the caller passed in.
                orderedFiles.Clear()
                eventIdxs.Clear()
                For Each p In placements
                    orderedFiles.Add(p.Item2)
                    eventIdxs.Add(p.Item1)
                Next
                Return True
            End If
        Next

        Return False
    End Function

End Class
