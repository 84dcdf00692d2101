''' <summary>
''' Indeksowana kolekcja pozycji GPS pozwalająca na szybkie wyszukiwanie epok.
''' Optymalizuje wyszukiwanie pozycji przed/po dla interpolacji i ekstrapolacji.
''' </summary>
Public Class IndexedPositionCollection

    ''' <summary>
    ''' Wewnętrzna kolekcja posortowanych epok pozycji
    ''' </summary>
    Private ReadOnly _epochs As List(Of ProcessedPositionEpoch)

    ''' <summary>
    ''' Flaga wskazująca czy kolekcja jest posortowana (cache dla wydajności)
    ''' </summary>
    Private _isSorted As Boolean = False

    ''' <summary>
    ''' Liczba epok w kolekcji
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _epochs.Count
        End Get
    End Property

    ''' <summary>
    ''' Wewnętrzna lista epok
    ''' </summary>
    Public ReadOnly Property Epochs As List(Of ProcessedPositionEpoch)
        Get
            ' Changes made through this list do not clear the sorted flag, so call Sort after
            ' editing it directly.
            Return _epochs
        End Get
    End Property

    ''' <summary>
    ''' Tworzy nową pustą kolekcję
    ''' </summary>
    Public Sub New()
        _epochs = New List(Of ProcessedPositionEpoch)()
    End Sub

    ''' <summary>
    ''' Tworzy kolekcję z istniejącej listy epok
    ''' </summary>
    ''' <param name="epochs">Lista epok położenia</param>
    Public Sub New(epochs As List(Of ProcessedPositionEpoch))
        ' The list is kept as given, not copied, so sorting also reorders the caller's list.
        _epochs = epochs
        _isSorted = False
    End Sub

    ''' <summary>
    ''' Dodaje nową epokę do kolekcji
    ''' </summary>
    ''' <param name="epoch">Epoka do dodania</param>
    Public Sub Add(epoch As ProcessedPositionEpoch)
        _epochs.Add(epoch)
        ' Each add forces a full re-sort on the next search, so bulk loads are cheaper through the
        ' list constructor.
        _isSorted = False ' Mark as unsorted when new item added
    End Sub

    ''' <summary>
    ''' Sortuje epoki po czasie GPS (rosnąco)
    ''' </summary>
    Public Sub Sort()
        ' List.Sort is not stable, so epochs with equal GpsTime may change places.
        _epochs.Sort(Function(a, b) a.GpsTime.CompareTo(b.GpsTime))
        _isSorted = True
    End Sub

    ''' <summary>
    ''' Ensures the collection is sorted before searching operations
    ''' </summary>
    Private Sub EnsureSorted()
        If Not _isSorted Then
            Sort()
        End If
    End Sub

    ''' <summary>
    ''' Finds position epoch immediately before the specified GPS time
    ''' Uses binary search for O(log n) performance
    ''' </summary>
    ''' <param name="gpsTime">GPS time to search before</param>
    ''' <returns>Latest epoch before the given time, or Nothing if not found</returns>
    Public Function FindBefore(gpsTime As Double) As ProcessedPositionEpoch
        EnsureSorted()

        ' An empty collection or a time before the first epoch gives Nothing. A time equal to an
        ' epoch returns that epoch itself.
        If _epochs.Count = 0 Then Return Nothing

        ' Check if even the first epoch is after the target time
        If gpsTime < _epochs(0).GpsTime Then Return Nothing

        ' Use binary search to find the epoch before or at the target time
        Dim index = BinarySearchFloor(gpsTime)

        ' Return the epoch at the found index if valid
        If index >= 0 AndAlso index < _epochs.Count Then
            Return _epochs(index)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds position epoch immediately after the specified GPS time
    ''' Uses binary search for O(log n) performance
    ''' </summary>
    ''' <param name="gpsTime">GPS time to search after</param>
    ''' <returns>Earliest epoch after the given time, or Nothing if not found</returns>
    Public Function FindAfter(gpsTime As Double) As ProcessedPositionEpoch
        EnsureSorted()

        ' This search is strict. An exact match returns the following epoch, and a match on the
        ' last epoch gives Nothing. The range check here has no tolerance, unlike the search.
        If _epochs.Count = 0 Then Return Nothing

        ' Check if even the last epoch is before the target time
        If gpsTime > _epochs(_epochs.Count - 1).GpsTime Then Return Nothing

        ' Use binary search to find the epoch at or after the target time
        Dim index = BinarySearchCeiling(gpsTime)

        ' Return the epoch at the found index if valid
        If index >= 0 AndAlso index < _epochs.Count Then
            Return _epochs(index)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the epochs surrounding the specified GPS time
    ''' Returns a tuple (before, after) where either may be Nothing if not available
    ''' </summary>
    Public Function FindSurrounding(gpsTime As Double) As (before As ProcessedPositionEpoch, after As ProcessedPositionEpoch)
        EnsureSorted()

        ' For epochs at 10, 11 and 12, time 11 gives (11, 12), time 11.5 gives (11, 12), time 9
        ' gives (Nothing, 10) and time 12 gives (12, Nothing).
        If _epochs.Count = 0 Then Return (Nothing, Nothing)

        ' Find epoch before or at gpsTime
        Dim beforeEpoch As ProcessedPositionEpoch = Nothing
        Dim afterEpoch As ProcessedPositionEpoch = Nothing

        ' Use binary search to find index of epoch before target time
        Dim indexBefore = BinarySearchFloor(gpsTime)

        ' Use binary search to find index of epoch after target time
        Dim indexAfter = BinarySearchCeiling(gpsTime)

        ' Get epochs at found indices if valid
        If indexBefore >= 0 AndAlso indexBefore < _epochs.Count Then
            beforeEpoch = _epochs(indexBefore)
        End If

        If indexAfter >= 0 AndAlso indexAfter < _epochs.Count Then
            afterEpoch = _epochs(indexAfter)
        End If

        Return (beforeEpoch, afterEpoch)
    End Function

    ''' <summary>
    ''' Pobiera pierwsze dwa punkty w kolekcji
    ''' </summary>
    ''' <returns>Para pierwszych punktów</returns>
    Public Function FirstPair() As (ProcessedPositionEpoch, ProcessedPositionEpoch)
        EnsureSorted()

        ' Fewer than two epochs gives both Nothing, never a single epoch.
        If _epochs.Count < 2 Then Return (Nothing, Nothing)
        Return (_epochs(0), _epochs(1))
    End Function

    ''' <summary>
    ''' Pobiera ostatnie dwa punkty w kolekcji
    ''' </summary>
    ''' <returns>Para ostatnich punktów</returns>
    Public Function LastPair() As (ProcessedPositionEpoch, ProcessedPositionEpoch)
        EnsureSorted()

        ' Taken after sorting, so these are the two latest epochs by GpsTime.
        If _epochs.Count < 2 Then Return (Nothing, Nothing)
        Return (_epochs(_epochs.Count - 2), _epochs(_epochs.Count - 1))
    End Function

    ''' <summary>
    ''' Binary search to find index of largest epoch with GpsTime &lt;= gpsTime
    ''' Returns -1 if even the first epoch is after gpsTime
    ''' </summary>
    ''' <param name="gpsTime">GPS time to search for</param>
    ''' <returns>Index of epoch before or at the given time, or -1 if not found</returns>
    Private Function BinarySearchFloor(gpsTime As Double) As Integer
        Dim left = 0
        Dim right = _epochs.Count - 1
        ' Stays -1 when every epoch is later than gpsTime.
        Dim result = -1

        While left <= right
            ' Written this way, the midpoint cannot overflow Integer for large indexes.
            Dim mid = left + (right - left) \ 2
            Dim midTime = _epochs(mid).GpsTime

            ' Check if gpsTime matches exactly with tolerance for double precision
            If Math.Abs(midTime - gpsTime) < 0.0000001 Then
                ' A match within 1e-7 s is returned as the floor itself, so the floor includes the
                ' exact time.
                Return mid
            End If

            If midTime < gpsTime Then
                ' This epoch is before target time, remember it as candidate
                result = mid
                left = mid + 1
            Else
                ' This epoch is after target time, look in left half
                right = mid - 1
            End If
        End While

        ' Return the last found index (largest epoch before or at gpsTime)
        Return result
    End Function

    ''' <summary>
    ''' Binary search to find index of the first epoch after gpsTime
    ''' (the next one after an exact match)
    ''' Returns -1 if no epoch follows gpsTime
    ''' </summary>
    ''' <param name="gpsTime">GPS time to search for</param>
    ''' <returns>Index of epoch after the given time, or -1 if not found</returns>
    Private Function BinarySearchCeiling(gpsTime As Double) As Integer
        Dim left = 0
        Dim right = _epochs.Count - 1
        ' Stays -1 when no epoch is later than gpsTime.
        Dim result = -1

        While left <= right
            Dim mid = left + (right - left) \ 2
            Dim midTime = _epochs(mid).GpsTime

            ' Check if gpsTime matches exactly with tolerance for double precision
            If Math.Abs(midTime - gpsTime) < 0.0000001 Then
                ' Return the next epoch after any exact match
                If mid + 1 < _epochs.Count Then Return mid + 1
                ' A match on the last epoch has no successor, so the result is -1 rather than the
                ' match. With duplicate times, mid + 1 can hold an epoch at the same time.
                Return -1
            End If

            If midTime > gpsTime Then
                ' This epoch is after target time, remember it as candidate
                result = mid
                right = mid - 1
            Else
                ' This epoch is before target time, look in right half
                left = mid + 1
            End If
        End While

        ' Return the last found index (smallest epoch after gpsTime)
        Return result
    End Function

    ''' <summary>
    ''' Pobiera epokę po indeksie
    ''' </summary>
    ''' <param name="index">Indeks epoki</param>
    ''' <returns>Epoka</returns>
    Default Public ReadOnly Property Item(index As Integer) As ProcessedPositionEpoch
        Get
            ' The index refers to the current order, which is sorted only after a search or Sort
            ' has run.
            Return _epochs(index)
        End Get
    End Property

    ''' <summary>
    ''' Finds exact position epoch matching the specified GPS time
    ''' Uses binary search for O(log n) performance
    ''' </summary>
    ''' <param name="gpsTime">GPS time to search for</param>
    ''' <returns>Epoch with exact GPS time, or Nothing if not found</returns>
    Public Function FindExact(gpsTime As Double) As ProcessedPositionEpoch
        ' An empty collection gives Nothing. With duplicate times, any one of them may be
        ' returned.
        EnsureSorted()

        ' Use binary search to find the epoch at the target time
        Dim index = BinarySearchExact(gpsTime)

        ' Return the epoch at the found index if valid and time matches
        If index >= 0 Then
            Return _epochs(index)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Binary search to find index of epoch with exact GpsTime match within tolerance
    ''' Returns -1 if no exact match found
    ''' </summary>
    ''' <param name="gpsTime">GPS time to search for</param>
    ''' <returns>Index of matching epoch, or -1 if not found</returns>
    Private Function BinarySearchExact(gpsTime As Double) As Integer
        Dim left = 0
        Dim right = _epochs.Count - 1

        While left <= right
            Dim mid = left + (right - left) \ 2
            Dim midTime = _epochs(mid).GpsTime

            ' Check if gpsTime matches exactly with tolerance for double precision
            If Math.Abs(midTime - gpsTime) < 0.0000001 Then
                ' This is the same 1e-7 s tolerance as the floor and ceiling searches, so all
                ' lookups agree on what counts as the same time.
                Return mid
            End If

            If midTime < gpsTime Then
                left = mid + 1
            Else
                right = mid - 1
            End If
        End While

        Return -1
    End Function
End Class
