Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Makes sure the mission's photos do not share a filename with a photo from another
    ''' flight, so that they do not collide when they are all used together.
    ''' </summary>
    ''' <param name="photoFolder">The mission's photo folder (used to collect the photos again after a fix).</param>
    ''' <param name="photos">The current set of photos for the mission (replaced on a fix).</param>
    ''' <returns>True if the mission can carry on, False to stop the geotag process.</returns>
    Private Function ResolvePhotoNameCollisions(ByVal photoFolder As String, ByRef photos As FileInfo()) As Boolean
        'Byte identical copies are not real name collisions. Exclude them from the mission
        'quietly, log them, and carry on
        Dim exactDuplicates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Names are compared ignoring case, as Windows does, so "a.jpg" and "A.JPG" clash.
        Dim collidingGroups = photos _
            .GroupBy(Function(p) p.Name, StringComparer.OrdinalIgnoreCase) _
            .Where(Function(g) g.Count() > 1).ToList()

        If collidingGroups.Count = 0 Then Return True

        'Work out which folders hold a photo from more than one flight, and give the
        'operator a sample of the colliding filenames
        Dim sampleDuplicates As New List(Of String)()
        Dim folderIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim duplicatedGroupCount As Integer = 0
        Dim duplicatedPhotoCount As Integer = 0

        For Each group In collidingGroups
            'Work out which extra photos in the group are genuine collisions
            Dim realPhotos As New List(Of FileInfo)()
            Dim originalPhoto As FileInfo = group.First()
            realPhotos.Add(originalPhoto)

            For Each dup As FileInfo In group.Skip(1)
                ' A duplicate counts as an identical copy when its size and last write time both
                ' match the first photo of the group. Every later photo is compared with that
                ' first photo only, never with each other.
                If dup.Length = originalPhoto.Length AndAlso dup.LastWriteTimeUtc = originalPhoto.LastWriteTimeUtc Then
                    'Exact copy so exclude it quietly from this mission
                    exactDuplicates.Add(dup.FullName)
                    Logging.Logger.Warn($"Duplicate photo excluded (identical copy): {dup.FullName}")
                Else
                    realPhotos.Add(dup)
                End If
            Next

            ' A group whose extras were all identical copies needs no rename and is not counted.
            If realPhotos.Count > 1 Then
                duplicatedGroupCount += 1
                ' The original is counted too, so two names each shared by two photos report 4
                ' photos.
                duplicatedPhotoCount += realPhotos.Count
                ' The operator sees at most three example names.
                If sampleDuplicates.Count < 3 Then sampleDuplicates.Add(originalPhoto.Name)
                For Each dup In realPhotos
                    folderIds.Add(dup.DirectoryName)
                Next
            End If
        Next

        'Remove the exact duplicates up front so that any fix only renames the genuine collisions
        If exactDuplicates.Count > 0 Then
            ' Drop the copies from the caller's array through ByRef, whatever the operator chooses
            ' next.
            photos = photos.Where(Function(p) Not exactDuplicates.Contains(p.FullName)).ToArray()
        End If

        'If the only collisions were exact copies, there is nothing for the operator to resolve
        If folderIds.Count = 0 Then Return True

        'Give each folder a short unique prefix derived from its flight,
        'so that each flight's photo names stay in step
        Dim folderPrefixes = BuildPhotoFolderPrefixes(folderIds)

        'Describe just the photos that will actually be renamed (i.e. excluding the exact copies)
        Dim affectedPhotos As List(Of FileInfo) = photos.Where(Function(p) folderIds.Contains(p.DirectoryName)).ToList()
        ' affectedPhotos cannot be empty here, because folderIds came from photos that were kept.
        ' The folder and name are paired only for illustration, e.g. prefix "A_" and
        ' "DJI_0001.JPG" give "A_DJI_0001.JPG".
        Dim examplePrefix As String = folderPrefixes(affectedPhotos.First().DirectoryName) & sampleDuplicates.First()

        Dim excludedNote As String = If(exactDuplicates.Count > 0,
                                        vbCrLf & vbCrLf & $"({exactDuplicates.Count} identical duplicate copies were ignored.)",
                                        "")
        Dim message As String
        ' One clashing name gets the short message; several list the sample names.
        If duplicatedGroupCount = 1 Then
            message = $"{duplicatedPhotoCount} photos in different flight folders share the same filename ({sampleDuplicates.First()})."
        Else
            message = $"{duplicatedPhotoCount} photos across {folderIds.Count} flight folders share {duplicatedGroupCount} filenames " &
                      $"(e.g. {String.Join(", ", sampleDuplicates)})."
        End If

        If MessageBox.Show(
        message & vbCrLf & vbCrLf &
        "Photo names must be unique across the mission for geotagging and photogrammetry software." & vbCrLf & vbCrLf &
        $"Click OK to fix this automatically by renaming the photos in the affected folders with their flight prefix (e.g. {examplePrefix}). " &
        $"All {affectedPhotos.Count} photos in those folders will be renamed so each flight's photo names stay consistent. " &
        "A list of the renames will be saved to photo_renames.csv in the mission folder." & vbCrLf & vbCrLf &
        "Click Cancel to stop so you can resolve the photo names yourself." & excludedNote,
        "Photo Name Conflict", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then

            ' On Cancel nothing has been renamed, but the caller's array has already lost the
            ' identical copies.
            Return False
        End If

        'Perform the renames, rolling everything back if any of them fail so that the photo
        'folders are never left half renamed
        Dim renamed As New List(Of KeyValuePair(Of String, String))
        Try
            ' Every photo in an affected folder is renamed, not only the clashing ones, so a
            ' flight's photos keep one naming scheme.
            For Each photo In affectedPhotos
                Dim newPath = Path.Combine(photo.DirectoryName, folderPrefixes(photo.DirectoryName) & photo.Name)
                ' Checked first so the error names the file that blocks the rename.
                If File.Exists(newPath) Then
                    Throw New IOException($"{Path.GetFileName(newPath)} already exists in {photo.DirectoryName}")
                End If
                File.Move(photo.FullName, newPath)
                ' Recorded only after the move succeeds, so the rollback undoes just the completed
                ' moves.
                renamed.Add(New KeyValuePair(Of String, String)(photo.FullName, newPath))
            Next
        Catch ex As Exception
            Logging.Logger.Error(ex, "Photo rename failed - rolling back")
            ' Undo the moves newest first. Only completed moves are in the list, so a move that
            ' failed part way is never reversed. A failed undo is logged and skipped so the
            ' remaining ones are still tried.
            For i As Integer = renamed.Count - 1 To 0 Step -1
                Try
                    File.Move(renamed(i).Value, renamed(i).Key)
                Catch rollbackEx As Exception
                    Logging.Logger.Error(rollbackEx, $"Rollback failed for {renamed(i).Value}")
                End Try
            Next
            MessageBox.Show("The photos could not be renamed: " & ex.Message & vbCrLf & vbCrLf &
                            "No photos were changed. Please resolve the photo names and try again.", "Warning")
            Return False
        End Try

        'Record the renames so the operator can match the original filenames back to the
        'renamed files if they need to. Failing to write this file is not worth stopping the mission for
        Try
            ' The list goes in the mission folder, not the photo folder, and repeated runs append
            ' to it.
            Dim renameLog = Path.Combine(folder_path, "photo_renames.csv")
            If Not File.Exists(renameLog) Then
                ' The header is written only when the file is new.
                File.AppendAllLines(renameLog, {"OriginalPath,NewPath"})
            End If
            File.AppendAllLines(renameLog, renamed.Select(Function(m) $"{m.Key},{m.Value}"))
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Could not write photo_renames.csv")
        End Try

        Logging.Logger.Info($"Renamed {renamed.Count} photos in {folderIds.Count} folders to resolve name collisions")

        'The mission photo set has changed so collect it again
        photos = CollectMissionPhotos(photoFolder).Where(Function(p) Not exactDuplicates.Contains(p.FullName)).ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Gives each photo folder a short prefix, derived from its flight, for renaming
    ''' colliding photos. Folders without a usable or unique flight label fall back to a
    ''' distinct "F1", "F2" ... prefix so that no two folders collide.
    ''' </summary>
    ''' <param name="folders">The full paths of the photo folders that need a prefix.</param>
    ''' <returns>A map from folder path to rename prefix (ending with an underscore).</returns>
    Private Function BuildPhotoFolderPrefixes(ByVal folders As IEnumerable(Of String)) As Dictionary(Of String, String)
        Dim prefixes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim usedPrefixes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim fallbackIndex As Integer = 1

        ' Sorting the folders makes the result repeatable. When folders share a label, the first
        ' one alphabetically keeps it and the later ones get an F prefix.
        For Each folder As String In folders.OrderBy(Function(d) d, StringComparer.OrdinalIgnoreCase)
            'Look the folder up by name rather than assuming the indexes line up, the flight
            'list is not guaranteed to always contain a flight for every folder
            Dim matchingFlight = flightSet.Flights.FirstOrDefault(Function(f) f.PhotoFolder IsNot Nothing AndAlso
                String.Equals(f.PhotoFolder.FullName, folder, StringComparison.OrdinalIgnoreCase))
            Dim prefix As String = Nothing

            If matchingFlight IsNot Nothing Then
                prefix = FlightSpan.ShortLabelFor(matchingFlight.Label)
                If prefix IsNot Nothing Then
                    'Strip any character that is not safe in a filename and shorten overly long labels
                    prefix = String.Join("_", prefix.Split(Path.GetInvalidFileNameChars())).Trim()
                    ' With the underscore added later, a prefix is at most 25 characters.
                    If prefix.Length > 24 Then prefix = prefix.Substring(0, 24)
                End If
            End If

            'Folders sharing a label (or a folder without a flight) get a distinct fallback
            'prefix, so two folders can never end up producing colliding names
            If String.IsNullOrWhiteSpace(prefix) OrElse usedPrefixes.Contains(prefix) Then
                ' The loop skips any F number that a real label already took, for example a flight
                ' labelled "F1".
                Do
                    prefix = $"F{fallbackIndex}"
                    fallbackIndex += 1
                Loop While usedPrefixes.Contains(prefix)
            End If

            usedPrefixes.Add(prefix)
            prefixes(folder) = prefix & "_"
        Next

        Return prefixes
    End Function

    ''' <summary>
    ''' Reads the DJI exposure data of every folder that holds one of the given photos.
    ''' </summary>
    ''' <param name="photos">The photos of a mission.</param>
    ''' <returns>A map of photo filename to its exposure data.</returns>
    Private Function ReadDjiExposureDataForPhotos(ByVal photos As IEnumerable(Of FileInfo)) As Dictionary(Of String, String())
        Dim exposureData As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        For Each photoFolder As String In photos.Select(Function(f) f.DirectoryName).Distinct(StringComparer.OrdinalIgnoreCase)
            For Each photo In ReadDjiExposureData(photoFolder)
                ' Keyed by filename only, so when two folders hold the same name the first
                ' folder's data wins.
                If Not exposureData.ContainsKey(photo.Key) Then exposureData.Add(photo.Key, photo.Value)
            Next
        Next
        Return exposureData
    End Function

    ''' <summary>
    ''' Finds the spectral band siblings of the mission's photos, folder by folder, and records
    ''' a path for every sibling found so that they get geotagged too.
    ''' </summary>
    ''' <param name="photos">The photos of a mission.</param>
    ''' <param name="photoPathMap">A map of photo filename to its full path, which gets added to.</param>
    ''' <returns>A map of photo filename to the filenames of its spectral siblings.</returns>
    Private Function FindMultispectralSiblingsForPhotos(ByVal photos As FileInfo(),
                                                        ByVal photoPathMap As Dictionary(Of String, String)) As Dictionary(Of String, List(Of String))
        Dim multispectralSiblings As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each photoFolderGroup In photos.GroupBy(Function(f) f.DirectoryName, StringComparer.OrdinalIgnoreCase)
            For Each sibling In FindMultispectralSiblings(photoFolderGroup.Key, photoFolderGroup.ToArray())
                ' The first folder to report a photo name keeps its siblings, and later folders
                ' are ignored for that name.
                If Not multispectralSiblings.ContainsKey(sibling.Key) Then
                    multispectralSiblings.Add(sibling.Key, sibling.Value)
                    For Each siblingFile As String In sibling.Value
                        ' Paths already in the map are never overwritten.
                        If Not photoPathMap.ContainsKey(siblingFile) Then
                            photoPathMap.Add(siblingFile, Path.Combine(photoFolderGroup.Key, siblingFile))
                        End If
                    Next
                End If
            Next
        Next
        Return multispectralSiblings
    End Function

    ''' <summary>
    ''' Decides whether a flight belongs to the same mission as the mission already read.
    ''' A flight shares the mission when its first event lies within the mission window of
    ''' the mission's first event, or on the same local calendar day.
    ''' </summary>
    ''' <param name="firstUtc">The UTC time of the first event of the mission read so far.</param>
    ''' <param name="otherUtc">The UTC time of the first event of the flight being considered.</param>
    ''' <returns>True if the flight shares the mission, else False.</returns>
    Friend Shared Function StartsShareMission(ByVal firstUtc As DateTime, ByVal otherUtc As DateTime) As Boolean
        'Within the mission window, or on the same calendar day, is the same mission
        If (otherUtc - firstUtc).Duration() <= MissionWindow Then Return True
        ' Uses this machine's time zone. The window check above is symmetric because of Duration,
        ' so flights either side of local midnight can still match on it.
        Return firstUtc.ToLocalTime().Date = otherUtc.ToLocalTime().Date
    End Function

    ''' <summary>
    ''' Builds the list of flights available for the operator to add to the mission. The
    ''' files selected in the OpenFileDialog are always included. Then the flight log of any
    ''' sibling folder of the mission folder is offered when its first event shares the
    ''' mission with the first selected event.
    ''' </summary>
    ''' <param name="selectedFiles">The files selected in the OpenFileDialog.</param>
    ''' <returns>The candidate flights in mission time order.</returns>
    Private Function FindFlightCandidates(ByVal selectedFiles As String()) As List(Of MultiFlightPrompt.FlightCandidate)
        Dim candidates As New List(Of MultiFlightPrompt.FlightCandidate)
        Dim selectedFolders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        'Always include the selected files, regardless of how many events they hold
        For Each selectedFile As String In selectedFiles
            candidates.Add(BuildFlightCandidate(selectedFile, preSelected:=True, isUserSelection:=True))
            ' Full paths are stored so the sibling folders compared below match however the
            ' selected path was written.
            selectedFolders.Add(Path.GetFullPath(Path.GetDirectoryName(selectedFile)))
        Next

        'Anchor the mission on the first selected event's time
        Dim missionTime As DateTime? = candidates(0).FlightTimeUtc

        'Look through the mission folder's siblings for other flights that could belong
        'to the same mission
        Dim missionDir = New DirectoryInfo(Path.GetDirectoryName(selectedFiles(0)))
        ' Every discovered sibling is looked up by the first selected file's extension.
        Dim logExtension As String = Path.GetExtension(selectedFiles(0))
        Try
            If missionDir.Parent IsNot Nothing Then
                For Each siblingDir As DirectoryInfo In missionDir.Parent.GetDirectories()
                    If selectedFolders.Contains(Path.GetFullPath(siblingDir.FullName)) Then Continue For
                    Dim foundLog As String = FindFlightLogInFolder(siblingDir.FullName, logExtension)
                    If foundLog Is Nothing Then Continue For

                    Dim candidate = BuildFlightCandidate(foundLog, preSelected:=True, isUserSelection:=False)
                    ' A sibling without a readable event time can't be placed in the mission, so
                    ' it is left out rather than listed.
                    If missionTime Is Nothing OrElse candidate.FlightTimeUtc Is Nothing Then Continue For
                    If StartsShareMission(missionTime.Value, candidate.FlightTimeUtc.Value) Then
                        candidates.Add(candidate)
                    End If
                Next
            End If
        Catch ex As Exception
            ' An error stops the whole sibling scan, but the candidates already added are kept.
            Logging.Logger.Warn(ex, "Sibling flight discovery failed; continuing with the selected files only")
        End Try

        'Order the candidates in mission time order, then by folder name. Flights without
        'an event time are pushed to the bottom
        Return candidates.OrderBy(
            Function(c) If(c.FlightTimeUtc, DateTime.MaxValue)) _
            .ThenBy(Function(c) c.FolderName) _
            .ToList()
    End Function

    ''' <summary>
    ''' Builds a flight candidate for the given log file by reading its first event in UTC.
    ''' </summary>
    ''' <param name="logFile">The full path to the log file.</param>
    ''' <param name="preSelected">True if the flight should come pre selected.</param>
    ''' <param name="isUserSelection">True if the operator directly chose the file.</param>
    ''' <returns>The populated flight candidate.</returns>
    Private Function BuildFlightCandidate(ByVal logFile As String, ByVal preSelected As Boolean, ByVal isUserSelection As Boolean) As MultiFlightPrompt.FlightCandidate
        ' If the marker is missing or unreadable, the candidate still appears with zero events and
        ' no time.
        Dim eventCount As Integer = 0
        Dim eventTime? As DateTime = Nothing
        Try
            'Have to read the events to know a flight's start time, which is the mission time stamp
            Dim marker = FindMarkerForLog(logFile)
            If marker IsNot Nothing Then
                Dim events = ReadMarkerEvents(marker, quiet:=True)
                eventCount = events.Count
                ' The first event in read order is taken as the flight start.
                If events.Count > 0 Then eventTime = events(0).UtcTime
            End If
        Catch ex As Exception
            Logging.Logger.Warn(ex, $"Could not read events for {logFile}")
        End Try

        Return New MultiFlightPrompt.FlightCandidate() With {
            .LogFile = logFile,
            .FolderName = Path.GetFileName(Path.GetDirectoryName(logFile)),
            .EventCount = eventCount,
            .FlightTime = If(eventTime Is Nothing, CType(Nothing, DateTime?), eventTime.Value.ToLocalTime()),
            .FlightTimeUtc = eventTime,
            .PreSelected = preSelected,
            .IsUserSelection = isUserSelection
        }
    End Function

    ''' <summary>
    ''' Reads the events for the given marker, choosing the reader by extension. The quiet
    ''' flag is only passed to the JSON reader.
    ''' </summary>
    ''' <param name="marker">The full path to the marker file.</param>
    ''' <param name="quiet">True if the JSON reader should run quietly.</param>
    ''' <returns>The events read.</returns>
    Private Shared Function ReadMarkerEvents(ByVal marker As String, Optional quiet As Boolean = False) As List(Of EventData)
        ' The extension check ignores case. Every other marker goes to the .mrk reader.
        If Path.GetExtension(marker).ToLower() = ".json" Then
            Return (New JsonImageLogFileReader() With {.Quiet = quiet}).Read(marker)
        Else
            Return New MrkFileReader().Read(marker)
        End If
    End Function

    ''' <summary>
    ''' Finds the marker file that matches the given log file. Versioned marker files
    ''' like "x.mrk" and "x.0.mrk" are matched by their versionless name, then by a name
    ''' starting with the log's name, and if neither is present a single marker file in
    ''' the folder is used.
    ''' </summary>
    ''' <param name="logFile">The full path to the log file.</param>
    ''' <returns>The path to the matching marker file, or Nothing if none was found.</returns>
    Friend Shared Function FindMarkerForLog(ByVal logFile As String) As String
        Dim markers = FileHelper.GetFiles(Path.GetDirectoryName(logFile), MarkerFilePattern)
        Dim logName = Path.GetFileNameWithoutExtension(logFile)
        Dim marker = markers.FirstOrDefault(Function(m) _
            String.Equals(FileHelper.StripVersionsFromFileName(m), logName, StringComparison.OrdinalIgnoreCase))
        If marker Is Nothing Then
            ' Unlike the first match, this StartsWith is case sensitive.
            marker = markers.FirstOrDefault(Function(m) Path.GetFileNameWithoutExtension(m).StartsWith(logName))
        End If
        ' A lone marker is used even when its name is unrelated to the log. With several markers
        ' and no name match the result is Nothing.
        If marker Is Nothing AndAlso markers.Count = 1 Then marker = markers(0)
        Return marker
    End Function

    ''' <summary>
    ''' Finds a log file inside the given folder so that the operator can add another
    ''' flight to the mission. The log is matched against the folder's marker files by name,
    ''' then by the marker's name stem, and finally, when the folder has a JSON image log,
    ''' by a single log file of the extension. The preferred log file's extension is tried
    ''' first, falling back to the other known log extensions.
    ''' </summary>
    ''' <param name="folder">The full path to the folder.</param>
    ''' <param name="preferredExtension">The preferred log file's extension, like ".obs".</param>
    ''' <returns>The full path to the log file, or Nothing if one could not be found.</returns>
    Friend Shared Function FindFlightLogInFolder(ByVal folder As String, ByVal preferredExtension As String) As String
        'The folder's marker files prove that the folder is a flight
        Dim markers = FileHelper.GetFiles(folder, MarkerFilePattern)
        If markers.Count = 0 Then Return Nothing

        Dim folderFiles() As String = Directory.GetFiles(folder)
        ' Distinct drops the repeat when the preferred extension is already in the list.
        Dim extensions As New List(Of String) From {preferredExtension.ToLower(), ".obs", ".rtk", ".bin", ".dat"}

        ' Extensions form the outer loop, so a preferred-extension log for any marker wins over
        ' another extension for the first marker.
        For Each extension As String In extensions.Distinct()
            'Match the versions stripped so that x.0.mrk can connect with the x.1.obs
            For Each marker As String In markers
                Dim markerName = Path.GetFileNameWithoutExtension(marker)
                Dim found = folderFiles.FirstOrDefault(Function(f) _
                    String.Equals(FileHelper.StripVersionsFromFileName(f), markerName, StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(Path.GetExtension(f), extension, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then Return found

                'A log shares the flight's name stem, for example "DJI_0001.MRK" with "DJI_0001_PPKRAW.obs"
                Dim underscoreIndex = markerName.LastIndexOf("_"c)
                ' Names with no underscore, or only a leading one, skip this match.
                If underscoreIndex > 0 Then
                    Dim prefix = markerName.Substring(0, underscoreIndex + 1)
                    found = folderFiles.FirstOrDefault(Function(f) _
                        Path.GetFileNameWithoutExtension(f).StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso
                            String.Equals(Path.GetExtension(f), extension, StringComparison.OrdinalIgnoreCase))
                    If found IsNot Nothing Then Return found
                End If
            Next
        Next

        'A folder with a JSON image log uses its single log file of an extension
        If markers.Any(Function(m) String.Equals(Path.GetFileName(m), "imagelog.json", StringComparison.OrdinalIgnoreCase)) Then
            For Each extension As String In extensions.Distinct()
                Dim logs = folderFiles.Where(Function(f) String.Equals(Path.GetExtension(f), extension, StringComparison.OrdinalIgnoreCase)).ToList()
                ' Exactly one log of this extension is used. None moves on to the next extension,
                ' but several stop the search with Nothing rather than guessing.
                If logs.Count = 1 Then Return logs(0)
                If logs.Count > 1 Then Return Nothing
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' When an .obs file (other than a _PPKRAW.obs file) is selected, checks the folder for an
    ''' .rtk or .bin log of the same flight and asks the operator whether to use it instead.
    ''' </summary>
    ''' <param name="selectedFile">The selected log file. Used to identify a counterpart log file.</param>
    ''' <returns>The path to the selected file or the alternative log file.</returns>
    Private Function PreferRawLogIfAvailable(ByVal selectedFile As String) As String
        'The counterpart log only counts when it shares the flight's name stem, otherwise a
        'lone .rtk left in the folder from an older flight would hijack the selection
        Dim logExtensions As String() = {".rtk", ".bin"}

        If String.Equals(Path.GetExtension(selectedFile), ".obs", StringComparison.OrdinalIgnoreCase) AndAlso
            Not selectedFile.EndsWith("_PPKRAW.obs", StringComparison.OrdinalIgnoreCase) Then
            For Each logExtension As String In logExtensions
                ' This can return a log of another extension through its fallbacks, so the
                ' extension is checked again below.
                Dim rtkFilePath = FindFlightLogInFolder(Path.GetDirectoryName(selectedFile), logExtension)
                If rtkFilePath IsNot Nothing AndAlso
                    String.Equals(Path.GetExtension(rtkFilePath), logExtension, StringComparison.OrdinalIgnoreCase) AndAlso
                    NamesShareFlightStem(selectedFile, rtkFilePath) Then
                    ' .rtk is tried before .bin. Once a match is found the method returns whatever
                    ' the answer, so .bin is never offered after an .rtk match.
                    If MessageBox.Show($"A {logExtension} file also exists in the same folder. We recommend you use the {logExtension} file over the .obs file. " &
                        "Would you like to proceed with our suggestion?", "", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        Return rtkFilePath
                    Else
                        Return selectedFile
                    End If
                End If
            Next
        End If

        Return selectedFile
    End Function

    ''' <summary>
    ''' Determines whether two filenames belong to the same flight, either because their
    ''' root names match, or because their names start with the same flight's name stem.
    ''' </summary>
    ''' <param name="fileA">The full path or filename of one file.</param>
    ''' <param name="fileB">The full path or filename of the other file.</param>
    ''' <returns>True if the root names or name stems match, else False.</returns>
    Private Shared Function NamesShareFlightStem(ByVal fileA As String, ByVal fileB As String) As Boolean
        Dim nameA = Path.GetFileNameWithoutExtension(fileA)
        Dim nameB = Path.GetFileNameWithoutExtension(fileB)
        If String.Equals(nameA, nameB, StringComparison.OrdinalIgnoreCase) Then Return True
        'Compare the names up to their last underscore
        Dim underscoreA = nameA.LastIndexOf("_"c)
        Dim underscoreB = nameB.LastIndexOf("_"c)
        ' Example: "DJI_0001_PPKRAW" and "DJI_0001_Timestamp" both reduce to "DJI_0001". The > 0
        ' tests reject names with no underscore or only a leading one.
        Return underscoreA > 0 AndAlso underscoreB > 0 AndAlso
            String.Equals(nameA.Substring(0, underscoreA), nameB.Substring(0, underscoreB), StringComparison.OrdinalIgnoreCase)
    End Function

End Class
