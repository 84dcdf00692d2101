' Turns camera trigger times into interpolated or briefly extrapolated positions from a
' time-indexed trajectory, and produces one coordinate record per trigger. ResolveBracket picks
' two trajectory epochs around a trigger time, along with any distance beyond the data.
' ResolveBracketWithMissionFallback retries on a second trajectory when the first gives nothing.
' Convert walks the triggers in order and interpolates each one. It keeps the shared Form1 lists
' coords_geo (three values per event) and event_velocities (one triple per event) aligned with the
' running event index. Events with no usable bracket fall back to the onboard position carried in
' marks_offset.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters
Imports Rebex.Text
Imports MathNet.Numerics.LinearAlgebra
Imports DotSpatial.Projections
Imports NLog.LayoutRenderers

Public Class CameraCoordinatesHelper

    ''' <summary>
    ''' Furthest a trigger may lie beyond the nearest usable epoch, in seconds, and still be
    ''' extrapolated.
    ''' </summary>
    Public Const MaxExtrapolationSeconds As Double = 0.5
    ''' <summary>
    ''' Largest spacing allowed between the two epochs used to extrapolate, and between the two
    ''' epochs of a bracket taken from the fallback trajectory.
    ''' </summary>
    Public Const MaxExtrapolationPairSpacingSeconds As Double = 1.0
    ''' <summary>
    ''' Acceleration assumed when widening the standard deviation for extrapolated positions.
    ''' </summary>
    Public Const AssumedAccelerationMetersPerSecond2 As Double = 5.0
    ''' <summary>
    ''' Epochs further apart than this are not interpolated across; a trigger inside such a gap is
    ''' only extrapolated from a side it lies close to.
    ''' </summary>
    Public Const MaxInteriorGapBridgeSeconds As Double = 30.0

    ''' <summary>
    ''' Finds the pair of epochs to interpolate or extrapolate from, with the extrapolation gap in seconds
    ''' </summary>
    Public Shared Function ResolveBracket(ByVal epochResults As IndexedPositionCollection,
            ByVal epoch As Double) As (ProcessedPositionEpoch, ProcessedPositionEpoch, Double)

        ' Either side can come back empty; one empty side means the epoch lies past that end of
        ' the data, and both empty means there is nothing to use.
        Dim pair = epochResults.FindSurrounding(epoch)

        If pair.Item1 IsNot Nothing AndAlso pair.Item2 IsNot Nothing Then
            If pair.Item2.GpsTime > pair.Item1.GpsTime Then
                ' Example: neighbours at 100 s and 140 s with the trigger at 100.3 s. The 40 s gap
                ' exceeds 30 s and the trigger is 0.3 s after the earlier neighbour, so the code
                ' extrapolates forward from the epoch before 100 s and the one at 100 s.
                If pair.Item2.GpsTime - pair.Item1.GpsTime > MaxInteriorGapBridgeSeconds Then
                    Dim gapAfterPrevious As Double = epoch - pair.Item1.GpsTime
                    Dim gapBeforeNext As Double = pair.Item2.GpsTime - epoch
                    If gapAfterPrevious <= MaxExtrapolationSeconds Then
                        ' The 1 µs offset starts the search just before the neighbour's own time,
                        ' so the neighbour is not found again as its own partner.
                        Return ValidatedExtrapolationPair(epochResults.FindBefore(pair.Item1.GpsTime - 0.000001), pair.Item1, gapAfterPrevious)
                    ElseIf gapBeforeNext <= MaxExtrapolationSeconds Then
                        Dim nextEpoch = epochResults.FindAfter(pair.Item2.GpsTime + 0.000001)
                        Return ValidatedExtrapolationPair(pair.Item2, nextEpoch, gapBeforeNext)
                    Else
                        Return (Nothing, Nothing, 0.0)
                    End If
                End If

                ' Normal case: interpolation between distinct neighbours, with no extrapolation
                ' gap.
                Return (pair.Item1, pair.Item2, 0.0)
            End If

            ' The neighbours share a time, so look for a later epoch first and then an earlier one
            ' to form a pair with non-zero spacing.
            Dim following = epochResults.FindAfter(pair.Item2.GpsTime + 0.000001)
            If following IsNot Nothing Then
                Return (pair.Item1, following, 0.0)
            End If

            Dim preceding = epochResults.FindBefore(pair.Item1.GpsTime - 0.000001)
            If preceding IsNot Nothing Then
                Return (preceding, pair.Item2, 0.0)
            End If

            Return (Nothing, Nothing, 0.0)
        ElseIf pair.Item1 Is Nothing AndAlso pair.Item2 Is Nothing Then
            Return (Nothing, Nothing, 0.0)
        End If

        ' Only one side exists, so the trigger is before the first epoch or after the last, and
        ' the two epochs at that end are used.
        Dim edgePair = If(pair.Item1 Is Nothing, epochResults.FirstPair(), epochResults.LastPair())
        If edgePair.Item1 Is Nothing OrElse edgePair.Item2 Is Nothing Then
            Return (Nothing, Nothing, 0.0)
        End If

        ' The gap is measured outward from the end of the data. Example: with a last pair at 100.0
        ' s and 100.2 s and a trigger at 100.4 s, the gap is 0.2 s. That passes, and so does the
        ' spacing of 0.2 s.
        Dim gap As Double = If(pair.Item1 Is Nothing, edgePair.Item1.GpsTime - epoch, epoch - edgePair.Item2.GpsTime)
        Dim spacing As Double = edgePair.Item2.GpsTime - edgePair.Item1.GpsTime

        ' A tiny negative gap from rounding is accepted and clamped to zero. A trigger 0.7 s past
        ' the end is rejected.
        If gap < -0.0000001 OrElse gap > MaxExtrapolationSeconds Then
            Return (Nothing, Nothing, 0.0)
        End If

        gap = Math.Max(gap, 0.0)

        If spacing <= 0.0 OrElse spacing > MaxExtrapolationPairSpacingSeconds Then
            Return (Nothing, Nothing, 0.0)
        End If

        ' Both epochs must have the same Q, so the extrapolation line is not drawn between
        ' solutions of different quality.
        If edgePair.Item1.Q <> edgePair.Item2.Q Then
            Return (Nothing, Nothing, 0.0)
        End If

        Return (edgePair.Item1, edgePair.Item2, gap)
    End Function

    ''' <summary>
    ''' Applies the edge-pair checks to an interior extrapolation pair: both epochs present,
    ''' increasing spacing of at most 1 s, and equal Q. The gap is clamped to be non-negative.
    ''' </summary>
    Private Shared Function ValidatedExtrapolationPair(ByVal first As ProcessedPositionEpoch,
            ByVal second As ProcessedPositionEpoch,
            ByVal gap As Double) As (ProcessedPositionEpoch, ProcessedPositionEpoch, Double)

        If first Is Nothing OrElse second Is Nothing Then
            Return (Nothing, Nothing, 0.0)
        End If

        Dim spacing As Double = second.GpsTime - first.GpsTime
        If spacing <= 0.0 OrElse spacing > MaxExtrapolationPairSpacingSeconds Then
            Return (Nothing, Nothing, 0.0)
        End If

        If first.Q <> second.Q Then
            Return (Nothing, Nothing, 0.0)
        End If

        Return (first, second, Math.Max(gap, 0.0))
    End Function

    ''' <summary>
    ''' The Boolean result is True only when the bracket came from missionEpochs. A bracket found in
    ''' epochResults always wins.
    ''' </summary>
    Friend Shared Function ResolveBracketWithMissionFallback(ByVal epochResults As IndexedPositionCollection,
            ByVal missionEpochs As IndexedPositionCollection,
            ByVal epoch As Double) As (ProcessedPositionEpoch, ProcessedPositionEpoch, Double, Boolean)

        If epochResults IsNot Nothing Then
            Dim primary = ResolveBracket(epochResults, epoch)
            If primary.Item1 IsNot Nothing AndAlso primary.Item2 IsNot Nothing Then
                Return (primary.Item1, primary.Item2, primary.Item3, False)
            End If
        End If

        If missionEpochs Is Nothing OrElse missionEpochs.Count = 0 Then
            Return (Nothing, Nothing, 0.0, False)
        End If

        Dim fallback = ResolveBracket(missionEpochs, epoch)
        If fallback.Item1 Is Nothing OrElse fallback.Item2 Is Nothing Then
            Return (Nothing, Nothing, 0.0, False)
        End If

        ' From the fallback trajectory, only plain interpolation between epochs at most 1 s apart
        ' is accepted; any extrapolation is refused.
        If fallback.Item3 > 0.0 OrElse fallback.Item2.GpsTime - fallback.Item1.GpsTime > MaxExtrapolationPairSpacingSeconds Then
            Return (Nothing, Nothing, 0.0, False)
        End If

        Return (fallback.Item1, fallback.Item2, fallback.Item3, True)
    End Function

    ''' <summary>
    ''' Adds the distance covered under constant acceleration over the gap. Example: a base of 0.03
    ''' m with a 0.2 s gap gives 0.03 + 0.5·5·0.04 = 0.13 m.
    ''' </summary>
    Public Shared Function ExtrapolatedSd(ByVal baseSd As Double, ByVal extrapolationGap As Double) As Double
        Return baseSd + 0.5 * AssumedAccelerationMetersPerSecond2 * extrapolationGap * extrapolationGap
    End Function

    ''' <summary>
    ''' Helper function that turns PPK epochs into camera coordinates
    ''' </summary>
    Public Shared Function Convert(ByVal eventEpochs As List(Of Double),
            ByVal epochResults As IndexedPositionCollection,
            Optional ByVal indexOffset As Int32 = 0,
            Optional ByVal missionEpochs As IndexedPositionCollection = Nothing) As List(Of CameraCoordinateData)

        ' One record is produced per event epoch in input order, with ids starting at indexOffset
        ' + 1. indexOffset must equal the number of events already stored in Form1.coords_geo,
        ' because results are read back at index j * 3.
        Dim cameraCoordinateList As New List(Of CameraCoordinateData)

        If eventEpochs Is Nothing Then
            Logging.Logger.Warn("eventEpochs is Nothing in CameraCoordinatesHelper.Convert")
            Return cameraCoordinateList
        ElseIf eventEpochs.Count = 0 Then
            Logging.Logger.Warn("eventEpochs is empty in CameraCoordinatesHelper.Convert")
        End If

        If epochResults Is Nothing Then
            Logging.Logger.Warn("epochResults is Nothing in CameraCoordinatesHelper.Convert")
        ElseIf epochResults.Count = 0 Then
            Logging.Logger.Warn("epochResults is empty in CameraCoordinatesHelper.Convert")
        End If

        If indexOffset = 0 Then
            ' A zero offset starts a new run, so velocities from earlier runs are dropped; a
            ' non-zero offset appends to them.
            Form1.event_velocities.Clear()
        End If

        Dim j As Int32 = indexOffset
        ' Checkpoint number reported in the error log to show how far an event got before an
        ' exception.
        Dim debug As Int32 = 1
        Dim missionFallbackCount As Int32 = 0
        Dim unresolvedCount As Int32 = 0
        For Each epc As Double In eventEpochs

            Dim processed As Boolean = False
            Dim vel(2) As Double
            ' Size recorded before this event, so any values it adds can be undone if the event
            ' fails part way.
            Dim geoCountBefore As Int32 = Form1.coords_geo.Count
            Try

                Dim epoch1 = ResolveBracketWithMissionFallback(epochResults, missionEpochs, epc)
                debug = 2

                If epoch1.Item1 IsNot Nothing AndAlso epoch1.Item2 IsNot Nothing Then

                    debug = 3
                    Dim t0 As Double = epoch1.Item1.GpsTime
                    Dim t1 As Double = epoch1.Item2.GpsTime

                    debug = 4

                    Dim lonD1 As Double = epoch1.Item1.Longitude
                    Dim lonD2 As Double = epoch1.Item2.Longitude
                    Dim latD1 As Double = epoch1.Item1.Latitude
                    Dim latD2 As Double = epoch1.Item2.Latitude
                    Dim r1 As Double = epoch1.Item1.Height
                    Dim r2 As Double = epoch1.Item2.Height

                    debug = 5

                    ' Accuracy follows the earlier epoch's Q. Q 1 is fixed at 0.03 m and Q 2 at
                    ' 0.25 m; any other Q keeps that epoch's Sdn.
                    Dim Q As Int32 = epoch1.Item1.Q
                    Dim SDN As Double = epoch1.Item1.Sdn
                    debug = 6
                    Select Case Q
                        Case 1
                            SDN = 0.03
                        Case 2
                            SDN = 0.25
                    End Select

                    ' Only extrapolated brackets carry a gap; their accuracy is widened and
                    ' rounded to centimetres.
                    If epoch1.Item3 > 0 Then
                        SDN = Math.Round(ExtrapolatedSd(SDN, epoch1.Item3), 2, MidpointRounding.AwayFromZero)
                    End If

                    If t1 > t0 Then
                        ' Latitude and longitude rates are in degrees per second, and height in
                        ' metres per second (the order ShiftForExposureOffset reads).
                        vel = {(latD2 - latD1) / (t1 - t0), (lonD2 - lonD1) / (t1 - t0), (r2 - r1) / (t1 - t0)}
                    End If

                    Dim add_sec As Int32 = 1

                    ' Positions are evaluated 1 ms before the trigger time. When that time lies
                    ' outside the bracket, linear continues the line, which is how extrapolation
                    ' happens.
                    Dim lonD As Double = linear(t0, lonD1, t1, lonD2, epc - (add_sec / 1000))
                    Dim latD As Double = linear(t0, latD1, t1, latD2, epc - (add_sec / 1000))
                    Dim r As Double = linear(t0, r1, t1, r2, epc - (add_sec / 1000))

                    lonD = Math.Round(lonD, 8, MidpointRounding.AwayFromZero)
                    latD = Math.Round(latD, 8, MidpointRounding.AwayFromZero)
                    r = Math.Round(r, 3, MidpointRounding.AwayFromZero)

                    debug = 7

                    ' Values are appended in longitude, latitude, height order, matching the reads
                    ' at j * 3 below.
                    Form1.coords_geo.Add(lonD)
                    Form1.coords_geo.Add(latD)
                    Form1.coords_geo.Add(r)

                    debug = 8

                    ' Passes marks_offset fields 1, 0 and 2 as numbers together with the event
                    ' index.
                    Form1.apply_imu_marks(
                                Double.Parse(Form1.marks_offset(j)(1)),
                                Double.Parse(Form1.marks_offset(j)(0)),
                                Double.Parse(Form1.marks_offset(j)(2)),
                                j)

                    debug = 9
                    ' The stored triple is read back after apply_imu_marks, so any change it made
                    ' to this event's coordinates is used.
                    lonD = Form1.coords_geo(j * 3)
                    latD = Form1.coords_geo((j * 3) + 1)
                    r = Form1.coords_geo((j * 3) + 2)

                    debug = 10
                    epc = Math.Round(epc, 2, MidpointRounding.AwayFromZero)
                    ' The rounded GPS time is shifted back by the leap seconds before conversion
                    ' to local time.
                    Dim dt As DateTime = GpsTimeHelper.GPSEpochToLocalTime(epc).AddSeconds(-Form1.leap_sec)
                    Dim localTriggerTime As String = Format(dt.ToLocalTime, "yyyy.MM.dd HH:mm:ss.ff")

                    debug = 11
                    ' AccuracyMeters holds the Q-based and possibly extrapolated value, while
                    ' StandardDeviation keeps the earlier epoch's raw Sdn. TriggerInterval is the
                    ' bracket's spacing.
                    Dim ccd As New CameraCoordinateData() With {
                        .Id = j + 1,
                        .GpsTimeInSeconds = epc,
                        .Latitude = latD,
                        .Longitude = lonD,
                        .EllipsoidHeightMeters = r,
                        .AccuracyMeters = SDN,
                        .StandardDeviation = epoch1.Item1.Sdn,
                        .TriggerInterval = epoch1.Item2.GpsTime - epoch1.Item1.GpsTime,
                        .LocalTriggerTime = localTriggerTime
                    }

                    debug = 12
                    If cameraCoordinateList Is Nothing Then
                        cameraCoordinateList = New List(Of CameraCoordinateData)
                    End If

                    cameraCoordinateList.Add(ccd)

                    debug = 13
                    processed = True

                    If epoch1.Item4 Then
                        missionFallbackCount += 1
                    End If
                End If

            Catch ex As Exception
                ' Any failure is logged with its checkpoint, and the event then takes the fallback
                ' path below.
                Logging.Logger.Error(ex, $"Issue with data for epoch {epc} in CameraCoordinatesHelper.Convert checkpoint: {debug}")
                Logging.Logger.[Error](ex.Message)
            End Try

            ' This path covers both events with no bracket and events that threw an exception.
            If Not processed Then
                unresolvedCount += 1
                ' Removes the values this event added before failing, so the next event's index j
                ' * 3 still points at its own triple.
                If Form1.coords_geo.Count > geoCountBefore Then
                    Form1.coords_geo.RemoveRange(geoCountBefore, Form1.coords_geo.Count - geoCountBefore)
                End If
                ' marks_offset fields 3, 4 and 5 are read as latitude, longitude and height, then
                ' stored in the usual longitude-first order.
                Dim lat = Form1.marks_offset(j)(3)
                Dim lon = Form1.marks_offset(j)(4)
                Dim r = Form1.marks_offset(j)(5)

                Form1.coords_geo.Add(lon)
                Form1.coords_geo.Add(lat)
                Form1.coords_geo.Add(r)

                ' Local time is converted in its own guard, so a bad epoch still yields a record
                ' with an empty time string.
                Dim localTriggerTime As String = ""
                Try
                    localTriggerTime = Format(GpsTimeHelper.GPSEpochToLocalTime(epc).AddSeconds(-Form1.leap_sec).ToLocalTime, "yyyy.MM.dd HH:mm:ss.ff")
                Catch ex As Exception
                    Logging.Logger.Warn(ex, $"Could not convert GPS epoch {epc} to local time for fallback coordinate (index {j})")
                End Try

                ' The onboard fallback is always reported with 5 m accuracy and standard
                ' deviation, and a zero interval.
                Dim ccd As New CameraCoordinateData() With {
                    .Id = j + 1,
                    .GpsTimeInSeconds = epc,
                    .Latitude = lat,
                    .Longitude = lon,
                    .EllipsoidHeightMeters = r,
                    .AccuracyMeters = 5.0,
                    .StandardDeviation = 5.0,
                    .TriggerInterval = 0.0,
                    .LocalTriggerTime = localTriggerTime
                }
                debug = 12
                cameraCoordinateList.Add(ccd)

            End If

            ' One velocity entry is added for every event. It stays at zeros unless the bracket
            ' had increasing times.
            Form1.event_velocities.Add(vel)
            j += 1
        Next

        If missionFallbackCount > 0 Then
            Logging.Logger.Info($"{missionFallbackCount} event(s) positioned from a neighbouring flight's trajectory (segment boundary)")
        End If

        If unresolvedCount > 0 Then
            Logging.Logger.Warn($"{unresolvedCount} of {eventEpochs.Count} event(s) could not be positioned from the trajectory - using the onboard position, accuracy 5 m")
        End If

        Return cameraCoordinateList
    End Function

    ''' <summary>
    ''' Straight-line interpolation through (x1, y1) and (x2, y2), which also extrapolates outside
    ''' them. Callers ensure x2 &gt; x1 through the bracket checks.
    ''' </summary>
    Private Shared Function linear(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x As Double) As Double
        Return y1 + (x - x1) * (y2 - y1) / (x2 - x1)
    End Function
End Class
