' Combines several RINEX 3 observation files into one output file, refusing the merge unless the
' inputs can be joined cleanly. Merge scans each input with ScanFile to collect its version,
' observation-type header lines and first and last epoch. It then checks the count, version,
' non-empty data, identical observation types and a strictly increasing time order, and only then
' calls WriteMerged. WriteMerged copies the header of the earliest file and appends every file's
' data section in chronological order. The header helpers rely on the fixed layout of 60 content
' columns followed by a label.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Merges two or more RINEX 3 observation files into a single observation file covering
''' the whole flight.
''' </summary>
Public Class RinexObsMerger
    ''' <summary>
    ''' Scan results for one input file; FirstEpoch and LastEpoch stay DateTime.MinValue when no
    ''' epoch line could be parsed.
    ''' </summary>
    Public Class SourceFileInfo
        Public Property FilePath As String
        Public Property Version As String
        ''' <summary>
        ''' Content part of each SYS / # / OBS TYPES header line, in file order, so continuation
        ''' lines take part in the comparison too.
        ''' </summary>
        Public Property ObservationTypeLines As New List(Of String)
        Public Property FirstEpoch As DateTime
        Public Property LastEpoch As DateTime
    End Class

    Public Class MergeResult
        Public Property Success As Boolean
        Public Property ErrorMessage As String
        Public Property OutputPath As String
        Public Property Files As New List(Of SourceFileInfo)
        ''' <summary>
        ''' Incremented by WriteMerged for each copied line starting with "&gt;", across all files.
        ''' </summary>
        Public Property EpochCount As Integer
    End Class

    ''' <summary>
    ''' Validates the input files (RINEX 3, same observation types, no temporal overlap)
    ''' and writes a merged observation file at <paramref name="outputPath"/>.
    ''' </summary>
    Public Shared Function Merge(obsFiles As IEnumerable(Of String), outputPath As String) As MergeResult
        Dim result As New MergeResult() With {.OutputPath = outputPath}

        Try
            Dim sources As New List(Of SourceFileInfo)
            ' A file that cannot be opened throws here and ends up in the Catch below with Success
            ' left False.
            For Each file In obsFiles
                sources.Add(ScanFile(file))
            Next

            If sources.Count < 2 Then
                result.ErrorMessage = "At least two observation files are required for a merge."
                Return result
            End If

            For Each source In sources
                ' Version holds the trimmed first 20 header columns, so a value such as "3.04"
                ' passes while "2.11" or a missing version record fails.
                If source.Version Is Nothing OrElse Not source.Version.StartsWith("3") Then
                    result.ErrorMessage = $"{Path.GetFileName(source.FilePath)} is RINEX {source.Version}; only RINEX 3 observation files can be merged."
                    Return result
                End If
                ' DateTime.MinValue is the sentinel ScanFile leaves when it parsed no epoch.
                If source.FirstEpoch = DateTime.MinValue Then
                    result.ErrorMessage = $"{Path.GetFileName(source.FilePath)} contains no observation epochs."
                    Return result
                End If
            Next

            'All files must log the same observation types, otherwise columns do not line up
            Dim reference = sources(0)
            For Each source In sources.Skip(1)
                ' Comparison is line by line and order-sensitive, so the same types split
                ' differently across continuation lines count as different.
                If Not source.ObservationTypeLines.SequenceEqual(reference.ObservationTypeLines) Then
                    result.ErrorMessage = $"{Path.GetFileName(source.FilePath)} logs different observation types than {Path.GetFileName(reference.FilePath)}. Flights must come from the same drone to be merged."
                    Return result
                End If
            Next

            'Order files chronologically
            sources.Sort(Function(a, b) a.FirstEpoch.CompareTo(b.FirstEpoch))

            'Verify no temporal overlap - overlapping files usually come from different drones
            For i = 1 To sources.Count - 1
                ' Uses <= so touching files are rejected as well: a file ending at 10:05:00
                ' followed by one starting at 10:05:00 counts as overlap.
                If sources(i).FirstEpoch <= sources(i - 1).LastEpoch Then
                    result.ErrorMessage = $"{Path.GetFileName(sources(i - 1).FilePath)} and {Path.GetFileName(sources(i).FilePath)} overlap in time and cannot be merged. Overlapping logs usually come from different drones."
                    Return result
                End If
            Next

            WriteMerged(sources, outputPath, result)

            ' Files is returned in the sorted, chronological order used for writing.
            result.Files = sources
            result.Success = True
            Return result
        Catch ex As Exception
            ' Any failure, including I/O errors while writing, is logged and its message returned
            ' instead of being rethrown.
            Logging.Logger.Error(ex, $"RinexObsMerger failed merging to {outputPath}")
            result.ErrorMessage = ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Reads version and observation types from the header and
    ''' scans the epoch lines to obtain the first and last epoch of the file.
    ''' </summary>
    Public Shared Function ScanFile(filePath As String) As SourceFileInfo
        Dim info As New SourceFileInfo() With {.FilePath = filePath, .FirstEpoch = DateTime.MinValue, .LastEpoch = DateTime.MinValue}

        Using reader As New StreamReader(filePath)
            Dim inHeader = True
            Dim line = reader.ReadLine()
            While line IsNot Nothing
                ' Header labels are only inspected until END OF HEADER; afterwards only lines
                ' beginning with ">" are treated as epoch records.
                If inHeader Then
                    Dim label = HeaderLabel(line)
                    If label = "RINEX VERSION / TYPE" Then
                        info.Version = line.Substring(0, Math.Min(20, line.Length)).Trim()
                    ElseIf label = "SYS / # / OBS TYPES" Then
                        info.ObservationTypeLines.Add(HeaderContent(line))
                    ElseIf label = "END OF HEADER" Then
                        inHeader = False
                    End If
                ElseIf line.StartsWith(">") Then
                    Dim epoch = ParseEpochLine(line)
                    If epoch.HasValue Then
                        ' FirstEpoch is the first epoch parsed and LastEpoch the last one read, so
                        ' this assumes epochs appear in time order within a file.
                        If info.FirstEpoch = DateTime.MinValue Then info.FirstEpoch = epoch.Value
                        info.LastEpoch = epoch.Value
                    End If
                End If
                line = reader.ReadLine()
            End While
        End Using

        Return info
    End Function

    Private Shared Sub WriteMerged(sources As List(Of SourceFileInfo), outputPath As String, result As MergeResult)
        ' Opening the StreamWriter creates or overwrites the output file.
        Using writer As New StreamWriter(outputPath)
            'Header section is taken from the first file, with comments listing the merged files
            'and without the stale last-obs record
            Using reader As New StreamReader(sources(0).FilePath)
                Dim line = reader.ReadLine()
                While line IsNot Nothing
                    Dim label = HeaderLabel(line)
                    ' The COMMENT lines go immediately before END OF HEADER, one per source in
                    ' chronological order, and copying stops after that line.
                    If label = "END OF HEADER" Then
                        For Each source In sources
                            writer.WriteLine(HeaderLine($"MERGED FLIGHT: {Path.GetFileName(source.FilePath)}", "COMMENT"))
                        Next
                        writer.WriteLine(line)
                        Exit While
                    ElseIf label = "TIME OF LAST OBS" Then
                        'Dropped, no longer valid for the merged file
                    Else
                        ' Other records, including TIME OF FIRST OBS, come from the earliest file,
                        ' which still matches the merged start.
                        writer.WriteLine(line)
                    End If
                    line = reader.ReadLine()
                End While
            End Using

            'Epoch records of every file in chronological order, counting the epochs
            For Each source In sources
                Using reader As New StreamReader(source.FilePath)
                    ' Each file's header is skipped; its END OF HEADER line itself is not copied,
                    ' only the lines after it.
                    Dim inData = False
                    Dim line = reader.ReadLine()
                    While line IsNot Nothing
                        If inData Then
                            If line.StartsWith(">") Then result.EpochCount += 1
                            writer.WriteLine(line)
                        ElseIf HeaderLabel(line) = "END OF HEADER" Then
                            inData = True
                        End If
                        line = reader.ReadLine()
                    End While
                End Using
            Next
        End Using
    End Sub

    'RINEX 3 header lines carry content in columns 1-60 and the record label in columns 61-80
    Private Shared Function HeaderLabel(line As String) As String
        ' Lines of 60 characters or fewer are trimmed whole, so an unpadded "END OF HEADER" line
        ' still matches.
        Return If(line.Length <= 60, line.Trim(), line.Substring(60).Trim())
    End Function

    Private Shared Function HeaderContent(line As String) As String
        Return line.Substring(0, Math.Min(60, line.Length)).TrimEnd()
    End Function

    Private Shared Function HeaderLine(content As String, label As String) As String
        ' Truncating to 60 keeps the label in column 61, e.g. a long file name in the MERGED
        ' FLIGHT comment is cut off.
        If content.Length > 60 Then content = content.Substring(0, 60)
        Return content.PadRight(60) & label
    End Function

    'Epoch line format: >YYYY MM DD HH MM SS.SSSSSSS n
    Public Shared Function ParseEpochLine(line As String) As DateTime?
        ' Drops the leading ">" and splits on spaces; fields after the seconds, such as the epoch
        ' flag and satellite count, are ignored.
        Dim parts = line.Substring(1).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length < 6 Then Return Nothing

        Dim year, month, day, hour, minute As Integer
        Dim second As Double
        If Not Integer.TryParse(parts(0), year) OrElse
           Not Integer.TryParse(parts(1), month) OrElse
           Not Integer.TryParse(parts(2), day) OrElse
           Not Integer.TryParse(parts(3), hour) OrElse
           Not Integer.TryParse(parts(4), minute) OrElse
           Not Double.TryParse(parts(5), NumberStyles.Float, CultureInfo.InvariantCulture, second) Then
            Return Nothing
        End If

        Try
            ' Seconds are added separately so the fraction is kept, e.g. 12:00 plus 59.5 s gives
            ' 12:00:59.5, and a value of 60 rolls into the next minute.
            Return New DateTime(year, month, day, hour, minute, 0).AddSeconds(second)
        Catch ex As ArgumentOutOfRangeException
            Return Nothing
        End Try
    End Function
End Class
