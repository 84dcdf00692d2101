' Runs GNSS post-processing and turns its progress and results into events for a form. In
' optimisation mode, RunProcessAsync builds a PPKOptimiser from the stored time span, config,
' flight spans and base position. It hooks each optimiser event to a private handler that
' re-raises it unchanged, then runs the optimisation on a pool thread that ends in
' ProcessCompleted or ProcessFailed. A second path serves a single external process:
' OnDataReceived relays its lines and parses them into ProgressUpdated, BuildArguments assembles
' its command line, and CancelProcess stops it. Cancel and Dispose act on the token source, the
' process and the optimiser, whichever exist. Handlers run on the thread that raised the event,
' which is not the caller's thread.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class ProcessingManager
    Implements IDisposable

    ' ===== Classic single-process API (RunProcess) =====
    Private process As Process
    ''' <summary>
    ''' Replaced by each RunProcessAsync call; Cancel and Dispose reach it through ?., so before any
    ''' run they leave it alone.
    ''' </summary>
    Private cancellationTokenSource As CancellationTokenSource

    ' Events for PPKProcessingForm to subscribe to
    Public Event ProgressUpdated(seconds As Integer, timestamp As Date, quality As String, processingType As String)
    Public Event ProcessCompleted(configResult As ConfigResult)
    Public Event ProcessFailed(errorMessage As String)
    Public Event OutputReceived(output As String)

    ' Pass/wave lifecycle events
    Public Event PassCompleted(passNumber As Integer, description As String, fixedRate As Double, fixedCount As Integer, totalCount As Integer, processedEpochs As IndexedPositionCollection)
    Public Event PassStarted(passNumber As Integer, description As String)
    Public Event WaveStarted(totalRuns As Integer)

    ' Per-flight events
    Public Event FlightProgressUpdated(flightIndex As Integer, flightLabel As String, percent As Integer, timestamp As Date, quality As String)
    Public Event FlightCompleted(flightIndex As Integer, flightLabel As String, fixedRatePercent As Double, fixedEvents As Integer, totalEvents As Integer)
    Public Event FlightFailed(flightIndex As Integer, flightLabel As String, errorMessage As String)

    ' Pass timeline event
    Public Event PassProgressUpdated(flightIndex As Integer, passNumber As Integer, windowFraction As Double, q As Integer)
    Public Event FlightWaveStarted(flightIndex As Integer, totalRuns As Integer)

    ' ===== Shared fields =====
    Private preferences As PreferencesData
    Private startTime As Date
    Private endTime As Date

    ' GNSS processing time quality
    Private processing_type As String = "GNSS"

    ' Base station
    Property BaseLatitude As Double?
    Property BaseLongitude As Double?
    Property BaseHeight As Double?

    ' Config/output (set by processing form, read by optimiser base class)
    Property ConfigFile As String
    Property OutputFile As String

    ' Flight persistence
    Property FlightSpans As List(Of FlightSpan)
    Property DefaultConfigFile As String

    ' Event epochs (for optimizer display)
    Private eventEpochs As List(Of Double)

    ' ===== Optimisation Mode =====
    Private _enableOptimisation As Boolean = False
    Private _targetFixedRate As Double = 90.0
    Private _optimiser As PPKOptimiser
    Private _outputDirectory As String

    ' ===== Public Properties =====
    Public ReadOnly Property FlightResults As List(Of FlightResult)
        Get
            ' Nothing until RunProcessAsync has created the optimiser.
            Return _optimiser?.FlightResults
        End Get
    End Property

    ''' <summary>
    ''' Only stores its inputs; no processing starts until RunProcessAsync is called.
    ''' </summary>
    Public Sub New(preferences As PreferencesData, startTime As Date, endTime As Date, eventEpochs As List(Of Double))
        ' Store parameters
        Me.preferences = preferences
        Me.startTime = startTime
        Me.endTime = endTime
        Me.eventEpochs = eventEpochs
    End Sub

    ' ===== Enable optimisation mode =====
    Public Sub EnableOptimisation(configFile As String, outputDirectory As String, Optional targetFixedRate As Double = 90.0)
        _enableOptimisation = True
        Me.ConfigFile = configFile
        _outputDirectory = outputDirectory
        _targetFixedRate = targetFixedRate
    End Sub

    ' ===== Optimiser event forwarding =====
    Private Sub OnOptimiserPassStarted(passNumber As Integer, description As String)
        RaiseEvent PassStarted(passNumber, description)
    End Sub

    Private Sub OnOptimiserWaveStarted(totalRuns As Integer)
        RaiseEvent WaveStarted(totalRuns)
    End Sub

    ''' <summary>
    ''' Unpacks the ConfigResult into the separate arguments of PassCompleted.
    ''' </summary>
    Private Sub OnOptimiserPassCompleted(result As ConfigResult)
        RaiseEvent PassCompleted(result.PassNumber, result.Description, result.FixedRatePercent, result.FixedEvents, result.TotalEvents, result.ProcessedEpochs)
    End Sub

    Private Sub OnOptimiserFlightProgressUpdated(flightIndex As Integer, flightLabel As String, percent As Integer, timestamp As Date, quality As String)
        RaiseEvent FlightProgressUpdated(flightIndex, flightLabel, percent, timestamp, quality)
    End Sub

    Private Sub OnOptimiserFlightCompleted(flightIndex As Integer, flightLabel As String, fixedRatePercent As Double, fixedEvents As Integer, totalEvents As Integer)
        RaiseEvent FlightCompleted(flightIndex, flightLabel, fixedRatePercent, fixedEvents, totalEvents)
    End Sub

    Private Sub OnOptimiserFlightFailed(flightIndex As Integer, flightLabel As String, errorMessage As String)
        RaiseEvent FlightFailed(flightIndex, flightLabel, errorMessage)
    End Sub

    Private Sub OnOptimiserPassProgressUpdated(flightIndex As Integer, passNumber As Integer, windowFraction As Double, q As Integer)
        RaiseEvent PassProgressUpdated(flightIndex, passNumber, windowFraction, q)
    End Sub

    Private Sub OnOptimiserFlightWaveStarted(flightIndex As Integer, totalRuns As Integer)
        RaiseEvent FlightWaveStarted(flightIndex, totalRuns)
    End Sub

    Private Sub OnOptimiserProgressUpdated(seconds As Integer, timestamp As Date, quality As String, processingType As String)
        RaiseEvent ProgressUpdated(seconds, timestamp, quality, processingType)
    End Sub

    ' ===== Shared helpers =====
    Private Function BuildArguments(roverFile As String, baseFile As String, navFile As String) As String
        Dim args As New StringBuilder()

        If Not String.IsNullOrEmpty(ConfigFile) Then args.Append($"-k ""{ConfigFile}"" ")
        If Not String.IsNullOrEmpty(OutputFile) Then args.Append($"-o ""{OutputFile}"" ")

        ' Invariant culture keeps the slash and colon literal; a culture with another date
        ' separator would otherwise change the time arguments.
        args.AppendFormat(CultureInfo.InvariantCulture, "-ts {0:yyyy/M/d HH:mm:ss} ", startTime)
        ' The end is rounded up so the last partial second is included, e.g. an end of 10:15:30.4
        ' is written as 10:15:31.
        args.AppendFormat(CultureInfo.InvariantCulture, "-te {0:yyyy/M/d HH:mm:ss} ", CeilingToWholeSecond(endTime))

        ' All three coordinates must be set; a partial base position adds no -l option at all.
        If BaseLatitude.HasValue AndAlso
                BaseLongitude.HasValue AndAlso
                BaseHeight.HasValue Then
            args.AppendFormat(CultureInfo.InvariantCulture, "-l {0:F10} {1:F10} {2:F4} ", BaseLatitude.Value, BaseLongitude.Value, BaseHeight.Value)
        End If

        ' Each path is quoted so paths containing spaces stay single arguments.
        args.Append($"""{roverFile}"" ""{baseFile}"" ""{navFile}""")

        Return args.ToString
    End Function

    ''' <summary>
    ''' Keeps Kind; e.g. 12:00:00.2 becomes 12:00:01, while 12:00:00.0 is returned unchanged.
    ''' </summary>
    Public Shared Function CeilingToWholeSecond(value As DateTime) As DateTime
        ' Truncate to whole second
        Dim truncated = New DateTime(value.Ticks - (value.Ticks Mod TimeSpan.TicksPerSecond), value.Kind)

        ' If already a whole second (no sub-second part), return as-is
        If truncated = value Then Return value

        ' Otherwise ceiling by adding one second to the truncated time
        Return truncated.AddSeconds(1)
    End Function

    ' ===== Classic cancel (called from RunProcess) =====
    Private Sub CancelProcess(tcs As TaskCompletionSource(Of Boolean))
        ' Stops the optimiser too, then kills a still-running process; the TaskCompletionSource is
        ' set only when a kill happens or something throws.
        Try
            _optimiser?.Cancel()

            If process IsNot Nothing AndAlso Not process.HasExited Then
                process.Kill()
                ' TrySetCanceled does nothing if the task was already completed elsewhere.
                tcs.TrySetCanceled()
            End If
        Catch ex As Exception
            ' Errors from Kill or HasExited are routed to the awaiting task rather than thrown to
            ' the caller.
            tcs.TrySetException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the token stops a Task.Run that has not started yet and suppresses
    ''' ProcessCompleted after RunOptimisation returns; the optimiser's own Cancel is what
    ''' interrupts a run in progress.
    ''' </summary>
    Public Sub Cancel()
        cancellationTokenSource?.Cancel()
        _optimiser?.Cancel()
    End Sub

    ''' <summary>
    ''' Used for both standard output and standard error, so lines from either stream are relayed
    ''' and parsed.
    ''' </summary>
    Private Sub OnDataReceived(sender As Object, e As DataReceivedEventArgs)
        ' Skip empty data
        If String.IsNullOrWhiteSpace(e.Data) Then Return

        ' Send all output to console form via event
        RaiseEvent OutputReceived(e.Data)

        ' Parse processing output for progress bar
        ParseProcessingOutput(e.Data)
    End Sub

    ''' <summary>
    ''' Turns one solver status line into a ProgressUpdated event, using slash and space splits
    ''' rather than regex groups.
    ''' </summary>
    Private Sub ParseProcessingOutput(text As String)

        ' Parse the processing output line
        ' Example
        ' processing : 2018/01/23 20:04:04.000 UTC Q=4  ns=11 age= 0.0 ratio= 0.0 pdop= 2.8 valid=false
        ' processing : 2018/01/23 20:48:32.800 UTC Q=1   ns=21 age= 0.0 ratio=42.2 pdop= 2.0 valid=true

        Dim pattern = "^processing\s*:\s*\d{4}/\d{2}/\d{2}"

        Try
            ' Lines without the processing prefix and date are ignored before any parsing.
            If Not Regex.IsMatch(text, pattern) Then Return

            ' For the first sample line: parts(0) ends with the year after the colon, parts(1) is
            ' the month, and parts(2) starts with the day followed by the time, UTC and the Q
            ' token.
            Dim parts As String() = text.Split("/")
            Dim date_split As String() = parts(0).Split(":")
            Dim day As String() = parts(2).Split(" ")
            ' First throws when no Q= token exists; the Catch below swallows it and the line is
            ' skipped.
            Dim q_part As String() = day.First(Function(d) d.StartsWith("Q=")).Split("=")
            ' Holds hours, minutes and seconds with fraction; a leap second such as 60.2 is forced
            ' to 59 below because DateTime rejects a seconds value of 60.
            Dim hours_split As String() = day(1).Split(":")

            ' Adjust for leap second
            If Math.Floor(Double.Parse(hours_split(2), CultureInfo.InvariantCulture)) = 60 Then hours_split(2) = "59"

            ' Excplicitly parse that date in a culture independent way
            Dim process_date_gmt As DateTime = DateTime.Parse(
                String.Format("{0}/{1}/{2} {3}:{4}:{5}", date_split(1), parts(1), day(0), hours_split(0), hours_split(1), hours_split(2)),
                CultureInfo.InvariantCulture
            )

            ' Convert to local
            Dim process_date_local As DateTime = process_date_gmt.ToLocalTime()
            ' The parsed time has Kind Unspecified and subtraction ignores Kind, so startTime must
            ' be on the same UTC scale; CInt rounds to the nearest second.
            Dim epoch = CInt((process_date_gmt - startTime).TotalSeconds)

            ' E.g. a 600 s span gives a target of 603, and epochs 599 through 607 fall inside the
            ' strict 5 s window.
            Dim target_epoch = (endTime - startTime).TotalSeconds + 3 ' Backward processing stops 3 seconds before end time
            If Math.Abs(epoch - target_epoch) < 5 Then
                processing_type = "Backward"
            Else
                ' Once Backward has been detected, later epochs keep that label.
                If processing_type <> "Backward" Then
                    processing_type = "GNSS"
                End If

            End If

            Dim quality As String = $"Q={q_part(1)}"
            ' Contains matches any Q value with a 5 in it, so Q=5 yields "Q=5 Single Solution~3m".
            If q_part(1).Contains("5") Then
                ' Mark single solutions
                quality = quality & " Single Solution~3m"
            End If

            ' Raised on the process output thread, with the local-time timestamp for display but
            ' the UTC-based epoch count.
            RaiseEvent ProgressUpdated(epoch, process_date_local, quality, processing_type)


        Catch ex As Exception
            ' Any malformed line is dropped silently, so parsing errors never reach the caller or
            ' the output relay.
            Return
        End Try

    End Sub

    ''' <summary>
    ''' Teardown order: cancel and release the token, detach output handlers before killing so no
    ''' lines are parsed mid-teardown, then dispose the optimiser; all errors are swallowed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            cancellationTokenSource?.Cancel()
            cancellationTokenSource?.Dispose()

            If process IsNot Nothing Then
                ' Unsubscribe from events first
                RemoveHandler process.OutputDataReceived, AddressOf OnDataReceived
                RemoveHandler process.ErrorDataReceived, AddressOf OnDataReceived

                If Not process.HasExited Then process.Kill()

                process.Dispose()
            End If

            ' Reached only if the process steps above did not throw, since one Try covers them
            ' all.
            _optimiser?.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ' ===== Optimisation-mode processing =====
    Public Async Function RunProcessAsync(fileName As String, roverFile As String, baseFile As String, navFiles As String()) As Task
        ' The token is passed to Task.Run below and checked after RunOptimisation to decide
        ' whether ProcessCompleted is raised.
        cancellationTokenSource = New CancellationTokenSource()

        Try
            ' Create optimiser and configure
            _optimiser = New PPKOptimiser(fileName, preferences, ConfigFile, _outputDirectory, eventEpochs)
            ' The optimiser reads its inputs from these properties, so they are all set before
            ' RunOptimisation runs.
            _optimiser.RoverObsFile = roverFile
            _optimiser.BaseObsFile = baseFile
            _optimiser.NavigationFiles = navFiles

            ' Pass flight persistence data
            _optimiser.FlightSpans = FlightSpans
            _optimiser.DefaultConfigFile = DefaultConfigFile

            ' Pass time span and base station
            _optimiser.StartTime = startTime
            ' Ceiled the same way as the -te argument so both paths cover the same span.
            _optimiser.EndTime = CeilingToWholeSecond(endTime)

            ' The base position is copied only when complete; otherwise the optimiser keeps its
            ' own values.
            If Me.BaseLatitude.HasValue AndAlso
                            Me.BaseLongitude.HasValue AndAlso
                            Me.BaseHeight.HasValue Then
                _optimiser.BaseLatitude = Me.BaseLatitude.Value
                _optimiser.BaseLongitude = Me.BaseLongitude.Value
                _optimiser.BaseHeight = Me.BaseHeight.Value
            End If

            ' Forward pass lifecycle events
            AddHandler _optimiser.PassStarted, AddressOf OnOptimiserPassStarted
            ' Handlers attach to the new optimiser on each run, before the optimisation starts, so
            ' no early events are missed.
            AddHandler _optimiser.PassCompleted, AddressOf OnOptimiserPassCompleted

            ' Forward wave events
            AddHandler _optimiser.WaveStarted, AddressOf OnOptimiserWaveStarted

            ' Forward progress events
            AddHandler _optimiser.ProgressUpdated, AddressOf OnOptimiserProgressUpdated
            AddHandler _optimiser.FlightProgressUpdated, AddressOf OnOptimiserFlightProgressUpdated
            AddHandler _optimiser.FlightCompleted, AddressOf OnOptimiserFlightCompleted
            AddHandler _optimiser.FlightFailed, AddressOf OnOptimiserFlightFailed

            ' Forward pass timeline event
            AddHandler _optimiser.PassProgressUpdated, AddressOf OnOptimiserPassProgressUpdated

            ' Forward flight wave started event
            AddHandler _optimiser.FlightWaveStarted, AddressOf OnOptimiserFlightWaveStarted

            ' Run optimisation in background thread
            Await Task.Run(
                    Sub()
                        ' RunOptimisation blocks this pool thread until it returns a best result.
                        Try
                            Dim bestResult = _optimiser.RunOptimisation()

                            ' A result that arrives after Cancel is discarded without any
                            ' completion event.
                            If Not cancellationTokenSource.Token.IsCancellationRequested Then
                                RaiseEvent ProcessCompleted(bestResult)
                            End If
                        Catch ex As OperationCanceledException
                        Catch ex As Exception
                            ' Failures inside the run are reported by event only and not rethrown,
                            ' so the awaiting caller sees a normally completed task.
                            RaiseEvent ProcessFailed(ex.Message)
                        End Try
                    End Sub, cancellationTokenSource.Token)

        Catch ex As OperationCanceledException
            ' Processing was cancelled - propagate up to form
            Throw
        Catch ex As Exception
            ' Reached for setup failures such as the optimiser constructor; a Task.Run cancelled
            ' before starting surfaces as OperationCanceledException and is rethrown above without
            ' this event.
            RaiseEvent ProcessFailed(ex.Message)
            ' Rethrow so CheckPPKConfigurationAsync knows it failed
            Throw
        End Try
    End Function

End Class
