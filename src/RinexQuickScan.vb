''' <summary>
''' Lightweight RINEX header readers used for quick plausibility pre-analysis of
''' observation and navigation files without invoking any external processing tools.
''' Results are cached by file path and last-write time so repeated callers read
''' each file only once.
''' </summary>
Public Class RinexQuickScan

    ''' <summary>
    ''' One lock guards both caches. It is held only for lookups and stores, never while a file is
    ''' read.
    ''' </summary>
    Private Shared ReadOnly _cacheLock As New Object()
    Private Shared ReadOnly _snrCache As New Dictionary(Of String, SnrSummary)
    Private Shared ReadOnly _navCache As New Dictionary(Of String, HashSet(Of Char))

    ''' <summary>
    ''' The full upper-cased path lets different spellings of one path share an entry. Appending the
    ''' write time in ticks makes an edited file miss the cache and be rescanned.
    ''' </summary>
    Private Shared Function CacheKey(filePath As String) As String
        Return IO.Path.GetFullPath(filePath).ToUpperInvariant() & "|" &
               IO.File.GetLastWriteTimeUtc(filePath).Ticks
    End Function

    ''' <summary>
    ''' Converts a RINEX frequency-band digit to an optimisation frequency slot:
    ''' 1 = L1/G1/E1/B1, 2 = L2/G2/E5b/B2, 3 = L5/G3/E5a. Any other band gives -1.
    ''' </summary>
    Public Shared Function FrequencySlot(system As Char, band As Char) As Integer
        Select Case system
            Case "G"c, "J"c
                Select Case band
                    Case "1"c : Return 1
                    Case "2"c : Return 2
                    Case "5"c : Return 3
                End Select
            Case "R"c
                Select Case band
                    Case "1"c : Return 1
                    Case "2"c : Return 2
                    Case "3"c : Return 3
                End Select
            Case "E"c
                Select Case band
                    Case "1"c : Return 1
                    Case "7"c : Return 2
                    Case "5"c : Return 3
                End Select
            Case "C"c
                Select Case band
                    Case "2"c, "1"c : Return 1
                    Case "7"c : Return 2
                End Select
        End Select
        Return -1
    End Function

    ''' <summary>
    ''' Per-band SNR availability and observed minimum for an observation file:
    ''' which slots have SNR observation codes declared, which slots have
    ''' any signal observations declared at all, and the lowest SNR value present
    ''' for each slot across the body of the file.
    ''' </summary>
    Public Class SnrSummary
        Public ReadOnly Property SlotsWithSnrObservable As New HashSet(Of Integer)
        Public ReadOnly Property SlotsWithSignals As New HashSet(Of Integer)
        ''' <summary>
        ''' A slot is present only after RecordSnr has been called for it.
        ''' </summary>
        Private ReadOnly _minSnr As New Dictionary(Of Integer, Double)

        Public Sub RecordSnr(slot As Integer, value As Double)
            Dim current As Double
            If Not _minSnr.TryGetValue(slot, current) OrElse value < current Then
                _minSnr(slot) = value
            End If
        End Sub

        ''' <summary>
        ''' Double.MaxValue stands for a slot never recorded, so a test such as min &gt;= 30 is true
        ''' when no SNR was seen.
        ''' </summary>
        Public Function MinSnrForSlot(slot As Integer) As Double
            Dim value As Double
            If _minSnr.TryGetValue(slot, value) Then Return value
            Return Double.MaxValue
        End Function
    End Class

    ''' <summary>
    ''' Reads a RINEX 3 observation file header for the per-constellation/band SNR
    ''' observation codes and scans epoch data for the lowest SNR value recorded on
    ''' each frequency slot. A single streaming pass; memory use is constant.
    ''' </summary>
    ''' <param name="observationFile">Path to a RINEX 3 observation file.</param>
    ''' <returns>The SNR summary, or Nothing if the file is not a RINEX 3 observation file.</returns>
    Public Shared Function ScanObservationSnr(observationFile As String) As SnrSummary
        ' The scan runs outside the lock. Two callers may both scan one file, and the later store
        ' wins. A Nothing result is cached too.
        Dim key As String = CacheKey(observationFile)
        SyncLock _cacheLock
            Dim cached As SnrSummary = Nothing
            If _snrCache.TryGetValue(key, cached) Then Return cached
        End SyncLock
        Dim result As SnrSummary = ScanObservationSnrUncached(observationFile)
        SyncLock _cacheLock
            _snrCache(key) = result
        End SyncLock
        Return result
    End Function

    Private Shared Function ScanObservationSnrUncached(observationFile As String) As SnrSummary
        Using reader As New IO.StreamReader(observationFile)
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Return Nothing
            Dim version As Double
            ' The version sits in the first 9 characters, e.g. "     3.04" gives 3.04. If it does
            ' not parse, version stays 0 and the file is rejected.
            Double.TryParse(line.Substring(0, Math.Min(9, line.Length)).Trim(),
                            Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, version)
            If version < 3 Then Return Nothing

            Dim obsTypes As New Dictionary(Of Char, List(Of String))
            Dim currentSystem As Char = " "c
            line = reader.ReadLine()
            While line IsNot Nothing
                ' Header labels start at index 60.
                If line.Length >= 61 AndAlso line.Substring(60).StartsWith("SYS / # / OBS TYPES") Then
                    ' A blank first character marks a continuation line, whose codes belong to the
                    ' previous system. Continuation lines before any system line are skipped.
                    If Not line(0) = " "c Then
                        currentSystem = line(0)
                        If Not obsTypes.ContainsKey(currentSystem) Then obsTypes(currentSystem) = New List(Of String)
                    End If
                    If Not currentSystem = " "c Then
                        ' Codes occupy indices 7 to 59. Only three-character tokens are kept, so
                        ' the code count stays aligned with body columns.
                        For Each obsCode As String In line.Substring(7, Math.Min(53, line.Length - 7)).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                            If obsCode.Length = 3 Then obsTypes(currentSystem).Add(obsCode)
                        Next
                    End If
                ElseIf line.Length >= 61 AndAlso line.Substring(60).StartsWith("END OF HEADER") Then
                    ' The reader is left just past END OF HEADER, so the body scan starts at the
                    ' first data line. Without that label, the body loop reads nothing.
                    Exit While
                End If
                line = reader.ReadLine()
            End While

            ' Map each constellation's per-epoch satellite observations (column index, frequency slot)
            Dim result As New SnrSummary()
            Dim satObsMap As New Dictionary(Of Char, List(Of (Column As Integer, Slot As Integer)))
            For Each constellation In obsTypes
                Dim satObs As New List(Of (Column As Integer, Slot As Integer))
                ' A code's position in its system's header list is also its field index in each
                ' satellite line.
                For obsType = 0 To constellation.Value.Count - 1
                    Dim obsCode As String = constellation.Value(obsType)
                    ' The second character is the band, e.g. S5Q on G gives slot 3 and S7I on E
                    ' gives slot 2.
                    Dim slot As Integer = FrequencySlot(constellation.Key, obsCode(1))
                    If slot >= 0 Then
                        result.SlotsWithSignals.Add(slot)
                        ' Only S codes carry SNR. Other codes still mark the slot as having
                        ' signals.
                        If obsCode(0) = "S"c Then
                            result.SlotsWithSnrObservable.Add(slot)
                            satObs.Add((obsType, slot))
                        End If
                    End If
                Next
                ' Systems without SNR codes get no entry, so their satellite lines are skipped
                ' below.
                If satObs.Count > 0 Then satObsMap(constellation.Key) = satObs
            Next

            ' Scan epoch data for the minimum SNR per slot (16 chars per observation record, 14 for the value)
            line = reader.ReadLine()
            While line IsNot Nothing
                If line.Length > 3 Then
                    Dim satObs As List(Of (Column As Integer, Slot As Integer)) = Nothing
                    ' Only lines whose first character is a system with SNR codes are read, e.g.
                    ' "G05...".
                    If satObsMap.TryGetValue(line(0), satObs) Then
                        For Each record In satObs
                            ' Each field is 16 characters after the 3-character satellite ID, and
                            ' the value is its first 14. Field 2 starts at 3 + 32 = 35.
                            Dim start As Integer = 3 + 16 * record.Column
                            ' A line can end before a field, so that field is skipped rather than
                            ' read past the end.
                            If start + 14 > line.Length Then Continue For
                            Dim value As String = line.Substring(start, 14).Trim()
                            Dim snr As Double
                            ' Blank, unparsable, zero or negative values never lower the minimum.
                            If value.Length > 0 AndAlso Double.TryParse(value, Globalization.NumberStyles.Float,
                                                                        Globalization.CultureInfo.InvariantCulture, snr) AndAlso snr > 0 Then
                                result.RecordSnr(record.Slot, snr)
                            End If
                        Next
                    End If
                End If
                line = reader.ReadLine()
            End While
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Identifies which constellations a navigation file supplies message blocks for.
    ''' A RINEX 3 navigation file names each satellite with its constellation letter
    ''' (G/R/E/C/J/I/S). A RINEX 2 file is identified from the system named in its first
    ''' header line or, failing that, from its file extension (.yyN/.yyG/.yyL/.yyF/.yyQ).
    ''' </summary>
    ''' <param name="navFile">Path to a navigation file.</param>
    ''' <returns>The set of constellation letters whose messages are present.</returns>
    Public Shared Function ScanNavigationConstellations(navFile As String) As HashSet(Of Char)
        Dim key As String = CacheKey(navFile)
        SyncLock _cacheLock
            Dim cached As HashSet(Of Char) = Nothing
            If _navCache.TryGetValue(key, cached) Then Return cached
        End SyncLock
        Dim result As HashSet(Of Char) = ScanNavigationConstellationsUncached(navFile)
        SyncLock _cacheLock
            _navCache(key) = result
        End SyncLock
        Return result
    End Function

    Private Shared Function ScanNavigationConstellationsUncached(navFile As String) As HashSet(Of Char)
        Dim result As New HashSet(Of Char)
        Using reader As New IO.StreamReader(navFile)
            Dim line As String = reader.ReadLine()
            ' An empty file gives an empty set, which is cached like any other result.
            If line Is Nothing Then Return result
            Dim version As Double
            Double.TryParse(line.Substring(0, Math.Min(9, line.Length)).Trim(),
                            Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, version)
            ' An unparsable version stays 0 and falls to the RINEX 2 branch.
            If version >= 3 Then
                ' RINEX 3: every message line begins "G01", "R07", etc. Scan the body and
                ' exit early once all five main systems are seen
                line = reader.ReadLine()
                ' Skips the header, since header lines can also begin with a letter and two
                ' digits.
                While line IsNot Nothing AndAlso (line.Length < 61 OrElse Not line.Substring(60).StartsWith("END OF HEADER"))
                    line = reader.ReadLine()
                End While
                line = reader.ReadLine()
                While line IsNot Nothing
                    If line.Length >= 3 AndAlso "GRECJIS".IndexOf(line(0)) >= 0 AndAlso
                       Char.IsDigit(line(1)) AndAlso Char.IsDigit(line(2)) Then
                        result.Add(line(0))
                        If result.Contains("G"c) AndAlso result.Contains("R"c) AndAlso result.Contains("E"c) AndAlso
                           result.Contains("C"c) AndAlso result.Contains("J"c) Then Exit While
                    End If
                    line = reader.ReadLine()
                End While
                Return result
            Else
                ' RINEX 2: identified from the header system string, else the file extension
                Dim header As String = line.ToUpperInvariant()
                If header.Contains("GLONASS") Then
                    result.Add("R"c)
                ElseIf header.Contains("GALILEO") Then
                    result.Add("E"c)
                ElseIf header.Contains("BEIDOU") OrElse header.Contains("COMPASS") Then
                    result.Add("C"c)
                ElseIf header.Contains("QZS") Then
                    result.Add("J"c)
                ElseIf header.Contains("GPS") Then
                    result.Add("G"c)
                Else
                    Dim extension As String = IO.Path.GetExtension(navFile)
                    ' Only a dot plus three characters, like .yyN, qualifies, and its last
                    ' character picks the system. Any other letter leaves the set empty.
                    If extension.Length = 4 Then
                        Select Case Char.ToUpperInvariant(extension(3))
                            Case "N"c
                                result.Add("G"c)
                            Case "G"c
                                result.Add("R"c)
                            Case "L"c
                                result.Add("E"c)
                            Case "F"c
                                result.Add("C"c)
                            Case "Q"c
                                result.Add("J"c)
                        End Select
                    End If
                End If
            End If
        End Using
        Return result
    End Function

End Class
