''' <summary>
''' Keeps a list of flights ordered by start time and derives combined values from it: the overall
''' time range, every event in one list, the deepest shared folder, and one span per flight with a
''' unique short label. Add re-sorts after each insert, so Flights(0) has the earliest start and
''' ToFlightSpans emits spans in that order. UnionStartTime and UnionEndTime use LINQ Min and Max,
''' which throw on an empty list, while CommonFolderPath returns Nothing instead.
''' </summary>
Public Class FlightSet
    Public ReadOnly Property Flights As New List(Of FlightData)
    Public ReadOnly Property IsMultiFlight As Boolean
        Get
            Return Flights.Count > 1
        End Get
    End Property
    Public Sub Add(flight As FlightData)
        Flights.Add(flight)
        ' Sorting on every add keeps the list ordered by StartTime whatever order flights arrive
        ' in.
        Flights.Sort(Function(a, b) a.StartTime.CompareTo(b.StartTime))
    End Sub

    Public Sub Clear()
        Flights.Clear()
    End Sub

    Public ReadOnly Property UnionStartTime As Date
        Get
            Return Flights.Min(Function(f) f.StartTime)
        End Get
    End Property

    Public ReadOnly Property UnionEndTime As Date
        Get
            Return Flights.Max(Function(f) f.EndTime)
        End Get
    End Property

    Public ReadOnly Property AllEvents As List(Of EventData)
        Get
            Return Flights.SelectMany(Function(f) f.Events).ToList()
        End Get
    End Property

    ''' <summary>
    ''' The deepest folder in common across all flights.
    ''' </summary>
    Public ReadOnly Property CommonFolderPath As String
        Get
            If Flights.Count = 0 Then Return Nothing

            Dim common = Flights(0).FolderPath
            For Each flight In Flights.Skip(1)
                ' The shared prefix narrows one flight at a time; for C:\Logs\A\F1, C:\Logs\A\F2
                ' and C:\Logs\B it goes C:\Logs\A then C:\Logs.
                common = CommonPath(common, flight.FolderPath)
            Next
            Return common
        End Get
    End Property

    Private Shared Function CommonPath(a As String, b As String) As String
        ' GetFullPath resolves relative paths first, and trimming a trailing separator avoids an
        ' empty last segment that would never match.
        Dim sa = System.IO.Path.GetFullPath(a).TrimEnd(System.IO.Path.DirectorySeparatorChar).Split(System.IO.Path.DirectorySeparatorChar)
        Dim sb = System.IO.Path.GetFullPath(b).TrimEnd(System.IO.Path.DirectorySeparatorChar).Split(System.IO.Path.DirectorySeparatorChar)

        Dim common As New List(Of String)
        For i = 0 To Math.Min(sa.Length, sb.Length) - 1
            ' Segments compare case-insensitively, and the first mismatch ends the prefix; if even
            ' the first segment differs the join below yields an empty string.
            If Not String.Equals(sa(i), sb(i), StringComparison.OrdinalIgnoreCase) Then Exit For
            common.Add(sa(i))
        Next
        ' A lone drive segment such as "C:" gets a separator appended, so the result is the root
        ' "C:\".
        If common.Count = 1 AndAlso common(0).EndsWith(System.IO.Path.VolumeSeparatorChar) Then
            Return common(0) & System.IO.Path.DirectorySeparatorChar
        End If
        Return String.Join(System.IO.Path.DirectorySeparatorChar, common)
    End Function

    ''' <summary>
    ''' Return a span for each flight.
    ''' </summary>
    Public Function ToFlightSpans() As List(Of FlightSpan)
        Dim spans = Flights.Select(Function(f) New FlightSpan With {
            .Label = f.Label,
            .StartTime = f.StartTime,
            .EndTime = f.EndTime,
            .EventEpochs = f.EventEpochs,
            .ObsPath = f.ObsPath
        }).ToList()

        ' Repeated short labels, ignoring case, get numbered suffixes; three spans labelled "FL"
        ' become "FL", "FL (2)" and "FL (3)".
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each span In spans
            Dim shortLabel = span.ShortLabel
            Dim suffix = 2
            While seen.Contains(shortLabel)
                shortLabel = $"{span.ShortLabel} ({suffix})"
                suffix += 1
            End While
            span.ShortLabel = shortLabel
            seen.Add(shortLabel)
        Next

        Return spans
    End Function
End Class
